' Example host: does Excel's part for the WindRose add-in: opens the workbook, loads the module as the COM loader would, shows its ribbon.
' Usage: ExcelHost [workbook.xlsx|"" [saveas.xlsx]]  ("" or nothing: a new workbook)
Imports System.Drawing
Imports System.Windows.Forms
Imports AddinExpress.MSO
Imports XL = Microsoft.Office.Interop.Excel

Module Program

    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        Dim app As New XL.Application()
        Dim book = If(args.Length > 0, args(0), "")
        If book <> "" Then app.Workbooks.Open(IO.Path.GetFullPath(book)) Else app.Workbooks.Add()

        ' Office creates the module, hands it the host application, then raises AddinInitialize.
        Dim addin As New WindRose.AddinModule()
        addin.Connect(app)

        Dim form As New Form With {.Text = "Excel - " & If(book <> "", IO.Path.GetFileName(book), "Book1"),
                                   .Size = New Size(1250, 220)}
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        For Each ribbonTab In addin.GetContainer().Components.OfType(Of ADXRibbonTab)()
            Dim strip As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .AutoScroll = True}
            Dim page As New TabPage(ribbonTab.Caption)
            page.Controls.Add(strip)
            tabs.TabPages.Add(page)
            ShowTab(ribbonTab, strip)
        Next
        form.Controls.Add(tabs)

        AddHandler form.FormClosed,
            Sub()
                If args.Length > 1 Then app.ActiveWorkbook.SaveAs(IO.Path.GetFullPath(args(1)))
                addin.Dispose()
            End Sub
        Application.Run(form)
    End Sub

    ' Lays out every group and control of a tab, each tagged with its ribbon control; Sync shows what is Visible.
    Private Sub ShowTab(tab As ADXRibbonTab, strip As FlowLayoutPanel)
        For Each group In tab.Controls.OfType(Of ADXRibbonGroup)()
            Dim box As New GroupBox With {.Tag = group, .AutoSize = True}
            Dim row As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Location = New Point(6, 20)}
            box.Controls.Add(row)
            strip.Controls.Add(box)
            For Each c In group.Controls
                If TypeOf c Is ADXRibbonButton Then
                    Dim rb = DirectCast(c, ADXRibbonButton)
                    Dim b As New Button With {.Tag = rb, .AutoSize = True,
                        .MinimumSize = New Size(0, If(rb.Size = ADXRibbonXControlSize.Large, 60, 0))}
                    AddHandler b.Click, Sub() Click(rb, strip)
                    row.Controls.Add(b)
                ElseIf TypeOf c Is ADXRibbonLabel Then
                    row.Controls.Add(New Label With {.Tag = c, .AutoSize = True})
                ElseIf TypeOf c Is ADXRibbonSeparator Then
                    row.Controls.Add(New Label With {.Tag = c, .Text = "|", .AutoSize = True})
                ElseIf TypeOf c Is ADXRibbonComboBox Then
                    Dim cb = DirectCast(c, ADXRibbonComboBox)
                    row.Controls.Add(New Label With {.Tag = c, .AutoSize = True})
                    Dim list As New ComboBox With {.Tag = c, .DropDownStyle = ComboBoxStyle.DropDownList}
                    list.Items.AddRange(cb.Items.Select(Function(i) i.Caption).ToArray())
                    row.Controls.Add(list)
                End If
            Next
        Next
        Sync(strip)
    End Sub

    ' Handlers change captions and visibility at run time; copy them onto the window.
    Private Sub Sync(strip As FlowLayoutPanel)
        For Each box As GroupBox In strip.Controls
            Dim group = DirectCast(box.Tag, ADXRibbonGroup)
            box.Text = Plain(group.Caption)
            box.Visible = group.Visible
            For Each c As Control In box.Controls(0).Controls
                Dim rc = DirectCast(c.Tag, ADXRibbonControl)
                c.Visible = rc.Visible
                If TypeOf c IsNot ComboBox AndAlso TypeOf rc IsNot ADXRibbonSeparator Then c.Text = Plain(rc.Caption)
            Next
        Next
    End Sub

    ' Captions are shown as written ("&" is no access key).
    Private Function Plain(caption As String) As String
        Return If(caption, "").Replace("&", "&&")
    End Function

    ' Office calls the add-in's handler; an error in it is shown, as Office does, and the host goes on.
    Private Sub Click(button As ADXRibbonButton, strip As FlowLayoutPanel)
        Try
            button.PerformClick()
        Catch ex As Exception
            MessageBox.Show(ex.ToString(), button.Caption, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Sync(strip)
    End Sub

End Module
