Partial Public Class UserForm2

    ' The polar chart control (declared here; the form's designer part creates the controls).
    Friend WithEvents Pepso1 As Gigasoft.ProEssentials.Pepso
    ' Compass labels of the polar charts, clockwise from North and trigonometric from East.
    Private PolarLabels(), TrigPolarLabels() As String

    Sub PE_fake_list(ByVal Nall As Integer, ByVal fl() As Integer, ByVal invfl() As Integer, ByVal tl() As Integer, ByRef n2sk1 As Integer, ByRef n2sk2 As Integer, ByVal Skip1() As Integer, ByVal Skip2() As Boolean)
        MsgBox("PE_fake_list not available yet")
    End Sub
    Sub PE_Anem_Calibr_Graphs()
        MsgBox("PE_Anem_Calibr_Graphs not available yet")
    End Sub
    Sub PE_All_Shear_Exp()
        MsgBox("PE_All_Shear_Exp not available yet")
    End Sub
    Sub PE_Temperature_and_Shear_Exp()
        MsgBox("PE_Temperature_and_Shear_Exp not available yet")
    End Sub
    Sub PE_Diurnal_Shear_Exp()
        MsgBox("PE_Diurnal_Shear_Exp not available yet")
    End Sub
    Sub PE_Vane_Calibr_Graphs()
        MsgBox("PE_Vane_Calibr_Graphs not available yet")
    End Sub
    Sub PE_TIvsShear()
        MsgBox("PE_TIvsShear not available yet")
    End Sub
    Sub PE_BinnedShearVsDir()
        MsgBox("PE_BinnedShearVsDir not available yet")
    End Sub
    Sub PE_NormUprofiles()
        MsgBox("PE_NormUprofiles not available yet")
    End Sub
    Sub PE_UsdvVsUave()
        MsgBox("PE_UsdvVsUave not available yet")
    End Sub
    Sub PE_UaveVsDIRave()
        MsgBox("PE_UaveVsDIRave not available yet")
    End Sub
    Sub PE_InclAngleVsDir()
        MsgBox("PE_InclAngleVsDir not available yet")
    End Sub
    Sub PE_DirSDVvsDir()
        MsgBox("PE_DirSDVvsDir not available yet")
    End Sub
    Sub PE_UminUmaxUsdvUave(ByRef temps() As Date)
        MsgBox("PE_UminUmaxUsdvUave not available yet")
    End Sub
    Sub PE_VerticalProfile()
        MsgBox("PE_VerticalProfile not available yet")
    End Sub
End Class
