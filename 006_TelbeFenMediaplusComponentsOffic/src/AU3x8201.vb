' Takes one Word working document through the unit's lifecycle phases, which must run in the order
' PreInit, Init, InitComplete, TestComplete. PreInit checks that the application is valid, empties
' the station's local folder, runs the common Office tasks and saves the user parameters. Init
' copies the source file into the working folder, opens it in the shared Word application,
' activates it and sets up the initial view. InitComplete stores the document's paragraph count in
' the document manager, and TestComplete restores parameters and closes files, stopping at the
' first step that does not report Ok. The userParameters and document fields carry state from one
' phase to the next, and each phase rethrows WindowsApplicationException as is but wraps any other
' exception with its own error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports WordInterop = Microsoft.Office.Interop.Word
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports System.String

Friend Class AU3x8201
    Inherits AssignedUnitModel

#Region "Enumération des codes d'exception"
    ''' <summary>
    ''' Values given to ErrorNumber when an unexpected exception is wrapped. Each phase has its own
    ''' consecutive number, so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8201_PreInit_Error = 74521358
        AU3x8201_Init_Error = 74521359
        AU3x8201_InitComplete_Error = 74521360
        AU3x8201_PreTest_Error = 74521361
        AU3x8201_Test_Error = 74521362
        AU3x8201_TestComplete_Error = 74521363
        AU3x8201_HasFirstLineIndent_Error = 74521364
        AU3x8201_HasLeftIndent_Error = 74521365
    End Enum
#End Region

#Region "Déclarations des variables privées"

    ''' <summary>
    ''' Set in PreInit from SaveUserParameters. Init passes it to SaveParamDocument, and
    ''' TestComplete passes it to RestoreParamDocument and RestoreUserParameters. If PreInit returns
    ''' early on a non-Ok state, it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    Private IndentZero As Single = 0

    'Document en cours de traitement
    Private document As WordInterop.Document = Nothing

    'GESTION DES DOCUMENTS
    Private documentManager As New DocumentManager

#End Region


#Region "Code de la classe"

    ''' <summary>
    ''' Lecture du Guid de l'unité affectée
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property


    ''' <summary>
    ''' Shadows hides the base member of the same name, so Paths used inside this class reads and
    ''' writes the base field pioPaths directly.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' Première méthode invoquée.
    ''' Cette méthode n'est invoquée que si l'on sait avant le test que l'unité doit tourner.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
#Region "Log de debut"
        ' Every exit path below, whether a return or a throw, calls FinTrace, so each start trace
        ' is paired with an end trace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
#End Region

        Try

            Dim objReadyState As AssignedUnit.ReadyState

            'Vérification des conditions pour l'exécution de la classe 
            objReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state is returned as is, before anything is done: the local folder is not
            ' emptied and the user parameters are not saved.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region "Log de fin"
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End Region
                Return objReadyState
            End If

            'Suppression des fichiers du répertoire local de la station
            FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))

            'Code commun à toutes les unités Office (vérifier la version de l'OS, fermeture des fenêtres de WInword, fermeture des processus Winword inactifs)
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'SAUVEGARDE DU PARAMETRAGE UTILISATEUR
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
#Region "Log de fin"
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End Region
            ' A bare Throw keeps the original stack trace and avoids wrapping an exception that is
            ' already a WindowsApplicationException a second time.
            Throw
        Catch exc As Exception
            ' Any other exception becomes the inner exception of a WindowsApplicationException
            ' that carries this phase's number, and it is logged before being thrown.
            Dim exception As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, exc)
            exception.ErrorNumber = enuExceptionNumber.AU3x8201_PreInit_Error
            Trace.TraceError("Error : " + exception.ToString)

#Region "Log de fin"
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End Region

            Throw exception
        End Try

        'Retour normal
#Region "Log de fin"
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End Region

        ' When every step succeeds, the final state comes from the base class, not from
        ' objReadyState.
        Return MyBase.PreInit()

    End Function 'PreInit

    ''' <summary>
    ''' ATTENTION : NE RESPECTE PAS LES BONNES PRATIQUES
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
#Region "Log de debut"
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
#End Region
        ' Declared outside the Try block so that the Finally block can clear it.
        Dim objFileInfos As FileInfos
        Try

            'CREATION DU FICHIER DE TRAVAIL
            '------------------------------------------------------------------------------------------------------------------------------
            Dim objFolderInfos As New FolderInfos

            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            ' The file named by File_SourceName_1 is copied under the name File_DestinationName_1.
            ' The same destination key is used when opening, so Word works on the copy and the
            ' source file is left unchanged.
            objFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            ' The copy must finish before Documents.Open, because Open reads the file from the
            ' working folder.
            FileSystem.FileCopy(objFolderInfos)

            'OUVERTURE DU FICHIER DE TRAVAIL
            '------------------------------------------------------------------------------------------------------------------------------

            'Ouverture et activation automatique du document de travail sur l'application Word mise à disposition par des autres composants
            'réutilisables (.Net, Office, etc.).
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))


            'focus sur le document (sinon bug sur les styles0
            Me.document.Activate()

            'GESTION DE LA VUE INITIALE
            '------------------------------------------------------------------------------------------------------------------------------
            My.Component.Init.ManageInitialView(Me.Paths)

            'GESTION DES PARAMETRES UTILISATEUR
            '------------------------------------------------------------------------------------------------------------------------------
            My.Component.Init.SaveParamDocument(Me.userParameters)

            'TACHES ADMINISTRATIVES
            '------------------------------------------------------------------------------------------------------------------------------
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)


        Catch ex As WindowsApplicationException
#Region "Log de fin"
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
#End Region
            Throw
        Catch exc As Exception
            Dim exception As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, exc)
            exception.ErrorNumber = enuExceptionNumber.AU3x8201_Init_Error
            Trace.TraceError("Error : " + exception.ToString)

#Region "Log de fin"
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
#End Region

            Throw exception
        Finally
            ' Runs on both the normal path and the throwing path.
            objFileInfos = Nothing
        End Try

        'Retour normal
#Region "Log de fin"
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
#End Region

        ' As in PreInit, the normal result comes from the base class.
        Return MyBase.Init()

    End Function 'Init

    ''' <summary>
    ''' Méthode appelée une fois que l'objet document est créé côté client.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
#Region "Log de debut"
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
#End Region

        ' Depends on document having been opened by Init. If Init was not run, the field is still
        ' Nothing, and the null access is reported with the InitComplete error number.
        Try

            'Le document utilisé sera le nouveau document ouvert sur l'unité et par le client
            'Le gestionnaire de document sera mis à la place de l'objet document (ET NON SUPPRIMER)
            Me.documentManager.ParagraphsCount = Me.document.Paragraphs.Count

        Catch ex As WindowsApplicationException
#Region "Log de fin"
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End Region
            Throw
        Catch exc As Exception
            ' The message text is the same as Init's, so only the error number tells the two
            ' phases apart in logs.
            Dim exception As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, exc)
            exception.ErrorNumber = enuExceptionNumber.AU3x8201_InitComplete_Error
            Trace.TraceError("Error : " + exception.ToString)

#Region "Log de fin"
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End Region

            Throw exception
        End Try

        'Retour normal
#Region "Log de fin"
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End Region

        Return MyBase.InitComplete()
    End Function 'InitComplete


    ''' <summary>
    ''' Fin de traitement
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
#Region "Log de debut"
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
#End Region

        Try
            ' Reused for each step's result, and the first non-Ok value ends the phase.
            Dim objReadyState As AssignedUnit.ReadyState

            'TACHES ADMINISTRATIVES
            '------------------------------------------------------------------------------------------------------------------------------
            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' A state other than Ok is returned as is. If it is None, the files in the unit's
            ' folders are closed first, and a non-Ok result from that close takes precedence;
            ' otherwise None is still returned.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Test de la valeur de retour
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Takes the same arguments as the later close at the end of the normal path,
                    ' so it does that cleanup even though the rest of the sequence is skipped.
                    Dim objCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources), Me.Resources)
                    If objCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region "Log de fin"
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region
                        Return objCloseReadyState
                    End If
                End If
#Region "Log de fin"
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region
                ' This return also skips restoring the document and user parameters, so Word keeps
                ' whatever settings the test left.
                Return objReadyState
            End If

            'RESTITUTION DES PARAMETRES UTILISATEUR
            '------------------------------------------------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'FERMETURE DU FICHIER DE TRAVAIL
            '------------------------------------------------------------------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources)

            'FERMETURE DES AUTRES FICHIERS
            '------------------------------------------------------------------------------------------------------------------------------
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Returning here skips RestoreUserParameters, the folder close and FinalTasks.
            ' RestoreParamDocument and CloseWorkingFile have already run.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region "Log de fin"
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region
                Return objReadyState
            End If

            'RESTITUTION DES PARAMETRES UTILISATEUR
            '------------------------------------------------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'FERMETURE DES AUTRES FICHIERS
            '------------------------------------------------------------------------------------------------------------------------------
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources), Me.Resources)
            ' Only reached after the working file and other files have been closed and both kinds
            ' of parameters restored.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region "Log de fin"
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region
                Return objReadyState
            End If

            'TACHES ADMINISTRATIVES
            '------------------------------------------------------------------------------------------------------------------------------
            objReadyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            ' FinalTasks is the last step, and its non-Ok state is returned with no further
            ' cleanup.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region "Log de fin"
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
#Region "Log de fin"
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region
            Throw
        Catch exc As Exception
            Dim exception As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, exc)
            exception.ErrorNumber = enuExceptionNumber.AU3x8201_TestComplete_Error
            Trace.TraceError("Error : " + exception.ToString)

#Region "Log de fin"
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region

            Throw exception
        End Try

        'Retour normal
#Region "Log de fin"
        'Log de fin
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region

        ' If every step reports Ok, the returned state comes from the base class.
        Return MyBase.TestComplete

    End Function 'TestComplete

    ''' <summary>
    ''' Returns True as soon as one paragraph in the range spans more than one line. It returns
    ''' False when none does, including when the range has no paragraphs.
    ''' </summary>
    Private Function HasParagraphSeveralLines(ByVal range As WordInterop.Range) As Boolean
        For Each par As WordInterop.Paragraph In range.Paragraphs
            ' wdFirstCharacterLineNumber gives the line on which the paragraph's first character
            ' sits.
            Dim firstCharPos As Integer = Convert.ToInt32(par.Range.Information(WordInterop.WdInformation.wdFirstCharacterLineNumber))
            Dim lastCharPos As Integer = Convert.ToInt32(par.Range.Characters(par.Range.Characters.Count).Information(WordInterop.WdInformation.wdFirstCharacterLineNumber))
            If firstCharPos <> lastCharPos Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region

End Class 'AU3x8201
