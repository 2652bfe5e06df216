Partial Module Correlate

#Region "Reading String With User Control Parameters"
    ''' <summary>
    '''    Reads back from 'Input' sheet the user selection for the 'Advanced Options'
    ''' </summary>
    Public Sub ReadStringWithUserControlParameters(ByRef AbortExecution As Boolean, ByRef CalledFromWindCorr As Boolean)

        ' With On Error Resume Next, a failing cell read, sheet lookup or registry call goes on to
        ' the next statement. The target of a failed assignment keeps its earlier value instead of
        ' stopping the sub.
        On Error Resume Next
        Call AdvOptionsParamDesc()
        ' AbortExecution is ByRef and cleared here, so the caller sees True only when a path below
        ' sets it before leaving.
        AbortExecution = False
        Dim NoBlankParametersExist As Boolean, NoChangedParametersExist As Boolean
        Dim ReturnVal As Integer, ChangedParam As Integer, ThisValue As String, BlankParam As Integer
        Dim WinPos As Integer, RedColorSelected As Integer, LastParamPos As Integer
        Dim TempNoBlankParametersExist As Boolean, TempNoChangedParametersExist As Boolean
        Dim StrPar As String, PendingPar As Boolean, ChangedText As String

        With oxl.Worksheets("Input")
            ' This covers rows 1 to 68 of columns BB:BC on Input. The loop reads only rows 2 to
            ' 68: 67 pairs, with names in BB and values in BC.
            rng = .range(.Cells(1, 54), .Cells(68, 55))
            ReDim StrArr(66)
            With rng
                ChangedParam = 0 : BlankParam = 0 : RedColorSelected = 0
                ChangedText = ""
                ' WinPos 1 maps to range row 2 and to index 0 of StrArr, DescParameters and
                ' DefValues. WinPos 67 maps to row 68 and index 66.
                For WinPos = 1 To 67
                    ThisValue = .Cells(WinPos + 1, 2).value
                    ' The decimal separator is checked first on each row. The first bad value
                    ' activates its cell so the user lands on it. The sub then leaves with
                    ' AbortExecution True, and nothing is written to the registry.
                    If WrongDecSep(ThisValue) > 0 Then
                        If Not GR Then
                            MsgBox("Invalid parameter (wrong decimal separator)", vbCritical + vbOKOnly, "WindRose: Wrong input")
                        Else
                            MsgBox("Λανθασμένη παράμετρος (λάθος υποδιαστολή)", vbCritical + vbOKOnly, "WindRose: Wrong input")
                        End If
                        .Cells(WinPos + 1, 2).Activate() : AbortExecution = True
                        Exit Sub
                    End If
                    StrPar = .Cells(WinPos + 1, 1).Value : PendingPar = False
                    ' Each row has three outcomes. No name and no description is ignored. No name
                    ' but a description counts as blank. A name whose first 10 characters do not
                    ' begin the description also counts as blank. Example: the name "Wind speed
                    ' threshold" passes only if the description starts with "Wind speed".
                    If (Trim(StrPar) = "" And DescParameters(WinPos - 1) = "") Then
                    Else
                        If (Trim(StrPar) = "" And DescParameters(WinPos - 1) <> "") Then
                            BlankParam = BlankParam + 1 : PendingPar = True
                        Else
                            ' InStr returns 1 only when the description starts with the fragment.
                            ' A result of 0, or a match at any later position, counts the row as
                            ' blank.
                            If (InStr(1, DescParameters(WinPos - 1), Mid(StrPar, 1, 10)) <> 1 And Trim(StrPar) <> "") Then
                                BlankParam = BlankParam + 1 : PendingPar = True
                            End If
                        End If
                    End If
                    StrArr(WinPos - 1) = .Cells(WinPos + 1, 2).Value
                    ' ChangedParam counts every value that differs from its default, including
                    ' rows flagged as pending. ChangedText lists only rows that are not pending,
                    ' so the number in the message can exceed the lines shown under it.
                    If StrArr(WinPos - 1) <> DefValues(WinPos - 1) Then ChangedParam = ChangedParam + 1
                    If PendingPar = False And StrArr(WinPos - 1) <> DefValues(WinPos - 1) Then ChangedText = ChangedText & DescParameters(WinPos - 1) & " = " & StrArr(WinPos - 1) & vbCrLf

                    If .Cells(WinPos + 1, 2).Font.Color = ColorTranslator.ToOle(Drawing.Color.Red) Then RedColorSelected = RedColorSelected + 1

                Next WinPos
            End With
            rng = Nothing

            ' NoBlankParametersExist turns False only when BlankParam equals 67 - nv_blanks
            ' exactly. Any other count, higher or lower, leaves it True.
            NoBlankParametersExist = True : If BlankParam = (67 - nv_blanks) Then NoBlankParametersExist = False
            ' NoChangedParametersExist follows BlankParam, not ChangedParam. It is True only when
            ' every name matched its description, however many values differ from the defaults.
            ' Value differences are counted separately in ChangedParam.
            NoChangedParametersExist = False : If BlankParam = 0 Then NoChangedParametersExist = True
        End With

        ' **************************************************************************************************************************
        ' ********** FROM THIS POINT ON, THE 'CALLED FROM WINDCORR' AND THE 'CALLED FROM CORRELATION TASKS' PARTS START **********
        ' ********** IF BLANK IS THE 'CALLED FROM WINDCORR' PART, DON'T TRY TO UNDERSTAND THE 'CORRELATION TASKS' PART ************
        ' **************************************************************************************************************************
        ' **************************************************************************************************************************
        If CalledFromWindCorr Then
            ' ** If No blank parameters exist and also no changed parameters (i.e. the parameters were read from an Input sheet that was saved with a version with EXACTLY the same 'Advanced Options' as the one that created it), then save parameters on Registry and continue with execution
            If NoBlankParametersExist And NoChangedParametersExist Then
                ' Join writes the 67 values in index order with 66 semicolons between them, so
                ' each value's position in the string is its parameter index.
                TmpString = Join(StrArr, ";")
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", TmpString)
                StrArr = Nothing
            Else
                ' ** Otherwise (i.e. from an older version to a newer, which introduced new 'Advanced Options'), create the default values, read them from the Registry and save them silently to the Registry as the current ones
                Call CreateStringWithDefaultControlParameters()
                ' CreateStringWithDefaultControlParameters runs first so DefControlParameters is
                ' read after that call. The "" argument is what GetValue returns if the value is
                ' absent, and it is then stored as ControlParameters.
                TmpString = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "DefControlParameters", "")
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", TmpString)
            End If
            ' *****************************************************************************************************************************
            ' *****************************************************************************************************************************
            ' ********** END OF 'CALLED FROM WINDCORR' PART ***************
            ' *****************************************************************************************************************************
            ' *****************************************************************************************************************************
        Else
            ' *****************************************************************************************************************************
            ' *****************************************************************************************************************************
            ' ************* FROM THIS POINT ON THE 'CALLED FROM CORRELATION TASKS' PART STARTS ********************
            ' *****************************************************************************************************************************
            ' *****************************************************************************************************************************
            ' ****************************************************************************************************************************
            ' ****************************************************************************************************************************
            ' A) WHAT TO DO IF THE PARAMETERS EXIST CORRECTLY IN THE REGISTRY (we have been closing Excel session NORMALLY)
            ' Case 1: no blank and no changed param: the opened 'Input' sheet was created with an EXACTLY same version so save its parameters at the Registry
            ' Case 2: no blank and param changed found: the opened 'Input' sheet was created with an EXACTLY same version where sb changed them. Inform user and if continue save them at the Registry
            ' ***************************************************************************************************************************
            ' ***************************************************************************************************************************
            If NoBlankParametersExist And NoChangedParametersExist Then
                ' All names matched, so the only question is whether values differ from the
                ' defaults. With zero differences the sheet values are stored without asking.
                If ChangedParam <> 0 Then
                    If Not GR Then
                        ReturnVal = MsgBox("The 'Input' sheet contains" & Str(ChangedParam) & " parameters different that the default ones:" & vbCrLf & vbCrLf & ChangedText & vbCrLf & vbCrLf & "Continue ?", vbOKCancel + vbInformation, "WindRose: Warning")
                    Else
                        ReturnVal = MsgBox("Στο φύλλο 'Input' υπάρχουν" & Str(ChangedParam) & " διαφορετικές παράμετροι από τις προεπιλεγμένες του WindRose:" & vbCrLf & vbCrLf & ChangedText & vbCrLf & vbCrLf & "Θα συνεχίσετε ;", vbOKCancel + vbInformation, "WindRose: Warning")
                    End If
                    ' 1 is vbOK. Cancel returns without writing the registry, so the
                    ' ControlParameters value stored earlier stays as it was.
                    If ReturnVal = 1 Then
                        TmpString = Join(StrArr, ";")
                        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", TmpString)
                        StrArr = Nothing
                    Else
                        AbortExecution = True
                        Exit Sub
                    End If
                Else
                    TmpString = Join(StrArr, ";")
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", TmpString, Microsoft.Win32.RegistryValueKind.String)
                    StrArr = Nothing
                End If
            Else
                ' ****************************************************************************************************************************
                ' ****************************************************************************************************************************
                ' B) WHAT TO DO IF THE PARAMETERS DO NOT EXIST CORRECTLY IN THE REGISTRY (we have been closing Excel session ABNORMALLY)
                ' Case 3: blank param found, changed or not: read their values from the old 'TempData' sheet and continue. If TempData old version, then stop execution and search in registry for previously saved parameters. If they exist, inform user and continue, else stop execution
                ' Case 4: no blank, no changed: read the params from the 'TempData' sheet(last run) or from registry in case of an old TempData sheet version
                ' Case 5: no blank, changed param found: read params from the 'TempData' sheet (last run) or from registry in case of an old TempData sheet version. Inform user and if continue save them at the Registry
                ' ***************************************************************************************************************************
                ' ***************************************************************************************************************************
                If Not NoBlankParametersExist Or Not NoChangedParametersExist Then
                    ' ***************************************************************************************************************************************
                    ' ***************************************************************************************************************************************
                    ' CASE 3: blank param found, changed or not: read their values from the old 'TempData' sheet and continue. If TempData old version, then stop execution and search in registry for previously saved parameters. If they exist, inform user and continue, else stop execution
                    ' READ THE TEMPDATA SHEET FROM THE LAST CORRELATION TASKS RUN Which is hidden in column BO,BP AND READ THE PARAMETERS
                    ' ***************************************************************************************************************************************
                    ' ***************************************************************************************************************************************
                    rng = oxl.Worksheets("TempData").range(oxl.Worksheets("TempData").Cells(1, 67), oxl.Worksheets("TempData").Cells(68, 68))
                    ' TempData keeps the last run's pairs in BO:BP, rows 1 to 68, in the same
                    ' layout as the Input range.
                    ReDim StrArr(66)
                    With rng
                        ChangedParam = 0 : BlankParam = 0
                        ChangedText = "" : RedColorSelected = 0
                        For WinPos = 1 To 67
                            ' Unlike the Input loop, an empty name here is not counted as blank.
                            ' Only a non-empty name that fails the 10-character match is.
                            StrPar = .Cells(WinPos + 1, 1).Value
                            If InStr(1, DescParameters(WinPos - 1), Mid(StrPar, 1, 10)) <> 1 And Trim(StrPar) <> "" Then
                                BlankParam = BlankParam + 1 : PendingPar = True
                            Else
                                PendingPar = False
                            End If
                            StrArr(WinPos - 1) = .Cells(WinPos + 1, 2).Value
                            If StrArr(WinPos - 1) <> DefValues(WinPos - 1) Then ChangedParam = ChangedParam + 1
                            If PendingPar = False And StrArr(WinPos - 1) <> DefValues(WinPos - 1) Then ChangedText = ChangedText & DescParameters(WinPos - 1) & " = " & StrArr(WinPos - 1) & vbCrLf
                            If .Cells(WinPos + 1, 2).Font.Color = ColorTranslator.ToOle(Drawing.Color.Red) Then
                                RedColorSelected = RedColorSelected + 1
                            End If
                        Next WinPos
                    End With
                    rng = Nothing

                    TempNoBlankParametersExist = True : If BlankParam = (67 - nv_blanks) Then TempNoBlankParametersExist = False
                    TempNoChangedParametersExist = False : If BlankParam = 0 Then TempNoChangedParametersExist = True

                    ' ***************************************
                    ' Added check about Red since from now on, the default period start and end days are EMPTY. There exist versions that the exit check was only for Red in period days
                    ' ***************************************
                    ' ***************************************************************************************************************************************
                    ' ***************************************************************************************************************************************
                    If (NoChangedParametersExist And TempNoBlankParametersExist And TempNoChangedParametersExist) And (RedColorSelected > 0) Then
                        ' This branch already has not (NoBlankParametersExist And
                        ' NoChangedParametersExist). Requiring NoChangedParametersExist therefore
                        ' means the Input blank count hit 67 - nv_blanks exactly. In addition,
                        ' every TempData name matched and at least one TempData value is red.
                        ' RedColorSelected here is the TempData count, since it was reset before
                        ' the TempData loop.
                        If Not GR Then
                            ReturnVal = MsgBox("Last time this file was run, it used" & Str(ChangedParam) & " parameters different that the default ones (choose 'Cancel' to see them...)" & vbCrLf & vbCrLf & ChangedText & vbCrLf & vbCrLf &
                            "Keep the previous 'Advanced Options' values and run ?" & vbCrLf & vbCrLf & "previous parameters = Yes" & vbCrLf & "default parameters = No" & vbCrLf & "abort execution = Cancel", vbYesNoCancel + vbQuestion, "WindRose: Warning")
                        Else
                            ReturnVal = MsgBox("Το τελευταίο τρέξιμο του αρχείου έγινε με" & Str(ChangedParam) & " διαφορετικές παραμέτρους (Advanced Options) από τις προεπιλεγμένες του WindRose (επιλέξτε 'Ακύρωση' για να τις ξαναδείτε...)" & vbCrLf & vbCrLf & ChangedText & vbCrLf & vbCrLf &
                            "Θα κρατήσετε τις παλαιές σας επιλογές ;" & vbCrLf & vbCrLf & "παλαιές = Ναι" & vbCrLf & "προεπιλεγμένες = Όχι" & vbCrLf & "Επιστροφή = Ακύρωση", vbYesNoCancel + vbQuestion, "WindRose: Warning")
                        End If
                        If ReturnVal = vbYes Then
                            TmpString = Join(StrArr, ";")
                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", TmpString, Microsoft.Win32.RegistryValueKind.String)
                            StrArr = Nothing
                        Else
                            If ReturnVal = vbNo Then
                                Call CreateStringWithDefaultControlParameters()
                                TmpString = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "DefControlParameters", "")
                                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", TmpString, Microsoft.Win32.RegistryValueKind.String)
                            Else
                                ' 2 is vbCancel. With vbYesNoCancel, Cancel is the only answer
                                ' left after Yes and No.
                                If ReturnVal = 2 Then
                                    ' The sheet is activated before Range.Select because Excel
                                    ' does not select a range on a sheet that is not active.
                                    ' Cancel leaves the user on BO1 of TempData, where the
                                    ' previous run's pairs start.
                                    oxl.ActiveWorkbook.Worksheets("TempData").Activate()
                                    oxl.ActiveWorkbook.Worksheets("TempData").Range("BO1").Select()
                                    oxl.ActiveWorkbook.Worksheets("TempData").Range("BO1").Activate()
                                    AbortExecution = True
                                    Exit Sub
                                End If
                            End If
                        End If
                    Else
                        ' *****************************************************************************************************************************************
                        ' *****************************************************************************************************************************************
                        ' *****************************************************************************************************************************************
                        ' CASE 4: no blank, no changed: read the params from the 'TempData' sheet(last run) or from registry in case of an old TempData sheet version
                        ' IF NO PREVIOUS PARAMETERS WERE CHANGED.  SO, LEAVE THE PREVIOUS ONES AS THEY ARE
                        ' *****************************************************************************************************************************************
                        ' *****************************************************************************************************************************************
                        ' *****************************************************************************************************************************************
                        ' ' CASE 5: no blank, changed param found: read params from the 'TempData' sheet (last run) or from registry in case of an old TempData sheet version. Inform user and if continue save them at the Registry
                        If Not NoChangedParametersExist And RedColorSelected = 0 Then
                            ' Some Input name was blank or mismatched and no TempData value is
                            ' red, so the defaults are stored without asking.
                            Call CreateStringWithDefaultControlParameters()
                            TmpString = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "DefControlParameters", "")
                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", TmpString, Microsoft.Win32.RegistryValueKind.String)
                        Else
                            ' This part runs only when OpenedFileCOMver is 3.83 or higher. Lower
                            ' versions go to the prompt further down, which offers only this
                            ' version's defaults or Cancel.
                            If Not NoChangedParametersExist And RedColorSelected > 0 And OpenedFileCOMver >= 3.83 Then
                                ' ****************************************************************************************************************************
                                ' ****************************************************************************************************************************
                                ' Adapted this for new versions where NV was added in the end of the Advanced Options, since reading from TempData has to be adapted
                                ' Column 67 (BO) in 'TempData' holds the last available parameter version number (i.e. 1.10). This is what needs to be read from the 'TempData' sheet from now on
                                ' For VersionParamID(n)=1.10 candidate Start line = 2: so ====> Start Line = VersionParamID(n)-NV_Index+2, Where NV_index is now 1.10
                                ' ****************************************************************************************************************************
                                ' ****************************************************************************************************************************
                                If OpenedFileCOMver >= 4.36 And OpenedFileCOMver <= 4.4 Then
                                    ' LastParamPos is the cut-off compared with ParamID in the
                                    ' loop below, and it also sets how many TempData rows are
                                    ' read. A version in none of the listed ranges, such as 4.13,
                                    ' leaves LastParamPos at 0 from its declaration.
                                    LastParamPos = 65
                                ElseIf OpenedFileCOMver = 4.35 Then
                                    LastParamPos = 64
                                ElseIf OpenedFileCOMver >= 4.31 And OpenedFileCOMver <= 4.34 Then
                                    LastParamPos = 63
                                ElseIf OpenedFileCOMver = 4.3 Then
                                    LastParamPos = 62
                                ElseIf OpenedFileCOMver >= 4.15 And OpenedFileCOMver <= 4.29 Then
                                    LastParamPos = 61
                                ElseIf OpenedFileCOMver = 4.14 Then
                                    LastParamPos = 60
                                ElseIf OpenedFileCOMver = 4.12 Then
                                    LastParamPos = 59
                                ElseIf OpenedFileCOMver >= 4.08 And OpenedFileCOMver <= 4.11 Then
                                    LastParamPos = 53
                                ElseIf OpenedFileCOMver >= 3.83 And OpenedFileCOMver <= 3.89 Then
                                    LastParamPos = 52
                                End If
                                ' In previous versions RedColorSelected was verifying the previous statement. That was wrong.
                                '  As of version 3.89, version 'LastParamPos' had been assigned to cell 'CA2'. VersionParamID(n)=1.10 candidate Start line = 2: so ====> Start Line = CA2-NVParamID+2, Where NVParamID is now 1.10
                                ' READ THE TEMPDATA SHEET FROM THE LAST CORRELATION TASKS RUN Which is hidden in column BO,BP AND READ THE PARAMETERS CORRELATING THEIR POSITION TO THE 'VersionParamID(n)' ARRAY VALUE
                                ' ***************************************************************************************************************************************
                                ' ***************************************************************************************************************************************
                                rng = oxl.Worksheets("TempData").range(oxl.Worksheets("TempData").Cells(1, 67), oxl.Worksheets("TempData").Cells(1 + LastParamPos, 68)) : ReDim StrArr(66)
                                ' The range spans rows 1 to 1 + LastParamPos of columns BO:BP. For
                                ' LastParamPos 65 that is rows 1 to 66: row 1, which is not read,
                                ' and 65 value rows.
                                With rng
                                    Dim PosRecord As Long
                                    PosRecord = 0
                                    ChangedParam = 0 : ChangedText = ""
                                    ' PosRecord counts the TempData rows already used and moves on
                                    ' only when a value is taken. It falls behind WinPos for every
                                    ' parameter whose ParamID is not below LastParamPos. The row
                                    ' read is PosRecord + 2 because the loop never reads row 1 of
                                    ' the range. Example: if only ParamID(3) is at or above
                                    ' LastParamPos, StrArr(3) gets DefValues(3) and StrArr(4) is
                                    ' read from row 5, the row StrArr(3) would otherwise have
                                    ' used.
                                    For WinPos = 0 To 66
                                        StrPar = .Cells(PosRecord + 2, 1).Value
                                        ' The following is used as is in other parts of the program and should be always defined (if previous versions are allowed to be used). It is defined in the '..ParameterID' array in public module
                                        If ParamID(WinPos) < LastParamPos Then
                                            StrArr(WinPos) = .Cells(PosRecord + 2, 2).Value
                                            PosRecord = PosRecord + 1
                                        Else
                                            StrArr(WinPos) = DefValues(WinPos)
                                        End If
                                        If StrArr(WinPos) <> DefValues(WinPos) Then
                                            ' Every differing value is listed here, because this
                                            ' version-mapped read performs no name check.
                                            ChangedParam = ChangedParam + 1 : ChangedText = ChangedText & DescParameters(WinPos) & " = " & StrArr(WinPos) & vbCrLf
                                        End If
                                    Next WinPos
                                End With
                                rng = Nothing
                                ' When nothing differs from the defaults, the defaults are stored
                                ' without a prompt.
                                If ChangedParam <> 0 Then
                                    If Not GR Then
                                        ReturnVal = MsgBox("Last time this file was run, it used" & Str(ChangedParam) & " parameters different that the default ones (choose 'Cancel' to see them...)" & vbCrLf & vbCrLf & ChangedText & vbCrLf & vbCrLf &
                                        "Keep the previous 'Advanced Options' values and run ?" & vbCrLf & vbCrLf & "previous parameters = Yes" & vbCrLf & "default parameters = No" & vbCrLf & "abort execution = Cancel", vbYesNoCancel + vbQuestion, "WindRose: Warning")
                                    Else
                                        ReturnVal = MsgBox("Το τελευταίο τρέξιμο του αρχείου έγινε με" & Str(ChangedParam) & " διαφορετικές παραμέτρους (Advanced Options) από τις προεπιλεγμένες του WindRose (επιλέξτε 'Ακύρωση' για να τις ξαναδείτε...)" & vbCrLf & vbCrLf & ChangedText & vbCrLf & vbCrLf &
                                        "Θα κρατήσετε τις παλαιές σας επιλογές ;" & vbCrLf & vbCrLf & "παλαιές = Ναι" & vbCrLf & "προεπιλεγμένες = Όχι" & vbCrLf & "Επιστροφή = Ακύρωση", vbYesNoCancel + vbQuestion, "WindRose: Warning")
                                    End If
                                    If ReturnVal = vbYes Then
                                        TmpString = Join(StrArr, ";")
                                        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", TmpString, Microsoft.Win32.RegistryValueKind.String)
                                        StrArr = Nothing
                                    Else
                                        If ReturnVal = vbNo Then
                                            Call CreateStringWithDefaultControlParameters()
                                            TmpString = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "DefControlParameters", "")
                                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", TmpString, Microsoft.Win32.RegistryValueKind.String)
                                        Else
                                            If ReturnVal = 2 Then
                                                oxl.ActiveWorkbook.Worksheets("TempData").Activate()
                                                oxl.ActiveWorkbook.Worksheets("TempData").Range("BO1").Select()
                                                oxl.ActiveWorkbook.Worksheets("TempData").Range("BO1").Activate()
                                                AbortExecution = True : Exit Sub
                                            End If
                                        End If
                                    End If
                                Else
                                    Call CreateStringWithDefaultControlParameters()
                                    TmpString = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "DefControlParameters", "")
                                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", TmpString, Microsoft.Win32.RegistryValueKind.String)
                                End If
                            Else
                                ' ******************************************************************************************************
                                ' ******************************************************************************************************
                                ' OLD VERSIONS USED LESS CONTROL PARAMETERS, WHICH WERE ASSIGNED TO END OF COLUMN-CA
                                ' CORRELATION TASKS ARE NORMALLY EXECUTED ONLY FROM THE  VERSION THAT CREATED THE FILE.
                                ' WE ADAPT THE FOLLOWING LINES FOR USERS THAT CALL THE NEW VERSION TO RUN OLD FILES
                                ' ELSEIF NO PARAMETERS WERE CHANGED FROM THE LAST OLD VERSION RUN (THEREFORE THEY ARE THE DEFAULTS OF OLD VERSION AND NOT OF THE RUNNING NEW ONE
                                ' SEE OLD VERSION COLUMN ASSIGNMENTS!!!!!
                                ' ******************************************************************************************************
                                ' ******************************************************************************************************
                                If Not NoChangedParametersExist And RedColorSelected > 0 And OpenedFileCOMver < 3.83 Then
                                    ' FROM THIS POINT ON THE OLD SHEET 'TempData' in CA COLUMN (starts from CA1 and has 1 column width) MUST BE READ FROM LEFT
                                    ' **************************************************************************************************************
                                    ' BUT FIRST we just have to loop through all the old (more limited) Advanced Options parameters and ...
                                    ' ... and change the value of the PARAMETERS with ID < OLD_NV (problem happens when sb runs old files and after
                                    ' executing the Correlation tasks SAVES them to same or other COM versions). Of course we assume that all the
                                    ' parameters from the ones with ID > OLD_NV now EXIST in the sheet and can not be 'emptied' by the user
                                    '****************************************************************************************************************
                                    If Not GR Then
                                        ' vbDefaultButton2 makes Cancel the default button, so
                                        ' pressing Enter stops the run. OK stores this version's
                                        ' defaults. Cancel shows TempData and aborts. No TempData
                                        ' values are read on this path.
                                        ReturnVal = MsgBox("This file was run with a previous WindRose version, which was using a different number of 'Advanced Options'. " & vbCrLf & vbCrLf & "Choose 'Cancel' to stop and see them again (especially the red values) or 'OK' to continue and run with the default ones of this version.", vbOKCancel + vbQuestion + vbDefaultButton2, "WindRose: Warning")
                                    Else
                                        ReturnVal = MsgBox("Το τελευταίο τρέξιμο του αρχείου έγινε με παλιότερη έκδοση του WindRose που είχε λιγότερες επιλογές στα 'Advanced Options'. " & vbCrLf & vbCrLf & "Eπιλέξτε 'Ακύρωση' για να σταματήσετε το τρέξιμο και να τις ξαναδείτε (κυρίως αυτές με το κόκκινο χρώμα), αλλιώς το τρέξιμο θα γίνει με τις προεπιλεγμένες της καινούργιας έκδοσης." & vbCrLf & vbCrLf & "Θα συνεχίσετε με τις προεπιλεγμένες παραμέτρους της καινούργιας έκδοσης ;", vbOKCancel + vbQuestion + vbDefaultButton2, "WindRose: Warning")
                                    End If
                                    If ReturnVal = 1 Then
                                        Call CreateStringWithDefaultControlParameters()
                                        TmpString = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "DefControlParameters", "")
                                        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", TmpString, Microsoft.Win32.RegistryValueKind.String)
                                    Else
                                        If ReturnVal = 2 Then
                                            oxl.ActiveWorkbook.Worksheets("TempData").Activate()
                                            oxl.ActiveWorkbook.Worksheets("TempData").Range("BO1").Select()
                                            oxl.ActiveWorkbook.Worksheets("TempData").Range("BO1").Activate()
                                            AbortExecution = True : Exit Sub
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' ****************************************************************************************************************************
                    ' ****************************************************************************************************************************
                    ' CASE A4: NEITHER BLANK NOR CHANGED IN PREVIOUS RUN. IF THE FILE WAS NOT CREATED WITH A PREVIOUS VERSION, THEN IT HAS BEEN OPENED BY MISTAKE.
                    ' KEEPS PREVIOUS VALUES AND DOES NOTHING
                    ' I ASSUME EITHER THAT EXCEL CLOSED ABNORMALLY OR THAT THE FILE DID NOT RUN WITH WORTHWHILE DATA WITH A LATEST VERSION
                    ' **************************************************************************************************************
                    ' **************************************************************************************************************
                    Call CreateStringWithDefaultControlParameters()
                    TmpString = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "DefControlParameters", "")
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "ControlParameters", TmpString, Microsoft.Win32.RegistryValueKind.String)
                End If
            End If
            ' ********************************************************************************************************************************
            ' ********************************************************************************************************************************
            ' END OF 'CALLED FROM CORRELATION TASKS'
            ' ********************************************************************************************************************************
            If AbortExecution Then Exit Sub

            ' On Error GoTo 0 restores normal error handling. Only the Correlation Tasks path
            ' reaches it, but the setting is per procedure and ends on any Exit Sub anyway.
            On Error GoTo 0
        End If
    End Sub
#End Region

End Module
