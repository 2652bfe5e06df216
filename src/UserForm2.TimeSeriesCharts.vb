Option Strict Off
Imports Gigasoft.ProEssentials.Enums

Partial Public Class UserForm2

    ''' <summary>
    ''' Orders the Nall channels of WindRose.tsv (file order: quantities 1 to 14, instruments 1 to
    ''' nInstr) into the viewer's subsets, grouped by Y axis as TimeSeriesViewer counts and labels
    ''' them: speed-like, direction-like, then T, SR, P, RH, Incl, Pow, RPM, CtrlA, CtrlB, CtrlC.
    ''' fl(subset) is the file index and invfl(file index) the subset; Skip1(subset + 1) is the
    ''' quantity and Skip2(subset + 1) flags the direction-like ones (points on the right axis);
    ''' tl(subset) is the instrument number. n2sk1 and n2sk2 are the subsets of the reference
    ''' speed and direction, shown at first (-1 when there is none).
    ''' </summary>
    Sub PE_fake_list(ByVal Nall As Integer, ByVal fl() As Integer, ByVal invfl() As Integer, ByVal tl() As Integer, ByRef n2sk1 As Integer, ByRef n2sk2 As Integer, ByVal Skip1() As Integer, ByVal Skip2() As Boolean)
        Dim grp() As Integer = {0, 0, 1, 0, 2, 3, 0, 4, 5, 6, 7, 8, If(Is_CtrlA_DIRsdv, 1, 9), If(Is_CtrlB_Umin, 0, 10), 11}
        Dim g, q, j, p, k As Integer
        n2sk1 = -1 : n2sk2 = -1
        For g = 0 To 11
            p = 0
            For q = 1 To 14
                For j = 1 To nInstr(q)
                    If grp(q) = g Then
                        fl(k) = p : invfl(p) = k : tl(k) = j : Skip1(k + 1) = q : Skip2(k + 1) = (g = 1)
                        If q = 1 And j = RefInstr(1) Then n2sk1 = k
                        If q = 2 And j = RefInstr(2) Then n2sk2 = k
                        k += 1
                    End If
                    p += 1
                Next
            Next
        Next
    End Sub

#Region "PNG charts of the filtered time-series for the Shear and TScheck sheets"

    ''' <summary>
    ''' bfl{n}.png: each anemometer against the reference one with the best-fit line, numbered
    ''' without the reference as tube{n}.png.
    ''' </summary>
    Sub PE_Anem_Calibr_Graphs()
        Dim m, n As Integer, r As Integer = RefInstr(1), x() As Single = ChannelSeries(1, r), lb As String = ""
        For m = 1 To nInstr(1)
            If m = r Then Continue For
            n += 1
            Dim y() As Single = ChannelSeries(1, m), f()() As Single = BestFitLine(x, y, lb)
            Plot("bfl" & n & ".png", "Anemometer at " & Hagl(m) & "m vs Anemometer at " & Hagl(r) & "m", "U at " & Hagl(r) & "m [m/s]", "U at " & Hagl(m) & "m [m/s]", "PL", {x, f(0)}, {y, f(1)}, {"data", lb})
        Next
    End Sub

    ''' <summary>
    ''' ws1.png and ws3.png: the shear exponent of every record against wind speed and against time.
    ''' </summary>
    Sub PE_All_Shear_Exp()
        Dim a() As Single = ShearExponents(), t() As Date = RecordTimes()
        Plot("ws1.png", "Wind shear exponent vs Wind speed", "U at " & Hagl(RefInstr(1)) & "m [m/s]", "α", "P", {ChannelSeries(1, RefInstr(1))}, {a}, w:=760, h:=500)
        Plot("ws3.png", "Wind shear exponent vs Time", "Days since " & t(0), "α", "P", {DaysSinceFirst(t)}, {a}, w:=760, h:=500)
    End Sub

    ''' <summary>
    ''' ws_temp_dir1.png, the shear exponent against temperature, and ws_temp_dir2.png, its mean per
    ''' sector below and above the mean temperature; only with a thermometer.
    ''' </summary>
    Sub PE_Temperature_and_Shear_Exp()
        If nInstr(4) < 1 Then Exit Sub
        Dim a() As Single = ShearExponents(), t() As Single = ChannelSeries(4, RefInstr(4)), i As Integer
        Dim tm As Single = ClassMeans(t, New Integer(NP - 1) {}, 1)(0)
        Dim lo() As Integer = DirSectors(ChannelSeries(2, RefInstr(2))), hi() As Integer = lo.Clone()
        For i = 0 To NP - 1
            If t(i) = -999 Or t(i) >= tm Then lo(i) = -1
            If t(i) = -999 Or t(i) < tm Then hi(i) = -1
        Next
        Plot("ws_temp_dir1.png", "Wind shear exponent vs Temperature", "T [°C]", "α", "P", {t}, {a}, w:=760, h:=500)
        Polar("ws_temp_dir2.png", "Wind shear exponent per direction", {ClassMeans(a, lo, NT), ClassMeans(a, hi, NT)}, {"T <" & Format(tm, "0.0") & "°C", "T >=" & Format(tm, "0.0") & "°C"}, 760, 500)
    End Sub

    ''' <summary>
    ''' ws2.png: the mean shear exponent per hour of day. For the "jsample" buyer also, per sector j,
    ''' uh{j}.png with each anemometer's mean speed per hour and, when every anemometer has a vane,
    ''' dh{j}.png with each vane's mean difference from the reference vane per hour.
    ''' </summary>
    Sub PE_Diurnal_Shear_Exp()
        Dim t() As Date = RecordTimes(), hr(t.Length - 1) As Integer, x() As Single = EvenlySpaced(24, 0, 1)
        Dim i, j, m As Integer
        For i = 0 To t.Length - 1
            hr(i) = t(i).Hour
        Next
        Plot("ws2.png", "Diurnal variation of the wind shear exponent", "Hour", "α", "L", {x}, {ClassMeans(ShearExponents(), hr, 24)}, w:=760, h:=500)
        If buyer <> "jsample" Then Exit Sub
        Dim sec() As Integer = DirSectors(ChannelSeries(2, RefInstr(2))), dr() As Single = ChannelSeries(2, RefInstr(2))
        For j = 1 To NT
            ' k is the hour of each record in sector j, -1 for the records of the other sectors.
            Dim k(hr.Length - 1) As Integer
            For i = 0 To hr.Length - 1
                If sec(i) = j - 1 Then
                    k(i) = hr(i)
                Else
                    k(i) = -1
                End If
            Next
            ' One line per anemometer, all on the same hour axis.
            Dim ux(nInstr(1) - 1)(), uy(nInstr(1) - 1)() As Single, ul(nInstr(1) - 1) As String
            For m = 1 To nInstr(1)
                ux(m - 1) = x
                uy(m - 1) = ClassMeans(ChannelSeries(1, m), k, 24)
                ul(m - 1) = Hagl(m) & "m"
            Next
            Plot("uh" & j & ".png", "Diurnal wind speed, sector " & Dirs(j), "Hour", "U [m/s]", StrDup(nInstr(1), "L"c), ux, uy, ul)
            If nInstr(1) = nInstr(2) Then
                ' One line per vane.
                Dim dx(nInstr(2) - 1)(), dy(nInstr(2) - 1)() As Single, dl(nInstr(2) - 1) As String
                For m = 1 To nInstr(2)
                    dx(m - 1) = x
                    dy(m - 1) = ClassMeans(DirDifference(ChannelSeries(2, m), dr), k, 24)
                    dl(m - 1) = Hagl(m) & "m"
                Next
                Plot("dh" & j & ".png", "Diurnal direction difference from vane " & RefInstr(2) & ", sector " & Dirs(j), "Hour", "Difference [deg]", StrDup(nInstr(2), "L"c), dx, dy, dl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' vanes{n}.png: each vane's difference from the reference vane against the reference direction,
    ''' numbered without the reference. When CtrlA holds the SDV of direction (one per vane), also
    ''' SigmaDir{n}.png, that SDV against the reference vane's with the best-fit line, and
    ''' polar_DirSdvRatio{n}.png, their mean ratio per sector.
    ''' </summary>
    Sub PE_Vane_Calibr_Graphs()
        Dim m, n As Integer, r As Integer = RefInstr(2), d() As Single = ChannelSeries(2, r), sr() As Single = ChannelSeries(12, r), lb As String = ""
        For m = 1 To nInstr(2)
            If m = r Then Continue For
            n += 1
            Plot("vanes" & n & ".png", "Vane " & m & " vs Vane " & r, "Direction " & r & " [deg]", "Difference [deg]", "P", {d}, {DirDifference(ChannelSeries(2, m), d)})
            If Not Is_CtrlA_DIRsdv Then Continue For
            Dim s() As Single = ChannelSeries(12, m), f()() As Single = BestFitLine(sr, s, lb)
            Plot("SigmaDir" & n & ".png", "σDIR of vane " & m & " vs vane " & r, "σDIR " & r & " [deg]", "σDIR " & m & " [deg]", "PL", {sr, f(0)}, {s, f(1)}, {"data", lb})
            Polar("polar_DirSdvRatio" & n & ".png", "σDIR ratio: vane " & m & " / vane " & r, {ClassMeans(Ratio(s, sr), DirSectors(d), NT)})
        Next
    End Sub

    ''' <summary>
    ''' TIvsShear1.png, the shear exponent against the reference turbulence intensity, and
    ''' TIvsShear2.png, its mean per 2% TI bin.
    ''' </summary>
    Sub PE_TIvsShear()
        If qUsdv = 0 Then Exit Sub
        Dim a() As Single = ShearExponents(), t() As Single = TurbulenceIntensity(RefInstr(3))
        Dim k(t.Length - 1) As Integer, i As Integer
        ' The 2% TI bin of each record, -1 for a missing TI.
        For i = 0 To t.Length - 1
            If t(i) < 0 Then
                k(i) = -1
            Else
                k(i) = CInt(Int(t(i) / 2))
            End If
        Next
        Plot("TIvsShear1.png", "Wind shear exponent vs Turbulence intensity", "TI [%]", "α", "P", {t}, {a}, w:=760, h:=500)
        Plot("TIvsShear2.png", "Mean wind shear exponent per TI bin", "TI [%]", "α", "L", {EvenlySpaced(25, 1, 2)}, {ClassMeans(a, k, 25)}, w:=760, h:=500)
    End Sub

    ''' <summary>
    ''' BinPolarWS.png: the mean shear exponent per sector, one ring per wind speed bin with data.
    ''' </summary>
    Sub PE_BinnedShearVsDir()
        Dim a() As Single = ShearExponents(), u() As Single = ChannelSeries(1, RefInstr(1)), sec() As Integer = DirSectors(ChannelSeries(2, RefInstr(2)))
        Dim ys(nbin - 1)() As Single, lb(nbin - 1) As String, nr, id, i As Integer
        For id = 1 To nbin
            Dim lo As Single = Ubin(id), hi As Single = Ubin(id + 1)
            ' The sector of each record in the speed bin, -1 for the others.
            Dim k(sec.Length - 1) As Integer
            For i = 0 To sec.Length - 1
                If u(i) >= lo And u(i) < hi Then
                    k(i) = sec(i)
                Else
                    k(i) = -1
                End If
            Next
            Dim y() As Single = ClassMeans(a, k, NT), HasData As Boolean = False
            For i = 0 To y.Length - 1
                If y(i) <> -999 Then HasData = True
            Next
            If HasData Then
                ys(nr) = y : lb(nr) = lo & "-" & hi & "m/s"
                nr += 1
            End If
        Next
        ReDim Preserve ys(nr - 1), lb(nr - 1)
        Polar("BinPolarWS.png", "Wind shear exponent per direction and wind speed bin", ys, lb, 800, 800)
    End Sub

    ''' <summary>
    ''' NormUprof{j}.png, only when IsMe (the Shear sheet shows them then): each anemometer's mean
    ''' speed over the reference one against height, in sector j, and for all sectors as j = NT + 1.
    ''' </summary>
    Sub PE_NormUprofiles()
        If Not IsMe Then Exit Sub
        Dim sec() As Integer = DirSectors(ChannelSeries(2, RefInstr(2))), ur() As Single = ChannelSeries(1, RefInstr(1))
        Dim y(nInstr(1) - 1) As Single, i, j, m As Integer
        For m = 1 To nInstr(1)
            y(m - 1) = Hagl(m)
        Next
        For j = 1 To NT + 1
            ' k is 0 for the records of sector j (of every sector when j = NT + 1), -1 for the others.
            Dim c As Integer = If(j > NT, -1, j - 1), k(sec.Length - 1) As Integer
            For i = 0 To sec.Length - 1
                If c = -1 Or sec(i) = c Then
                    k(i) = 0
                Else
                    k(i) = -1
                End If
            Next
            Dim x(nInstr(1) - 1) As Single
            For m = 1 To nInstr(1)
                x(m - 1) = ClassMeans(Ratio(ChannelSeries(1, m), ur), k, 1)(0)
            Next
            Plot("NormUprof" & j & ".png", "Normalized wind profile, " & If(j > NT, "all directions", Dirs(j)), "U / Uref", "Height [m]", "L", {x}, {y}, w:=600, h:=800)
        Next
    End Sub

    ''' <summary>
    ''' usdv_vs_u{i}.png and ti_vs_u{i}.png: each anemometer's SDV and turbulence intensity against
    ''' its mean speed.
    ''' </summary>
    Sub PE_UsdvVsUave()
        If qUsdv = 0 Then Exit Sub
        For i = 1 To nInstr(1)
            Plot("usdv_vs_u" & i & ".png", "Usdv vs Uave at " & Hagl(i) & "m", "Uave [m/s]", "Usdv [m/s]", "P", {ChannelSeries(1, i)}, {ChannelSeries(3, i)}, zoom:="usdv_vs_u" & i & "_zoom.png")
            Plot("ti_vs_u" & i & ".png", "Turbulence intensity vs Uave at " & Hagl(i) & "m", "Uave [m/s]", "TI [%]", "P", {ChannelSeries(1, i)}, {TurbulenceIntensity(i)})
        Next
    End Sub

    ''' <summary>
    ''' uave_vs_dirave{i}.png: each anemometer's mean speed against its vane's direction, or only the
    ''' reference pair when the counts differ.
    ''' </summary>
    Sub PE_UaveVsDIRave()
        Dim same As Boolean = nInstr(1) = nInstr(2)
        For i = 1 To If(same, nInstr(1), 1)
            Dim iu As Integer = If(same, i, RefInstr(1)), id As Integer = If(same, i, RefInstr(2))
            Plot("uave_vs_dirave" & i & ".png", "Uave at " & Hagl(iu) & "m vs Direction " & id, "Direction [deg]", "Uave [m/s]", "P", {ChannelSeries(2, id)}, {ChannelSeries(1, iu)}, zoom:="uave_vs_dirave" & i & "_zoom.png")
        Next
    End Sub

    ''' <summary>
    ''' InclAngleVsDir{i}.png: each inclinometer's flow inclination against the reference direction,
    ''' with its mean per sector.
    ''' </summary>
    Sub PE_InclAngleVsDir()
        Dim d() As Single = ChannelSeries(2, RefInstr(2)), x() As Single = EvenlySpaced(NT, 0, 360 / NT)
        For i = 1 To nInstr(9)
            Dim t() As Single = ChannelSeries(9, i)
            Plot("InclAngleVsDir" & i & ".png", "Flow inclination vs Direction", "Direction [deg]", "Inclination [deg]", "PL", {d, x}, {t, ClassMeans(t, DirSectors(d), NT)}, {"data", "sector mean"})
        Next
    End Sub

    ''' <summary>
    ''' dirsdv_vs_dir{i}.png, dirsdv_vs_u{i}.png and polar_DirSdv{i}.png: the SDV of each vane's
    ''' direction (CtrlA) against the direction, against the wind speed and as a mean per sector.
    ''' </summary>
    Sub PE_DirSDVvsDir()
        If Not Is_CtrlA_DIRsdv Then Exit Sub
        For i = 1 To nInstr(2)
            Dim s() As Single = ChannelSeries(12, i), d() As Single = ChannelSeries(2, i), u() As Single = ChannelSeries(1, If(i <= nInstr(1), i, RefInstr(1)))
            Plot("dirsdv_vs_dir" & i & ".png", "σDIR vs Direction " & i, "Direction [deg]", "σDIR [deg]", "P", {d}, {s}, zoom:="dirsdv_vs_dir" & i & "_zoom.png")
            Plot("dirsdv_vs_u" & i & ".png", "σDIR " & i & " vs Wind speed", "U [m/s]", "σDIR [deg]", "P", {u}, {s}, zoom:="dirsdv_vs_u" & i & "_zoom.png")
            Polar("polar_DirSdv" & i & ".png", "Mean σDIR per direction, vane " & i, {ClassMeans(s, DirSectors(d), NT)})
        Next
    End Sub

    ''' <summary>
    ''' umaxmin_vs_uave{i}.png: the gust (Umax) and the CtrlB minimum speed against the mean speed;
    ''' with the SDV also f1 = (Umax - Umin) / Usdv against time (temps), mean speed and direction.
    ''' </summary>
    Sub PE_UminUmaxUsdvUave(ByRef temps() As Date)
        If Not (Is_CtrlB_Umin And qUgust > 0) Then Exit Sub
        Dim t() As Single = DaysSinceFirst(temps), k As Integer
        For i = 1 To nInstr(1)
            Dim u() As Single = ChannelSeries(1, i), mx() As Single = ChannelSeries(6, i), mn() As Single = ChannelSeries(13, i), s() As Single = ChannelSeries(3, i)
            Plot("umaxmin_vs_uave" & i & ".png", "Umax and Umin vs Uave at " & Hagl(i) & "m", "Uave [m/s]", "U [m/s]", "PP", {u, u}, {mx, mn}, {"Umax", "Umin"}, "umaxmin_vs_uave" & i & "_zoom.png")
            If qUsdv = 0 Then Continue For
            ' The gust range Umax - Umin of each record, -999 when either is missing.
            Dim range(mx.Length - 1) As Single
            For k = 0 To mx.Length - 1
                If mx(k) = -999 Or mn(k) = -999 Then
                    range(k) = -999
                Else
                    range(k) = mx(k) - mn(k)
                End If
            Next
            Dim f1() As Single = Ratio(range, s)
            Dim ti As String = "f1 = (Umax-Umin)/Usdv at " & Hagl(i) & "m"
            Plot("f1_vs_time" & i & ".png", ti, "Days since " & temps(0), "f1", "P", {t}, {f1})
            Plot("f1_vs_uave" & i & ".png", ti, "Uave [m/s]", "f1", "P", {u}, {f1})
            Plot("f1_vs_dir" & i & ".png", ti, "Direction [deg]", "f1", "P", {ChannelSeries(2, If(i <= nInstr(2), i, RefInstr(2)))}, {f1})
        Next
    End Sub

    ''' <summary>
    ''' VertProf.png: the measured vertical profile of mean wind speed and the power law fitted to it.
    ''' VertProf.txt holds the number of heights n, then n pairs "height, mean wind speed", comma or
    ''' line separated.
    ''' </summary>
    Sub PE_VerticalProfile()
        Dim n, i As Integer, a, b As Single, lb As String = "", h(), u() As Single
        FileOpen(1, "VertProf.txt", OpenMode.Input)
        Try
            Input(1, n)
            ReDim h(n - 1), u(n - 1)
            For i = 0 To n - 1 : Input(1, h(i)) : Input(1, u(i)) : Next
        Finally
            FileClose(1)
        End Try
        If EraseFiles Then Kill("VertProf.txt")
        ' U = c·h^α is the best-fit line of ln U against ln h.
        Dim LogH(n - 1), LogU(n - 1) As Single
        For i = 0 To n - 1
            If h(i) > 0 And u(i) > 0 Then LogH(i) = CSng(Math.Log(h(i))) Else LogH(i) = -999
            If u(i) > 0 Then LogU(i) = CSng(Math.Log(u(i))) Else LogU(i) = -999
        Next
        BestFitLine(LogH, LogU, lb, a, b)
        ' The power law at 11 heights from the lowest to the highest one.
        Dim hmin As Single = h(0), hmax As Single = h(0)
        For i = 1 To n - 1
            If h(i) < hmin Then hmin = h(i)
            If h(i) > hmax Then hmax = h(i)
        Next
        Dim fh() As Single = EvenlySpaced(11, hmin, (hmax - hmin) / 10), fu(10) As Single
        For i = 0 To 10
            fu(i) = CSng(Math.Exp(b) * fh(i) ^ a)
        Next
        Plot("VertProf.png", "Vertical wind profile, α =" & Format(a, " 0.000"), "U [m/s]", "Height [m]", "PL", {u, fu}, {h, fh}, {"measured", "power law"}, w:=600, h:=800)
    End Sub

#End Region

#Region "Helpers of the PNG charts"

    ' The series of instrument j of quantity q (1..14) as the viewer loaded it into Pesgo2; -999
    ' where a record is missing or there is no such instrument.
    Private Function ChannelSeries(q As Integer, j As Integer) As Single()
        Dim v(NP - 1) As Single, p As Integer = j - 1, i As Integer
        For i = 1 To q - 1 : p += nInstr(i) : Next
        For i = 0 To NP - 1 : v(i) = If(j >= 1 And j <= nInstr(q), CSng(Pesgo2.PeData.Y(invfl(p), i)), -999) : Next
        Return v
    End Function

    ' The records' times from the viewer's time axis, and as days since the first record.
    Private Function RecordTimes() As Date()
        Dim t(NP - 1) As Date, i As Integer
        For i = 0 To NP - 1
            t(i) = Date.FromOADate(Pesgo2.PeData.X(0, i))
        Next
        Return t
    End Function
    Private Function DaysSinceFirst(t() As Date) As Single()
        Dim d(t.Length - 1) As Single, i As Integer
        For i = 0 To t.Length - 1
            d(i) = CSng((t(i) - t(0)).TotalDays)
        Next
        Return d
    End Function

    ' n values from start in steps of stp.
    Private Function EvenlySpaced(n As Integer, start As Single, stp As Single) As Single()
        Dim v(n - 1) As Single, i As Integer
        For i = 0 To n - 1
            v(i) = start + i * stp
        Next
        Return v
    End Function

    ' Sector 0..NT-1 of each direction, sector 0 centred on North; -1 for a missing one.
    Private Function DirSectors(d() As Single) As Integer()
        Dim s(d.Length - 1) As Integer, i As Integer
        For i = 0 To d.Length - 1
            If d(i) < 0 Then
                s(i) = -1
            Else
                s(i) = CInt(Math.Floor(d(i) * NT / 360 + 0.5)) Mod NT
            End If
        Next
        Return s
    End Function

    ' a - b for directions, within -180..180.
    Private Function DirDifference(a() As Single, b() As Single) As Single()
        Dim v(a.Length - 1) As Single, i As Integer
        For i = 0 To a.Length - 1
            If a(i) = -999 Or b(i) = -999 Then
                v(i) = -999
            Else
                v(i) = ((a(i) - b(i) + 540) Mod 360) - 180
            End If
        Next
        Return v
    End Function

    ' f·a/b where b > 0.
    Private Function Ratio(a() As Single, b() As Single, Optional f As Single = 1) As Single()
        Dim v(a.Length - 1) As Single, i As Integer
        For i = 0 To a.Length - 1
            If a(i) <> -999 And b(i) > 0 Then
                v(i) = f * a(i) / b(i)
            Else
                v(i) = -999
            End If
        Next
        Return v
    End Function

    ' The turbulence intensity [%] of anemometer j.
    Private Function TurbulenceIntensity(j As Integer) As Single()
        Return Ratio(ChannelSeries(3, j), ChannelSeries(1, j), 100)
    End Function

    ' The shear exponent of each record between the lowest and the highest anemometer; -999 unless
    ' the reference speed lies within zz(377) to zz(378), the range of the ws4 chart.
    Private Function ShearExponents() As Single()
        Dim lo As Integer = 1, hi As Integer = 1, m, i As Integer
        For m = 2 To nInstr(1)
            If Hagl(m) < Hagl(lo) Then lo = m
            If Hagl(m) > Hagl(hi) Then hi = m
        Next
        Dim u1() As Single = ChannelSeries(1, lo), u2() As Single = ChannelSeries(1, hi), ur() As Single = ChannelSeries(1, RefInstr(1))
        Dim a(u1.Length - 1) As Single
        For i = 0 To u1.Length - 1
            If hi <> lo And u1(i) > 0 And u2(i) > 0 And ur(i) >= zz(377) And ur(i) < zz(378) Then
                a(i) = CSng(Math.Log(u2(i) / u1(i)) / Math.Log(Hagl(hi) / Hagl(lo)))
            Else
                a(i) = -999
            End If
        Next
        Return a
    End Function

    ' The mean of v in each class 0..n-1 that k gives (-1: none); -999 with under MinNumOfData values.
    Private Function ClassMeans(v() As Single, k() As Integer, n As Integer) As Single()
        Dim s(n - 1) As Double, c(n - 1) As Integer, m(n - 1) As Single, i, j As Integer
        For i = 0 To v.Length - 1
            If k(i) >= 0 And k(i) < n AndAlso v(i) <> -999 Then s(k(i)) += v(i) : c(k(i)) += 1
        Next
        For j = 0 To n - 1
            If c(j) > 0 And c(j) >= MinNumOfData Then
                m(j) = CSng(s(j) / c(j))
            Else
                m(j) = -999
            End If
        Next
        Return m
    End Function

    ' The least-squares line y = a·x + b through the pairs with data, as its two end points
    ' {x}, {y}, with its equation in lb.
    Private Function BestFitLine(x() As Single, y() As Single, ByRef lb As String, Optional ByRef a As Single = 0, Optional ByRef b As Single = 0) As Single()()
        Dim n, sx, sy, sxx, sxy As Double, lo As Single = Single.MaxValue, hi As Single = Single.MinValue
        For i = 0 To x.Length - 1
            If x(i) = -999 Or y(i) = -999 Then Continue For
            n += 1 : sx += x(i) : sy += y(i) : sxx += x(i) * x(i) : sxy += x(i) * y(i)
            lo = Math.Min(lo, x(i)) : hi = Math.Max(hi, x(i))
        Next
        If n < 2 OrElse n * sxx = sx * sx Then lb = "" : Return {New Single() {-999}, New Single() {-999}}
        a = (n * sxy - sx * sy) / (n * sxx - sx * sx) : b = (sy - a * sx) / n
        lb = "y =" & Format(a, " 0.000") & "·x" & Format(b, " + 0.000; - 0.000")
        Return {New Single() {lo, hi}, New Single() {a * lo + b, a * hi + b}}
    End Function

    ''' <summary>
    ''' Draws the subsets (x(s), y(s)) on Pesgo1, each as points ("P" in style) or a line ("L"), -999
    ''' being a gap, and writes the chart to file; with zoom given, writes it there again with the Y
    ''' axis fitted to the central 98% of the values.
    ''' </summary>
    Private Sub Plot(file As String, title As String, xl As String, yl As String, style As String, x()() As Single, y()() As Single,
                     Optional lbl() As String = Nothing, Optional zoom As String = "", Optional w As Integer = 600, Optional h As Integer = 600)
        Dim s, p, npts, nv As Integer
        ' The longest subset sets the number of points.
        npts = x(0).Length
        For s = 1 To x.Length - 1
            If x(s).Length > npts Then npts = x(s).Length
        Next
        ' v collects the drawn Y values (nv of them) for the zoom.
        Dim v(x.Length * npts - 1) As Single
        StatusLabel.Text = IIf(IsMe, file, StatusLabel.Text + ".") : StatusLabel.Refresh()
        With Pesgo1
            .PeFunction.Reset()
            .PeData.Subsets = x.Length : .PeData.Points = npts
            .PeData.NullDataValueX = -999 : .PeData.NullDataValue = -999
            For s = 0 To x.Length - 1
                For p = 0 To .PeData.Points - 1
                    .PeData.X(s, p) = If(p < x(s).Length, x(s)(p), -999)
                    .PeData.Y(s, p) = If(p < y(s).Length AndAlso .PeData.X(s, p) <> -999, y(s)(p), -999)
                    If .PeData.Y(s, p) <> -999 Then v(nv) = .PeData.Y(s, p) : nv += 1
                Next
                .PePlot.Methods(s) = If(style(s) = "L"c, 0, 2)
                If lbl IsNot Nothing Then .PeString.SubsetLabels(s) = lbl(s)
            Next
            .PePlot.Option.NullDataGaps = True
            .PeString.MainTitle = title : .PeString.XAxisLabel = xl : .PeString.YAxisLabel = yl
            .PeFunction.Image.ExportImageDpi = 200
            .PeFunction.Image.PngToFile(w, h, file)
            If zoom = "" Then Exit Sub
            If nv > 0 Then
                Array.Sort(v, 0, nv)
                .PeGrid.Configure.ManualScaleControlY = ManualScaleControl.MinMax
                .PeGrid.Configure.ManualMinY = v(CInt(Math.Floor(0.01 * (nv - 1)))) : .PeGrid.Configure.ManualMaxY = v(CInt(Math.Ceiling(0.99 * (nv - 1))))
            End If
            .PeFunction.Image.PngToFile(w, h, zoom)
        End With
    End Sub

    ''' <summary>
    ''' Draws per-sector values y(s)(0..NT-1) on Pepso1 as closed rings, North up and clockwise, -999
    ''' being a gap, and writes the chart to file.
    ''' </summary>
    Private Sub Polar(file As String, title As String, y()() As Single, Optional lbl() As String = Nothing, Optional w As Integer = 600, Optional h As Integer = 600)
        StatusLabel.Text = IIf(IsMe, file, StatusLabel.Text + ".") : StatusLabel.Refresh()
        With Pepso1
            .PeFunction.Reset()
            .PeGrid.Option.InvertedXAxis = True : .PeGrid.Configure.ZeroDegreeOffset = 90
            .PeData.NullDataValueX = -999 : .PeData.NullDataValue = -999 : .PePlot.Option.NullDataGaps = True
            .PeData.Subsets = Math.Max(1, y.Length) : .PeData.Points = NT + 1
            For s = 0 To y.Length - 1
                For p = 0 To NT
                    .PeData.Y(s, p) = y(s)(p Mod NT)
                    .PeData.X(s, p) = If(y(s)(p Mod NT) = -999, -999, (p Mod NT) * 360 / NT)
                Next
                If lbl IsNot Nothing Then .PeString.SubsetLabels(s) = lbl(s)
            Next
            .PePlot.Method = PSGraphPlottingMethod.PointsPlusLine
            For p = 0 To 7 : .PeString.PointLabels(p) = PolarLabels(p) : Next
            .PeString.MainTitle = title
            .PeFunction.Image.ExportImageDpi = 200
            .PeFunction.Image.PngToFile(w, h, file)
        End With
    End Sub

#End Region

End Class
