' Moves the module's wind statistics arrays through a flat binary file, DLLcall.bin, and supplies
' small Excel helpers. DLLwrite streams scalars and arrays with FilePut in a fixed order. DLLread
' walks the same order over the file's bytes with one running offset, decoding each 4-byte Int32
' or Single into module-level arrays that must already be allocated. The two methods must change
' together: a field added, dropped or reordered in one shifts every later offset in the other, and
' the final length check in DLLread reports that. Zcolumn writes month names to a worksheet and
' fills NamesOfMonths, and NR and NR1 turn row and column numbers into A1-style range strings.
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Math
Imports ProEssentials 'WindRose GigaSoft
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

Imports System.Text 'Je to kvuli StringBuilder
Partial Module WindRose

    ''' <summary>
    ''' Each FilePut advances the file position, so the order of these calls is the file format. The
    ''' literals 64 and 5 are written as 4-byte Integers, which DLLread reads and discards.
    ''' </summary>
    Sub DLLwrite()
        ' Binary mode opens an existing file without truncating it, so an older, longer file would
        ' keep stale trailing bytes and make DLLread's length check fail; deleting it first avoids
        ' that. Dir, Kill and FileOpen all use the same relative name, so they resolve against the
        ' current directory.
        If Dir("DLLcall.bin") <> "" Then Kill("DLLcall.bin")
        ' File number 1 is hard-coded and shared by FileOpen, every FilePut and FileClose, so it
        ' must not be in use elsewhere while this runs.
        FileOpen(1, "DLLcall.bin", OpenMode.Binary)
        ' The upper bound goes first so the reader knows how many zz elements follow: elements 0
        ' through that bound.
        FilePut(1, UBound(zz))
        FilePut(1, zz)
        FilePut(1, NT)
        ' nbin is written, but DLLread skips it and uses the module's current nbin instead.
        FilePut(1, nbin)
        FilePut(1, 64)
        FilePut(1, wd64)
        FilePut(1, St64)
        FilePut(1, Se64)
        FilePut(1, Umean64)
        FilePut(1, Umax64)
        FilePut(1, Ugust64)
        FilePut(1, npc)
        FilePut(1, PCu)
        FilePut(1, PCp)
        FilePut(1, ni)
        FilePut(1, nq)
        FilePut(1, 5)
        FilePut(1, ifd1)
        FilePut(1, ifd2)
        FilePut(1, nqy)
        FilePut(1, nqm)
        FilePut(1, nqd)
        FilePut(1, nqh)
        FilePut(1, qy)
        FilePut(1, qm)
        FilePut(1, qd)
        FilePut(1, qh)
        FilePut(1, nq12y)
        FilePut(1, nq12m)
        FilePut(1, nq12d)
        FilePut(1, nq12h)
        FilePut(1, q12y)
        FilePut(1, q12m)
        FilePut(1, q12d)
        FilePut(1, q12h)
        FilePut(1, nwsbin_udhm)
        FilePut(1, wsbin_udhm)
        FilePut(1, nwsbin_udh)
        FilePut(1, wsbin_udh)
        FilePut(1, nwsbin_ud)
        FilePut(1, wsbin_ud)
        FilePut(1, ispeedup)
        FilePut(1, speedup)
        FilePut(1, nwsbin_d)
        FilePut(1, wsbin_d)
        FilePut(1, nwsbin_u)
        FilePut(1, wsbin_u)
        FilePut(1, wbl)
        ' Closing flushes the buffered writes; DLLread must not run before this.
        FileClose(1)
    End Sub

    ''' <summary>
    ''' Reads the whole file into memory and decodes it in sequence, with K1 as the byte offset.
    ''' Every value is 4 bytes, so each read is followed by K1 + 4. Nothing is ReDim'd here, so
    ''' every target array must already have bounds that cover the loops. NT, ni, nq, ifd1 and ifd2
    ''' come from the file and drive later loop bounds, while nbin comes from the module.
    ''' </summary>
    Sub DLLread()
        'WindRose 5.2: 1.Upper bound of zz, 2. Data, 3. NT, 4. nbin, 5. 64, 6. wd64 7. St64 8. Se64 9. Umean64 10. Uamx64 11.Ugust64, 12. npc, 13. PCu, 14. PCp, 15. ni, 16. nq, 17. 5, 18. ifd1, 19. ifd2, 20. nqy,...
        Dim iArrElem As Integer, z As Integer, i As Integer, h As Integer, za As Integer, zb As Integer, u As Integer, d As Integer, j As Integer
        Dim y1 As Integer, y2 As Integer, m1 As Integer, m2 As Integer, d1 As Integer, d2 As Integer, a As Integer, ij As Integer, k As Integer, m As Integer, mx As Integer
        Dim zn, yn, ij0, km0 As Integer
        Dim ua(,) As Single
        Dim BinaryCache As Byte()
        Dim K1 As Integer = 0
        ' The relative name reads from the current directory. A missing file makes ReadAllBytes
        ' throw, and nothing here catches it.
        BinaryCache = IO.File.ReadAllBytes("DLLcall.bin")
        ' Example: if zz's upper bound was 9, the loop reads 10 Singles (40 bytes) after this
        ' 4-byte count, so NT starts at offset 44.
        iArrElem = BitConverter.ToInt32(BinaryCache, K1)
        K1 = K1 + 4
        For u = 0 To iArrElem
            zz(u) = BitConverter.ToSingle(BinaryCache, K1)
            K1 = K1 + 4
        Next
        NT = BitConverter.ToInt32(BinaryCache, K1)
        K1 = K1 + 4
        ' The stored nbin and the literal 64 are read into the scratch variable u and discarded.
        ' The loops below use a fixed 64 and the module's nbin.
        u = BitConverter.ToInt32(BinaryCache, K1)
        K1 = K1 + 4
        u = BitConverter.ToInt32(BinaryCache, K1)
        K1 = K1 + 4
        ' wd64 takes 65 values, one more than the 64 columns of the tables that follow.
        For u = 1 To 64 + 1
            wd64(u) = BitConverter.ToSingle(BinaryCache, K1)
            K1 = K1 + 4
        Next
        ' The reader assumes the first index varies fastest within each array. Here z runs 0 to 13
        ' for each k, so St64 takes 14 × 64 = 896 Singles, or 3584 bytes; Se64 has the same size.
        For k = 1 To 64
            For z = 0 To 13
                St64(z, k) = BitConverter.ToSingle(BinaryCache, K1)
                K1 = K1 + 4
            Next
        Next
        For k = 1 To 64
            For z = 0 To 13
                Se64(z, k) = BitConverter.ToSingle(BinaryCache, K1)
                K1 = K1 + 4
            Next
        Next
        ' Umean64, Umax64 and Ugust64 have 13 rows (0 to 12), not the 14 of St64 and Se64, so each
        ' takes 13 × 64 = 832 Singles.
        For k = 1 To 64
            For z = 0 To 12
                Umean64(z, k) = BitConverter.ToSingle(BinaryCache, K1)
                K1 = K1 + 4
            Next
        Next
        For k = 1 To 64
            For z = 0 To 12
                Umax64(z, k) = BitConverter.ToSingle(BinaryCache, K1)
                K1 = K1 + 4
            Next
        Next
        For k = 1 To 64
            For z = 0 To 12
                Ugust64(z, k) = BitConverter.ToSingle(BinaryCache, K1)
                K1 = K1 + 4
            Next
        Next
        ' npc is read, but PCu and PCp are always read as 100 values each, whatever its value.
        npc = BitConverter.ToInt32(BinaryCache, K1)
        K1 = K1 + 4
        For z = 1 To 100
            PCu(z) = BitConverter.ToSingle(BinaryCache, K1)
            K1 = K1 + 4
        Next
        For z = 1 To 100
            PCp(z) = BitConverter.ToSingle(BinaryCache, K1)
            K1 = K1 + 4
        Next
        ni = BitConverter.ToInt32(BinaryCache, K1)
        K1 = K1 + 4
        nq = BitConverter.ToInt32(BinaryCache, K1)
        K1 = K1 + 4
        ' The literal 5 written by DLLwrite is skipped; the loops over k below use a fixed 5.
        u = BitConverter.ToInt32(BinaryCache, K1)
        K1 = K1 + 4
        ifd1 = BitConverter.ToInt32(BinaryCache, K1)
        K1 = K1 + 4
        ifd2 = BitConverter.ToInt32(BinaryCache, K1)
        K1 = K1 + 4

        ' The year dimension is indexed as zn - ifd1, so with ifd1 = 1 and ifd2 = 2 the last index
        ' takes 0 and 1. With ni = 2 and nq = 3, this block holds 2 × 2 × 3 = 12 Int32 values, or
        ' 48 bytes.
        For zn = ifd1 To ifd2
            For yn = 1 To ni
                For z = 1 To nq
                    'nqy(1 To nq, 1 To ni, 1 To ifd2 - ifd1 + 1)
                    nqy(z, yn, zn - ifd1) = BitConverter.ToInt32(BinaryCache, K1)
                    K1 = K1 + 4
                Next z
            Next yn
        Next zn
        For zn = ifd1 To ifd2
            For m = 1 To 12
                For yn = 1 To ni
                    For z = 1 To nq
                        'nqm(1 To nq, 1 To ni, 1 To 12, 1 To ifd2 - ifd1 + 1)
                        nqm(z, yn, m, zn - ifd1) = BitConverter.ToInt32(BinaryCache, K1)
                        K1 = K1 + 4
                    Next z
                Next yn
            Next m
        Next zn
        For zn = ifd1 To ifd2
            For m = 1 To 12
                For d = 1 To 31
                    For yn = 1 To ni
                        For z = 1 To nq
                            'nqd(1 To nq, 1 To ni, 1 To 31, 1 To 12, 1 To ifd2 - ifd1 + 1)
                            nqd(z, yn, d, m, zn - ifd1) = BitConverter.ToInt32(BinaryCache, K1)
                            K1 = K1 + 4
                        Next z
                    Next yn
                Next d
            Next m
        Next zn
        ' The hourly block covers all 31 days of every month, whether or not those dates exist, so
        ' it holds 12 × 31 × 24 × ni × nq values per year. With ni = 2 and nq = 3, that is 53568
        ' Int32 per year.
        For zn = ifd1 To ifd2
            For m = 1 To 12
                For d = 1 To 31
                    For h = 0 To 23
                        For yn = 1 To ni
                            For z = 1 To nq
                                'nqh(1 To nq, 1 To ni, 0 To 23, 1 To 31, 1 To 12, 1 To ifd2 - ifd1 + 1)
                                nqh(z, yn, h, d, m, zn - ifd1) = BitConverter.ToInt32(BinaryCache, K1)
                                K1 = K1 + 4
                            Next z
                        Next yn
                    Next h
                Next d
            Next m
        Next zn
        ' From here the q arrays hold Singles. Their extra k index runs over 5 values and sits
        ' between yn and the time indices.
        For zn = ifd1 To ifd2
            For k = 1 To 5
                For yn = 1 To ni
                    For z = 1 To nq
                        'qy(1 To nq, 1 To ni, 5, 1 To ifd2 - ifd1 + 1)
                        qy(z, yn, k, zn - ifd1) = BitConverter.ToSingle(BinaryCache, K1)
                        K1 = K1 + 4
                    Next z
                Next yn
            Next k
        Next zn
        For zn = ifd1 To ifd2
            For m = 1 To 12
                For k = 1 To 5
                    For yn = 1 To ni
                        For z = 1 To nq
                            'qm(1 To nq, 1 To ni, 1 To nk, 1 To 12, 1 To ifd2 - ifd1 + 1)
                            qm(z, yn, k, m, zn - ifd1) = BitConverter.ToSingle(BinaryCache, K1)
                            K1 = K1 + 4
                        Next z
                    Next yn
                Next k
            Next m
        Next zn
        For zn = ifd1 To ifd2
            For m = 1 To 12
                For d = 1 To 31
                    For k = 1 To 5
                        For yn = 1 To ni
                            For z = 1 To nq
                                qd(z, yn, k, d, m, zn - ifd1) = BitConverter.ToSingle(BinaryCache, K1)
                                K1 = K1 + 4
                            Next z
                        Next yn
                    Next k
                Next d
            Next m
        Next zn
        For zn = ifd1 To ifd2
            For m = 1 To 12
                For d = 1 To 31
                    For h = 0 To 23
                        For k = 1 To 5
                            For yn = 1 To ni
                                For z = 1 To nq
                                    'qh(1 To nq, 1 To ni, 1 To 5, 0 To 23, 1 To 31, 1 To 12, 1 To ifd2 - ifd1 + 1)
                                    qh(z, yn, k, h, d, m, zn - ifd1) = BitConverter.ToSingle(BinaryCache, K1)
                                    K1 = K1 + 4
                                Next z
                            Next yn
                        Next k
                    Next h
                Next d
            Next m
        Next zn
        ' The nq12 and q12 arrays have no year dimension, so each is read once instead of once per
        ' year from ifd1 to ifd2.
        For yn = 1 To ni
            For z = 1 To nq
                nq12y(z, yn) = BitConverter.ToInt32(BinaryCache, K1)
                K1 = K1 + 4
            Next z
        Next yn
        For m = 1 To 12
            For yn = 1 To ni
                For z = 1 To nq
                    nq12m(z, yn, m) = BitConverter.ToInt32(BinaryCache, K1)
                    K1 = K1 + 4
                Next z
            Next yn
        Next m
        For m = 1 To 12
            For d = 1 To 31
                For yn = 1 To ni
                    For z = 1 To nq
                        nq12d(z, yn, d, m) = BitConverter.ToInt32(BinaryCache, K1)
                        K1 = K1 + 4
                    Next z
                Next yn
            Next d
        Next m
        For m = 1 To 12
            For d = 1 To 31
                For h = 0 To 23
                    For yn = 1 To ni
                        For z = 1 To nq
                            nq12h(z, yn, h, d, m) = BitConverter.ToInt32(BinaryCache, K1)
                            K1 = K1 + 4
                        Next z
                    Next yn
                Next h
            Next d
        Next m
        For k = 1 To 5
            For yn = 1 To ni
                For z = 1 To nq
                    q12y(z, yn, k) = BitConverter.ToSingle(BinaryCache, K1)
                    K1 = K1 + 4
                Next z
            Next yn
        Next k
        For m = 1 To 12
            For k = 1 To 5
                For yn = 1 To ni
                    For z = 1 To nq
                        q12m(z, yn, k, m) = BitConverter.ToSingle(BinaryCache, K1)
                        K1 = K1 + 4
                    Next z
                Next yn
            Next k
        Next m
        For m = 1 To 12
            For d = 1 To 31
                For k = 1 To 5
                    For yn = 1 To ni
                        For z = 1 To nq
                            q12d(z, yn, k, d, m) = BitConverter.ToSingle(BinaryCache, K1)
                            K1 = K1 + 4
                        Next z
                    Next yn
                Next k
            Next d
        Next m
        For m = 1 To 12
            For d = 1 To 31
                For h = 0 To 23
                    For k = 1 To 5
                        For yn = 1 To ni
                            For z = 1 To nq
                                q12h(z, yn, k, h, d, m) = BitConverter.ToSingle(BinaryCache, K1)
                                K1 = K1 + 4
                            Next z
                        Next yn
                    Next k
                Next h
            Next d
        Next m
        ' The wind speed bin arrays are indexed by zb over NT and z over nbin. Their size
        ' therefore depends on NT from the file and nbin from the module, and a different nbin
        ' shifts every later offset.
        For m = 1 To 12
            For h = 0 To 23
                For z = 1 To nbin
                    For zb = 1 To NT
                        nwsbin_udhm(zb, z, h, m) = BitConverter.ToInt32(BinaryCache, K1)
                        K1 = K1 + 4
                    Next zb
                Next z
            Next h
        Next m
        ' Unlike the q arrays, k is the outermost loop here because k is the last dimension of
        ' wsbin_udhm.
        For k = 1 To 5
            For m = 1 To 12
                For h = 0 To 23
                    For z = 1 To nbin
                        For zb = 1 To NT
                            wsbin_udhm(zb, z, h, m, k) = BitConverter.ToSingle(BinaryCache, K1)
                            K1 = K1 + 4
                        Next zb
                    Next z
                Next h
            Next m
        Next k
        For h = 0 To 23
            For z = 1 To nbin
                For zb = 1 To NT
                    nwsbin_udh(zb, z, h) = BitConverter.ToInt32(BinaryCache, K1)
                    K1 = K1 + 4
                Next zb
            Next z
        Next h
        For k = 1 To 5
            For h = 0 To 23
                For z = 1 To nbin
                    For zb = 1 To NT
                        wsbin_udh(zb, z, h, k) = BitConverter.ToSingle(BinaryCache, K1)
                        K1 = K1 + 4
                    Next zb
                Next z
            Next h
        Next k
        For z = 1 To nbin
            For zb = 1 To NT
                nwsbin_ud(zb, z) = BitConverter.ToInt32(BinaryCache, K1)
                K1 = K1 + 4
            Next zb
        Next z
        For k = 1 To 5
            For z = 1 To nbin
                For zb = 1 To NT
                    wsbin_ud(zb, z, k) = BitConverter.ToSingle(BinaryCache, K1)
                    K1 = K1 + 4
                Next zb
            Next z
        Next k
        ' ispeedup and speedup follow the same zb-then-z layout as nwsbin_ud and wsbin_ud.
        For z = 1 To nbin
            For zb = 1 To NT
                ispeedup(zb, z) = BitConverter.ToInt32(BinaryCache, K1)
                K1 = K1 + 4
            Next zb
        Next z
        For k = 1 To 5
            For z = 1 To nbin
                For zb = 1 To NT
                    speedup(zb, z, k) = BitConverter.ToSingle(BinaryCache, K1)
                    K1 = K1 + 4
                Next zb
            Next z
        Next k
        For zb = 1 To NT
            nwsbin_d(zb) = BitConverter.ToInt32(BinaryCache, K1)
            K1 = K1 + 4
        Next zb
        ' wsbin_d and wsbin_u take the 5 values of k as their second index, so k is outermost.
        For k = 1 To 5
            For zb = 1 To NT
                wsbin_d(zb, k) = BitConverter.ToSingle(BinaryCache, K1)
                K1 = K1 + 4
            Next zb
        Next k
        For zb = 1 To nbin
            nwsbin_u(zb) = BitConverter.ToInt32(BinaryCache, K1)
            K1 = K1 + 4
        Next zb
        For k = 1 To 5
            For zb = 1 To nbin
                wsbin_u(zb, k) = BitConverter.ToSingle(BinaryCache, K1)
                K1 = K1 + 4
            Next zb
        Next k
        ' wbl is read last, with one extra entry on both ni and NT. With ni = 2 and NT = 16 it
        ' takes 2 × 3 × 14 × 17 = 1428 Singles.
        For i = 1 To 2
            For k = 1 To ni + 1
                For j = 0 To 13
                    For z = 1 To NT + 1
                        wbl(z, j, k, i) = BitConverter.ToSingle(BinaryCache, K1)
                        K1 = K1 + 4
                    Next z
                Next j
            Next k
        Next i
        ' After a matching read, K1 equals the file length exactly. A shorter file would already
        ' have thrown inside BitConverter, so this catches leftover bytes. It only warns, and the
        ' arrays keep whatever was read.
        If (BinaryCache.Length <> K1) Then MsgBox("Ooops! The DLL file was not read correctly" & vbNewLine & "Byte array length=" & BinaryCache.Length.ToString & vbNewLine & "Bytes read=" & K1.ToString, MsgBoxStyle.Critical)
        ' Releases the byte array, which can be large once the hourly tables are included.
        BinaryCache = Nothing
    End Sub

    ''' <summary>
    ''' Writes a header and 24 month names into column Z (26) of TempData: full names in rows 2 to
    ''' 13 and short names in rows 14 to 25. It also fills NamesOfMonths(1 to 12) with short names
    ''' in the same language. GR selects the Greek branch.
    ''' </summary>
    Sub Zcolumn()
        ' ASSIGN COLUMN 26 FOR CONVERSION
        curSheet = oxl.Worksheets("TempData")
        Dim i As Integer
        If GR = True Then
            curSheet.Cells(1, 26) = "Διάφορα"
            ' For month i, row i + 1 gets the full name and row i + 13 the abbreviation; for i = 1
            ' those are rows 2 and 14.
            For i = 1 To 12
                ' Format with "MMMM" and "MMM" follows the current culture, so this branch yields
                ' Greek names only under a Greek culture. The year 2000 only makes a valid date.
                curSheet.Cells(i + 1, 26) = Format(DateSerial(2000, i, 1), "MMMM")
                curSheet.Cells(i + 13, 26) = Format(DateSerial(2000, i, 1), "MMM")
            Next
            ' NamesOfMonths is filled from fixed strings, not from the culture, so it stays Greek
            ' even when the cell text above does not.
            NamesOfMonths(1) = "Ιαν"
            NamesOfMonths(2) = "Φεβ"
            NamesOfMonths(3) = "Μαρ"
            NamesOfMonths(4) = "Απρ"
            NamesOfMonths(5) = "Μαϊ"
            NamesOfMonths(6) = "Ιουν"
            NamesOfMonths(7) = "Ιουλ"
            NamesOfMonths(8) = "Αυγ"
            NamesOfMonths(9) = "Σεπ"
            NamesOfMonths(10) = "Οκτ"
            NamesOfMonths(11) = "Νοε"
            NamesOfMonths(12) = "Δεκ"
        Else
            ' The English branch writes the same layout with fixed strings, so its output does not
            ' depend on the culture.
            curSheet.Cells(1, 26) = "Conversion"
            curSheet.Cells(2, 26) = "January"
            curSheet.Cells(3, 26) = "February"
            curSheet.Cells(4, 26) = "March"
            curSheet.Cells(5, 26) = "April"
            curSheet.Cells(6, 26) = "May"
            curSheet.Cells(7, 26) = "June"
            curSheet.Cells(8, 26) = "July"
            curSheet.Cells(9, 26) = "August"
            curSheet.Cells(10, 26) = "September"
            curSheet.Cells(11, 26) = "October"
            curSheet.Cells(12, 26) = "November"
            curSheet.Cells(13, 26) = "December"

            curSheet.Cells(14, 26) = "Jan"
            curSheet.Cells(15, 26) = "Feb"
            curSheet.Cells(16, 26) = "Mar"
            curSheet.Cells(17, 26) = "Apr"
            curSheet.Cells(18, 26) = "May"
            curSheet.Cells(19, 26) = "Jun"
            curSheet.Cells(20, 26) = "Jul"
            curSheet.Cells(21, 26) = "Aug"
            curSheet.Cells(22, 26) = "Sep"
            curSheet.Cells(23, 26) = "Oct"
            curSheet.Cells(24, 26) = "Nov"
            curSheet.Cells(25, 26) = "Dec"
            ' These match the short names written to rows 14 to 25.
            NamesOfMonths(1) = "Jan"
            NamesOfMonths(2) = "Feb"
            NamesOfMonths(3) = "Mar"
            NamesOfMonths(4) = "Apr"
            NamesOfMonths(5) = "May"
            NamesOfMonths(6) = "Jun"
            NamesOfMonths(7) = "Jul"
            NamesOfMonths(8) = "Aug"
            NamesOfMonths(9) = "Sep"
            NamesOfMonths(10) = "Oct"
            NamesOfMonths(11) = "Nov"
            NamesOfMonths(12) = "Dec"
        End If
        curSheet = Nothing
    End Sub

    ''' <summary>
    ''' Returns an A1-style range: NR(1, 1, 10, 28) gives "A1:AB10". Each column number becomes
    ''' letters counted from 1 with no zero digit. Columns 1 to 26 give one letter, and higher
    ''' columns give a prefix letter plus a second letter.
    ''' </summary>
    Function NR(ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer) As String
        Dim NResult As String
        NResult = ""
        ' The / operator is floating division, so Int floors it. Column 28 gives Int(27 / 26) = 1,
        ' so "A", and 27 Mod 26 = 1, so "B", making "AB". Column 52 gives 1 and 25, making "AZ",
        ' and column 53 gives 2 and 0, making "BA".
        If col1 > 26 Then NResult = Chr(65 + Int((col1 - 1) / 26) - 1)
        NResult = NResult & Chr(65 + ((col1 - 1) Mod 26))
        ' The & operator converts the row number to text, so row 10 appends "10".
        NResult = NResult & row1
        Dim NResult2 As String
        NResult2 = ""
        If col2 > 26 Then NResult2 = Chr(65 + Int((col2 - 1) / 26) - 1)
        NResult2 = NResult2 & Chr(65 + ((col2 - 1) Mod 26))
        NResult2 = NResult2 & row2
        NR = NResult & ":" & NResult2
    End Function

    ''' <summary>
    ''' Uses the same column and row arithmetic as NR but marks every part absolute: NR1(1, 1, 10,
    ''' 28) returns "$A$1:$AB$10", which Excel keeps fixed when a formula using it is copied.
    ''' </summary>
    Function NR1(ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer) As String
        Dim NResult As String
        NResult = ""
        If col1 > 26 Then NResult = Chr(65 + Int((col1 - 1) / 26) - 1)
        ' The dollar goes before the whole letter pair, so column 28 becomes "$AB", and the next
        ' line adds "$" and the row number.
        NResult = "$" & NResult & Chr(65 + ((col1 - 1) Mod 26))
        NResult = NResult & "$" & row1
        Dim NResult2 As String
        NResult2 = ""
        If col2 > 26 Then NResult2 = Chr(65 + Int((col2 - 1) / 26) - 1)
        NResult2 = "$" & NResult2 & Chr(65 + ((col2 - 1) Mod 26))
        NResult2 = NResult2 & "$" & row2
        NR1 = NResult & ":" & NResult2
    End Function

End Module
