' Runs one Word exercise through the base unit's lifecycle: PreInit, Init, InitComplete, PreTest,
' Test, then TestComplete. PreInit checks the application, empties a folder and keeps the user's
' settings in userParameters. Init copies the exercise file into the working folder, opens it into
' document and reads those settings. InitComplete forces print layout and changes a best-fit zoom
' to full page, so the learner must choose best fit again to score 100 in Test. TestComplete
' restores the settings and closes the files. Each phase wraps unexpected errors in a
' WindowsApplicationException carrying that phase's error number.
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' The fields are shared across phases: userParameters is filled in PreInit and read in Init and
''' TestComplete, and document is set in Init, used in PreTest and released at the end of Test.
''' </summary>
Friend Class AU3x8117
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Description of the possible exceptions that can be generated.
    ''' </summary>
    ''' <remarks>
    ''' The exception numbers are assigned as follows :
    ''' Composante * 256 + ressource * 8 + exception
    ''' </remarks>
    Private Enum enuExceptionNumber As Integer
        ' ReSharper disable InconsistentNaming
        ''' <summary>
        '''             Une erreur est survenue durant la phase de pré - initialisation de la classe
        ''' </summary>
        AU3x8117_PreInit_Error = 74521332
        ''' <summary>
        '''             Une erreur est survenue durant la phase d'initialisation de la classe
        ''' </summary>
        AU3x8117_Init_Error = 74521333
        ''' <summary>
        '''             Une erreur est survenue durant la phase de complétion de l'initialisation de la classe
        ''' </summary>
        AU3x8117_InitComplete_Error = 74521334
        ''' <summary>
        '''             Une erreur est survenue durant la phase de pré - test de la classe
        ''' </summary>
        AU3x8117_PreTest_Error = 74521335
        ''' <summary>
        '''             Une erreur est survenue durant la phase du test de la classe
        ''' </summary>
        AU3x8117_Test_Error = 74521336
        ''' <summary>
        '''             Une erreur est survenue durant la phase de fin du test de la classe
        ''' </summary>
        AU3x8117_TestComplete_Error = 74521337
        ' ReSharper restore InconsistentNaming
    End Enum

#End Region

#Region "Privates Variables"

    ' ReSharper disable InconsistentNaming
    Private userParameters As Tools.UserParameters
    ' ReSharper restore InconsistentNaming
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region "Overrides Properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Protected Properties"
    ''' <summary>
    ''' Les chemins d'accès à des dossiers spécifiques
    ''' </summary>
    ''' <value>Responsable</value>
    ''' <remarks></remarks>
    Protected Property Paths As Component.Paths
        Get
            ' Casts the base class's PioPaths to Component.Paths, so the object stored there must
            ' be a Component.Paths or the cast throws.
            Return CType(PioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            ' Writes through to the base storage, so the base class and this class see the same
            ' paths object.
            PioPaths = value
        End Set
    End Property
#End Region

#Region "Overrides"

    ''' <summary>
    ''' Each step that returns a non-Ok state stops the phase at once, and only a full pass falls
    ''' through to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Vérification de l'application
            Dim ActionResult As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' If the application check fails, the folder is not emptied and userParameters is not
            ' filled, so it keeps any earlier value, or Nothing on a first run.
            If Not (ActionResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ActionResult
            End If

            'Vidage du dossier
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))

            'Sauvegarde des parametres utilisateur
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' These saved settings are passed to SaveParamDocument in Init and to
            ' RestoreParamDocument and RestoreUserParameters in TestComplete, so PreInit must
            ' succeed before those phases run.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch exceptionActionResult As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the phase's own number so the caller always
            ' receives a WindowsApplicationException, with the original kept as the inner
            ' exception.
            Dim exceptionActionResult As New _
                WindowsApplicationException(
                    "Une erreur est survenue durant la phase de pré - initialisation de la classe : " &
                    Me.GetType().ToString(), ex)
            exceptionActionResult.ErrorNumber = enuExceptionNumber.AU3x8117_PreInit_Error
            Trace.TraceError("Error : " & exceptionActionResult.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exceptionActionResult
        End Try
        ' Every exit path writes exactly one FinTrace, which keeps each DebutTrace matched in the
        ' trace log.
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' fileInfos is declared outside the Try so the Finally block can clear it whether the copy
    ''' succeeds or throws.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            'Copy the file - Le dossier de travail est répertorié dans Paths.WorkingFolder

            Dim folderToCopy As New Client.Plugin.Base.Component.FolderInfos()
            ' The copy runs from the shared source path into this unit's working folder, and the
            ' opened document is the copy, not the source file.
            folderToCopy.SourceFolder = Paths.SourceFilePath
            folderToCopy.DestinationFolder = Paths.WorkingFolder(Resources)

            ' The destination name comes from the File_DestinationName_1 resource, and PreTest
            ' rebuilds the same working-file path from that key, so both must keep naming the same
            ' file.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            folderToCopy.FileInfosList.Add(fileInfos)

            ' The copy has to finish before Documents.Open below, which opens the file at its
            ' destination path.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderToCopy)

            'Open the file
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            'Activation of the current document
            document.Activate()

            'Keep the initial view mode if the view mode isn't normal
            My.Component.Init.ManageInitialView(Paths)

            'Sauvegarde de paramètres du document
            My.Component.Init.SaveParamDocument(userParameters)

            ' Runs only after the document is open, activated and its settings saved, because any
            ' exception before this point skips the remaining steps.
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch exceptionActionResult As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exceptionActionResult As New _
                WindowsApplicationException(
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " &
                    Me.GetType().ToString(), ex)
            exceptionActionResult.ErrorNumber = enuExceptionNumber.AU3x8117_Init_Error
            Trace.TraceError("Error : " & exceptionActionResult.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exceptionActionResult
        Finally
            ' Runs on success and on failure, and only clears the local reference, not the copied
            ' file.
            fileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Switches the active window to print layout whatever view the learner had.
            My.Component.ApplicationManager.Application.ActiveWindow.View.Type =
                Microsoft.Office.Interop.Word.WdViewType.wdPrintView
            ' Only a best-fit zoom is changed. For example, best fit becomes full page, so Test
            ' scores 0 until the learner selects best fit again, while any other zoom is left as
            ' it was and also scores 0.
            If My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Zoom.PageFit =
               Microsoft.Office.Interop.Word.WdPageFit.wdPageFitBestFit Then
                My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Zoom.PageFit =
                    Microsoft.Office.Interop.Word.WdPageFit.wdPageFitFullPage
            End If

        Catch exceptionActionResult As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exceptionActionResult As New _
                WindowsApplicationException(
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " &
                    Me.GetType().ToString, ex)
            ' The message text matches the one used in Init, so this error number is what tells an
            ' InitComplete failure apart.
            exceptionActionResult.ErrorNumber = enuExceptionNumber.AU3x8117_InitComplete_Error
            Trace.TraceError("Error : " & exceptionActionResult.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw exceptionActionResult
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Verifies if the views are correct
    ''' </summary>
    ''' <returns><see cref="AssignedUnit.ReadyState.Ok" /></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Runs five checks in order and returns the first result that is not Ok, so later checks
        ' are never reached once one check fails.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            'Mettre à vrai si l'on gère le mode révision
            Dim actionResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If Not (actionResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return actionResult
            End If

            ' Brings the Word application forward before GetDocument, which receives the document
            ' field together with the working-file path built from the same resource key used in
            ' Init.
            My.Component.ApplicationManager.Activate()
            actionResult = My.Component.PreTest.GetDocument(Resources, document,
                                                            Paths.WorkingFile(Resources,
                                                                              Resources.GetStringValue(
                                                                                  "File_DestinationName_1")),
                                                            Paths)
            If Not (actionResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return actionResult
            End If

            'Verification du document actif
            actionResult = My.Component.PreTest.IsDocumentActive(Resources, document)
            If Not (actionResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return actionResult
            End If

            'Verification du mode d'affichage
            actionResult = My.Component.PreTest.ViewIncorrect(Resources)
            If Not (actionResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return actionResult
            End If

            'verifie si les signets (raccourcis) existe dans le document
            actionResult = My.Component.PreTest.BookmarkExists(Resources, document, New [String]() {"e01"})
            If Not (actionResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return actionResult
            End If
        Catch exceptionActionResult As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exceptionActionResult As New _
                WindowsApplicationException(
                    "Une erreur est survenue durant la phase de pré-test de la classe : " &
                    Me.GetType().ToString, ex)
            exceptionActionResult.ErrorNumber = enuExceptionNumber.AU3x8117_PreTest_Error
            Trace.TraceError("Error : " & exceptionActionResult.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw exceptionActionResult
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' The base PreTest is reached only when all five checks returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Evaluates the incorrectView
    ''' </summary>
    ''' <param name="result"><see cref="AssignedUnit.Result"/></param>
    ''' <returns><see cref="AssignedUnit.ReadyState.Ok"/></returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' The ByRef result gets a new object before the Try, so the caller holds a fresh result
        ' even when a later step throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            'No parameter to test

            If Not (My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Zoom.PageFit =
                        Microsoft.Office.Interop.Word.WdPageFit.wdPageFitBestFit) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                ' This early return still goes through the Finally block, so document is released
                ' on the failing path too.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch exceptionActionResult As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exceptionActionResult As New _
                WindowsApplicationException(
                    "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            exceptionActionResult.ErrorNumber = enuExceptionNumber.AU3x8117_Test_Error
            Trace.TraceError("Error : " & exceptionActionResult.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw exceptionActionResult
        Finally
            ' Clears the document reference on every exit from Test, and TestComplete does not
            ' read it afterwards.
            document = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes Init in order: document settings, the working file, other open files, user settings,
    ''' the working folders, then final tasks. Each non-Ok result stops the sequence and is
    ''' returned.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'Gestion du mode révision
            Dim returnValue As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            ' When CommonTasks returns None, the working folders are closed and emptied before
            ' returning. Any other non-Ok state is returned with no cleanup, and if the cleanup
            ' itself is not Ok its result is returned instead of the original.
            If Not (returnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If returnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Si une erreur se produit, refermer tous les fichiers ouvert et vider les dossiers utilisateur
                    '(Fichier utilisateurs,...)
                    Dim actionLocal As AssignedUnit.ReadyState =
                            My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources),
                                                                                Paths(Resources), Resources)
                    If Not (actionLocal.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return actionLocal
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return returnValue
            End If
            'Restauration des paramètres de document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Fermer les fichiers de l'unité actuelle
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Unlike CloseWorkingFile just above, this call's result is checked, and a non-Ok
            ' value ends TestComplete here.
            returnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not (returnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnValue
            End If
            'Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'fermer les fichiers des dossiers de travail
            returnValue =
                My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources),
                                                                    Paths(Resources), Resources)
            If Not (returnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return returnValue
            End If

            ' FinalTasks runs only after every earlier cleanup step returned Ok.
            returnValue = My.Component.TestComplete.FinalTasks(Resources)
            If Not (returnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnValue
            End If

        Catch exceptionActionResult As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exceptionActionResult As New _
                WindowsApplicationException(
                    "Une erreur est survenue durant la phase du testcomplete de la classe : " &
                    Me.GetType().ToString, ex)
            exceptionActionResult.ErrorNumber = enuExceptionNumber.AU3x8117_TestComplete_Error
            Trace.TraceError("Error : " & exceptionActionResult.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw exceptionActionResult
        End Try
        ' Control reaches the base TestComplete only when no step returned early or threw.
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
