Partial Module IEA_Module1

    ''' <summary>
    ''' Renames worksheet oldName to newName; nothing happens when oldName is missing or newName
    ''' already exists.
    ''' </summary>
    Sub RenameSheet(ByVal oxl As Object, ByVal oldName As String, ByVal newName As String)
        Try
            Dim s As Object = oxl.Worksheets(newName)
            Exit Sub
        Catch
        End Try
        Try
            oxl.Worksheets(oldName).Name = newName
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Adds a worksheet called name after the last one, unless one of that name exists.
    ''' </summary>
    Sub CreateSheetIfNotExist(ByVal oxl As Object, ByVal name As String)
        Try
            Dim s As Object = oxl.Worksheets(name)
        Catch
            oxl.Worksheets.Add(After:=oxl.Worksheets(oxl.Worksheets.Count)).Name = name
        End Try
    End Sub

    ''' <summary>
    ''' PowerPerformance: pairs the records of the mast and turbine logger raw files (tab-delimited,
    ''' titles on line 1, the date in the first field) on equal time stamps and writes them next to
    ''' the first file as a sync file in the layout ReadSyncData reads: 10 lead lines, titles on
    ''' line 11, DateTime1, the mast then the turbine channels, DateTime2, four spare fields and a
    ''' third time stamp.
    ''' </summary>
    Sub SyncRAWfiles(ByVal oxl As Object)
        Dim f(1), t, titles(1)(), r() As String, tbl(1) As Dictionary(Of Date, String())
        Dim fld = Function(s As String, w As Integer) Left(s, w - 1).PadRight(w)
        Dim row = Function(a As String()) String.Concat(a.Skip(1).Select(Function(s) fld(s, 17)))
        For k = 0 To 1
            f(k) = InputBox(Choose(k + 1, "Mast", "Turbine") & " logger raw file:", "Sync raw data", "")
            If f(k) = "" OrElse Dir(f(k)) = "" Then MsgBox("File: " & f(k) & " does NOT exist !", vbCritical) : Exit Sub
            tbl(k) = New Dictionary(Of Date, String())
            Using p As New FileIO.TextFieldParser(f(k))
                p.SetDelimiters(vbTab)
                titles(k) = p.ReadFields
                While Not p.EndOfData
                    r = p.ReadFields
                    tbl(k)(CDate(r(0))) = r
                End While
            End Using
        Next
        Dim lines As New List(Of String)({"Mast: " & f(0), "Turbine: " & f(1)})
        Do While lines.Count < 10 : lines.Add("") : Loop
        lines.Add(fld("DateTime1", 34) & row(titles(0)) & row(titles(1)) & fld("DateTime2", 34) & Space(68) & fld("DateTime3", 34))
        For Each d In tbl(0).Keys.Where(Function(x) tbl(1).ContainsKey(x))
            t = fld(Format(d, "HH:mm:ss.fffff dd/MM/yyyy"), 34)
            lines.Add(t & row(tbl(0)(d)) & row(tbl(1)(d)) & t & Space(68) & t)
        Next
        t = IO.Path.Combine(IO.Path.GetDirectoryName(f(0)), IO.Path.GetFileNameWithoutExtension(f(0)) & "_sync.txt")
        IO.File.WriteAllLines(t, lines)
        MsgBox(lines.Count - 11 & " records paired in " & t)
    End Sub
End Module
