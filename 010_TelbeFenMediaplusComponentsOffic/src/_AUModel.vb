' Runs one Excel exercise through the base class's phases. PreInit checks the application and
' saves user parameters, Init copies the workbook into the working folder and opens it,
' InitComplete saves it, PreTest runs readiness checks, Test scores, and TestComplete closes files
' and restores parameters. The only state kept is savedUserParameters, written in PreInit and read
' in TestComplete. Every phase returns the first non-Ok ReadyState it meets and calls the base
' implementation only when all its steps pass. Each phase rethrows WindowsApplicationException
' unchanged and wraps any other exception in one, tracing both.
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component

Friend Class _AUModel
    Inherits AssignedUnitModel
    Private Enum enuExceptionNumber
        A_Supprimer = 1

    End Enum

    ''' <summary>
    ''' Set near the end of PreInit and handed to RestoreUserParameters in TestComplete; if PreInit
    ''' failed before that assignment, TestComplete passes Nothing.
    ''' </summary>
    Private savedUserParameters As UserParameters

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the base pioPaths with the Component.Paths type. Its default indexer
    ''' Paths(Resources) gives the working folder that Init copies into and that PreTest and
    ''' TestComplete read, so both phases look at the same location.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Stops at the first gate: a non-Ok result from IsValidApplication is returned as is, and the
    ''' base PreInit runs only after CommonTasks and the parameter save both finish.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            '============================================================
            ' A INTEGRER DANS LE MODELE
            ' L'utilisation de cette méthode permettra à Mediaplus de tester si le logiciel est installé sur le poste
            '============================================================
            Dim state As Client.Plugin.Base.AssignedUnit.ReadyState
            state = My.Component.PreInit.IsValidApplication(Me.Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return state
            End If

            '-----------------------------------------------
            'Save informations in userparameters
            '------------------------------------------------
            Dim applicationProcessName As String = Me.Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            ' au101 is passed in as Nothing and is not read again in this method.
            My.Component.PreInit.CommonTasks(applicationProcessName, au101)

            ' Must run before TestComplete, which restores these values once the exercise ends.
            Me.savedUserParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex2 As Exception
            Dim newEx As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex2)
            Trace.TraceError("Error : " & CType(newEx, Exceptions.BaseException).ToString())
            ' MyBase.GetType returns the same runtime type as Me.GetType, so the end trace names
            ' the same class as the start trace.
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source workbook into the working folder under its destination name, opens that
    ''' copy in Excel, activates it and maximizes its window before calling the base Init.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim infosFolder As Client.Plugin.Base.Component.FolderInfos, infosFile1 As Client.Plugin.Base.Component.FileInfos

        Try
            '------------------------------------------------------------------------------------
            ' Récupération des fichiers sources
            ' PROGRAM FILES -> EDITIONS JALRALOR -> MEDIA+ -> DATA -> FICHIERS PEDAGOGIQUES -> _COMMON -> TEXTES -> TEMPLATES
            '------------------------------------------------------------------------------------
            'Copie des fichiers sources dans les dossiers de travail
            '------------------------------------------------------------------------------------
            infosFolder = New Client.Plugin.Base.Component.FolderInfos()
            ' The source is the shared source folder, and the destination is the working folder
            ' resolved from the resources. FileCopy processes every entry in FileInfosList, which
            ' here holds exactly one file.
            infosFolder.SourceFolder = Me.Paths.SourceFilePath
            infosFolder.DestinationFolder = Me.Paths(Me.Resources)
            infosFile1 = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                                    Me.Resources.GetStringValue("File_DestinationName_1"))
            infosFolder.FileInfosList.Add(infosFile1)
            Client.Plugin.Base.Component.FileSystem.FileCopy(infosFolder)

            '------------------------------------------------------------------------------------
            ' Ouverture des documents dans le dossier data
            '------------------------------------------------------------------------------------
            Dim openedWorkbook As Microsoft.Office.Interop.Excel.Workbook
            ' Builds the same absolute path that PreTest later passes to GetWorkBook: the working
            ' folder joined with File_DestinationName_1. If the two ever differ, PreTest will look
            ' for a different file than the one opened here.
            openedWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(infosFolder.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' Activating makes this workbook own Excel's ActiveWindow, and that is the window
            ' maximized just below.
            CType(openedWorkbook, Microsoft.Office.Interop.Excel._Workbook).Activate()
            If Not (openedWorkbook Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "Init")
            Throw
        Catch ex2 As Exception
            Dim newEx As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString(), ex2)
            Trace.TraceError("Error : " & CType(newEx, Exceptions.BaseException).ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "Init")
            Throw newEx
        Finally
            infosFile1 = Nothing
            infosFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves whichever workbook is active, normally the copy that Init opened. The count guard
    ''' skips the save when Excel has no workbook open, because ActiveWorkbook is then Nothing.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
            Throw
        Catch ex2 As Exception
            Dim newEx As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString(), ex2)
            Trace.TraceError("Error : " & CType(newEx, Exceptions.BaseException).ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs readiness checks in a fixed order, and the first non-Ok state ends the phase. The
    ''' sequence is common tasks, edit mode, locating the working workbook, hidden state, active
    ''' state, sheet count and the comment in A1. pathWorkbook is given to GetWorkBook, and the
    ''' later checks receive whatever it holds after that call.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Dim state As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pathWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            '------------------------------------------------------------------------------------
            ' Méthodes AVANT tests (Cf common ou autre)
            '------------------------------------------------------------------------------------
            state = My.Component.PreTest.CommonTasks(Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return state
            End If

            ' Excel is brought forward after the common checks pass and before the edit-mode check
            ' runs.
            My.Component.ApplicationManager.Activate()

            state = My.Component.PreTest.IsInEditMode(Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return state
            End If

            ' The path rebuilt here must match the one Init opened, or the workbook lookup will
            ' point at another file.
            state = My.Component.PreTest.GetWorkBook(Resources, pathWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))), Paths)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsWorkBookActive(Resources, pathWorkbook)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsSheetNumberOK(Resources, pathWorkbook, 0)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsCommentOK(Resources, pathWorkbook, 1, "A1")
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return state
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
            Throw
        Catch ex2 As Exception
            Dim newEx As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString(), ex2)
            Trace.TraceError("Error : " & CType(newEx, Exceptions.BaseException).ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
            Throw newEx
        Finally
            ' Releases the workbook reference whether the checks pass, fail or throw.
            pathWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Replaces any incoming result with a new one and always records a score of 100 with the
    ''' well-done message. It returns Ok directly without calling the base Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Dim app As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test")
            Throw
        Catch ex2 As Exception
            Dim newEx As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString(), ex2)
            Trace.TraceError("Error : " & CType(newEx, Exceptions.BaseException).ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test")
            Throw newEx
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup runs in a fixed order: common tasks, edit-mode check, closing the working file,
    ''' closing other files, restoring user parameters and finally closing any files left in the
    ''' product folders. A non-Ok state at any checked step ends the phase before the base
    ''' TestComplete.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Dim state As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            'Test common Tasks
            state = My.Component.TestComplete.CommonTasks(Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks fails with ReadyState None, leftover working files are closed
                ' first. A failed close returns its own state; otherwise the CommonTasks state is
                ' returned below. The base TestComplete is not called on this path.
                If state.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
                Return state
            End If

            ' Reuses the PreTest edit-mode check, so cleanup stops if the user is still editing.
            state = My.Component.PreTest.IsInEditMode(Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
                Return state
            End If

            '------------------------------------------------------------------------------------
            ' Méthodes APRES tests
            ' ATTENTION, si CloseWorkingFile est appelé, s'assurer que classeur est sauvegardés si le test est Ok
            '------------------------------------------------------------------------------------

            'Fermer la session de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' The CloseWorkingFile call above has its return value ignored, so this is the first
            ' cleanup step after the edit check that can stop the sequence.
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
                Return state
            End If

            '-----------------------------------------------
            ' Restore user parameters
            '------------------------------------------------
            My.Component.TestComplete.RestoreUserParameters(Me.savedUserParameters)

            'Fermer tout les fichers d'jalralor si l'utilisateur les a laissés allumés
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            ' User parameters have already been restored by this point, so a failed final close
            ' still leaves them restored.
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
                Return state
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
            Throw
        Catch ex2 As Exception
            Dim newEx As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString(), ex2)
            Trace.TraceError("Error : " & CType(newEx, Exceptions.BaseException).ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function
End Class
