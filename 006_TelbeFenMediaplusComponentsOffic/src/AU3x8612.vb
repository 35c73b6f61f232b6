' Runs one Word document exercise through its lifecycle phases: PreInit, Init, InitComplete,
' PreTest and TestComplete. PreInit checks the application, empties the working folder and saves
' the user parameters. Init copies the source file into that folder and opens the copy in Word.
' InitComplete sets up the view, PreTest checks that the document is still usable, and
' TestComplete restores the saved settings and closes the files. The userParameters and document
' fields carry state between phases, so PreInit must run before Init and TestComplete. Each phase
' rethrows WindowsApplicationException unchanged and wraps any other exception with its own error
' number.
Imports System.Windows.Automation
Imports System.Runtime.InteropServices

Imports TelbeFen.Common.Exceptions


Friend Class AU3x8612
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers set on the wrapped exception, one per phase, so a caller can tell from the
    ''' number which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8612_PreInit_Error = 74521891
        AU3x8612_Init_Error = 74521892
        AU3x8612_InitComplete_Error = 74521893
        AU3x8612_PreTest_Error = 74521894
        AU3x8612_Test_Error = 74521895
        AU3x8612_TestComplete_Error = 74521896
        AU3x8612_AnalyseDocument_Error = 74521897
    End Enum

#Region " Attributs "

    ''' <summary>
    ''' Filled at the end of PreInit, passed to SaveParamDocument in Init, and handed to both
    ''' restore calls in TestComplete; it stays Nothing if PreInit fails before that point.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Set in Init to the opened working copy, then passed to GetDocument, IsDocumentActive and
    ''' BookmarkExists during PreTest.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region


    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

#Region " Propriétés "

    ''' <summary>
    ''' Reads and writes pioPaths; every phase derives the working folder and working file from it
    ''' together with Resources.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " PreInit "

    ''' <summary>
    ''' Vérification de la validité des ressources nécessaires à cette unité de traitement.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' The application is validated first, so a non-Ok state returns before anything on disk is
        ' emptied or any parameter is saved.
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok, including None, is returned to the caller as is, and
            ' MyBase.PreInit is skipped.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            ' The working folder is emptied before Init copies into it, so files left from an
            ' earlier run cannot remain there.
            Call Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Taken only after the common tasks succeed, so TestComplete can later put these
            ' parameters back.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException

            ' An already wrapped error keeps its own error number; Throw rethrows it with its
            ' stack intact after the trace is closed.
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw

        Catch ex As Exception

            ' Any other exception becomes the inner exception of a WindowsApplicationException
            ' carrying the PreInit number, which is logged with Trace.TraceError before being
            ' thrown.
            Dim newEx As WindowsApplicationException

            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU3x8612_PreInit_Error

            Trace.TraceError("Error : " & newEx.ToString())

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw newEx

        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' The base implementation is reached only when no check failed and no exception occurred.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Instanciation des objets nécessaires à cette unité.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim fiInfos As Client.Plugin.Base.Component.FileInfos

        ' The source file is copied under its destination name into the working folder, and only
        ' that copy is opened, so the source file itself is never opened in Word.
        Try

            Dim foInfos As Client.Plugin.Base.Component.FolderInfos

            foInfos = New Client.Plugin.Base.Component.FolderInfos
            foInfos.SourceFolder = Paths.SourceFilePath
            foInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            fiInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foInfos.FileInfosList.Add(fiInfos)

            Call Client.Plugin.Base.Component.FileSystem.FileCopy(foInfos)

            With My.Component.ApplicationManager.Application.Documents
                ' This path must name the same file the copy above produced; PreTest builds it
                ' again from the same File_DestinationName_1 key.
                document = .Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            End With
            ' Activating the opened copy makes it the document that the view, zoom and
            ' ActiveDocument settings act on later.
            document.Activate()

            ' Mise en place du Zoom 
            Call My.Component.Init.ManageInitialView(Paths)

            ' Sauvegarde du paramètre si besoin est.
            Call My.Component.Init.SaveParamDocument(userParameters)

            ' Runs after SaveParamDocument, so the document parameters are already saved when the
            ' final tasks run.
            Call My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw

        Catch ex As Exception

            Dim newEx As WindowsApplicationException

            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU3x8612_Init_Error

            Trace.TraceError("Error : " & newEx.ToString())

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw newEx
        Finally
            ' Runs on success and on failure, so the file list entry is released whichever way
            ' Init ends.
            fiInfos = Nothing
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Created before the trace starts; it is only used for the two-page scroll below.
        Dim oCommon As New AssignedUnits.Tools.Common

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            'on passe en double page
            Call oCommon.PageScroll(2)
            'affichage du caractère et pas sur du pseudo
            With My.Component.ApplicationManager.Application.Selection
                ' The selection jumps to the bookmark t01, although t01 is only checked for
                ' existence later, in PreTest.
                .GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t01")
            End With
            ' These settings go to the active window and document, which is the working copy
            ' activated in Init.
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = False
            My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = False
            My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = False

        Catch ex As WindowsApplicationException

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw

        Catch ex As Exception

            Dim newEx As WindowsApplicationException

            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU3x8612_InitComplete_Error

            Trace.TraceError("Error : " & newEx.ToString())

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw newEx

        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState


            ' Each check returns the first non-Ok state it meets, so the later checks run only
            ' when every earlier one returned Ok.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Word is brought to the front before the document is fetched and checked for being
            ' the active one.
            Call My.Component.ApplicationManager.Activate()

            ' Récupération de l'instance du document courant
            ' --
            oReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetDocument gets the document field and the working file path built as in Init, so
            ' both must keep using File_DestinationName_1.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérification que le document cible est le document actif
            ' --
            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérification du mode d'affichage
            ' --
            oReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérification de l'existence des signets
            ' --
            oReadyState = My.Component.PreTest.BookmarkExists(Resources, document, {"e01", "t01", "s01"})
            ' The three names are the bookmarks this exercise relies on, t01 among them.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw

        Catch ex As Exception

            Dim newEx As WindowsApplicationException

            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU3x8612_PreTest_Error

            Trace.TraceError("Error : " & newEx.ToString())

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw newEx
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function
#End Region

#Region " TestComplete "

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '    Code de restauration de l'installation
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A None state still triggers closing of the files in the working folder and the
            ' second folder. A failing close returns its own state; otherwise the original state
            ' is returned. For example, None from CommonTasks with an Ok close returns None, and
            ' every restore step below is skipped.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                    oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If oCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' The document parameters are restored before the working file is closed.
            Call My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' Fermeture du document si ouvert
            Call My.Component.TestComplete.CloseWorkingFile(Resources)

            ' A non-Ok result here returns before RestoreUserParameters, so the user parameters
            ' stay unrestored on that path.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' User parameters are put back only after the other files have closed with an Ok
            ' state.
            Call My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' This runs the same folder cleanup as the None branch above, here after the settings
            ' are restored.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' The final tasks run last, after both folders have been cleared of open files.
            oReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw

        Catch ex As Exception

            Dim newEx As WindowsApplicationException

            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            ' Wrapped errors from this phase carry the TestComplete number, separate from the
            ' PreInit number used for failures while saving the parameters.
            newEx.ErrorNumber = enuExceptionNumber.AU3x8612_TestComplete_Error

            Trace.TraceError("Error : " & newEx.ToString())

            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw newEx
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' The base TestComplete runs only when every step above returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
