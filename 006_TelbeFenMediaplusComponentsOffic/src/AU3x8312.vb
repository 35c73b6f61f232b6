' Drives one Word exercise through the assigned-unit phases. PreInit validates the application,
' empties a folder and captures user parameters; Init copies the source file into the working
' folder and opens the copy; InitComplete records a paragraph baseline and hides the Thesaurus
' bar; PreTest runs a chain of checks; TestComplete restores settings and closes files. The three
' fields carry state between phases, so the code needs PreInit before InitComplete and
' InitComplete before PreTest. userParameters is filled in PreInit and read in InitComplete and
' TestComplete, and the paragraph count stored in documentManager during InitComplete is handed to
' the paragraph check in PreTest. Each phase returns the first readyState that is not Ok, or the
' base result when all its steps pass. A WindowsApplicationException passes through unchanged,
' while any other exception is wrapped with the phase's number from enuExceptionNumber, logged and
' thrown.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

''' <summary>
''' Every lifecycle method here is an override that ends by returning the matching base
''' implementation, and only once its own steps have passed.
''' </summary>
Friend Class AU3x8312
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit and stays Nothing if PreInit returns early or fails.
    ''' In that case InitComplete's access to IsTaskPaneThesaurusVisible throws, and the exception
    ''' is wrapped with InitComplete_Error.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Nothing until Init opens the working copy. InitComplete reads its paragraph count, and
    ''' PreTest passes it to the document checks.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Created with the instance. Its ParagraphsCount is set in InitComplete and is the baseline
    ''' handed to IsNumberparagraphOK in PreTest.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager

    ''' <summary>
    ''' Classe AU3x8312
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub


    ''' <summary>
    ''' ID du composant
    ''' </summary>
    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            ' A fixed literal, so every call yields an equal Guid value even though a new
            ' structure is built each time.
            Return New Guid("7238ff0d-368f-4a9d-8a88-84de2452293a")
        End Get
    End Property

#Region "Fonctions obligatoires du composant"


    ''' <summary>
    ''' Numbers attached to the WindowsApplicationException built when a phase wraps an unexpected
    ''' exception. The values run consecutively from 74521578, one per phase name.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8312_PreInit_Error = 74521578
        AU3x8312_Init_Error = 74521579
        AU3x8312_InitComplete_Error = 74521580
        AU3x8312_PreTest_Error = 74521581
        AU3x8312_Test_Error = 74521582
        AU3x8312_TestComplete_Error = 74521583

    End Enum


    ''' <summary>
    ''' InitComplete
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Takes the baseline before the user edits: the paragraph count first, then the Thesaurus
        ' bar's current visibility, which is stored in userParameters. The bar is hidden only
        ' after that value is read, so TestComplete restores the user's own setting rather than
        ' False.
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            'ajout de l'information du nombre de paragraphe avant modification
            documentManager.ParagraphsCount = document.Paragraphs.Count

            'Pour tous les composants de saisie pendant la saisie on affichera pas le volet office de thesaurus
            Me.userParameters.IsTaskPaneThesaurusVisible = My.Component.ApplicationManager.Application.CommandBars("Thesaurus").Visible
            My.Component.ApplicationManager.Application.CommandBars("Thesaurus").Visible = False
        Catch ex As WindowsApplicationException
            'propagation de l'erreur
            Throw

        Catch ex As Exception
            'Propagation de l'erreur
            Dim WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            'numéro d'erreur (voir enumérations)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8312_InitComplete_Error
            'trace de l'erreur
            Trace.TraceError("Error : " + WindowsApplicationException.ToString())
            ' The trace is closed before throwing because the FinTrace call after End Try is
            ' skipped on this path.
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw WindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        ' Reached only when nothing threw; the base result becomes this phase's ReadyState.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Init
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' The file is first copied from Paths.SourceFilePath into the working folder. The document
        ' opened afterwards is the copy in the working folder, not the source, so the edits happen
        ' on that copy.
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            'Copie des fichiers dans le dossier de travail si le fichier de destination n'existe pas
            Dim folderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            ' The same File_DestinationName_1 resource key names the copy here, the file opened
            ' below and the path PreTest checks, so all three resolve to the same working file.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)


            '5/Ouverture du document text 
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The document is activated before the initial view is managed and the document
            ' parameters are saved.
            document.Activate()
            My.Component.Init.ManageInitialView(Paths)

            'Enregistrement des paramétres utilisateur
            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            'propagation de l'erreur
            Throw
        Catch ex As Exception
            'Propagation de l'erreur
            Dim WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            'numéro d'erreur (voir enumérations)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8312_Init_Error
            'trace de l'erreur
            Trace.TraceError("Error : " + WindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            ' This Throw and the WindowsApplicationException rethrow above both still run the
            ' Finally block, which clears the local fileInfos.
            Throw WindowsApplicationException
        Finally
            'destruction de l'objet
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' PreInit
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try


            Dim readyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok application check is returned at once and nothing after it runs. The folder
            ' is then not emptied and userParameters stays Nothing, which later phases read.
            If Not (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyState
            End If


            'Supprime le contenu de Jalralor
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))
            'Ferme toutes les instances existantes de word

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'Sauvegarde des paramétres utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            'propagation de l'erreur
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' Throw without an argument rethrows the same exception with its original stack trace,
            ' after the trace is closed.
            Throw
        Catch ex As Exception
            'Propagation de l'erreur
            Dim WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            'numéro d'erreur (voir enumérations)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8312_PreInit_Error
            'trace de l'erreur
            Trace.TraceError("Error : " + WindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw WindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only after validation, folder emptying, common tasks and parameter capture all
        ' completed.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' PreTest
    '''  </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            ' Six checks run in a fixed order and stop at the first readyState that is not Ok,
            ' which is returned to the caller. For example, if the bookmark check fails, the
            ' paragraph check never runs; only when all six pass is the base PreTest result
            ' returned.
            Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Test  
            ' 1 ]  vérifications toutes taches
            readyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            'controle 1
            If Not (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' 2 ]  activations des composants 
            My.Component.ApplicationManager.Activate()
            ' Récupére le document 
            readyState = My.Component.PreTest.GetDocument(Me.Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            'controle 2
            If Not (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' Activity is checked on the document field after GetDocument, which received that
            ' field together with the working file path.
            readyState = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            'controle 3
            If Not (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return readyState
            End If
            ' 3 ]  vérifications des composants 
            ' vue incorrecte
            readyState = My.Component.PreTest.ViewIncorrect(Me.Resources)
            'controle 4
            If Not (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If
            ' signets  
            readyState = My.Component.PreTest.BookmarkExists(Me.Resources, document, {"e01", "s01"})
            'controle 4
            If Not (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Reached when BookmarkExists, given the names e01 and s01, does not return Ok.
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return readyState
            End If
            ' calcule le nombre de paragraphe ajouté
            readyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, document, documentManager)
            'controle 4
            If Not (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' IsNumberparagraphOK receives documentManager, whose ParagraphsCount was stored
                ' in InitComplete, together with the current document.
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return readyState
            End If
        Catch ex As WindowsApplicationException
            'propagation de l'erreur
            Throw
        Catch ex As Exception
            'Propagation de l'erreur
            Dim WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            'numéro d'erreur (voir enumérations)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8312_PreTest_Error
            'trace de l'erreur
            Trace.TraceError("Error : " + WindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw WindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' All six checks returned Ok, so the base class decides the final state.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            ' Each following step is checked in turn, and the first non-Ok readyState is returned.
            ' Steps after it, including the restore of user parameters, are then skipped.
            Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'action commune
            readyState = My.Component.TestComplete.CommonTasks(Resources, False)
            'controle 
            If Not (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' A None result from the common tasks still triggers closing files in the working
                ' folder and in the second Paths folder. If that cleanup is not Ok, its state is
                ' returned; otherwise the original None state is returned. Any other non-Ok state
                ' is returned without cleanup.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyStateLocal = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths(Me.Resources, False), Resources)
                    If Not (readyStateLocal.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return readyStateLocal
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If


            'Restauration du thesaurus d'ortografe s'il étè visible avant l'enregistrement avant le test
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            ' Puts back the visibility captured in InitComplete. This runs after
            ' RestoreParamDocument and before the working file is closed.
            My.Component.ApplicationManager.Application.CommandBars("Thesaurus").Visible() = Me.userParameters.IsTaskPaneThesaurusVisible

            'fermeture des fichiers ouverts durant le test  
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'fermeture des fichiers d'intersession ouverts durant le test de l'application sans erreur
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            'controle 
            If Not (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Only CloseOtherFiles is checked at this point; any result of the
                ' CloseWorkingFile call before it is not examined.
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            'restauration des paramétres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'fermeture des fichiers ouverts dans les repertoires de travail et Source de Jalralor
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths(Me.Resources, False), Resources)
            'controle 
            If Not (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' User parameters are restored before this folder cleanup, so the restore has
                ' already run even when the cleanup fails.
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            'Actions finales 
            readyState = My.Component.TestComplete.FinalTasks(Resources)
            'controle 
            If Not (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            'propagation de l'erreur
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            ' Rethrown unchanged after closing the trace, keeping the original error number.
            Throw
        Catch ex As Exception
            'Propagation de l'erreur
            Dim WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            'numéro d'erreur (voir enumérations)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8312_TestComplete_Error
            'trace de l'erreur
            Trace.TraceError("Error : " + WindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw WindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only when every checked step returned Ok.
        Return MyBase.TestComplete()
    End Function
    ''' <summary>
    ''' Module pour le composant
    ''' Permet de donner accès au Path Spécifiques.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            ' CType converts the base pioPaths to this component's Paths type. It throws
            ' InvalidCastException if pioPaths holds an incompatible type and returns Nothing when
            ' pioPaths is Nothing.
            Return CType(Me.pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            ' Writes straight to the base field, so this property and the base class share one
            ' Paths instance.
            Me.pioPaths = value
        End Set
    End Property
#End Region


End Class
