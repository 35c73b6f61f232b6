' Runs one Word exercise unit through the plugin lifecycle. PreInit checks the host application,
' empties a folder and saves the user's settings. Init copies a blank source file into the working
' folder, opens it and applies the view and document settings, and InitComplete saves it. PreTest
' validates the open document, and TestComplete restores the settings and closes files. The phases
' share userParameters, which PreInit captures and Init and TestComplete consume, so PreInit must
' run first; each phase returns the first non-Ok ready state from its helpers, otherwise the base
' class result, and wraps unexpected exceptions with its own number.
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Windows.Automation

Partial Friend Class AU3x8812
    Inherits AssignedUnitModel

#Region " Declaration "

    ''' <summary>
    ''' Filled by SaveUserParameters at the end of a successful PreInit, then handed to
    ''' SaveParamDocument in Init and to RestoreParamDocument and RestoreUserParameters in
    ''' TestComplete; if PreInit returns early or throws before that call, it stays Nothing.
    ''' </summary>
    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Starts as Nothing and is passed to GetDocument in PreTest, then to every document check that
    ''' follows it in that method.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    ''' <summary>
    ''' One error number per phase or helper, consecutive from PreInit upward; each is set as
    ''' ErrorNumber only when a non-WindowsApplicationException is wrapped, so the number identifies
    ''' where the unexpected failure began.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8812_PreInit_Error = 74522089
        AU3x8812_Init_Error = 74522090
        AU3x8812_InitComplete_Error = 74522091
        AU3x8812_PreTest_Error = 74522092
        AU3x8812_Test_Error = 74522093
        AU3x8812_TestComplete_Error = 74522094
        AU3x8812_CountParagraphOk_Error = 74522095
        AU3x8812_HasCorrectLevel_Error = 74522096
        AU3x8812_StyleParagraphOk_Error = 74522097
    End Enum

#End Region

#Region "getter et setter"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Every phase reads its source folder, working folder and working file locations through this
    ''' property, which wraps pioPaths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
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
    ''' Cette fonction permet d'effectuer l'ensemble des traitements nécessaires avant que l'unité ne soit
    '''   initialisée.
    ''' </summary>
    '''<history>
    '''   21/10/2010 - Création
    '''</history>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace with the same name, so each DebutTrace is matched
        ' whether the method returns early, throws or finishes normally.
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim enuReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Vérification que l'application initiale est valide.
            enuReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state from the application check is handed back unchanged, so nothing below
            ' it runs, and the user parameters are not captured either.
            If enuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            ' This is the same folder that CloseAllFilesInJalralorFolders receives in
            ' TestComplete. It is emptied only after the application check succeeded; a
            ' non-success state leaves it untouched.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Me.Resources, False))

            'Enregistre le iRecords en cours et ferme l'application.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' Runs last, after CommonTasks, so a failure earlier in the block leaves
            ' userParameters unset for the later phases.
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' An exception that is already a WindowsApplicationException is rethrown as is, so its
            ' own ErrorNumber from deeper code is kept rather than replaced by the PreInit number.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception, logged through
            ' Trace.TraceError and thrown; the caller therefore only ever sees
            ' WindowsApplicationException from this method.
            Dim ioWindowsApplicationException As New Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                    Me.GetType.ToString, ex)
            ioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8812_PreInit_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException.ToString)

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw ioWindowsApplicationException

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' On success the result comes from the base class, not from enuReadyState, which only
        ' decides the early returns above.
        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Init
    ''' </summary>
    '''<history>
    '''   21/10/2010 - Création
    ''' </history>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it on every path.
        Dim ioFIleInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            Dim ioFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            With ioFolderInfos
                ' The blank file is copied from the configured source folder into the working
                ' folder, so the exercise always starts from an unmodified copy rather than the
                ' source itself.
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.WorkingFolder(Me.Resources)
            End With

            'Dans le paramétrage du fichier xml, mettre le fichier vierge dans le Dossier correspondant, VIERGES.
            ioFIleInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
                        Me.Resources.GetStringValue("File_SourceName_1"), _
                        Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Only one file pair is registered, keyed by the File_SourceName_1 and
            ' File_DestinationName_1 resource strings; the same destination name is used to open
            ' the file next and to locate it again in PreTest.
            ioFolderInfos.FileInfosList.Add(ioFIleInfos)

            ' The copy must finish before the open call below, which opens the file at its
            ' working-folder path.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

            'Ouverture du document.
            My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))).Activate()

            'Placement de la vue 
            My.Component.Init.ManageInitialView(Paths)

            'Modification du paramétrage paragraphe.
            My.Component.Init.SaveParamDocument(userParameters)

            'Enregistre le paramétrage utilisateur et lance l'application.
            My.Component.Init.FinalTasks(Me.Resources, Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            Dim ioWindowsApplicationException As New Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    Me.GetType.ToString, ex)
            ioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8812_Init_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException.ToString)

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw ioWindowsApplicationException

        Finally

            ' Runs on success and on both exception paths, releasing the local reference whatever
            ' the outcome.
            ioFIleInfos = Nothing

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only when every step above succeeded; the base class supplies the returned
        ' state.
        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Cette fonction est appelée lorsque l'ensemble des classes a été initialisé.
    ''' </summary>
    '''<pdl>
    ''' - Sauvegarde du document.
    '''</pdl>
    '''<history>
    '''   21/10/2010 - Création
    '''   27/06/2012 - Modularite
    '''   05/10/2012 - Restructuration de la classe, création des modules
    '''                        Initialize, Init, PreTest, TestComplete et ajout des commandes spécifiques 
    '''                        pour les modules Init et TestComplete
    '''</history>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Sauvegarde du document.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Saves whichever document is active, which after Init is the working file opened
                ' and activated there; with no open document nothing is saved and the base result
                ' is still returned.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim ioWindowsApplicationException As New Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    Me.GetType.ToString, ex)
            ioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8812_InitComplete_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException.ToString)

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            ' The message reuses the wording of the Init phase, but the error number identifies
            ' InitComplete.
            Throw ioWindowsApplicationException

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Cette fonction permet d'effectuer l'ensemble des traitements nécessaires avant que l'unité ne soit testée.
    ''' </summary>
    '''<pdl>
    ''' - Test de l'application.
    ''' - Vérification que le document ouvert est le bon.
    ''' - Vérification de la vue qui doit être cohérente avec l'exercice.
    ''' </pdl>
    '''<history>
    '''   21/10/2010 - Création
    '''</history>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim enuReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' The checks run in a fixed order and the first non-Ok state is returned immediately,
            ' so, for example, a wrong view is reported before the bookmarks or paragraphs are
            ' ever inspected.
            enuReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If enuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' Brings the application forward before the document is looked up and its active state
            ' is checked.
            My.Component.ApplicationManager.Activate()

            ' Looks the document up by the same working-file path that Init opened, built from
            ' File_DestinationName_1.
            enuReadyState = My.Component.PreTest.GetDocument(Me.Resources, document, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If enuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If enuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If enuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' The check receives the five bookmark names s01 through s05 for the document found
            ' above.
            enuReadyState = My.Component.PreTest.BookmarkExists(Me.Resources, document, New String() {"s01", "s02", "s03", "s04", "s05"})
            If enuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' The paragraph checks come last, after the document, view and bookmarks have passed,
            ' and their non-Ok states end PreTest the same way.
            enuReadyState = CountParagraphOk(Me.Resources, document)
            If enuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            enuReadyState = StyleParagraphOk(Me.Resources, document)
            If enuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception
            Dim ioWindowsApplicationException As New Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                    Me.GetType.ToString, ex)
            ioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8812_PreTest_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException.ToString)

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw ioWindowsApplicationException

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' When every check returns Ok, the base class result is returned.
        Return MyBase.PreTest

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Cette fonction permet d'effectuer l'ensemble des traitements nécessaires avant d'arrêter de tester l'unité.
    ''' </summary>
    '''<pdl>
    ''' - Restauration des paramétrages utilisateurs.
    ''' - Fermeture des documents.
    '''</pdl>
    '''<history>
    '''   21/10/2010 - Création
    '''   13/09/2011 - Intégration se la fermeture des documents au global
    '''   08/10/2012 - Appel de la commande FinalTasks
    '''</history>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim enuReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            Dim ErrorNotifyEnuReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            enuReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If enuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state triggers the folder cleanup; any other non-Ok state is
                ' returned without it. For example, None followed by a successful cleanup returns
                ' None, while a failed cleanup returns the cleanup's own state instead.
                If enuReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Uses the same working-folder and Paths arguments as the cleanup on the
                    ' normal path further down.
                    ErrorNotifyEnuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths(Me.Resources, False), Me.Resources)
                    If ErrorNotifyEnuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ErrorNotifyEnuReadyState
                    End If
                End If
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            'Restauration des paramétrages Word. - Paramétrage Document.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' Closes the working file before the other open files are handled below.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture des autres fichiers ouverts.
            enuReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' On failure this returns before RestoreUserParameters and
            ' CloseAllFilesInJalralorFolders run, so the saved user parameters are not
            ' restored on this path.
            If enuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            'Restauration des paramétrages Utilisateurs.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture des fichiers du dossier Vierges.
            enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths(Me.Resources, False), Me.Resources)
            ' A failure here returns before FinalTasks runs, although document and user parameters
            ' have already been restored by this point.
            If enuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            'Enregistre le paramétrage utilisateur et lance l'application.
            enuReadyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            ' FinalTasks is the last step; only when it returns Ok does the method fall through to
            ' the base class result.
            If enuReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim ioWindowsApplicationException As New Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                    Me.GetType.ToString, ex)
            ioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8812_TestComplete_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException.ToString)

            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw ioWindowsApplicationException

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

#Region "PreTest - Fonctions Spécifiques"

    '''<pdl>
    ''' - Testes si l'élément passé en paramètre est de niveau 2 ou non.
    '''</pdl>
    '''<history>
    '''   30/01/2011 - Création
    '''</history>
    Private Function HasCorrectLevel(Optional ByVal range As Microsoft.Office.Interop.Word.Range = Nothing, Optional ByVal style As Microsoft.Office.Interop.Word.Style = Nothing) As Boolean

        Dim iomsgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "LevelOk")

        Try

            'Si le niveau du paragraphe est = 2.
            If Not range Is Nothing Then
                ' Only the first paragraph of the range is inspected, so a range that starts at
                ' level 2 passes even if later paragraphs differ.
                If range.Paragraphs(1).OutlineLevel = Microsoft.Office.Interop.Word.WdOutlineLevel.wdOutlineLevel2 Then
                    System.Diagnostics.Trace.TraceInformation("Retour : True")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectLevel", "Retour : True")
                    Return True
                End If
            End If
            ' Reached when range is Nothing or its first paragraph is not level 2; for example, a
            ' level 1 range with a level 2 style still returns True here.
            If Not style Is Nothing Then
                If style.ParagraphFormat.OutlineLevel = Microsoft.Office.Interop.Word.WdOutlineLevel.wdOutlineLevel2 Then
                    System.Diagnostics.Trace.TraceInformation("Retour : True")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectLevel", "Retour : True")
                    Return True
                End If
            End If

            ' Reached when both arguments are Nothing or neither one is at outline level 2.
            System.Diagnostics.Trace.TraceInformation("Retour : False")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LevelOk", "Retour : False")
            Return False

        Catch ex As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectLevel")

            Throw

        Catch ex As Exception

            ' Wrapping follows the same pattern as the lifecycle phases, with this helper's own
            ' error number so its failures are distinguishable.
            Dim ioWindowsApplicationException As New Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant la vérification de la fonction HasCorrectLevel du point : " & _
                    Me.GetType.ToString, ex)
            ioWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8812_HasCorrectLevel_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectLevel")

            Throw ioWindowsApplicationException

        End Try

    End Function

#End Region

End Class
