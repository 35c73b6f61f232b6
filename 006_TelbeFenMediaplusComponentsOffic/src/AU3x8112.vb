Imports TelbeFen.Mediaplus.Client.Plugin.Base

''' <summary>
''' Assigned unit for a Word exercise. The phases run in order PreInit, Init, InitComplete,
''' PreTest, TestComplete and share the saved user parameters and the opened document.
''' </summary>
Class AU3x8112
    Inherits AssignedUnitModel

#Region " Declarations "

    ''' <summary>
    ''' One error number for each phase; the number is carried in the ErrorNumber of the
    ''' wrapping WindowsApplicationException.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        AU3x8112_PreInit_Error = 74521300
        AU3x8112_Init_Error = 74521301
        AU3x8112_InitComplete_Error = 74521302
        AU3x8112_PreTest_Error = 74521303
        AU3x8112_Test_Error = 74521304
        AU3x8112_TestComplete_Error = 74521305
        AU3x8112_hasSpecificStyle_Error = 74521306

    End Enum
#End Region

#Region " Variables "

    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Stays Nothing until Init opens the copy; InitComplete reads its paragraphs, so Init must
    ''' have completed first.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    Private documentManager As AssignedUnits.Tools.DocumentManager = New AssignedUnits.Tools.DocumentManager()

#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths with the Word-specific type; CType raises an InvalidCastException
    ''' if pioPaths holds a Paths of another type.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Methodes"

#Region "Methodes de processing"

    ''' <summary>
    ''' Checks the application, empties the tmp folder, runs the common setup and saves the user
    ''' parameters. Returns the failing state, or throws a WindowsApplicationException.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Tracage du début de la méthode
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            'VERIFICATION DE LA VALIDITE DE L'APPLICATION
            Dim FunctionReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Returning here skips emptying the tmp folder and saving the user parameters, so
            ' userParameters stays Nothing; TestComplete restores from that field.
            If FunctionReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return FunctionReturnValue
            End If

            'VIDAGE DU DOSSIER TMP
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            'INITIALISATIONS COMMUNES
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'SAUVEGARDE DES PARAMETRES UTILISATEURS
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Resources)


        Catch ex As Common.Exceptions.WindowsApplicationException

            'Tracage de la fin de la méthode en mode erreur
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            ' A WindowsApplicationException is rethrown unchanged so its own ErrorNumber is
            ' kept; the same rule holds in every phase below.
            Throw

        Catch ex As System.Exception

            ' Any other exception is wrapped with the number of this phase, so the trace shows
            ' which phase failed.
            Dim WaexcInnerException As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString), ex)

            WaexcInnerException.ErrorNumber = AU3x8112.enuExceptionNumber.AU3x8112_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", WaexcInnerException.ToString))

            'Tracage de la fin de la méthode en mode erreur
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw WaexcInnerException

        End Try

        'Tracage de la fin de la méthode
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base PreInit is reached only when the application is valid and no step threw.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source file into the working folder, opens and activates the copy, then sets
    ''' the view and saves the document parameters.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Tracage du début de la méthode
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim FileInformation As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            'COPIE DU DOCUMENT
            Dim SourceFoldersInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = New Client.Plugin.Base.Component.FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}
            ' "File_DestinationName_1" also names the file opened below and the file fetched
            ' again in PreTest; all three must resolve to the same copy.
            FileInformation = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            SourceFoldersInfos.FileInfosList.Add(FileInformation)
            Client.Plugin.Base.Component.FileSystem.FileCopy(SourceFoldersInfos)

            'OUVERTURE DU DOCUMENT
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            Me.document.Activate()

            'GESTION DE L'AFFICHAGE DU DOCUMENT
            My.Component.Init.ManageInitialView(Me.Paths)

            'SAUVEGARDE DES PARAMETRES DU DOCUMENT
            My.Component.Init.SaveParamDocument(Me.userParameters)

            'TACHES DE FIN
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)


        Catch ex As Common.Exceptions.WindowsApplicationException

            'Tracage de la fin de la méthode en mode erreur
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw

        Catch ex As System.Exception

            Dim WaexcInnerException As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString), ex)
            WaexcInnerException.ErrorNumber = AU3x8112.enuExceptionNumber.AU3x8112_Init_Error
            Trace.TraceError(String.Concat("Error : ", WaexcInnerException.ToString))

            'Tracage de la fin de la méthode en mode erreur
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw WaexcInnerException

        Finally
            ' Runs on success and on error, so the file entry is cleared even when the copy or
            ' the open fails.
            FileInformation = Nothing

        End Try

        'Tracage de la fin de la méthode
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' The base Init is reached only when the copy, open and setup steps all completed.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Stores the paragraph count of the freshly opened copy for the later numbering check.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' The paragraph count is taken once here, after Init has opened the copy and
            ' before the user works on it; PreTest later passes documentManager to the
            ' numbering check, so this must run before PreTest.
            Me.documentManager.ParagraphsCount = Me.document.Paragraphs.Count

            'Tracage du début de la méthode
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Catch ex As Common.Exceptions.WindowsApplicationException

            'Tracage de la fin de la méthode en mode erreur
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw
        Catch ex As System.Exception

            Dim WaexcInnerException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            WaexcInnerException.ErrorNumber = AU3x8112.enuExceptionNumber.AU3x8112_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & WaexcInnerException.ToString)

            'Tracage de la fin de la méthode en mode erreur
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw WaexcInnerException


        End Try

        'Tracage du fin de la méthode
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Gets the working document back and checks that it is active, that the view is right,
    ''' that the bookmarks exist and that the numbering is correct.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Tracage du début de la méthode
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            'TACHES COMMUNES
            Dim ReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            ' Each check returns at the first non-success state, so the order matters: the
            ' document is fetched before it is checked for activation, view, bookmarks and
            ' numbering.
            If ReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Tracage de la fin de la méthode
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return ReturnValue
            End If

            'ACTIVE WORD
            My.Component.ApplicationManager.Activate()

            'OUVERTURE DU DOCUMENT DE TRAVAIL
            ReturnValue = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If ReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Tracage de la fin de la méthode
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return ReturnValue
            End If

            'VERIFICATION ACTIVATION DOCUMENT
            ReturnValue = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If ReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Tracage de la fin de la méthode
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return ReturnValue
            End If

            'VERIFICATION DU MODE AFFICHAGE
            ReturnValue = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If ReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Tracage de la fin de la méthode
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReturnValue
            End If

            'VERIFICATION EXISTENCE DES SIGNETS e01 et s01
            ReturnValue = My.Component.PreTest.BookmarkExists(Me.Resources, Document, New String() {"e01", "s01"})
            ' Both bookmarks e01 and s01 are checked in one call; a missing one stops PreTest
            ' before the numbering check.
            If ReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Tracage de la fin de la méthode
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return ReturnValue

            End If

            'VERIFICATION DE LA NUMEROTATION
            ReturnValue = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, Document, Me.documentManager)
            If ReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Tracage de la fin de la méthode
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return ReturnValue

            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            'Tracage de la fin de la méthode en mode erreur
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw

        Catch ex As System.Exception

            Dim WaexcInnerException As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString), ex)

            WaexcInnerException.ErrorNumber = AU3x8112.enuExceptionNumber.AU3x8112_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", WaexcInnerException.ToString))

            'Tracage de la fin de la méthode en mode erreur
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw WaexcInnerException

        End Try

        'Tracage de la fin de la méthode
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' The base PreTest is reached only when every check returned SUCCESS.
        Return MyBase.PreTest()

    End Function
    ''' <summary>
    ''' Restores the document and user settings, closes the files and runs the final tasks.
    ''' Returns the first non-success state.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Tracage du début de la méthode
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            'TACHES COMMUNES
            Dim ReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If ReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only a FAILED state closes every file in the working and tmp folders; any
                ' other non-success state returns at once and leaves the files open.
                If ReturnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    'Fermeture de tous les documents ouverts par le plugin
                    Dim RV As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Resources, False), Me.Resources)
                    ' If closing the files does not succeed, its state is returned in place of
                    ' the FAILED state from CommonTasks.
                    If RV.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        'Tracage de la fin de la méthode
                        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                        Return RV
                    End If

                End If

                'Tracage de la fin de la méthode
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return ReturnValue
            End If

            'RESTAURATION DES PARAMETRES DU DOCUMENT
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'FERMETURE DU FICHIER BAT
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'FERMETURE DES AUTRES DOCUMENTS
            ReturnValue = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The document parameters are restored and working file 1 is closed before the
            ' other documents are closed; a failure here returns before the user parameters
            ' are restored.
            If ReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Tracage de la fin de la méthode
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return ReturnValue
            End If

            'RESTAURATION DES PARAMETRES UTILISATEURS ET FERMETURE DE WORD
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)


            'FERMETURE DES DOCUMENTS OUVERTS DANS ENIFOLDERS.
            ReturnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            ' This runs after the user parameters are restored, so a failure here leaves Word
            ' with the user's settings but some files possibly still open.
            If ReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Tracage de la fin de la méthode
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return ReturnValue
            End If

            'TACHES DE FIN
            ReturnValue = My.Component.TestComplete.FinalTasks(Resources)
            If ReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Tracage de la fin de la méthode
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return ReturnValue
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException

            'Tracage de la fin de la méthode en mode erreur
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw

        Catch ex As System.Exception

            Dim WaexcInnerException As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString), ex)

            WaexcInnerException.ErrorNumber = AU3x8112.enuExceptionNumber.AU3x8112_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", WaexcInnerException.ToString))

            'Tracage de la fin de la méthode en mode erreur
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw WaexcInnerException

        End Try

        'Tracage de la fin de la méthode
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' The base TestComplete is reached only when every close and restore step returned
        ' SUCCESS.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
