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
    ''' PowerPerformance: pairs the mast and turbine raw files into one sync file.
    ''' </summary>
    Sub SyncRAWfiles(ByVal oxl As Object)
        MsgBox("SyncRAWfiles not available yet")
    End Sub

    ''' <summary>
    ''' RefMastOnly: reads the reference mast's raw data.
    ''' </summary>
    Sub ProcessRAWfilesDev1(ByVal oxl As Object)
        MsgBox("ProcessRAWfilesDev1 not available yet")
    End Sub
End Module
