Imports System.Windows.Forms
Imports Gigasoft.ProEssentials.Enums

Partial Public Class UserForm2

    ' The polar chart control (declared here; the form's designer part creates the controls).
    Friend WithEvents Pepso1 As Gigasoft.ProEssentials.Pepso
    ' Compass labels of the polar charts, clockwise from North and trigonometric from East.
    Private PolarLabels(), TrigPolarLabels() As String

    Public Sub New()
        InitializeComponent()
        ' PlotDesc has one slot per channel, as many as fl holds; DefineMyColors fills 32 colours.
        ReDim PlotDesc(204) : ReDim MyColors(31)
    End Sub

    ''' <summary>
    ''' The time-series chart with its channel list and zoom switch above a status line. Pepso1 and
    ''' Pesgo1 only draw the PNG charts, so they stay hidden.
    ''' </summary>
    Private Sub InitializeComponent()
        Pesgo2 = New Gigasoft.ProEssentials.Pesgo : Pesgo1 = New Gigasoft.ProEssentials.Pesgo
        Pepso1 = New Gigasoft.ProEssentials.Pepso
        List1 = New CheckedListBox : HorizOnly = New RadioButton : StatusLabel = New Label
        SuspendLayout()
        Pesgo2.SetBounds(0, 0, 760, 520) : Pesgo2.Visible = False
        Pesgo2.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        List1.SetBounds(766, 0, 224, 490) : List1.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        HorizOnly.SetBounds(766, 494, 224, 24) : HorizOnly.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        HorizOnly.Text = "Zoom along time only" : HorizOnly.AutoCheck = False
        StatusLabel.Dock = DockStyle.Bottom : StatusLabel.Height = 22
        Pesgo1.SetBounds(0, 0, 600, 600) : Pesgo1.Visible = False
        Pepso1.SetBounds(0, 0, 600, 600) : Pepso1.Visible = False
        ClientSize = New System.Drawing.Size(990, 544)
        Controls.AddRange({Pesgo2, List1, HorizOnly, StatusLabel, Pesgo1, Pepso1})
        Text = "WindRose - Filtered time-series viewer"
        ResumeLayout(False)
    End Sub

    ' Checking a channel shows its series on the time-series chart, unchecking hides it.
    Private Sub List1_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles List1.ItemCheck
        Pesgo2.PeData.SubsetsToShow(e.Index) = IIf(e.NewValue = CheckState.Checked, 1, 0)
        Pesgo2.PeFunction.ReinitializeResetImage() : Pesgo2.Refresh()
    End Sub

    ' A click toggles HorizOnly, which switches the zoom between the time axis only and both axes.
    ' Mono's RadioButton flips Checked itself on a click with AutoCheck off; .NET's does not.
    Private Sub HorizOnly_Click(sender As Object, e As EventArgs) Handles HorizOnly.Click
        If Type.GetType("Mono.Runtime") Is Nothing Then HorizOnly.Checked = Not HorizOnly.Checked
    End Sub
    Private Sub HorizOnly_CheckedChanged(sender As Object, e As EventArgs) Handles HorizOnly.CheckedChanged
        Pesgo2.PeUserInterface.Allow.Zooming = IIf(HorizOnly.Checked, AllowZooming.Horizontal, AllowZooming.HorzAndVert)
    End Sub

End Class
