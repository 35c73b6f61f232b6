' Runs one Excel exercise through the plug-in lifecycle of overridden phases, each returning a
' ReadyState. PreInit validates the application and saves user settings, Init copies the source
' workbook into the working folder and opens it, and InitComplete places comments and active
' cells, records the sheet layout, saves, and runs the "stop recording" command bar control.
' PreTest runs ordered checks against that recorded layout, and Test scores by looking for a Stop
' Recording status-bar button through UI Automation and by running a named macro. TestComplete
' stops a still-running recorder, closes files and restores the saved settings. State passes
' between phases through userParameters (PreInit to TestComplete), workbookManager (InitComplete
' to PreTest) and isMacroNonStopped (Test to TestComplete).
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports System.Windows.Automation
Imports TelbeFen.Common

Friend Class AU4x8817
    Inherits AssignedUnitModel

#Region " Declarations "

    ''' <summary>
    ''' Exposes the inherited pioPaths field as Component.Paths; Init, PreTest and TestComplete
    ''' derive the source path, working folder, working file and template folder from it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' One error number per lifecycle phase, set on the wrapping WindowsApplicationException so a
    ''' logged failure shows which phase raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8817_PreInit_Error = 64510882
        AU4x8817_Init_Error = 64510883
        AU4x8817_InitComplete_Error = 64510884
        AU4x8817_PreTest_Error = 64510885
        AU4x8817_Test_Error = 64510886
        AU4x8817_TestComplete_Error = 64510887
    End Enum
    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit and handed back to RestoreUserParameters in
    ''' TestComplete; it stays Nothing when PreInit returns early or throws.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Receives the comment cells, active cells, sheet count and sheet names in InitComplete, which
    ''' IsSheetNumberOK, IsSheetsNameOK and IsCommentOK then compare against the workbook in
    ''' PreTest.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Set to True by Test only when the Stop Recording button is found; nothing in this class sets
    ''' it back to False, so it stays True for later calls on the same instance.
    ''' </summary>
    Private isMacroNonStopped As Boolean = False

#End Region
#Region " Identification "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region " PreInit "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode est appelée avant l'affichage de la consigne et du logiciel à évaluer.
    ''' Ajouter ici les tests et les actions à réaliser avant le début de l'exercice.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState

        ' Every exit path below, whether early return, rethrow or wrapped throw, calls FinTrace
        ' once, so each DebutTrace is closed.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim readState As ReadyState
            ' A non-Ok state is returned as is, before CommonTasks and SaveUserParameters run and
            ' without calling the base PreInit.
            readState = My.Component.PreInit.IsValidApplication(Resources)
            If readState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readState
            End If

            Dim appProcessName As String = Me.Resources.ApplicationProcessName
            ' AU101 starts as Nothing and is only handed to CommonTasks; this method does not read
            ' it afterwards.
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(appProcessName, AU101)
            ' Kept in the instance so TestComplete can restore these settings once the exercise
            ' ends.
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch eEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the PreInit number, logged
            ' through Trace, then thrown.
            Dim prmiEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            prmiEx.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU4x8817_PreInit_Error)
            Trace.TraceError("Error : " & prmiEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw prmiEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is returned only after every step above has succeeded.
        Return MyBase.PreInit()
    End Function


#End Region

#Region " Init "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode est appelée après l'affichage de la consigne et du logiciel à évaluer.
    ''' Ajouter ici les tests et les actions à réaliser pour mettre en place l'exercice.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")
        Dim infosFile As FileInfos

        Try
            ' Builds a one-file copy job from the source folder into the working folder; FileCopy
            ' runs it before the workbook is opened.
            Dim infosFolder As New FolderInfos
            With infosFolder
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            End With
            ' The File_DestinationName_1 key also names the workbook opened below, the file looked
            ' up in PreTest and the window caption searched in GetMainWindow, so changing it
            ' affects all those phases.
            infosFile = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            infosFolder.FileInfosList.Add(infosFile)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(infosFolder)


            ' Opens the copy in the working folder, not the source file, so edits go to the copy.
            Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Filename:=Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            oWorkBook.Activate()
            If Not oWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' FinalTasks receives the working folder only after the workbook is open and
            ' maximized.
            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))
        Catch eEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim prmiEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            prmiEx.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU4x8817_Init_Error)
            Trace.TraceError("Error : " & prmiEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw prmiEx
        Finally
            ' Clears the local reference on every path, including a thrown exception.
            infosFile = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


#End Region

#Region " InitComplete "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode est appelée lors d'un clic sur le bouton Aide.
    ''' Ajouter ici les tests et les actions à réaliser pour mettre en place l'exercice.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        Dim prmiWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Works on whichever workbook is active, which is the one Init opened and activated.
            prmiWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each entry pairs an integer key with a cell address; CreateComment gets the whole
            ' list, and PreTest later passes the same list to IsCommentOK.
            Me.workbookManager.CommentCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "L13"))
            Me.workbookManager.CommentCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(2, "J16"))
            My.Component.InitComplete.CreateComment(Resources, prmiWorkBook, Me.workbookManager.CommentCells)

            ' Both entries point to A1; ActiveCell receives the list right after the comments are
            ' created.
            Me.workbookManager.ActiveCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "A1"))
            Me.workbookManager.ActiveCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(2, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, prmiWorkBook, Me.workbookManager.ActiveCells)

            ' Snapshot used by PreTest. Excel interop sheets are indexed from 1, so a workbook
            ' with 3 sheets adds its 3 names in sheet order.
            Me.workbookManager.SheetsCount = prmiWorkBook.Sheets.Count
            For i As Int32 = 1 To prmiWorkBook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(prmiWorkBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saves the comments and active cells to the working file before the recording control
            ' runs.
            prmiWorkBook.Save()

            ' The bar is shown only while its first control is executed, then hidden again.
            My.Component.ApplicationManager.Application.CommandBars.Item("stop recording").Visible = True

            ' A failure of Execute is swallowed here, so it neither aborts InitComplete nor skips
            ' hiding the bar.
            Try
                My.Component.ApplicationManager.Application.CommandBars.Item("stop recording").Controls.Item(1).Execute()
            Catch ex As Exception

            End Try

            My.Component.ApplicationManager.Application.CommandBars.Item("stop recording").Visible = False

        Catch eEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim prmiEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            prmiEx.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU4x8817_InitComplete_Error)
            Trace.TraceError("Error : " & prmiEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw prmiEx

        Finally
            prmiWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode est appelée avant la correction de l'exercice.
    ''' Ajouter ici les tests et les actions à réaliser avant la correction de l'exercice.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        Dim prmiReadyState As ReadyState
        Dim prmiWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")

        Try

            ' Checks run in a fixed order, and the first non-Ok state is returned, closing the
            ' trace and skipping the rest and the base PreTest.
            prmiReadyState = My.Component.PreTest.CommonTasks(Resources)
            If prmiReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return prmiReadyState
            End If

            ' Brings Excel forward between the common tasks and the edit-mode check.
            My.Component.ApplicationManager.Activate()

            prmiReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If prmiReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return prmiReadyState
            End If

            ' prmiWorkBook starts as Nothing and goes through GetWorkBook before any check that
            ' uses it.
            prmiReadyState = My.Component.PreTest.GetWorkBook(Resources, prmiWorkBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If prmiReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prmiReadyState
            End If

            prmiReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If prmiReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prmiReadyState
            End If

            prmiReadyState = My.Component.PreTest.IsWorkBookActive(Resources, prmiWorkBook)
            If prmiReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prmiReadyState
            End If

            ' Compares against the sheet count that InitComplete recorded, so these checks assume
            ' InitComplete ran on this instance.
            prmiReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, prmiWorkBook, Me.workbookManager.SheetsCount)
            If prmiReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return prmiReadyState
            End If

            prmiReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, prmiWorkBook, Me.workbookManager.SheetsNames)
            If prmiReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return prmiReadyState
            End If

            prmiReadyState = My.Component.PreTest.IsCommentOK(Resources, prmiWorkBook, Me.workbookManager.CommentCells)
            If prmiReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return prmiReadyState
            End If

        Catch eEx As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim prmiEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, ex)
            prmiEx.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU4x8817_PreTest_Error)
            Trace.TraceError("Error : " & prmiEx.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw prmiEx
        Finally
            ' Drops the local workbook reference whether the checks passed, returned early or
            ' threw.
            prmiWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode est appelée pour la correction de l'exercice.
    ''' Ajouter ici les tests et les actions à réaliser pour la correction de l'exercice.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim prmiModuleName As String = String.Empty
        Dim prmiFullyQualifyMacro As String = String.Empty
        Dim prmiStatusBarName As String = String.Empty
        Dim prmiStopRecordButtonName As String = String.Empty

        ' The ByRef result is replaced before the Try, so the caller gets a fresh Result even when
        ' this method throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'verification si la macro n'a pas été arretée par le Stagiaire (le bouton Stop existe tjrs dans la barre d'état)

            Dim stopRecordButton As AutomationElement = GetStopRecordingButton()

            If Not stopRecordButton Is Nothing Then
                isMacroNonStopped = True
            End If

            Try
                ' The module name depends on the UI language. With file "Ventes.xlsm", module
                ' "Module1" and macro "Total", the call target is "'Ventes.xlsm'!Module1.Total";
                ' the quotes keep a file name with spaces valid.
                prmiModuleName = Tools.ResourceManager.GetVBModuleName(My.Component.ApplicationManager.GetUILanguage())
                prmiFullyQualifyMacro = "'" + Me.Resources.GetStringValue("File_DestinationName_1") + "'!" + prmiModuleName + "." + Me.Resources.GetStringValue("Var_MacroName")
                ' Any exception from Run leads to a score of 0 with the SRF message, still
                ' returning an Ok ReadyState.
                My.Component.ApplicationManager.Application.Run(prmiFullyQualifyMacro)
            Catch ex As Exception
                'La macro a été remplacé ou effacée par le stagiaire
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try

            ' Checked after the macro call, so a failing macro takes precedence over a recorder
            ' that is still running.
            If isMacroNonStopped = True Then
                'Si le bouton Stop existe, cela veut dire que la macro n'a pas été arretée par le stagiaire pendant le test
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A full score needs both the macro run to succeed and the Stop Recording button to be
            ' absent.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch eEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim prmiEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            prmiEx.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU4x8817_Test_Error)
            Trace.TraceError("Error : " & prmiEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw prmiEx

        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Every path that does not throw returns Ok; the outcome of the exercise is carried by
        ' result.Score and result.Message.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region


#Region "TestComplete"

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' When the common tasks report None, the folders are also cleared. If that cleanup
            ' fails its own state is returned; otherwise the original None state is returned.
            Dim prmiReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If prmiReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If prmiReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim pmriReadyState2 As ReadyState
                    pmriReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If pmriReadyState2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return pmriReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return prmiReadyState
            End If

            ' Reuses the edit-mode check from PreTest before any file is closed.
            prmiReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If prmiReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return prmiReadyState
            End If

            'Si la macro n'a pas été arretée par le stagiaire, on la stop
            If isMacroNonStopped = True Then
                ' Unlike in InitComplete, this Execute has no inner Try, so a failure reaches the
                ' outer handler and is reported with the TestComplete number.
                My.Component.ApplicationManager.Application.CommandBars.Item("stop recording").Controls.Item(1).Execute()
            End If

            ' The working file is closed before the other files, and user settings are restored
            ' only after CloseOtherFiles returns Ok.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            prmiReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If prmiReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return prmiReadyState
            End If

            ' Restores what PreInit saved; it runs only when no earlier step in this method
            ' returned early.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The last cleanup step; a non-Ok state here returns before workbookManager is
            ' released.
            prmiReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If prmiReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return prmiReadyState
            End If

        Catch eEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim prmiEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            prmiEx.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU4x8817_TestComplete_Error)
            Trace.TraceError("Error : " & prmiEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw prmiEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Me.workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#Region " Fonctions d'acces Keyboard "

    ''' <summary>
    ''' Returns the first element anywhere under root whose control type and Name both match, or
    ''' Nothing when there is none.
    ''' </summary>
    Private Function GetWindowByName(ByVal root As AutomationElement, ByVal type As ControlType, ByVal name As String) As AutomationElement
        Dim propNameCondition As New PropertyCondition(AutomationElement.NameProperty, name)
        Dim propTypeCondition As New System.Windows.Automation.PropertyCondition(AutomationElement.ControlTypeProperty, type)
        Dim andCondition As New AndCondition(propTypeCondition, propNameCondition)

        Return root.FindFirst(TreeScope.Descendants, andCondition)
    End Function

    ''' <summary>
    ''' Two-step search: first the status bar (class NetUInetpane, localized name) among all
    ''' descendants of the workbook's main window, then the Stop button (class NetUISimpleButton,
    ''' localized name) among that bar's direct children. When the window or the bar is missing,
    ''' FindFirst catches the failure and Nothing comes back.
    ''' </summary>
    Private Function GetStopRecordingButton() As AutomationElement
        Dim prmiStatusBarName As String = String.Empty
        Dim prmiStopRecordButtonName As String = String.Empty

        Try
            ' Both names come from the current UI language, so the search matches the labels Excel
            ' shows in that language.
            prmiStatusBarName = Tools.ResourceManager.GetStatusBarName(My.Component.ApplicationManager.GetUILanguage())
            prmiStopRecordButtonName = Tools.ResourceManager.GetToolStopRecordName(My.Component.ApplicationManager.GetUILanguage())
            Return (FindFirst(FindFirst(GetMainWindow(Me.Resources.GetStringValue("File_DestinationName_1")), ControlType.StatusBar, "NetUInetpane", prmiStatusBarName, Nothing, False), ControlType.Button, "NetUISimpleButton", prmiStopRecordButtonName, Nothing, True))

        Catch ex As Exception
            ' Errors from the language or resource lookups are rethrown unchanged, so they reach
            ' Test's handler.
            Throw
        End Try

    End Function

    Private Function GetMainWindow(ByVal windowCaption As String) As AutomationElement
        Dim prmiMainWindowSearched As AutomationElement = Nothing
        ' Searches only the direct children of the desktop root for windows of class XLMAIN.
        Dim prmiMainWindows As AutomationElementCollection = FindAll(AutomationElement.RootElement, ControlType.Window, "XLMAIN", Nothing, Nothing, True)

        For i As Int32 = 0 To prmiMainWindows.Count - 1
            ' The caption may start with the file name or with the name minus its extension.
            ' Example: "Ventes.xlsx" also matches a caption "Ventes - Excel". The first
            ' matching window wins, and Nothing is returned when none matches.
            If prmiMainWindows(i).Current.Name.StartsWith(windowCaption) OrElse prmiMainWindows(i).Current.Name.StartsWith(System.IO.Path.GetFileNameWithoutExtension(windowCaption)) Then
                prmiMainWindowSearched = prmiMainWindows(i)
                Exit For
            End If
        Next

        ' Still Nothing when no window caption matches.
        Return prmiMainWindowSearched

    End Function
    ''' <summary>
    ''' Builds one AND condition from the criteria that are not Nothing. For example, ctrlType
    ''' StatusBar with a class name and an element name, and elementId Nothing, gives three
    ''' conditions. Any exception, including one from a Nothing root, returns Nothing.
    ''' </summary>
    Public Shared Function FindFirst(ByVal root As AutomationElement, ByVal ctrlType As ControlType, ByVal className As String, ByVal elementName As String, ByVal elementId As String, ByVal childrenScope As Boolean) As AutomationElement
        Try
            Dim conditions As New List(Of Condition)

            If ctrlType IsNot Nothing Then
                Dim ctrlCondition As Condition = New PropertyCondition(AutomationElement.ControlTypeProperty, ctrlType)
                conditions.Add(ctrlCondition)
            End If

            If className IsNot Nothing Then
                Dim classCondition As Condition = New PropertyCondition(AutomationElement.ClassNameProperty, className)
                conditions.Add(classCondition)
            End If

            If elementName IsNot Nothing Then
                Dim nameCondition As Condition = New PropertyCondition(AutomationElement.NameProperty, elementName)
                conditions.Add(nameCondition)
            End If

            If elementId IsNot Nothing Then
                Dim idCondition As Condition = New PropertyCondition(AutomationElement.AutomationIdProperty, elementId)
                conditions.Add(idCondition)
            End If

            ' childrenScope True limits the search to direct children; False searches every
            ' descendant. IIf returns Object, so the result is cast back to TreeScope.
            Dim scope As TreeScope = CType(IIf(childrenScope, TreeScope.Children, TreeScope.Descendants), TreeScope)
            Dim andCondition As AndCondition = New AndCondition(conditions.ToArray)
            With root
                Return .FindFirst(scope, andCondition)
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same condition building and scope choice as FindFirst, but returns every match; any
    ''' exception returns Nothing instead of a collection.
    ''' </summary>
    Private Function FindAll(ByVal root As AutomationElement, ByVal ctrlType As ControlType, ByVal className As String, ByVal elementName As String, ByVal elementId As String, ByVal childrenScope As Boolean) As AutomationElementCollection
        Try
            Dim conditions As New List(Of Condition)

            If ctrlType IsNot Nothing Then
                Dim ctrlCondition As Condition = New PropertyCondition(AutomationElement.ControlTypeProperty, ctrlType)
                conditions.Add(ctrlCondition)
            End If

            If className IsNot Nothing Then
                Dim classCondition As Condition = New PropertyCondition(AutomationElement.ClassNameProperty, className)
                conditions.Add(classCondition)
            End If

            If elementName IsNot Nothing Then
                Dim nameCondition As Condition = New PropertyCondition(AutomationElement.NameProperty, elementName)
                conditions.Add(nameCondition)
            End If

            If elementId IsNot Nothing Then
                Dim idCondition As Condition = New PropertyCondition(AutomationElement.AutomationIdProperty, elementId)
                conditions.Add(idCondition)
            End If
            Dim scope As TreeScope = CType(IIf(childrenScope, TreeScope.Children, TreeScope.Descendants), TreeScope)
            Dim andCondition As AndCondition = New AndCondition(conditions.ToArray)
            With root
                Return .FindAll(scope, andCondition)
            End With
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

#End Region

End Class
