' Stand-in for the VB run-time's ChDrive, which fails under Mono where there are no drive letters.
Public Module MonoDrive
    ''' <summary>Does nothing: there are no drives to change to.</summary>
    Public Sub ChDrive(ByVal Drive As String)
    End Sub
End Module
