Option Strict On
Option Explicit On

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

''' <summary>
''' The phases share state through fields. userParameters is filled in PreInit, read in Init and
''' restored in TestComplete. document is set in Init.
''' </summary>
Friend Class AU3x8816
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Gestion des paramétres dans le document de travail  
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Instance du document de travail
    ''' </summary>
    ''' <remarks></remarks>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#Region "Properties"

    ''' <summary>
    ''' Guid de l'unité d'assemblage 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Chemins des répertoires et fichiers utilisés 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            ' DirectCast throws if pioPaths holds a different Paths type. A Nothing value
            ' passes through.
            Return DirectCast(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            ' This writes to the base field, so the base class sees the same Paths instance.
            Me.pioPaths = Value
        End Set
    End Property


#End Region

#Region "PreInit"
    ''' <summary>
    ''' Vérifie si la phase de pré-initialisation n'a pas déjà été exécutée 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace appel de la fonction
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            'Vérifier si la phase de pré-initialisation n'a pas déjà été exécutée 
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than 1 is returned as is. In that case the folder is not emptied
            ' and userParameters stays Nothing, although Init and TestComplete later read it.
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace appel de la fonction
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return state
            End If

            'Vider le répertoire Jalralor 
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Me.Resources, False))

            'Actions communes à StartUp, Init 
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Sauvegarde des paramètres utilisateur 
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch exception As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Trace appel de la fonction
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            ' Exceptions already of this type are rethrown unchanged, keeping their error
            ' number and stack trace.
            Throw

        Catch exception As System.Exception

            ' Any other exception is wrapped with this phase's error number, and the original
            ' is kept as the inner exception.
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, exception)
            e.ErrorNumber = enuExceptionNumber.AU3x8816_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            'Trace appel de la fonction
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw e
        End Try

        'Trace appel de la fonction
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' This is reached only after the folder was emptied, common tasks ran and user
        ' parameters were saved.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Effectue les actions minimums lors de la phase d'initialisation 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace appel de la fonction
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try

            'Créer une nouvelle collection de fichiers vides  
            Dim folderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' All three files are copied before the main document is opened from the working
            ' folder. The main document is opened under destination name 1, so the copy must
            ' succeed first.
            With folderInfos

                'Définir les dossiers 
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

                'Ajouter les fichiers sources 
                .FileInfosList.Add(New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1")))
                ' Files 2 and 3 are the subdocuments that InitComplete inserts at t02 and t03.
                ' Their destination names must match the names InitComplete passes to
                ' AddFromFile.
                .FileInfosList.Add(New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2")))
                .FileInfosList.Add(New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_3"), Resources.GetStringValue("File_DestinationName_3")))

            End With

            'Copier les fichiers 
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            'Ouvrir fichier de travail 
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")))

            'Définir le document de travail 
            Me.document.Activate()

            'Gérer le mode d'affichage 
            Call My.Component.Init.ManageInitialView(Me.Paths)

            'Mise à jour parametres utilisateur
            Call My.Component.Init.SaveParamDocument(Me.userParameters)

            'Actions finales
            Call My.Component.Init.FinalTasks(Resources, Me.Paths)

        Catch exception As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Trace appel de la fonction
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw

        Catch exception As System.Exception

            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exception)
            e.ErrorNumber = enuExceptionNumber.AU3x8816_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            'Trace appel de la fonction
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw e

        End Try

        'Trace appel de la fonction
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Effectue les actions à réaliser lors de la phase InitComplete 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.Common = New TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.Common

        'Trace appel de la fonction
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        ' Every step below acts on ActiveWindow, Selection and ActiveDocument. This assumes
        ' the working document opened and activated in Init is still the active one, and that
        ' it contains bookmarks t01, t02 and t03.
        Try
            'AU3x8816

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'FICHIER AU3_8816 insertion des sous-documents

            'Aller au signet t02
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMinimize
            ' The selection is placed at bookmark t02 before the view changes. The first
            ' subdocument is inserted at that selection.
            My.Component.ApplicationManager.Application.Selection.GoTo(Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, , , "t02")
            ' Both subdocuments are inserted while the pane is in master document view. The
            ' pane goes back to print view only after the second insertion.
            My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdMasterView
            'Mise au répertoire de travail
            My.Component.ApplicationManager.Application.ChangeFileOpenDirectory(Me.Paths.WorkingFolder(Me.Resources))
            'Insertion du premier sous-document
            My.Component.ApplicationManager.Application.Selection.Range.Subdocuments.AddFromFile(Me.Resources.GetStringValue("File_DestinationName_2"), False, False, String.Empty, String.Empty, False, String.Empty, String.Empty)

            'Insertion du second sous-document au signet t03
            My.Component.ApplicationManager.Application.Selection.GoTo(Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, , , "t03")
            ' Only the destination file name is passed, so Word looks for it relative to the
            ' open directory set above. That file is the third one Init copies into the
            ' working folder, so Init must have run first.
            My.Component.ApplicationManager.Application.Selection.Range.Subdocuments.AddFromFile(Me.Resources.GetStringValue("File_DestinationName_3"), False, False, String.Empty, String.Empty, False, String.Empty, String.Empty)

            'Retour en mode page
            My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'FICHIER AU3_8816 mettre a jour la TOC

            Call My.Component.ApplicationManager.Application.Selection.EndKey(Microsoft.Office.Interop.Word.WdUnits.wdStory)
            ' This runs after both insertions so the table can pick up headings from the
            ' subdocuments. TablesOfContents is one-based, and this call throws if the
            ' document has no table of contents.
            DirectCast(My.Component.ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word._Document).TablesOfContents(1).Update()

            'retour au début
            My.Component.ApplicationManager.Application.Selection.HomeKey(Microsoft.Office.Interop.Word.WdUnits.wdStory)
            oCommon.PageScroll(6)

            My.Component.ApplicationManager.Application.Selection.GoTo(Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, , , "t01")
            ' The undo list is cleared after all setup edits and before the save. The inserted
            ' subdocuments and the refreshed table cannot then be undone from the document.
            DirectCast(My.Component.ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word._Document).UndoClear()

            'Gestion de la fenêtre
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

            'Sauvegarde fichier
            DirectCast(My.Component.ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word._Document).Save()

        Catch exception As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Trace appel de la fonction
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw

        Catch exception As System.Exception

            ' The message text is the same as in Init. The error number is what tells an
            ' InitComplete failure apart.
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exception)
            e.ErrorNumber = enuExceptionNumber.AU3x8816_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            'Trace appel de la fonction
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw e

        End Try

        'Trace appel de la fonction
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Effectue les actions à réaliser lors de la phase TestComplete 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace appel de la fonction
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            'Actions communes à Init et TestComplete 
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' Any state other than 1 ends TestComplete. Only state 0 first closes the files in
            ' the working and Jalralor folders, and a failed close replaces the returned
            ' state.
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If state.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermer les documents 
                    Dim closeState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths(Me.Resources, False), Me.Resources)
                    ' The close result is returned only when it is not 1. Otherwise the
                    ' original state from CommonTasks is returned below.
                    If closeState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace appel de la fonction
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                'Trace appel de la fonction
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

            'Modification des paramétres utilisateur 
            Call My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Sauvegarde du fichier ouvert 
            Call My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermer les autres documents 
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Document parameters were already restored before the working file was saved and
            ' closed. If closing the other files fails here, RestoreUserParameters is not
            ' reached on this path.
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace appel de la fonction
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

            'Remettre les paramétres utilisateur 
            Call My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermer les documents 
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths(Me.Resources, False), Me.Resources)
            ' Each closing stage stops the sequence on any state other than 1. Later stages
            ' then do not run.
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace appel de la fonction
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

            'Action de clotûre 
            state = My.Component.TestComplete.FinalTasks(Me.Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace appel de la fonction
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return state
            End If

        Catch exception As TelbeFen.Common.Exceptions.WindowsApplicationException

            'Trace appel de la fonction
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw

        Catch exception As System.Exception

            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, exception)
            e.ErrorNumber = enuExceptionNumber.AU3x8816_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            'Trace appel de la fonction
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw e

        End Try

        'Trace appel de la fonction
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' The base implementation is reached only when every stage above returned 1.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Counts index entry fields whose code text contains either resource string, ignoring
    ''' case. A field containing both strings is counted once, and a document with no fields
    ''' returns 0.
    ''' </summary>
    Private Function GetIndexEntryCount(ByVal document As Microsoft.Office.Interop.Word.Document) As Integer
        Dim retour As Integer = 0

        'Trace appel de la fonction
        TraceHelp.DebutTrace(Me.GetType().ToString, "EntryIndexOK")

        Try
            'compter le nombre d'entrée d'index présentes dans le fichier
            For i As Integer = 1 To document.Fields.Count

                ' Only index entry fields are examined. Other field types are skipped before
                ' their code text is read.
                If document.Fields(i).Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldIndexEntry Then
                    ' Or is not short-circuiting, so both searches always run on a matching
                    ' field.
                    If Not document.Fields(i).Code.Text.ToLower.IndexOf(Resources.GetStringValue("Var_IndexEntry").ToLower) = -1 _
                        Or Not document.Fields(i).Code.Text.ToLower.IndexOf(Resources.GetStringValue("Var1_IndexEntry").ToLower) = -1 Then
                        retour += 1
                    End If
                End If

            Next

            Trace.TraceInformation("Retour : ok")

            'Trace appel de la fonction
            TraceHelp.FinTrace(Me.GetType().ToString, "GetIndexEntryCount", "Retour : ok")
            Return retour

        Catch exception As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Trace appel de la fonction
            TraceHelp.FinTrace(Me.GetType().ToString, "GetIndexEntryCount")
            Throw

        Catch exception As System.Exception
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction GetIndexEntryCount du point : " & Me.GetType().ToString, exception)
            e.ErrorNumber = enuExceptionNumber.AU3x8816_GetIndexEntryCount_Error
            Trace.TraceError("Error : " & e.ToString)
            'Trace appel de la fonction
            TraceHelp.FinTrace(Me.GetType().ToString, "GetIndexEntryCount")
            Throw e
        End Try
    End Function
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Numéro des erreurs interceptées par les blocs Try... Catch
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase has its own number, so a logged error can be traced to the phase that
        ''' raised it.
        ''' </summary>
        AU3x8816_PreInit_Error = 74522116
        AU3x8816_Init_Error = 74522117
        AU3x8816_InitComplete_Error = 74522118
        AU3x8816_PreTest_Error = 74522119
        AU3x8816_Test_Error = 74522120
        AU3x8816_TestComplete_Error = 74522121
        AU3x8816_GetIndexEntryCount_Error = 74522122

    End Enum

#End Region

End Class
