' Runs one graded PowerPoint exercise through the lifecycle phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each driven by helpers under My.Component and each returning a
' ReadyState. Init copies the source file into the working folder and opens it, InitComplete tags
' the slide master designs and saves, PreTest checks the presentation, Test grades it from design
' names and tag counts, and TestComplete restores settings and closes files. The phases share
' state through fields: userParameters is saved in PreInit and used in Init and TestComplete,
' workingPresentation is opened in Init and used by every later phase, and shapeCount is set in
' InitComplete and read in Test. The phases must therefore run in that order.
#Region "Imports"
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
#End Region

''' <summary>
''' Every phase except Test hands over to the base model's method of the same name once its own
''' steps succeed; Test returns its own ReadyState instead.
''' </summary>
Friend Class AU2x6505
    Inherits AssignedUnitModel

#Region "Declarations"

    ''' <summary>
    ''' One error number per phase, written into ErrorNumber of the WindowsApplicationException that
    ''' wraps any other exception raised in that phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6505_PreInit_Error = 22492925
        AU2x6505_Init_Error = 22492926
        AU2x6505_InitComplete_Error = 22492927
        AU2x6505_PreTest_Error = 22492928
        AU2x6505_Test_Error = 22492929
        AU2x6505_TestComplete_Error = 22492930
    End Enum

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Backed by pioPaths, which is not declared here and so comes from AssignedUnitModel; every
    ''' path lookup in the phases goes through it.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by PreInit and handed to SaveParamPresentation, Init.FinalTasks and the TestComplete
    ''' restore calls, so PreInit must run before those phases.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Set in InitComplete from TagDesignSM and passed back to CheckDesignSM in Test, so Test
    ''' depends on InitComplete having run.
    ''' </summary>
    Private shapeCount As Integer

    ''' <summary>
    ''' Opened in Init, reset to Nothing in TestComplete's Finally block, so after TestComplete it
    ''' can be used again only once Init has reopened it.
    ''' </summary>
    Private workingPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Methods"

    ''' <summary>
    ''' Each check returns its ReadyState at once when it is not Ok, so later steps, including
    ''' saving the user profile, are skipped and MyBase.PreInit is not reached.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Initialisation
        Call Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim state As AssignedUnit.ReadyState

            ' The installed check runs before the dialog box check, and both run before
            ' CommonTasks touches the application.
            state = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return state
            End If

            state = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return state
            End If

            'Initialisation des taches Base
            Call My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            'Sauvegarde du profil utilisateur
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Initialisation des taches Finales
            state = My.Component.PreInit.FinalTasks(Me.Resources)
            ' By this point userParameters already holds the saved application profile, even if
            ' FinalTasks now fails and the method returns early.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return state
            End If

        Catch excepWin As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown with Throw, so
            ' their original error number and stack are kept and not wrapped a second time.
            Call Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number, logged through
            ' Trace.TraceError, and the end trace is written before it is thrown.
            Dim excepWinApp As New Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            excepWinApp.ErrorNumber = enuExceptionNumber.AU2x6505_PreInit_Error

            Trace.TraceError("Error : " & excepWinApp.ToString)
            Call Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw excepWinApp
        End Try
        ' The end trace is written only on the success path; each early return and catch writes
        ' its own, so every exit is traced once.
        Call Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")

        'Fin : On appelle la methode PreInit de la base pour qu'elle fasse ce qu'elle doit faire
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' The working copy of the presentation is created and opened here; every later phase reads
    ''' workingPresentation, so a failure here leaves them without a document.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        'Initialisation
        Call Tracehelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim filesInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfo As Client.Plugin.Base.Component.FolderInfos
        Try
            Dim state As AssignedUnit.ReadyState

            'Initialisation des taches Base
            state = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "Init")
                Return state
            End If

            'Copie du presentation a travailler dans le repertoire working
            folderInfo = New Client.Plugin.Base.Component.FolderInfos
            ' Source is Paths.SourceFilePath and destination is the working folder resolved from
            ' the resources, so the copy lands where WorkingFile later looks for it.
            With folderInfo
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            End With
            ' The resource key File_DestinationName_1 names the copied file; the same key is used
            ' to open it below and again in PreTest, so all three must agree.
            filesInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(Item:=filesInfos)
            ' The copy must finish before Open, because Open reads the file from the working
            ' folder.
            Call Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo, False)

            'Pour ne pas avoir de pb de passage et premier plan
            Call My.Component.ApplicationManager.Application.Activate()
            'Ouverture de la presentation
            Me.workingPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' Open was asked for a read-write, titled presentation with a window; the window is
            ' maximized only when Open returned an object, so the null case skips it without
            ' raising here.
            If Me.workingPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde du profil Presentation 
            Call My.Component.Init.SaveParamPresentation(Me.userParameters)

            'Initialisation des taches Finales
            Call My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch exceptionWinApp As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exceptionWinApp As New Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exceptionWinApp.ErrorNumber = enuExceptionNumber.AU2x6505_Init_Error

            Trace.TraceError("Error : " & exceptionWinApp.ToString)
            Call Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw exceptionWinApp

        Finally
            ' The locals are cleared on every exit, including early returns and rethrows.
            folderInfo = Nothing
            filesInfos = Nothing
        End Try
        Call Tracehelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Works on the active window and ActivePresentation, not on workingPresentation directly, so
    ''' it relies on the presentation opened in Init still being the active one.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim tagTool As New Tools.Tag

        Call Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            'Initialisation des taches Base
            Call My.Component.InitComplete.CommonTasks(Me.workingPresentation)

            'SLIDE SCHEMA POUR CONFIGURER LES OPTIONS
            'Entrer en mode design
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewSlideMasterView")
            ' si SlideMaster absent ou schéma absent ou sans mention spécifique montre comme r1 alors shapecount = 0, si schéma avec les mentions adequat shapecount = nb format animé
            Me.shapeCount = tagTool.TagDesignSM(My.Component.ApplicationManager.Application.ActivePresentation, 0)
            ' si layout absent ou sans mention spécifique setup montre comme r1 alors nblayout = 0, sinon nblayout = nb layout ayant la mention dans sldsetup
            tagTool.TagDesignLayoutSM(My.Component.ApplicationManager.Application.ActivePresentation, 0, 0)
            ' Saves the active presentation through the ribbon command, so the tags written by
            ' TagDesignSM and TagDesignLayoutSM are stored in the working file before PreTest.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Initialisation des taches Finales
            Dim state As AssignedUnit.ReadyState
            ' Only this step returns a ReadyState here; CommonTasks and the tagging calls report
            ' problems only by throwing.
            state = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return state
            End If

        Catch exceptionWinApp As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim excepWinApp As New Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            excepWinApp.ErrorNumber = enuExceptionNumber.AU2x6505_InitComplete_Error

            Trace.TraceError("Error : " & excepWinApp.ToString)
            Call Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw excepWinApp
        Finally
            tagTool = Nothing
        End Try
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' The checks run in a fixed order and the first one that is not Ok ends the phase with its
    ''' state, so for example a failing TagOk means SlidesOk and FinalTasks never run.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        'Initialisation
        Call Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim state As AssignedUnit.ReadyState

            'Initialisation des taches Base
            state = My.Component.PreTest.CommonTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'Pour ne pas avoir de pb de passage et premier plan
            Call My.Component.ApplicationManager.Activate(False)

            'Récupération de la présentation a présenter
            state = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.workingPresentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' GetPresentation receives workingPresentation and the same destination file name used
            ' in Init, so both phases refer to one working file.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'Attendre la validation de l'utilisateur avant de lancer PreTest()
            state = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.workingPresentation)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.TagOk(Me.Resources, Me.workingPresentation)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            ' SlidesOk is given the literal 5 together with the working presentation; a result
            ' other than Ok stops PreTest there.
            state = My.Component.PreTest.SlidesOk(Me.Resources, Me.workingPresentation, 5)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

            'Initialisation des taches Finales
            state = My.Component.PreTest.FinalTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return state
            End If

        Catch excepWin As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim excepWinApp As New Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            excepWinApp.ErrorNumber = enuExceptionNumber.AU2x6505_PreTest_Error

            Trace.TraceError("Error : " & excepWinApp.ToString)
            Call Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw excepWinApp
        End Try
        Call Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the working presentation and always returns Ok unless an exception is thrown; the
    ''' verdict goes into result.Score and result.Message, with 0 for any failed rule and 100 only
    ''' when every rule passes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim designM1 As Design = Nothing
        Dim designM2 As Design = Nothing
        Dim tagTool As New Tools.Tag
        Dim nbtag As Integer = 0
        Dim flagCustomLayout As Boolean = False

        Call Tracehelp.DebutTrace(Me.GetType().ToString, "Test")
        ' result is replaced at the start, so a caller never sees a Result left from an earlier
        ' call, even when a later step throws.
        result = New AssignedUnit.Result
        Try
            ' Exactly two designs are required: three or more gives Html_Response_A, and one or
            ' none falls to the next check and gives Html_Response_E.
            If Me.workingPresentation.Designs.Count > 2 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Call Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Me.workingPresentation.Designs.Count < 2 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Call Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Both names are compared case-insensitively against resource values, and design 1
            ' must match Var_Master1 while design 2 matches Var_Master2; swapped names fail with
            ' Html_Response_A. And is not short-circuit, so both comparisons are always evaluated.
            If Me.workingPresentation.Designs.Item(1).Name.ToLower = Me.Resources.GetStringValue("Var_Master1").ToLower And Me.workingPresentation.Designs.Item(2).Name.ToLower = Me.Resources.GetStringValue("Var_Master2").ToLower Then
                designM1 = Me.workingPresentation.Designs.Item(1)
                designM2 = Me.workingPresentation.Designs.Item(2)
            Else
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Call Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Teste du SlideMaster
            If tagTool.CheckDesignSM(Me.workingPresentation, Me.shapeCount, 0).SlideMasterOk = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Call Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' flagCustomLayout starts False and is read after the call, so only
            ' CountTaginCustomLayout can turn it True; when it does the answer is Html_Response_B
            ' before the tag count is looked at.
            nbtag = tagTool.CountTaginCustomLayout(designM1, flagCustomLayout)
            If flagCustomLayout Then
                'Le desig n'est pas applique a tous les layouts
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Call Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Tag counts for the first design are graded in this order: 16 gives Html_Response_C,
            ' any other value except 2 gives Html_Response_D, and only a count of exactly 2 goes
            ' on to the second design.
            If nbtag = 16 Then
                'Les deux designes ont ete appliques a tous les layouts
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Call Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If nbtag <> 2 Then 'taches pas configurees comme voulu, entre 1 et 15 à l'exeption de 2
                'mauvaise configuration du style
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Call Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'win
            nbtag = tagTool.CountTaginCustomLayout(designM2, False)
            ' The second count passes a literal False as the flag, so no layout flag is read back;
            ' with design 1 at 2 tags and design 2 at 16, the score becomes 100, while 2 and 15
            ' give Html_Response_E.
            If nbtag <> 16 Then
                'mauvaise observation faite
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Call Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch excepWin As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            Dim excepWinApp As New Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            excepWinApp.ErrorNumber = enuExceptionNumber.AU2x6505_Test_Error
            Trace.TraceError("Error : " & excepWinApp.ToString)
            Call Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw excepWinApp

        Finally
            ' The COM Design references and the helper are cleared on every exit, including the
            ' early graded returns.
            tagTool = Nothing
            designM1 = Nothing
            designM2 = Nothing
        End Try
        Call Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the user profile and closes working files; each failing step returns its own state,
    ''' and workingPresentation is cleared in every case.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Call Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim state As AssignedUnit.ReadyState

            'Initialisation des taches Base
            state = My.Component.TestComplete.CommonTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, files in the working and template folders are
                ' closed first; if that close fails, its state is returned instead of the original
                ' one, and the application profile is restored on both paths.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Call My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Call Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                Call My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Call Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

            'Fermeture de la presentation
            Call My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)
            ' Presentation settings are restored before the working file is closed, since they are
            ' applied to the open presentation.
            Call My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermeture des fichiers diverses
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

            'restaure le profil utilisateur
            Call My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
            'Ferme tous les fichiers ouverts dans les dossiers de travail
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

            'Fermer l'application si présentation invisible
            Call My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Initialisation des taches Finales
            state = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

        Catch excepWin As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim excepWinApp As New Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            excepWinApp.ErrorNumber = enuExceptionNumber.AU2x6505_TestComplete_Error

            Trace.TraceError("Error : " & excepWinApp.ToString)
            Call Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw excepWinApp

        Finally
            ' Cleared on every exit, including the early returns and exceptions above, so the
            ' presentation reference never outlives this phase.
            workingPresentation = Nothing
        End Try
        Call Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
