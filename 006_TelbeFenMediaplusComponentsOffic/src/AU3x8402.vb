Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Constants
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component

Friend Class AU3x8402
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Captured in PreInit, then used when Init saves document settings and when TestComplete
    ''' restores them. PreInit must run first or these calls receive Nothing.
    ''' </summary>
    Private savedParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init and checked again in PreTest for presence, focus and the bookmark.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' The following members count up by one from this base, so Init_Error is 74521609 and
        ''' TestComplete_Error is 74521613. Adding or reordering members changes the numbers that
        ''' later errors report.
        ''' </summary>
        AU3x8402_PreInit_Error = 74521608
        AU3x8402_Init_Error
        AU3x8402_InitComplete_Error
        AU3x8402_PreTest_Error
        AU3x8402_Test_Error
        AU3x8402_TestComplete_Error
    End Enum

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Avant initialisation
    ''' </summary>
    ''' <returns>
    ''' <list type="bullet">
    '''        <item>Résultat Ok</item>
    '''        <item>Résultat Ko</item>
    ''' </list>
    ''' </returns>
    ''' <remarks>
    ''' Cette fonction est appelée avant toutes les autres fonctions quand on clique sur l'onglet "Réaliser l'exercice"
    ''' </remarks>
    Public Overloads Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim state As ReadyState

            ' Vérification que nous avons affaire à la bonne application Word
            state = My.Component.PreInit.IsValidApplication(Resources)
            ' A wrong Word application stops here, before the folder is emptied or user settings
            ' are saved.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return state
            End If

            'Vider le repertoire Français
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            'Initialisation de l'objet ApplicationManager 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'Récupérer les paramètres utilisateurs 
            savedParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type pass through unchanged and keep their own
            ' ErrorNumber. Any other exception is wrapped below with this class's number for the
            ' phase.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8402_PreInit_Error
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base result is returned only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation post initialisation
    ''' </summary>
    ''' <returns>
    ''' <list type="bullet">
    '''        <item>Résultat Ok</item>
    '''        <item>Résultat Ko</item>
    ''' </list>
    ''' </returns>
    ''' <remarks>
    ''' Cette fonction est appelée juste après la fonction PreInit quand on clique sur l'onglet "Réaliser l'exercice"
    ''' </remarks>
    Public Overloads Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        ' Declared outside Try so the Finally block can reach it on both success and failure.
        Dim fileInfo As Client.Plugin.Base.Component.FileInfos
        Try

            '5-5 Copier-coller de l'exercice
            Dim copyInfos As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}

            ' The destination name from File_DestinationName_1 is reused to open the copy below
            ' and to find it again in PreTest. The resource key must stay the same in all three
            ' places.
            fileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            copyInfos.FileInfosList.Add(fileInfo)

            ' The copy must finish before the working file is opened from the working folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(copyInfos)

            'Ouvrir le  fichier working file
            document = CType(My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Interop.Word.Document)
            ' Making the copy the active document matters because PreTest later fails if another
            ' document is active.
            document.Activate()

            'Mise à jour de la visibilité d'affichage des styles
            My.Component.Init.ManageInitialView(Paths)

            'Sauvegarder les paramètres du document
            My.Component.Init.SaveParamDocument(savedParameters)

            'Les dernieres taches propres a chaque Pcom
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8402_Init_Error
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wae
        Finally
            fileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Appeler juste après la création de la page de la présentation de l'exercice
    ''' </summary>
    ''' <returns>Résultat OK</returns>
    ''' <remarks>Fonctionnement normal</remarks>
    Public Overloads Overrides Function InitComplete() As ReadyState
        Try
            TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
            ' Previews are switched off once the exercise page exists, so the learner starts from
            ' the wrong setting and must turn them back on to score in Test.
            My.Component.ApplicationManager.Application.ShowStylePreviews = False

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8402_InitComplete_Error
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Vérifications avant le test
    ''' </summary>
    ''' <returns>
    ''' <list type="bullet">
    '''        <item>Résultat Ok</item>
    '''        <item>Résultat Ko</item>
    ''' </list>
    ''' </returns>
    ''' <remarks>Appelée juste avant la fonction Test quand on clique sur le bouton de test</remarks>
    Public Overloads Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim state As ReadyState

            ' Vérifier qu'il n'y a pas un ou plusieurs documents Word 
            ' ne provenant pas des fichiers de travail d'un exercice JALRALOR
            state = My.Component.PreTest.CommonTasks(Resources, False)
            ' Each check returns its own non-Ok state at once, so later checks run only on a valid
            ' setup. Foreign documents are rejected first, then the working document is located,
            ' then it must be active, then the view must be correct, then the bookmark must exist.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Remettre l'application en premier plan
            My.Component.ApplicationManager.Activate()

            'Récupérer le document actuellement ouvert
            state = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Vérifier si le document est actif
            state = My.Component.PreTest.IsDocumentActive(Resources, document)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If


            'Vérifier que 'l'affichage des styles est correct
            state = My.Component.PreTest.ViewIncorrect(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If


            ' Vérifier l'existence du signet
            state = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            ' The working document must still contain the bookmark e01, so a learner who deleted
            ' it is stopped before Test runs.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8402_PreTest_Error
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Validation de l'exercice
    ''' </summary>
    ''' <param name="result">
    ''' Message en cas d'erreur + note
    ''' </param>
    ''' <returns>
    ''' <list type="bullet">
    '''        <item>Résultat Ok</item>
    '''        <item>Résultat Ko</item>
    ''' </list>
    ''' </returns>
    ''' <remarks>Cette fonction est appelée quand on clique sur le bouton valider de la zone test l'exercice</remarks>
    Public Overloads Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' The Result is created before any check, so every return path hands back a filled object.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            '7- Vérifier que l'affichage des styles est actif
            If My.Component.ApplicationManager.Application.ShowStylePreviews = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")

                ' The state stays Ok on failure because a wrong answer is a graded result, not an
                ' error, and the message and score travel in result.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8402_Test_Error
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Pour les tches juste aprés le test
    ''' </summary>
    ''' <returns>
    ''' <list type="bullet">
    '''        <item>Résultat Ok</item>
    '''        <item>Résultat Ko</item>
    ''' </list>
    ''' </returns>
    ''' <remarks>Fonctionnement normal</remarks>
    Public Overloads Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim state As ReadyState

            state = My.Component.TestComplete.CommonTasks(Resources, False)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A No state still closes the files in both working folders before returning. If
                ' closing fails, its state replaces the original one.
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                ' This early return skips restoring document and user settings.
                Return state
            End If

            'Restaurer Les paramètres du document
            My.Component.TestComplete.RestoreParamDocument(savedParameters)

            'Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer les fichiers working file
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            'Réstaurer les paramétres initiaux de Word
            My.Component.TestComplete.RestoreUserParameters(savedParameters)

            'Vider le repertoire source
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            'Les derniers taches remplies par tous les PCom's
            state = My.Component.TestComplete.FinalTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8402_TestComplete_Error
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function
End Class
