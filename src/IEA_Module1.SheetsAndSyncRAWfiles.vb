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
        Dim f(1), t, titles(1)(), r(), lines() As String, tbl(1) As Dictionary(Of Date, String())
        Dim i, nLines As Integer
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
        ' The two files and blank lines up to line 10, the titles, then the mast's records (in their
        ' order) that have a turbine record of the same time.
        ReDim lines(10 + tbl(0).Count)
        lines(0) = "Mast: " & f(0)
        lines(1) = "Turbine: " & f(1)
        For i = 2 To 9
            lines(i) = ""
        Next
        lines(10) = FixedWidth("DateTime1", 34) & ChannelFields(titles(0)) & ChannelFields(titles(1)) & FixedWidth("DateTime2", 34) & Space(68) & FixedWidth("DateTime3", 34)
        nLines = 11
        For Each d As Date In tbl(0).Keys
            If Not tbl(1).ContainsKey(d) Then Continue For
            t = FixedWidth(Format(d, "HH:mm:ss.fffff dd/MM/yyyy"), 34)
            lines(nLines) = t & ChannelFields(tbl(0)(d)) & ChannelFields(tbl(1)(d)) & t & Space(68) & t
            nLines += 1
        Next
        ReDim Preserve lines(nLines - 1)
        t = IO.Path.Combine(IO.Path.GetDirectoryName(f(0)), IO.Path.GetFileNameWithoutExtension(f(0)) & "_sync.txt")
        IO.File.WriteAllLines(t, lines)
        MsgBox(nLines - 11 & " records paired in " & t)
    End Sub

    ''' <summary>The text s in a field of w characters: cut to w - 1 characters, then padded with blanks.</summary>
    Private Function FixedWidth(ByVal s As String, ByVal w As Integer) As String
        Return Left(s, w - 1).PadRight(w)
    End Function

    ''' <summary>The fields of a raw-file line after the first (the date), each in a field of 17 characters.</summary>
    Private Function ChannelFields(ByVal fields() As String) As String
        Dim s As String = ""
        For i As Integer = 1 To UBound(fields)
            s &= FixedWidth(fields(i), 17)
        Next
        Return s
    End Function
End Module
