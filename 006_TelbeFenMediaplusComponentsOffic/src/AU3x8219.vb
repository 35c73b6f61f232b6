Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.WinUI
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports MSWord = Microsoft.Office.Interop.Word

Partial Friend Class AU3x8219
    Inherits AssignedUnitModel

#Region " Enum "
    ''' <summary>
    ''' The catch blocks write these numbers as literals, so any renumbering here must be repeated
    ''' in each of them.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8219_PreInit_Error = 74521480 '0x000471C8
        AU3x8219_Init_Error = 74521481 '0x000471C9
        AU3x8219_InitComplete_Error = 74521482 '0x000471CA
        AU3x8219_PreTest_Error = 74521483 '0x000471CB
        AU3x8219_Test_Error = 74521484 '0x000471CC
        AU3x8219_TestComplete_Error = 74521485 '0x000471CD
        AU3x8219_BuildingBlockOK_Error = 74521486 '0x000471CE
        AU3x8219_ContentHeaderOK_Error = 74521487 '0x000471CF
        AU3x8219_DeleteSpecialCaracter_Error = 74521488 '0x000471D0
        AU3x8219_TextObjet_Error = 74521489 '0x000471D1
    End Enum

    ''' <summary>
    ''' This is the kind of inserted object ContentHeaderOK found in the header. It stays None when
    ''' no object was found.
    ''' </summary>
    Private Enum TypeObjet
        None
        ContentControl
        Field
        Shape
    End Enum
#End Region

#Region "Members "
    ''' <summary>
    ''' PreInit fills this value. Init passes it to SaveParamDocument, and TestComplete restores
    ''' document and user settings from it, so PreInit must succeed before either of those runs.
    ''' </summary>
    Private savedUserParameters As UserParameters

    Private docManager As New DocumentManager
    Private document As MSWord.Document = Nothing

#End Region

#Region " Properties "
    ''' <summary>
    ''' Renvoie l'identifiant de la classe
    ''' </summary>
    ''' <value></value>
    ''' <returns>identifiant</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    '''     Retourne les chemins utilisés pour le stockage ou la restauration des fichiers sources, modifiés,
    '''     de la procédure de test ou de tutoriel de niveau 1 (au minimum)
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        ' Appelle la class Paths qui contient le répertoire :
        Get
            ' Shadows hides the base member only for calls made through this class. Code typed as
            ' the base class reaches the base member, not this accessor.
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methodes"

#Region "Methodes Protected"

#Region "PreInit"
    ''' <summary>
    '''     Pre-Inialisation d'une unité affectée.
    '''     Cette étape permet un traitement avant l'intialisation, elle est réalisée avant la
    '''     création des Threads cliens indépendants.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            '------------------------------------------------------------------------------------------------------------------
            '   Vérifie la bonne version de l'application :
            '------------------------------------------------------------------------------------------------------------------
            Dim preinit_AppVersion As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' The version check runs first. A non-OK state is returned before the solution folder
            ' is emptied or user settings are saved.
            If preinit_AppVersion.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preinit_AppVersion
            End If

            '--------------------------------------------------------------------------------
            '   Supprimer  les fichiers qui sont stockés dans c:\temp\jalralor
            '--------------------------------------------------------------------------------
            FileSystem.EmptyTheFolder(Paths.SourceFolder(Resources, False))

            '--------------------------------------------------------------------------------
            '   Lancer la procédure PreInit Spécifique
            '--------------------------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            '   Sauvegarder les paramètres de l'utilisateur (répertoire par défaut, affichage)
            '   et place Word en mode de création.
            '------------------------------------------------------------------------------------------------------------------
            savedUserParameters = My.Component.PreInit.SaveUserParameters(Resources)
            '-------------------------------------------------------------------------------------------------------------
            '   Trace l'erreur avec un gestionnaire d'exception général
            '-------------------------------------------------------------------------------------------------------------
        Catch errorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' Exceptions already of this type are rethrown with their own ErrorNumber. Only other
            ' exceptions are wrapped with this phase's number.
            Throw
        Catch errorException As Exception
            Dim pioBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, errorException)
            pioBaseException.ErrorNumber = enuExceptionNumber.AU3x8219_PreInit_Error

            Trace.TraceError("Error : " + pioBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw pioBaseException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Base PreInit runs only after every step above has succeeded.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Initialisation d'une unité affectée.
    ''' Cette étape permet de définir les opérations à réaliser durant la phase d'initialisation
    ''' </summary>
    ''' <returns>Valeur booléenne qui confirme l'initialisation de l'unité. La valeur est valorisée à True par défaut, elle autorise
    ''' la poursuite de la séquence de lancement des unités. Si une valeur false est retournée par dérivation de cette fonction,
    ''' la séquence de lancement des unités est inhibée.</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfosToCopy As FileInfos

        Try
            '-------------------------------------------------------
            '   Prépare les Informations de copie de fichier
            '-------------------------------------------------------
            Dim folderInfosToCopy As New FolderInfos() With _
                                {  _
                                    .SourceFolder = Paths.SourceFilePath, _
                                    .DestinationFolder = Paths.WorkingFolder(Resources) _
                                }

            '-------------------------------------------------------
            '   On prépare  le Transfert s'il y a plusieurs fichiers sources à copier
            '-------------------------------------------------------
            fileInfosToCopy = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file is copied, from File_SourceName_1 to File_DestinationName_1 in the
            ' working folder.
            folderInfosToCopy.FileInfosList.Add(fileInfosToCopy)

            '-------------------------------------------------------
            '   Effectue la copie des fichiers
            '-------------------------------------------------------
            FileSystem.FileCopy(folderInfosToCopy)

            '-------------------------------------------------------
            '   Ouvre finalement le document
            '-------------------------------------------------------
            document = ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The document opened and activated here is the working copy, found through the same
            ' File_DestinationName_1 key, not the source file.
            document.Activate()
            '-------------------------------------------------------
            '   Lance la procédure :
            '   * Gérer la vue initiale
            '   * Activation des barre de lang
            '	• sauvegarder les paramètres de document (standby...)
            '   * Finaliser la procédure
            '-------------------------------------------------------
            My.Component.Init.ManageInitialView(Paths)
            My.Component.Init.SaveParamDocument(savedUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

            '-------------------------------------------------------
            '   Trace l'erreur avec un gestionnaire d'exception 
            '   général
            '-------------------------------------------------------
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8219_Init_Error
            Trace.TraceError("Error : " + err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw (err)

        Finally
            fileInfosToCopy = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Initialisation d'une unité affectée.
    ''' Cette étape permet de définir les opérations à réaliser durant la phase de fin d'initialisation pénalisée par les autres unités en parallèle
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8219_InitComplete_Error
            Trace.TraceError("Error : " + err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw (err)

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Gère le pre test de l'unité affectée
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            '********************************************************************************************************************
            ' Partie commune Word :
            '********************************************************************************************************************
            '-------------------------------------------------------------------------------------------------------------------
            '   Réaliser les tâches communes de prétest
            '-------------------------------------------------------------------------------------------------------------------
            Dim pretest_Common As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            ' Each check returns its non-OK state at once, so later checks run only after earlier
            ' ones pass. The order is common tasks, document lookup, active document, view, then
            ' bookmark e01.
            If pretest_Common.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretest_Common
            End If

            '********************************************************************************************************************
            ' Partie spécifique :
            '********************************************************************************************************************
            ' Active la fenêtre de l'application :
            ApplicationManager.Activate()

            ' Rechercher l'objet document :
            pretest_Common = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If pretest_Common.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretest_Common
            End If
            ' Vérifie si le document est active
            pretest_Common = My.Component.PreTest.IsDocumentActive(Resources, document)
            If pretest_Common.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretest_Common

            End If

            '--------------------------------------------------------------------------------------------------------------------------
            '   Vérifie que l'affichage est en normal
            '--------------------------------------------------------------------------------------------------------------------------
            pretest_Common = My.Component.PreTest.ViewIncorrect(Resources)
            If pretest_Common.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretest_Common
            End If

            '--------------------------------------------------------------------------------------------------------------------------
            '   Vérifie que le signet e01 existe dans le document
            '--------------------------------------------------------------------------------------------------------------------------
            pretest_Common = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            ' The working copy must still contain bookmark e01, or Test is not reached.
            If pretest_Common.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretest_Common
            End If

            '-------------------------------------------------------------------------------------------------------------------
            '   Trace l'erreur avec un gestionnaire d'exception général
            '-------------------------------------------------------------------------------------------------------------------
        Catch errorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw
        Catch ex As System.Exception
            Dim pioBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            pioBaseException.ErrorNumber = enuExceptionNumber.AU3x8219_PreTest_Error

            Trace.TraceError("Error : " + pioBaseException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw pioBaseException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Test de la Mini-application
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim objectHeader As MSWord.HeaderFooter = Nothing
        Dim objectRange As MSWord.Range = Nothing
        Dim objectParagraph As MSWord.Paragraph = Nothing
        Dim objetType As TypeObjet = TypeObjet.None
        Dim TextHeader As String = String.Empty
        ' This holds the whole primary-header text, trimmed and stripped of codes 1 to 31. A
        ' multi-paragraph header therefore collapses into one string with no separators.
        Dim TypedTextHeader As String = String.Empty
        ' This is the paragraph used for the alignment check when no inserted-object range is
        ' found. The loop below keeps the last paragraph whose text contains the whole stripped
        ' header text. With "Title" then an empty paragraph it stays 1. With an empty paragraph
        ' then "Title" it becomes 2. With "Title" then "Page 1" the joined text "TitlePage 1"
        ' matches no paragraph, so it stays 1. With an empty header text every paragraph matches
        ' and the last one wins.
        Dim startOfHeader As Integer = 1

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced on entry, so any value passed in is discarded.
        result = New AssignedUnit.Result

        Try
            '----------------------------------------------------------------------------------------------------------------------------
            'Seul le cas header principale est traite
            '----------------------------------------------------------------------------------------------------------------------------
            ' Vérifie que de l'option de page de garde est cochée
            If document.PageSetup.DifferentFirstPageHeaderFooter = True Then
                ' A separate first-page header fails the attempt before any content is read,
                ' because only the primary header of the first section is examined below.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                ' Every failure returns ReadyOK with score 0. A wrong answer is a completed test,
                ' not an error.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Vérifie que de l'option page pairs/impairs est cochée
            If document.PageSetup.OddAndEvenPagesHeaderFooter = True Then
                ' Odd/even headers fail for the same reason, and this check runs only after the
                ' first-page option has passed.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-------------------------------------------------------------------------------------------------------------------
            ' Vérifie la contenu d'entête principal
            '-------------------------------------------------------------------------------------------------------------------
            objectHeader = document.Sections(1).Headers(MSWord.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            ' Le contenu de l'entête est TitleInsert
            If ContentHeaderOK(objectHeader, objetType) = False Then
                ' This is reached when the header holds more than one field, content control or
                ' shape, or more than one of these kinds together.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '---------------------------------------------------------------------------------------------------------------
            ' Cherche l'emplacement du texte d'entête 
            ' (rénitialise si un autre paragraphe de l'entête est aussi typé par un bouton de 'Titre' )
            '---------------------------------------------------------------------------------------------------------------
            ' Cherche en premier le texte d'objet inséré ("l'objet inséré" est le bouton de 'TitleInsert' si typé soit un champs, soit un contentcontrols, soit un shape)
            TypedTextHeader = DeleteSpecialCaracter(objectHeader.Range.Text.Trim)

            'Cherche le nombre de paragraphe dans l'entête
            For i As Integer = 1 To objectHeader.Range.Paragraphs.Count 'paragraphe
                ' si un paragraphe contient le textHeader
                If objectHeader.Range.Paragraphs(i).Range.Text.IndexOf(TypedTextHeader) <> -1 Then
                    ' garde le dernier emplacement de paragraphe commençant le texte d'entête pour pouvoir tester l'alignement du paragraphe
                    ' & non le champs de type Page p/P
                    startOfHeader = i
                End If
            Next
            ' Cherche en deuxième le text de type MAIS ( les textes insérés par bouton de 'Titre' )
            TextHeader = TextObjet(objectHeader, objetType, objectRange)
            ' supprime les caractères spéciaux
            If TextHeader <> String.Empty Then
                TextHeader = DeleteSpecialCaracter(TextHeader)
            End If
            ' Vérifie le texte de l'entête principal (texte typé et inséré)
            If TypedTextHeader + TextHeader = String.Empty Then
                ' This is reached only when both the header text and the text from TextObjet are
                ' empty after control characters are removed.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' objectRange is only ever assigned through the TextObjet call. While it stays
            ' Nothing, the object check is skipped and only the typed text is judged.
            If objectRange Is Nothing = False Then
                ' Vérifie que le text est bien 'TitleInsert'
                If BuildingBlockOK(objetType, TypedTextHeader, objectRange) = False Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If
            ' Vérifie que le text est bien 'TitleInsert' (texte typé)
            If TypedTextHeader.ToLower.Replace(Convert.ToChar(8217), Convert.ToChar(39)) <> Resources.GetStringValue("Var_TextHeader").ToLower Then
                ' This is reached when the lowercased header text differs from the lowercased
                ' Var_TextHeader. On the typed side only, U+2019 right single quotes are first
                ' turned into straight apostrophes. This check runs even after BuildingBlockOK
                ' passed, so every object type must also leave exactly the expected text in the
                ' header.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '---------------------------------------------------------------------------------------------------------------
            ' Vérifie l'alignement à gauche du contenu de l'entête (uniquement sur le premier paragraphe)
            '---------------------------------------------------------------------------------------------------------------
            If objectRange Is Nothing = True Then
                ' With no inserted object, alignment is read from the paragraph at startOfHeader
                ' only. Other header paragraphs may have any alignment.
                objectParagraph = objectHeader.Range.Paragraphs.Item(startOfHeader)
            Else
                ' With an inserted object, only the first paragraph of its range decides the
                ' alignment.
                objectParagraph = objectRange.Paragraphs.Item(1)
            End If

            If objectParagraph.Alignment <> MSWord.WdParagraphAlignment.wdAlignParagraphLeft Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '------------------------------------------------------------------------------
            ' alors l'utilisateur a réalisé les manipulations
            ' attendues
            '------------------------------------------------------------------------------
            result.Score = 100
            ' Score 100 is set only after every check above has passed.
            result.Message = Resources.HtmlWellDone

            '------------------------------------------------------------------------------------
            ' Trace l'erreur avec un gestionnaire d'exception général
            '------------------------------------------------------------------------------------
        Catch errorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw
        Catch ex As System.Exception
            Dim pioBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            pioBaseException.ErrorNumber = enuExceptionNumber.AU3x8219_Test_Error

            Trace.TraceError("Error : " + pioBaseException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw pioBaseException

        Finally
            ' The document is cleared on every exit, including early returns and wrapped
            ' exceptions. TestComplete does not read it.
            document = Nothing

            objectHeader = Nothing
            objectParagraph = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            '-------------------------------------------------------------------------------------------------
            '   Réaliser les tâches communes sur le testcomplete
            '------------------------------------------------------------------------------------------------
            Dim testcomplete_Common As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If testcomplete_Common.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' With a warning from the common tasks, files in the working and solution folders
                ' are still closed. The warning state is returned unless that close fails.
                If testcomplete_Common.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim actionReturn As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                    If actionReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return actionReturn
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testcomplete_Common
            End If

            '----------------------------------------------------------------------------------------------------------------
            '   Réaliser les taches spécifique de TestComplete
            '-----------------------------------------------------------------------------------------------------------------
            '   Restaurer les paramètres de document 
            '-----------------------------------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(savedUserParameters)

            '------------------------------------------------------------------------------------------------------------------
            '   Fermer les fichiers qui sont l'unique document prévu pour les fichiers sources, en conservant les modifications
            '------------------------------------------------------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            '------------------------------------------------------------------------------------------------------------------
            '   Fermer les autres fichiers
            '------------------------------------------------------------------------------------------------------------------
            testcomplete_Common = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreUserParameters, so user settings are not
            ' restored on this path.
            If testcomplete_Common.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testcomplete_Common
            End If
            '---------------------------------------------------------------------------------------------------------
            '   . restaure les paramètres de l'utilisateur (répertoire par défaut, affichage...)
            '   Ferme tous fichiers dans les répertoires c:\temp\pt...\jalralor
            '------------------------------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            ' User settings are restored before the folders are closed, and FinalTasks runs last.
            testcomplete_Common = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
            If testcomplete_Common.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testcomplete_Common
            End If

            '--------------------------------------------------------------------------------------------------------------------
            '   Affichage de la barre d'outils de Word :
            '--------------------------------------------------------------------------------------------------------------------
            testcomplete_Common = My.Component.TestComplete.FinalTasks(Resources)
            If testcomplete_Common.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testcomplete_Common
            End If

            '-------------------------------------------------------
            '   Trace l'erreur avec un gestionnaire d'exception 
            '   général
            '-------------------------------------------------------
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8219_TestComplete_Error
            Trace.TraceError("Error : " + err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw (err)

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

#Region "Methodes Private"

#Region "Specifiques"
    ''' <summary>
    ''' Indique si l'en-tête ne comporte qu'un seul élément (objet inséré ou text typé)?
    ''' </summary>
    ''' <param name="header">header à vérifier</param>
    ''' <returns>True : Si l'en-tête contient un seul objet (le cas échéant le type de l'objet)
    '''          False : Si l'en-tête contient plus d'un objet</returns>
    ''' <remarks></remarks>
    Private Function ContentHeaderOK(ByVal header As MSWord.HeaderFooter, ByRef objet As TypeObjet) As Boolean
        Dim rangeHeader As MSWord.Range = Nothing
        Dim objetCount As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "ContentHeaderOK")

        Try
            ' obtient l'étendue courant du header de la page
            rangeHeader = header.Range
            ' vérifie le nombre de champs
            If rangeHeader.Fields.Count > 1 Then
                ' Fields and content controls are counted in header.Range, but shapes are counted
                ' in header.Shapes. More than one item of any single kind fails at once.
                Return False
            End If
            ' il y a un objet de type champs si le code de champs != Shape
            If rangeHeader.Fields.Count = 1 Then
                ' Each later check overwrites objet, so with several kinds the last one found
                ' wins, in the order Field, ContentControl, Shape. With nothing found, objet keeps
                ' the caller's value.
                objet = TypeObjet.Field
                objetCount += 1
                ' Dans le cas d'un shape, il CPT SHAPE depasse 1
                If rangeHeader.Fields.Item(1).Code.Text = " SHAPE  \* MERGEFORMAT " Then
                    ' Only a field whose code text is exactly " SHAPE  \* MERGEFORMAT ", with two
                    ' spaces before the switch, is reclassified. This undoes the increment, so
                    ' such a field plus one item in header.Shapes totals 1, not 2. Any other
                    ' spacing or switch keeps it counted as a Field.
                    objetCount -= 1
                    objet = TypeObjet.Shape
                End If
            End If
            '-----------------------------------------------------------------------------------------------------------------
            '   vérifie le nombre de contentControls
            '-----------------------------------------------------------------------------------------------------------------
            If rangeHeader.ContentControls.Count > 1 Then
                Return False
            End If
            ' il y a un objet de type ContentControl
            If rangeHeader.ContentControls.Count = 1 Then
                objet = TypeObjet.ContentControl
                objetCount += 1
            End If
            '---------------------------------------------------------------------------------------------------------------
            '   vérifie le nombre de forme (Shape)
            '---------------------------------------------------------------------------------------------------------------
            If header.Shapes.Count > 1 Then
                Return False
            End If
            ' il y a un objet de type Shape
            If header.Shapes.Count = 1 Then
                objet = TypeObjet.Shape
                objetCount += 1
            End If

            ' For example, one field and one content control give 2 and fail. A SHAPE field with
            ' its shape gives 1.
            If objetCount > 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK")
            Return True

            '-------------------------------------------------------------------------------------------------------------------
            '   Trace l'erreur avec un gestionnaire d'exception général
            '-------------------------------------------------------------------------------------------------------------------
        Catch errorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK")

            Throw
        Catch ex As System.Exception
            Dim pioBaseException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ContentHeaderOK du point : " + Me.GetType.ToString, ex)
            pioBaseException.ErrorNumber = enuExceptionNumber.AU3x8219_ContentHeaderOK_Error

            Trace.TraceError("Error : " + pioBaseException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK")

            Throw pioBaseException
        Finally
            rangeHeader = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Supprime les caractères de contrôle (codes 1 à 31) du texte de l'en-tête
    ''' </summary>
    ''' <param name="text">texte à vérifier</param>
    ''' <returns>retourne le texte valide</returns>
    ''' <remarks></remarks>
    Private Function DeleteSpecialCaracter(ByVal text As String) As String
        ' A Nothing argument raises inside the loop and comes back wrapped with number 74521488.
        Dim TextHeader As String = String.Empty

        TraceHelp.DebutTrace(Me.GetType.ToString, "DeleteSpecialCaracter")

        Try
            TextHeader = text
            ' This removes codes 1 to 31, including tab (9), line break (11) and paragraph mark
            ' (13). Paragraphs are therefore joined with no separator, so "Title", CR, "Page"
            ' becomes "TitlePage". Code 0 and characters above 31 are kept.
            For i As Integer = 1 To 31
                TextHeader = TextHeader.Replace(Convert.ToChar(i), String.Empty)
            Next

            Trace.TraceInformation("Retour : OK")
            TraceHelp.FinTrace(Me.GetType.ToString, "DeleteSpecialCaracter")

            Return TextHeader
            '-------------------------------------------------------------------------------------------------------------------
            '   Trace l'erreur avec un gestionnaire d'exception général
            '-------------------------------------------------------------------------------------------------------------------
        Catch errorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "DeleteSpecialCaracter")

            Throw
        Catch ex As System.Exception
            Dim pioBaseException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction DeleteSpecialCaracter du point : " + Me.GetType.ToString, ex)
            pioBaseException.ErrorNumber = enuExceptionNumber.AU3x8219_DeleteSpecialCaracter_Error

            Trace.TraceError("Error : " + pioBaseException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "DeleteSpecialCaracter")

            Throw pioBaseException
        End Try
    End Function
    ''' <summary>
    ''' Vérifie si le contenu inséré par un bouton du Ruban est valide
    ''' </summary>
    ''' <param name="objet">le type de l'objet inséré par un bouton de 'Titre' de format (ContentControls/Field/Shape)</param>
    ''' <param name="typedText">le texte typé par l'utilisateur</param>
    ''' <param name="rangeObjet">l'objet inséré</param>
    ''' <returns>True si l'objet est valide sinon False</returns>
    ''' <remarks></remarks>
    Private Function BuildingBlockOK(ByVal objet As TypeObjet, ByVal typedText As String, ByVal rangeObjet As MSWord.Range) As Boolean
        Dim objetText As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString, "BuildingBlockOK")

        Try
            objetText = rangeObjet.Text
            '--------------------------------------------------------------------------------------------------------------------------
            ' Si l'objet inséré par un btn de titre 
            '--------------------------------------------------------------------------------------------------------------------------
            If objet = TypeObjet.ContentControl Then
                ' For a content control, the typed text must equal the control's raw text exactly:
                ' case-sensitive, untrimmed and unnormalized.
                If typedText <> objetText Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")
                    Return False
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")
                Return True
            End If

            ' This is reached only for Shape and None. Text typed around the object together with
            ' text inside the object fails.
            If objet <> TypeObjet.Field AndAlso (typedText <> "" And objetText <> "") Then
                TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")
                Return False
            End If

            If objetText <> "" Then
                If objet = TypeObjet.Field Then
                    ' A field passes if its text contains TITLE in any case. The rest of its text
                    ' is not checked here.
                    If rangeObjet.Text.ToUpper.IndexOf("TITLE") = -1 Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")
                        Return False
                    End If
                ElseIf objet = TypeObjet.Shape And rangeObjet.Fields.Count = 1 Then
                    ' A shape holding exactly one field is read with field codes shown. The
                    ' previous ShowFieldCodes value is put back before any comparison, so the
                    ' learner's view setting is unchanged on every normal return.
                    Dim showFieldCode As Boolean
                    Dim shapeCode As MSWord.Range

                    '---------------------------------------------------------------------------------------------------------------
                    ' Pour le cas d'un card shape (Shape contient un champs)
                    '---------------------------------------------------------------------------------------------------------------
                    ' obtient la valeur courant de affiche field code
                    showFieldCode = ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
                    ' switch si de true
                    ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True
                    ' texte de rangeObjet (shape) 
                    objetText = rangeObjet.Text
                    ' obtient le field code de shape afin de vérifier le field de title
                    shapeCode = rangeObjet.Fields.Item(1).Code
                    ' reset showFieldCode
                    ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = showFieldCode
                    ' With field codes shown, the shape's text must be exactly Word's field-begin
                    ' mark (19), the field code text, the field-end mark (21) and a paragraph mark
                    ' (13). For a code of " TITLE " that is 10 characters, and any extra character
                    ' makes the check fail.
                    If objetText <> Convert.ToChar(19) & shapeCode.Text & Convert.ToChar(21) & Convert.ToChar(13) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")
                        Return False
                    Else
                        ' The field code must also contain TITLE, in any case.
                        If objetText.ToUpper.IndexOf("TITLE") = -1 Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")
                            Return False
                        End If
                    End If
                Else
                    ' Any other object with text, such as a shape without exactly one field, must
                    ' match Var_TextHeader ignoring case and surrounding whitespace.
                    If objetText.Trim.ToLower <> Resources.GetStringValue("Var_TextHeader").Trim.ToLower Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")
                        Return False
                    End If
                End If
            Else
                ' An object with no text leaves the decision to the typed header text, using the
                ' same trim and case rules.
                If typedText.Trim.ToLower <> Resources.GetStringValue("Var_TextHeader").Trim.ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")
                    Return False
                End If
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")
            Return True
            '-------------------------------------------------------------------------------------------------------------------
            '   Trace l'erreur avec un gestionnaire d'exception général
            '-------------------------------------------------------------------------------------------------------------------
        Catch errorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")

            Throw
        Catch ex As System.Exception
            Dim pioBaseException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction BuildingBlockOK du point : " + Me.GetType.ToString, ex)
            pioBaseException.ErrorNumber = enuExceptionNumber.AU3x8219_BuildingBlockOK_Error

            Trace.TraceError("Error : " + pioBaseException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "BuildingBlockOK")

            Throw pioBaseException
        End Try
    End Function

#End Region

#End Region


#End Region
    ''' <summary>
    ''' Le texte de l'objet inséré dans l'entête (champ, contrôle de contenu ou forme, du type
    ''' trouvé par ContentHeaderOK) ; objectRange reçoit son étendue. Sans objet, le texte est vide
    ''' et objectRange reste inchangé.
    ''' </summary>
    Private Function TextObjet(ByVal header As MSWord.HeaderFooter, ByVal objet As TypeObjet, ByRef objectRange As MSWord.Range) As String
        TraceHelp.DebutTrace(Me.GetType.ToString, "TextObjet")
        Try
            Select Case objet
                Case TypeObjet.Field
                    objectRange = header.Range.Fields.Item(1).Result
                Case TypeObjet.ContentControl
                    objectRange = header.Range.ContentControls.Item(1).Range
                Case TypeObjet.Shape
                    objectRange = header.Shapes.Item(1).TextFrame.TextRange
                Case Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "TextObjet", "None")
                    Return String.Empty
            End Select
            TraceHelp.FinTrace(Me.GetType.ToString, "TextObjet")
            Return objectRange.Text
        Catch errorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TextObjet")
            Throw
        Catch ex As System.Exception
            Dim pioBaseException As New WindowsApplicationException("Une erreur est survenue durant la lecture du texte de l'objet de l'entête du point : " + Me.GetType.ToString, ex)
            pioBaseException.ErrorNumber = enuExceptionNumber.AU3x8219_TextObjet_Error
            Trace.TraceError("Error : " + pioBaseException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TextObjet")
            Throw pioBaseException
        End Try
    End Function

End Class
