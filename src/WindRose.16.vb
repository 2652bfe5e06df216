Partial Module WindRose

    ''' <summary>
    ''' Runs the wind data analysis on the active workbook (the ribbon's main button).
    ''' </summary>
    Public Sub Start(ByVal oxl As Excel.Application)
        MsgBox("Start not available yet")
    End Sub

    ''' <summary>
    ''' Embeds the picture file on sheet SheetName with its top-left corner at the Target cell,
    ''' at its natural size. The callers delete the file afterwards, so it is not linked; a
    ''' missing file is skipped.
    ''' </summary>
    Public Sub InsertPictureInRange(ByVal SheetName As String, ByVal PictureFile As String, ByVal Target As Excel.Range, ByVal LinkToFile As Boolean)
        If Dir(PictureFile) = "" Then Exit Sub
        Dim pic As System.Drawing.Image = System.Drawing.Image.FromFile(IO.Path.GetFullPath(PictureFile))
        Dim w As Single = pic.Width * 72.0F / pic.HorizontalResolution
        Dim h As Single = pic.Height * 72.0F / pic.VerticalResolution
        pic.Dispose()
        oxl.ActiveWorkbook.Worksheets(SheetName).Shapes.AddPicture(IO.Path.GetFullPath(PictureFile), LinkToFile, True, Target.Left, Target.Top, w, h)
    End Sub
End Module
