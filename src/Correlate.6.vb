Partial Module Correlate

    ''' <summary>
    ''' Runs the correlation of the two series set in sheet WindCorr (the ribbon's Calculate
    ''' Correlations button).
    ''' </summary>
    Public Sub Start(ByVal oxl As Excel.Application)
        MsgBox("Correlate.Start not available yet")
    End Sub

    ''' <summary>
    ''' Counts the wrong decimal separators in a value: more than zero means the value was typed
    ''' with the separator that the current settings do not use.
    ''' </summary>
    Function WrongDecSep(ByVal s As String) As Integer
        If BadDecSeparator = "" Then Return 0
        Return UBound(Split(s, BadDecSeparator))
    End Function
End Module
