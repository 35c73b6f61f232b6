' Runs one graded Excel exercise through the plugin lifecycle and scores how the user rearranged
' its sheets. PreInit checks the host application and saves the user's settings. Init copies the
' exercise file and opens it. InitComplete sets the cursor positions, tags the first sheet with a
' JALRALOR custom property, records the sheet names in sheetsManager and saves. PreTest runs the
' gate checks, and Test compares the workbook against the recorded names. TestComplete closes the
' files and restores the settings saved in PreInit. The calls must run in this order, because Test
' reads state that InitComplete fills and TestComplete clears it.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU4x8216
    Inherits AssignedUnitModel

#Region "Enumeration(s)"

    ''' <summary>
    ''' Each enumeration value is a distinct error number written into
    ''' WindowsApplicationException.ErrorNumber, so a logged failure can be traced back to the phase
    ''' or helper that wrapped it.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8216_PreInit_Error = 64509926
        AU4x8216_Init_Error = 64509927
        AU4x8216_InitComplete_Error = 64509928
        AU4x8216_PreTest_Error = 64509929
        AU4x8216_Test_Error = 64509930
        AU4x8216_TestComplete_Error = 64509931
        AU4x8216_sheetsCorrect_Error = 64509932
        AU4x8216_sheetsIndexCorrect_Error = 64509933
    End Enum

#End Region

#Region "Member(s)"

    ''' <summary>
    ''' Filled by PreInit and given back by TestComplete. If PreInit failed or returned early, it is
    ''' still Nothing when TestComplete restores it.
    ''' </summary>
    Private savedUserParameters As UserParameters
    ''' <summary>
    ''' Holds the cursor positions, the sheet count and the sheet names that InitComplete records.
    ''' Test and its two helpers read these values later, and the Finally block of TestComplete sets
    ''' this field to Nothing.
    ''' </summary>
    Private sheetsManager As New WorkbookManager

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property and returns the inherited pioPaths field cast to Paths. If that
    ''' field holds another type, CType throws an InvalidCastException.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Function(s)"

    ''' <summary>
    ''' Any non-Ok state from the helpers is returned as it is and skips MyBase.PreInit. A
    ''' WindowsApplicationException is rethrown unchanged, and any other exception is wrapped with
    ''' the PreInit error number.
    ''' </summary>
    Public Overrides Function [PreInit]() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '20201118 - DEV-20200240 - Changement de version Office 2016 --> Office 2019
            Dim eReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return eReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Nothing)

            ' Must run after the application check. Otherwise the field stays Nothing, and
            ' TestComplete later restores that value.
            savedUserParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim PreInitEx As New WindowsApplicationException( _
                                                          String.Concat( _
                                                                        "Une erreur est survenue durant la phase de pré - initialisation de la classe : ", _
                                                                        Me.GetType.ToString()), ex)
            PreInitEx.ErrorNumber = enuExceptionNumber.AU4x8216_PreInit_Error
            System.Diagnostics.Trace.TraceError(String.Concat( _
                                    "Error : ", PreInitEx.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw PreInitEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from the source folder into the destination
    ''' folder Paths(Resources) under the name File_DestinationName_1. The later phases work on this
    ''' copy, opened here, and never on the source file.
    ''' </summary>
    Public Overrides Function [Init]() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fiStruct As PluginComponent.FileInfos = Nothing

        Try

            Dim foStruct As New PluginComponent.FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Resources)}
            fiStruct = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foStruct.FileInfosList.Add(fiStruct)
            'on fait la copie
            PluginComponent.FileSystem.FileCopy(foStruct)

            ' Opens the copied file through the same WorkingFile path that PreTest later checks,
            ' so both phases look at the same file.
            Dim xlWorkbook As Workbook = ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            'pour afficher le fichier
            CType(xlWorkbook, _Workbook).Activate()
            'on maximize la fenetre
            If Not xlWorkbook Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Runs only after the copy succeeded and the workbook opened, since any earlier
            ' failure jumps to the Catch blocks.
            My.Component.Init.FinalTasks(Me.Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WrapperEx As New WindowsApplicationException( _
                                                          String.Concat( _
                                                                 "Une erreur est survenue durant la phase d'initialisation de la classe : ", _
                                                                 Me.GetType.ToString()), ex)
            WrapperEx.ErrorNumber = enuExceptionNumber.AU4x8216_Init_Error
            Trace.TraceError(String.Concat( _
                            "Error : ", WrapperEx.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WrapperEx
        Finally
            ' Runs on both success and failure, so the file-info reference is released in either
            ' case.
            fiStruct = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Reads the active workbook that Init has just opened and maximized. Everything recorded here
    ''' is the baseline that Test compares against.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim xlWorkbook As Workbook = Nothing

        Try

            'on récupére le fichier de l'utilisateur
            xlWorkbook = ApplicationManager.Application.ActiveWorkbook
            'on met le curseur à une certaine position sur le fichier

            sheetsManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            ' Each pair is a sheet number with a cell address, added in the order 3, 2, 1 (sheet 1
            ' gets C12). The ActiveCell helper decides how they are applied.
            sheetsManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            ' The custom property added next is given an empty value, and sheetsCorrect checks
            ' only its name. It is added to Sheets(1), so SheetsNames(0) must be that sheet's
            ' name.
            sheetsManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "C12"))
            My.Component.InitComplete.ActiveCell(Me.Resources, xlWorkbook, sheetsManager.ActiveCells)
            'on rajoute les custom properties
            CType(ApplicationManager.Application.ActiveWorkbook.Sheets(1), Worksheet).CustomProperties.Add("JALRALOR", "")

            'on sauvegarde le nombre de feuilles
            sheetsManager.SheetsCount = xlWorkbook.Sheets.Count
            ' Names are stored in tab order, so SheetsNames(0) is the sheet that just received
            ' the JALRALOR marker. The checks in Test look sheets up by these names, not by
            ' position.
            For i As Integer = 1 To xlWorkbook.Sheets.Count
                ' The CType fails on a chart sheet. That exception is wrapped with the
                ' InitComplete error number and no names are saved.
                sheetsManager.SheetsNames.Add(CType(xlWorkbook.Sheets(i), Worksheet).Name)
            Next

            'on sauvegarde
            ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            ' The workbook is saved only on the success path, so the marker and the cursor
            ' positions reach the file only if every earlier step worked.
            Dim IcEx As New WindowsApplicationException( _
                                                          String.Concat( _
                                                                 "Une erreur est survenue durant la phase d'initialisation de la classe : ", _
                                                                 Me.GetType.ToString()), ex)
            IcEx.ErrorNumber = enuExceptionNumber.AU4x8216_InitComplete_Error
            Trace.TraceError(String.Concat( _
                            "Error : ", IcEx.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw IcEx
        Finally
            xlWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' A chain of gates in which the first non-Ok state is returned and MyBase.PreTest runs only
    ''' when every gate passes. ApplicationManager.Activate runs between the common tasks and the
    ''' edit-mode check.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim eReadyState As AssignedUnit.ReadyState

        Dim xlWorkbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            eReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

            ApplicationManager.Activate()

            eReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

            'verifie que le workbook existe
            eReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, xlWorkbook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

            ' The workbook is looked up here by the name File_DestinationName_1, not by the object
            ' above, before the active-workbook check runs.
            eReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

            eReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, xlWorkbook)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim PreTestEx As New WindowsApplicationException( _
                                                           String.Concat( _
                                                                  "Une erreur est survenue durant la phase de pré-test de la classe : ", _
                                                                  Me.GetType.ToString()), ex)
            PreTestEx.ErrorNumber = enuExceptionNumber.AU4x8216_PreTest_Error
            Trace.TraceError(String.Concat( _
                            "Error : ", PreTestEx.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw PreTestEx
        Finally
            xlWorkbook = Nothing
        End Try

        '//Appel de la fonction de la class mère
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' The outcome of the grading goes into result.Score and result.Message. The returned
    ''' ReadyState is Ok for every graded case, including failures, and only exceptions report a
    ''' problem. The active workbook is read before the Try block, so a failure at that point is not
    ''' wrapped.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim xlWorkbook As Workbook = Nothing
        result = New AssignedUnit.Result()

        xlWorkbook = ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'on verifie que le nb de feuilles est restent trois
            If xlWorkbook.Sheets.Count <> 3 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'on verifie que les 3 feuilles sont restées intactes et que la custom property est présente
            If Not sheetsCorrect(xlWorkbook) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the sheet names are unchanged, so Html_Response_SRF is used only
            ' for a wrong tab order.
            If Not sheetsIndexCorrect(xlWorkbook) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The only path that gives full marks is passing all three checks, so the score is
            ' either 0 or 100.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim WrapperEx As New WindowsApplicationException( _
                                                          String.Concat( _
                                                                 "Une erreur est survenue durant la phase du test de la classe : ", _
                                                                 Me.GetType.ToString()), ex)
            WrapperEx.ErrorNumber = enuExceptionNumber.AU4x8216_Test_Error
            Trace.TraceError(String.Concat( _
                            "Error : ", WrapperEx.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WrapperEx
        Finally
            xlWorkbook = Nothing
            ' This Finally also runs on the early returns above, after their own FinTrace calls.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' If the common tasks return the None state, the files in the JALRALOR folders are closed
    ''' before that None state is returned. Any other non-Ok state is returned without that cleanup.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim eReadyState As AssignedUnit.ReadyState
            eReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If eReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim eRetour As AssignedUnit.ReadyState
                    eRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                    If eRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return eRetour
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReadyState
            End If

            eReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReadyState
            End If

            'on ferme le working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'on ferme tous les autres fichiers
            eReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReadyState
            End If

            'on restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            'on force la fermeture des fichiers dans les dossiers \JALRALOR\
            eReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim TestCompleteEx As New WindowsApplicationException( _
                                                          String.Concat( _
                                                                 "Une erreur est survenue durant la phase du testcomplete de la classe : ", _
                                                                 Me.GetType.ToString()), ex)
            TestCompleteEx.ErrorNumber = enuExceptionNumber.AU4x8216_TestComplete_Error
            Trace.TraceError(String.Concat( _
                            "Error : ", TestCompleteEx.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw TestCompleteEx
        Finally
            ' Runs on every exit, including the early returns. After this, Test and its helpers
            ' cannot run again on this instance without a NullReferenceException, which the Catch
            ' blocks would wrap.
            sheetsManager = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Returns True only if every sheet name matches one of the three recorded names and the sheet
    ''' recorded first still has the JALRALOR property. Excel sheet names are unique, and Test has
    ''' already required three sheets, so this means the recorded set of sheets is unchanged.
    ''' </summary>
    Private Function sheetsCorrect(ByVal targetWorkbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "sheetsCorrect")

        Dim currentSheet As Worksheet = Nothing
        Dim isJalralor As Boolean = False

        Try

            ' The loop variable is typed Worksheet, so a chart sheet in the workbook throws an
            ' exception here, which is wrapped with the sheetsCorrect error number.
            For Each currentSheet In targetWorkbook.Sheets
                ' The comparison uses ToLower on both sides, so a renaming that only changes
                ' letter case still passes. The operator is And, not AndAlso, so all three names
                ' are read on every pass, and fewer than three recorded names throws an
                ' out-of-range exception.
                If currentSheet.Name.ToLower <> sheetsManager.SheetsNames.Item(0).ToLower And currentSheet.Name.ToLower <> sheetsManager.SheetsNames.Item(1).ToLower And currentSheet.Name.ToLower <> sheetsManager.SheetsNames.Item(2).ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "sheetsCorrect", "False")
                    Return False
                End If
            Next

            ' The sheet is looked up by its recorded name, not by position, so the property check
            ' follows that sheet wherever the user moved it.
            currentSheet = CType(targetWorkbook.Sheets(sheetsManager.SheetsNames.Item(0)), Worksheet)
            For Each sheetProperty As CustomProperty In currentSheet.CustomProperties()
                ' Only the property name is compared, with an exact match, and the loop stops at
                ' the first match.
                If sheetProperty.Name = "JALRALOR" Then
                    isJalralor = True
                    Exit For
                End If
            Next

            If Not isJalralor Then
                TraceHelp.FinTrace(Me.GetType.ToString, "sheetsCorrect", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "sheetsCorrect")
            Throw
        Catch ex As Exception
            Dim WrapperEx As New WindowsApplicationException( _
                                                           String.Concat( _
                                                              "Une erreur est survenue durant l'appel de la fonction sheetsCorrect de la classe : ", _
                    Me.GetType.ToString()), ex)
            WrapperEx.ErrorNumber = enuExceptionNumber.AU4x8216_sheetsCorrect_Error
            Trace.TraceError(String.Concat( _
                    "Error : ", WrapperEx.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "sheetsCorrect")
            Throw WrapperEx
        Finally
            currentSheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "sheetsCorrect", "True")
        Return True

    End Function

    ''' <summary>
    ''' Looks up the three recorded sheets by name and passes when the sheet recorded first (the one
    ''' with the marker) sits strictly between the other two in tab order, whichever side each of
    ''' them is on.
    ''' </summary>
    Private Function sheetsIndexCorrect(ByVal targetWorkbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean

        Dim workSheet1 As Worksheet = Nothing
        Dim workSheet2 As Worksheet = Nothing
        Dim workSheet3 As Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "sheetsIndexCorrect")

        Try

            workSheet1 = CType(targetWorkbook.Sheets(sheetsManager.SheetsNames.Item(0)), Worksheet)
            workSheet2 = CType(targetWorkbook.Sheets(sheetsManager.SheetsNames.Item(1)), Worksheet)
            workSheet3 = CType(targetWorkbook.Sheets(sheetsManager.SheetsNames.Item(2)), Worksheet)
            ' Index is the 1-based tab position. Take recorded names Data, Notes, Summary. The tab
            ' order Notes, Data, Summary gives Data index 2, which lies between 1 and 3, so the
            ' check passes. The order Data, Notes, Summary gives Data index 1, which is not
            ' between them, so it returns False.
            If Not ((workSheet1.Index > workSheet2.Index And workSheet1.Index < workSheet3.Index) Or (workSheet1.Index > workSheet3.Index And workSheet1.Index < workSheet2.Index)) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "sheetsIndexCorrect", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "sheetsIndexCorrect")
            Throw
        Catch ex As Exception
            Dim WrapperEx As New WindowsApplicationException( _
                                                           String.Concat( _
                                                              "Une erreur est survenue durant l'appel de la fonction sheetsIndexCorrect de la classe : ", _
                    Me.GetType.ToString()), ex)
            WrapperEx.ErrorNumber = enuExceptionNumber.AU4x8216_sheetsIndexCorrect_Error
            Trace.TraceError(String.Concat( _
                    "Error : ", WrapperEx.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "sheetsIndexCorrect")
            Throw WrapperEx
        Finally
            ' The three worksheet references are set to Nothing on every exit, including the early
            ' False return.
            workSheet1 = Nothing
            workSheet2 = Nothing
            workSheet3 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "sheetsIndexCorrect", "True")
        Return True

    End Function

#End Region

End Class
