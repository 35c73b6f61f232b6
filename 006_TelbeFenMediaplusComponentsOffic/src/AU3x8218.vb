' Drives one Word exercise through the assigned-unit lifecycle. PreInit validates the application,
' empties the export folder and captures the user's Word settings. Init copies the exercise file
' into the working folder and opens that copy, and InitComplete moves the view to bookmark t01.
' PreTest checks that Word, the document and its bookmarks are ready, and TestComplete restores
' settings and closes files. The userParameters field filled in PreInit is read by Init and
' TestComplete, and the document field opened in Init is handed to the PreTest checks, so those
' phases depend on running after the ones that fill these fields. Every phase uses the same error
' scheme: a WindowsApplicationException passes through unchanged, while anything else is wrapped
' with a phase-specific error number, logged and rethrown, and the trace is closed on every exit
' path.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Friend Class AU3x8218
    Inherits AssignedUnitModel

#Region " Déclarations  "
    'Déclaration des variables:
    Dim userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.UserParameters
    Dim documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Set by Init from Documents.Open and Nothing until then; PreTest passes it to GetDocument and
    ''' IsDocumentActive.
    ''' </summary>
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing

    'Opérations et Propriétés (Read-Only) Public(Shared):
#Region "Guid"
    Public Overrides ReadOnly Property Guid() As System.Guid
    Get
            Return Nothing

    End Get
    End Property
#End Region 'Guid
#End Region 'Déclarations Public

#Region " Déclarations Protégées  "
    'Opérations et Propriétés (Read-Write) internes au Composant et aux Assemblés héritées:
#Region "Paths"
    ''' <summary>
    ''' Shadows hides any inherited member named Paths, so code in this class reads and writes
    ''' pioPaths through this typed property; every folder and file location used below is derived
    ''' from it together with Resources.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
    Get
        Return pioPaths
    End Get
    Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        pioPaths = Value
    End Set
    End Property
#End Region 'Paths
#End Region 'Déclarations Protégées

#Region " Implémentation de l'interface IscormUnit "
#Region "PreInit "
    ''' <summary>
    ''' Voir la documentation sur la Base.
    ''' </summary>   
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim currentReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' If the application check returns anything other than Ok, that state is returned at
            ' once, so the folder purge, the common tasks and the capture of user parameters are
            ' all skipped and userParameters keeps whatever value it had.
            currentReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not currentReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentReadyState
            End If
            ' purge le dossier d'exportation:
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.SourceFolder(Resources, False))

            ' Exécute les tâches communes :
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            ' The captured settings are kept in a field because Init writes them into the document
            ' and TestComplete restores them; if PreInit never reached this line, those calls
            ' receive Nothing.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows the application exception unchanged, keeping its own error
            ' number and stack trace instead of wrapping it a second time.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and keeps the original exception as
            ' its inner exception, so the cause stays available to whoever catches it.
            Dim waex As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x8218_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " + waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw waex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base implementation supplies the final ready state only after every step above has
        ' succeeded.
        Return MyBase.PreInit
    End Function 'PreInit
#End Region 'PreInit

#Region "Init"
    ''' <summary>
    ''' Voir la documentation de la base.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can release it on both the success
        ' path and the failure path.
        Dim fi As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            Dim foi As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            foi.SourceFolder = Paths.SourceFilePath
            foi.DestinationFolder = Paths.WorkingFolder(Me.Resources)
            ' The file named by File_SourceName_1 is copied from the source path into the working
            ' folder under the name File_DestinationName_1, so the exercise runs on a copy and the
            ' source file is left as it was.
            fi = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foi.FileInfosList.Add(fi)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foi)


            'Démarre Word :
            document = My.Component.ApplicationManager.Application.Documents.Open(FileName:=Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The copy is activated before ManageInitialView and SaveParamDocument, and neither of
            ' those calls is passed the document itself.
            document.Activate()
            My.Component.Init.ManageInitialView(Paths)

            ' Writes the parameters captured in PreInit; if PreInit returned early, userParameters
            ' is Nothing at this point.
            My.Component.Init.SaveParamDocument(userParameters)


            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x8218_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " + waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw waex
        Finally
            fi = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function 'Init
#End Region 'Init

#Region "InitComplete"
    ''' <summary>
    ''' Scrolls the opened document and then moves the selection to bookmark t01, which is one of
    ''' the three bookmarks that PreTest later requires.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' A new Tools.Common is created on each call, and its PageScroll(2) runs before the GoTo,
        ' so the bookmark jump is the last step that sets the selection.
        Dim common As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try


            common.PageScroll(2)
            ' GoTo with wdGoToBookmark moves the insertion point to bookmark t01; any exception
            ' Word raises here is wrapped with the InitComplete error number.
            My.Component.ApplicationManager.Application.Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t01")

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim waex As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x8218_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw waex

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function 'InitComplete
#End Region 'InitComplete

#Region "PreTest"
    ''' <summary>
    ''' Voir la documentation de la base.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim currentReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' The checks run in a fixed order, and the first state that is not Ok is returned
            ' immediately, so each later check runs only after all earlier ones have passed.
            currentReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If Not currentReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            ' Rend Word "actif":
            My.Component.ApplicationManager.Activate()

            ' The working-file path is rebuilt from File_DestinationName_1, the same name Init
            ' used, so the lookup targets the copy that Init opened.
            currentReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not currentReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If
            currentReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If Not currentReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If Not currentReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            ' All three bookmarks, e01, s01 and t01, must be present; t01 is also the bookmark
            ' InitComplete jumped to.
            currentReadyState = My.Component.PreTest.BookmarkExists(Resources, document, {"e01", "s01", "t01"})
            If Not currentReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim waex As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x8218_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " + waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw waex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function 'PreTest
#End Region 'PreTest

#Region "TestComplete"
    ''' <summary>
    ''' Voir la documentation de la base.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim currentReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Exécute les tâches communes et restaure les paramétres de style et de style rapide :
            currentReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            ' A non-Ok result ends the method here; when the state is None, which the code
            ' describes as a post-test failure, the working folder and the source folder are
            ' closed first.
            If Not currentReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If currentReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then 'Echec lors du poste test.
                    ' If this cleanup fails as well, its state is returned in place of the None
                    ' state, so the caller sees the closing failure.
                    Dim closeReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.SourceFolder(Me.Resources, False), Me.Resources)
                    If Not closeReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState

                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Otherwise the original CommonTasks state is returned, whether or not the cleanup
                ' ran.
                Return currentReadyState
            End If

            ' Document parameters are restored while the working file is still open, mirroring
            ' SaveParamDocument in Init, and only then is that file closed.
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            'Fermature du fichier ouvert par défaut :
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' CloseOtherFiles is the first closing step in this sequence whose returned state can
            ' stop it.
            currentReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not currentReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

            'Code de restauration séquence propre :
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The same folder pair as in the failure branch above is closed here on the success
            ' path, after the user parameters have been restored.
            currentReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.SourceFolder(Me.Resources, False), Me.Resources)
            If Not currentReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

            ' FinalTasks runs last, so it executes only when every restore and close step before
            ' it has returned Ok.
            currentReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If Not currentReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x8218_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw waex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function 'TestComplete
#End Region 'TestComplete

#End Region 'Implémentation de l'interface IscormUnit 

#Region " Codes d'exceptions "
    ''' <summary>
    ''' Error numbers count up by one from the first value: PreInit is 74521474, Init 74521475,
    ''' InitComplete 74521476, PreTest 74521477, Test 74521478 and TestComplete 74521479.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8218_PreInit_Error = 74521474
        AU3x8218_Init_Error
        AU3x8218_InitComplete_Error
        AU3x8218_PreTest_Error
        AU3x8218_Test_Error
        AU3x8218_TestComplete_Error
    End Enum
#End Region 'Codes d'exceptions
End Class 'AU3x8218
