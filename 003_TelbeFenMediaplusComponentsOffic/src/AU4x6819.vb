' Runs one graded Excel exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, which the caller invokes in that order. PreInit checks the application and saves
' the user's settings. Init copies the exercise workbook into the working folder and opens it.
' InitComplete records a snapshot of that workbook in workbookManager: a comment cell, an active
' cell, the sheet count and names, and the names of a spinner and a check box on sheet 1. PreTest
' compares the live workbook against this snapshot, Test scores the sheet's protection, and
' TestComplete closes files and restores the saved settings. Each phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with a phase-specific error
' number.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component

Friend Class AU4x6819
    Inherits AssignedUnitModel

#Region " Declarations "

#Region " Const "

    ''' <summary>
    ''' Six consecutive error codes, one per phase. Each is set as ErrorNumber on the wrapped
    ''' exception, so a caller can tell which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6819_PreInit_Error = 12360999
        AU4x6819_Init_Error = 12361000
        AU4x6819_InitComplete_Error = 12361001
        AU4x6819_PreTest_Error = 12361002
        AU4x6819_Test_Error = 12361003
        AU4x6819_TestComplete_Error = 12361004
    End Enum

#End Region

#Region " Fields "

    ''' <summary>
    ''' Filled at the end of PreInit and handed back in TestComplete. If PreInit returns early or
    ''' throws before that step, it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared snapshot store. InitComplete fills it, and PreTest and Test read it, so InitComplete
    ''' must have run on this same instance first.
    ''' </summary>
    Private workbookManager As New WorkbookManager()

    ''' <summary>
    ''' Gets the unique identifier of the current assigned unit.
    ''' </summary>
    ''' <returns>The unique identifier associated to the current component.</returns>
    ''' <remarks>
    ''' Que sert cette propriété ??
    ''' </remarks>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region " Properties "

    Protected Property Paths() As Paths
        Get
            ' Typed view over the base class field pioPaths. CType throws if that field holds an
            ' object that is not a Paths. The instance is used both directly (SourceFilePath,
            ' WorkingFile) and indexed with Resources to get the working folder.
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#End Region

#Region " Nested Types "
#End Region

#Region " Methods "

#Region " Public "

#Region " Tasks "

#Region " PreInit "

    ''' <summary>
    ''' Task allowing the different components of the testing chain to be prepared           
    ''' </summary>
    ''' <returns>ReadyState: </returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            '1. Is it the good application type (PptApp,WordApp, ...) 
            Dim precheckState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A wrong application type ends PreInit here with that state. CommonTasks and
            ' SaveUserParameters are then skipped, so userParameters stays unset.
            If (precheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return precheckState
            End If

            'Teste la présence de l'application
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            'On enregistre les paramètres de l'utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters()


        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Exceptions already typed as WindowsApplicationException keep their own error number.
            ' Only other exceptions are wrapped below.
            Throw

        Catch ex As Exception

            ' Any other failure is wrapped with the PreInit code, logged, and thrown after the
            ' trace is closed.
            Dim appEx As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6819_PreInit_Error
            Trace.TraceError("Error : " & appEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw appEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every step succeeded; the base class supplies the final ready state.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Task allowing files concerned by the scenario to be copied if necessary.
    ''' </summary>
    ''' <returns>ReadyState: </returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim mf As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim sf As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            'Traitement pour ouvrir le fichier MediaPlus 
            sf = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The copy job goes from the source folder to the working folder returned by
            ' Paths(Resources). Its single file entry pairs the source name with the destination
            ' name, both read from resources.
            sf.SourceFolder = Paths.SourceFilePath
            sf.DestinationFolder = Paths(Resources)
            mf = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                           Resources.GetStringValue("File_DestinationName_1"))
            sf.FileInfosList.Add(mf)
            ' The copy must finish before Open below, which opens the copy in the working folder,
            ' not the source file.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(sf)
            ' The same destination name is used again in PreTest to find and check this workbook.
            objWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Filename:=Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Editable:=True)
            objWorkBook.Activate()
            If Not (objWorkBook Is Nothing) Then
                ' Maximizes whichever window is active, which is the workbook just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            'Vérifie si la commande menu est accessible et renvoie le controle du scénario 
            My.Component.Init.FinalTasks(Paths(Resources))


        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim appEx As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6819_Init_Error
            Trace.TraceError("Error : " & appEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw appEx

        Finally
            ' Clears only the local references. The workbook stays open in Excel for the later
            ' phases.
            objWorkBook = Nothing
            mf = Nothing
            sf = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Task allowing the different components of the testing chain to be initialised, and where necessary, for the MediaPlus
    ''' Edition application to be prepared.
    ''' </summary>
    ''' <returns>ReadyState: </returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState


        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objWorkSheet As Worksheet = Nothing
        Dim shpShape As Shape = Nothing

        Dim strName As String = String.Empty
        Dim strShapeName As String = String.Empty

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            Dim intIndex As Integer
            Dim intIndexShape As Integer

            Try

                ' Depends on Init having activated the copied workbook, since this takes whatever
                ' workbook Excel reports as active.
                objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

                'Initalise les Commentaires
                Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
                ' The pair (1, "D11") is passed to CreateComment, and PreTest later hands the same
                ' list to IsCommentOK.
                My.Component.InitComplete.CreateComment(Resources, objWorkBook, Me.workbookManager.CommentCells)

                'Initalise les cellules actives
                Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
                ' The pair (1, "A1") is passed to ActiveCell for the active-cell setup.
                My.Component.InitComplete.ActiveCell(Resources, objWorkBook, Me.workbookManager.ActiveCells)

                'Initalise le nombre de feuilles
                Me.workbookManager.SheetsCount = objWorkBook.Sheets.Count

                'Initalise les noms des feuilles
                For intIndex = 1 To objWorkBook.Sheets.Count
                    ' DirectCast to Worksheet requires every sheet to be a worksheet. A chart
                    ' sheet would raise an exception, which is reported with the InitComplete
                    ' code.
                    Me.workbookManager.SheetsNames.Add(DirectCast(objWorkBook.Sheets(intIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
                Next

                ' Only the first sheet is scanned for shapes, and Test looks up the shapes on the
                ' same sheet.
                objWorkSheet = objWorkBook.Sheets(1)
                'Initialise les noms des shapes
                For intIndexShape = 1 To objWorkSheet.Shapes.Count

                    ' Shapes.Item is 1-based here, matching the loop from 1 to Count.
                    shpShape = objWorkSheet.Shapes.Item(intIndexShape)

                    ' Only form controls count. Each matching spinner or check box overwrites the
                    ' saved name, so with two spinners the later one in shape order is kept. If
                    ' there is none, the name stays String.Empty.
                    If shpShape.Type = MsoShapeType.msoFormControl Then
                        If shpShape.FormControlType = XlFormControl.xlSpinner Then
                            strShapeName = shpShape.Name.ToString()
                        End If

                        If shpShape.FormControlType = XlFormControl.xlCheckBox Then
                            strName = shpShape.Name.ToString()
                        End If
                    End If

                Next

                ' Order matters: the spinner name goes in at index 0 and the check box name at
                ' index 1. Test reads them back by these positions.
                Me.workbookManager.Shape.Add(New KeyValuePair(Of String, MsoShapeType)(strShapeName, MsoShapeType.msoFormControl))
                Me.workbookManager.Shape.Add(New KeyValuePair(Of String, MsoShapeType)(strName, MsoShapeType.msoFormControl))

                ' Saves the working copy after the setup calls above, so the file on disk matches
                ' the recorded snapshot.
                objWorkBook.Save()

            Catch ex As Common.Exceptions.WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Throw

            Catch ex As Exception

                Dim appEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                appEx.ErrorNumber = enuExceptionNumber.AU4x6819_InitComplete_Error
                Trace.TraceError("Error : " & appEx.ToString)

                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Throw appEx

            End Try

        Finally
            objWorkBook = Nothing
            objWorkSheet = Nothing
            shpShape = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Task ensuring that the necessary conditions for the assigned unit to be correctly carried out 
    ''' are respected
    ''' </summary>
    ''' <returns>ReadyState: </returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            Try

                Dim preCheckState As AssignedUnit.ReadyState

                ' Every check below follows the same pattern: the first non-Ok state closes the
                ' trace and is returned as is, so later checks run only when earlier ones pass.
                preCheckState = My.Component.PreTest.CommonTasks(Resources) 'Test la présence de l'application
                If (preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return preCheckState
                End If

                ' Brings Excel forward before the edit-mode check and the workbook lookups.
                My.Component.ApplicationManager.Activate()

                preCheckState = My.Component.PreTest.IsInEditMode(Resources) 'teste si on est en mode edition
                If (preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return preCheckState
                End If

                ' objWorkBook is not assigned anywhere else in this method, so every later check
                ' uses whatever this call leaves in it.
                preCheckState = My.Component.PreTest.GetWorkBook(Resources, objWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
                If (preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return preCheckState
                End If

                preCheckState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
                If (preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return preCheckState
                End If

                preCheckState = My.Component.PreTest.IsWorkBookActive(Resources, objWorkBook)
                If (preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return preCheckState
                End If

                ' Compares against the sheet count recorded in InitComplete, so adding or removing
                ' a sheet fails here.
                preCheckState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkBook, Me.workbookManager.SheetsCount)
                If (preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return preCheckState
                End If

                ' Compares against the sheet names recorded in InitComplete, in sheet order.
                preCheckState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkBook, Me.workbookManager.SheetsNames)
                If (preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return preCheckState
                End If

                preCheckState = My.Component.PreTest.IsCommentOK(Resources, objWorkBook, Me.workbookManager.CommentCells)
                If (preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return preCheckState
                End If

                ' Checks the ranges B5:E5 and B4:E4 on the first sheet.
                preCheckState = My.Component.PreTest.IsValidCell(Resources, DirectCast(objWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), "B5:E5", "B4:E4")
                If (preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return preCheckState
                End If

                ' B6 is the same cell whose Locked flag Test grades.
                preCheckState = My.Component.PreTest.IsEmptyCell(Resources, DirectCast(objWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), "B6")
                If (preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return preCheckState
                End If

                ' Looks on sheet 1 for the spinner and check box names recorded in InitComplete.
                preCheckState = My.Component.PreTest.IsShapeOK(Resources, objWorkBook, 1, Me.workbookManager.Shape)
                If (preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return preCheckState
                End If

            Catch ex As Common.Exceptions.WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Throw

            Catch ex As Exception

                Dim appEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
                appEx.ErrorNumber = enuExceptionNumber.AU4x6819_PreTest_Error
                Trace.TraceError("Error : " & appEx.ToString)

                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Throw appEx

            End Try

        Finally
            objWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Reached only if every check returned Ok.
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Task returning the result of the assigned unit  
    ''' </summary>
    ''' <returns>ReadyState: If the ready state is "Ok", the ''text result'' should contain two 
    ''' values referring to the state of the test at the end of its execution
    ''' </returns>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objWorkSheet As Worksheet = Nothing
        Dim shpCasExemple1 As Shape = Nothing
        Dim shpCasExemple2 As Shape = Nothing

        ' The result is replaced before any work, so the caller's reference points to a fresh
        ' object even if an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            Try
                objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
                objWorkSheet = objWorkBook.Sheets(1)
                ' Looks up shapes by the names stored in InitComplete: index 0 is the spinner and
                ' index 1 is the check box. An empty stored name fails the lookup, and that error
                ' is reported with the Test code.
                shpCasExemple1 = objWorkSheet.Shapes.Item(Me.workbookManager.Shape(0).Key)
                shpCasExemple2 = objWorkSheet.Shapes.Item(Me.workbookManager.Shape(1).Key)

                ' An unprotected sheet is a graded failure, not an error: score 0, the response A
                ' message, and a ready state of Ok.
                If objWorkSheet.ProtectContents = False Then
                    result.Score = 0 'Résultat en pourcentage.
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Or does not short-circuit, so all three Locked flags are read, and any one still
                ' locked gives score 0. Example: with the sheet protected, both controls unlocked
                ' and B6 locked, the result is 0. With B6 unlocked as well, execution falls
                ' through to the score of 100.
                If (shpCasExemple2.Locked Or shpCasExemple1.Locked Or CBool(objWorkSheet.Range("B6").Locked)) Then
                    result.Score = 0 'Résultat en pourcentage.
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Full score requires the sheet to be protected while the spinner, the check box
                ' and B6 all stay unlocked.
                result.Score = 100
                result.Message = Resources.HtmlWellDone

            Catch ex As Common.Exceptions.WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
                Throw

            Catch ex As Exception

                Dim appEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
                appEx.ErrorNumber = enuExceptionNumber.AU4x6819_Test_Error
                Trace.TraceError("Error : " & appEx.ToString)

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
                Throw appEx

            End Try

        Finally

        End Try

        ' Only the success path reaches here, since both failure branches return early.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' This task closes all of the opened softwares 
    ''' </summary>
    ''' <returns>ReadyState: </returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            ' A state other than Ok ends the phase below without closing the working file or
            ' restoring the user's settings.
            Dim preCheckState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' For the None state only, files in the working and template folders are still
                ' closed. A failure there is returned instead of None.
                If preCheckState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim preCheckState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If preCheckState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return preCheckState2
                    End If

                End If

                ' Returns the original non-Ok state from CommonTasks, whether or not the folder
                ' cleanup ran.
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return preCheckState

            End If

            'teste si on est en mode edition
            preCheckState = My.Component.PreTest.IsInEditMode(Resources)
            If (preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return preCheckState
            End If

            ' The return value of this call is not checked, so CloseOtherFiles always runs after
            ' it.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            preCheckState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return preCheckState
            End If

            ' Restores the settings saved in PreInit before the final folder cleanup. Its outcome
            ' is the last state that can end the phase early.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)
            preCheckState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If preCheckState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return preCheckState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            Dim appEx As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6819_TestComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw appEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' All closing steps returned Ok, so the base class gives the final state.
        Return MyBase.TestComplete()

    End Function


#End Region

#End Region

#End Region

#End Region

End Class
