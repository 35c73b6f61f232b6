' Runs one Excel exercise through the plugin's lifecycle phases, each an override of
' AssignedUnitModel, and most phases end by deferring to the base implementation. PreInit
' validates the application and saves the window position and user parameters. Init copies the
' source workbook into the working folder and opens the copy. InitComplete records a reference
' state in workbookManager: a comment cell, an active cell, the sheet count and names, and the
' first text box on sheet 1. PreTest compares the open workbook against that state, Test grades
' the current selection, and TestComplete closes files and restores the saved parameters. The
' phases share the userParameters and workbookManager fields, so they must run in that order on
' the same instance.
#Region "Imports"
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

#End Region

''' <summary>
''' Class AU4x8417
''' </summary>
Friend Class AU4x8417
    Inherits AssignedUnitModel

#Region "enum : Custom exceptions"

    ''' <summary>
    ''' Each phase has its own error number. It is set on the WindowsApplicationException that wraps
    ''' any unexpected exception from that phase, so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8417_PreInit_Error = 64510266
        AU4x8417_Init_Error = 64510267
        AU4x8417_InitComplete_Error = 64510268
        AU4x8417_PreTest_Error = 64510269
        AU4x8417_Test_Error = 64510270
        AU4x8417_TestComplete_Error = 64510271
    End Enum

#End Region

#Region "Membres"

    ''' <summary>
    ''' Filled by PreInit and handed back in TestComplete to restore the user's settings. It stays
    ''' Nothing if PreInit returns or throws before saving them.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance. InitComplete fills its lists and sheet count, and PreTest and
    ''' Test read them back, so InitComplete must have run first on this same instance.
    ''' </summary>
    Dim workbookManager As New Tools.WorkbookManager

#End Region

#Region "Propriétés"

#Region "Redéfinition des propriétés de AssignedUnitModel"

    ''' <summary>
    ''' Gets the _guid
    ''' </summary>
    ''' <value>The _guid.</value>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

            Return Nothing
        End Get
    End Property

#End Region

#Region "Propriétés spécifiques"
    ''' <summary>
    ''' Gets or sets the paths.
    ''' </summary>
    ''' <value>The paths.</value>
    Protected Property Paths() As Component.Paths
        Get
            ' Casts the base-class piopaths member with DirectCast, which throws
            ' InvalidCastException if the member holds an object of another type.
            Return DirectCast(piopaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            piopaths = value
        End Set
    End Property

#End Region

#End Region

#Region "Méthodes"

#Region "Redéfinition des méthodes de AssignedUnitModel"
    ''' <summary>
    ''' Pre init.
    ''' </summary>
    ''' <returns>ReadyState.</returns>
    Public Overrides Function PreInit() As ReadyState
        ' This DebutTrace is paired with a FinTrace on every exit path below, including each early
        ' return and each catch.
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")
        Try
            ' If the application fails validation, its state is returned at once, which skips the
            ' window and parameter saves and the base PreInit.
            Dim preinitState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If preinitState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
                Return preinitState
            End If

            ' The Office process name comes from resources, and CommonTasks receives it together
            ' with myAU101, which starts as Nothing.
            Dim applicationProcessName As String = Resources.ApplicationProcessName
            Dim myAU101 As My.Component.PreInit.AU101 = Nothing
            'Sauvegarde la position de la fenêtre de l'application Office
            My.Component.PreInit.CommonTasks(applicationProcessName, myAU101)
            'Sauvegarde des paramètres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex As WindowsApplicationException
            ' Exceptions already of the plugin's own type pass through unchanged, so their
            ' original error number is kept.
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and PreInit's error number,
            ' logged through Trace.TraceError, then thrown, with the original kept as the inner
            ' exception.
            Dim teException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            teException.ErrorNumber = enuExceptionNumber.AU4x8417_PreInit_Error
            Trace.TraceError("Error : " & teException.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw teException
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")

        ' The base PreInit runs only after validation and both saves have succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Inits this instance.
    ''' </summary>
    ''' <returns>ReadyState.</returns>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Init")
        Dim fileInfo As FileInfos
        Try
            'Préparation des informations des fichiers à copier
            Dim fileInfoCollection As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            ' The copy list holds a single source and destination name pair from resources, copied
            ' from Paths.SourceFilePath into the folder given by Paths(Resources).
            fileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fileInfoCollection.FileInfosList.Add(fileInfo)

            'Ouverture du fichier de travail 
            FileSystem.FileCopy(fileInfoCollection)
            ' Opens the copy rather than the source by resolving the same destination name inside
            ' the working folder, so the exercise's edits land in the copy.
            Dim excelWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            excelWorkBook.Activate()

            If excelWorkBook IsNot Nothing Then
                ' Maximizes the active window, which after Activate is the working copy's window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the same destination folder the file was copied into.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim teException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            teException.ErrorNumber = enuExceptionNumber.AU4x8417_Init_Error
            Trace.TraceError("Error : " & teException.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw teException
        Finally
            ' Clears the local reference whether the setup succeeded or threw.
            fileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Inits the complete.
    ''' </summary>
    ''' <returns>ReadyState.</returns>
    Public Overrides Function InitComplete() As ReadyState
        ' The three interop locals are declared outside the Try so the Finally block can clear
        ' them on every path.
        Dim excelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim excelWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim excelShape As Microsoft.Office.Interop.Excel.Shape = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")
        Try

            ' Reads whichever workbook is active, which relies on Init having just opened and
            ' activated the working copy.
            excelWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Records K9 under key 1 in CommentCells, which CreateComment uses now and which
            ' PreTest later passes to IsCommentOK.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            My.Component.InitComplete.CreateComment(Resources, excelWorkbook, workbookManager.CommentCells)

            ' G2 is recorded under key 1 in ActiveCells in the same way, for ActiveCell now and
            ' for nothing else in this class.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Resources, excelWorkbook, workbookManager.ActiveCells)

            ' The count and the names collected below are what PreTest passes to IsSheetNumberOK
            ' and IsSheetsNameOK.
            workbookManager.SheetsCount = excelWorkbook.Sheets.Count()

            ' Excel collections are 1-based, so the loop runs from 1 to Count. Each sheet is cast
            ' to Worksheet to read its name, so a chart sheet would make the cast throw and end in
            ' the InitComplete error.
            For intSheetCount As Integer = 1 To excelWorkbook.Sheets.Count()
                workbookManager.SheetsNames.Add(CType(excelWorkbook.Sheets(intSheetCount), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            excelWorksheet = excelWorkbook.Sheets(1)

            ' Only sheet 1 is scanned, and only the first text box found is kept because of Exit
            ' For. If there is no text box the shape list stays empty, yet Test later reads its
            ' element 0.
            For intShapeCount As Integer = 1 To excelWorksheet.Shapes.Count()
                excelShape = excelWorksheet.Shapes.Item(intShapeCount)
                If excelShape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                    workbookManager.shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(excelShape.Name.ToString, Microsoft.Office.Core.MsoShapeType.msoTextBox))
                    Exit For
                End If
            Next


            ' Saves the workbook after the setup calls above, so whatever they changed is written
            ' to the working copy.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim teException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            teException.ErrorNumber = enuExceptionNumber.AU4x8417_InitComplete_Error
            Trace.TraceError("Error : " & teException.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw teException
        Finally
            ' The interop references are cleared on both the success path and the failure path.
            excelWorkbook = Nothing
            excelWorksheet = Nothing
            excelShape = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pres the test.
    ''' </summary>
    ''' <returns>ReadyState.</returns>
    Public Overrides Function PreTest() As ReadyState
        ' excelWorkbook starts as Nothing and is passed to GetWorkBook. Every later check receives
        ' it after that call.
        Dim excelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim state As ReadyState

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")

        ' The checks run in a fixed order, and the first state other than Ok is returned as is,
        ' skipping the remaining checks and the base PreTest. Control reaches MyBase.PreTest only
        ' when every check returns Ok.
        Try
            state = My.Component.PreTest.CommonTasks(Resources)
            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

            ' The application is activated after the common tasks succeed and before the edit-mode
            ' check.
            My.Component.ApplicationManager.Activate()

            state = My.Component.PreTest.IsInEditMode(Resources)
            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

            'Récupération du classeur
            state = My.Component.PreTest.GetWorkBook(Resources, excelWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

            'Test si le classeur/fenêtre est masqué(e)
            state = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsWorkBookActive(Resources, excelWorkbook)
            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsSheetNumberOK(Resources, excelWorkbook, workbookManager.SheetsCount)
            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsSheetsNameOK(Resources, excelWorkbook, workbookManager.SheetsNames)
            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsCommentOK(Resources, excelWorkbook, workbookManager.CommentCells)
            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

            ' The shape check receives the single text box name gathered from sheet 1 in
            ' InitComplete.
            state = My.Component.PreTest.IsShapeOK(Resources, excelWorkbook, 1, workbookManager.shape)
            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim teException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.[GetType]().ToString(), ex)
            teException.ErrorNumber = enuExceptionNumber.AU4x8417_PreTest_Error
            Trace.TraceError("Error : " & teException.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw teException
        Finally
            excelWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' teste
    ''' </summary>
    ''' <returns>ReadyState.</returns>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim activeObject As Object = Nothing

        ' A fresh Result is assigned before the Try, so the caller's ByRef variable is replaced
        ' even if grading then throws.
        result = New Result()
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Test")
        Try

            ' Selection is typed as Object because Excel returns a different interop type
            ' depending on what is selected, and the branches below choose by that type.
            activeObject = My.Component.ApplicationManager.Application.Selection

            ' Order matters here. A selection of several drawing objects arrives as DrawingObjects
            ' and gets response B; without this branch it would fall into the TextBox test and get
            ' SRF.
            If TypeOf activeObject Is Microsoft.Office.Interop.Excel.DrawingObjects Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_B")
                ' ReadyState Ok here means grading completed, while the verdict travels in
                ' result.Score and result.Message.
                Return New ReadyState(ReadyState.enuReadyState.Ok)

            ElseIf Not TypeOf activeObject Is Microsoft.Office.Interop.Excel.TextBox Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.enuReadyState.Ok)

            ElseIf DirectCast(activeObject, Microsoft.Office.Interop.Excel.TextBox).Name <> workbookManager.shape(0).Key Then
                ' A text box other than the one recorded in InitComplete, whose name is
                ' shape(0).Key, gets the same SRF response as a selection that is not a text box.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.enuReadyState.Ok)

            ElseIf My.Component.ApplicationManager.Application.CommandBars.GetEnabledMso("IndentIncreaseExcel") Then
                ' Response C is given while Excel reports the IndentIncreaseExcel command as
                ' enabled with the text box selected.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.enuReadyState.Ok)

            End If

            ' OK
            result.Score = 100
            ' Example: the selection is a TextBox whose Name equals shape(0).Key and
            ' IndentIncreaseExcel is disabled. No branch returns, so the score becomes 100 with
            ' the well-done message.
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim teException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.[GetType]().ToString(), ex)
            teException.ErrorNumber = enuExceptionNumber.AU4x8417_Test_Error
            Trace.TraceError("Error : " & teException.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw teException
        Finally
            activeObject = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Ok")
        ' Test returns its own Ok state and never calls the base Test.
        Return New ReadyState(ReadyState.enuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Testcomplete
    ''' </summary>
    ''' <returns>ReadyState.</returns>
    Public Overrides Function TestComplete() As ReadyState
        Dim state As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")
        Try
            ' Tâches communes
            state = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When the common tasks return None, the files in the working and template folders are
            ' closed before returning. A failed close takes precedence and is returned instead of
            ' None.
            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                ' L'objet initiateur la fin du test est l'application
                If state.ReadyState = ReadyState.enuReadyState.None Then

                    Dim final As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If final.ReadyState <> ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                        Return final
                    End If
                End If

                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return state
            End If

            ' The edit-mode check guards all the closing steps below, and they are skipped
            ' entirely when it fails.
            state = My.Component.PreTest.IsInEditMode(Resources)

            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return state
            End If

            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            ' Fermeture des autres fichiers ouverts durant le test
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' The outcome of closing the working file is not checked, so at this point only
            ' CloseOtherFiles can stop the sequence.
            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return state
            End If

            ' Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The user parameters saved in PreInit are restored before this final sweep, which
            ' closes anything still open in the working and template folders.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If state.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim teException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.[GetType]().ToString(), ex)
            teException.ErrorNumber = enuExceptionNumber.AU4x8417_TestComplete_Error
            Trace.TraceError("Error : " & teException.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw teException
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
        ' The base TestComplete runs only when every closing step has returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
