' Runs one Word exercise through the plugin lifecycle. PreInit checks the application, empties the
' source folder, closes open documents and saves user parameters. Init copies three files into the
' working folder and opens the first, then InitComplete inserts the other two as subdocuments,
' updates the table of contents, adds an index and saves. PreTest checks the document's state,
' Test grades a single citation and its bibliography source, and TestComplete restores settings
' and closes files. The fields userParameters and document carry state between phases, and every
' phase rethrows WindowsApplicationException as is while wrapping any other exception with its own
' error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.ResourceManager
Imports Microsoft.Office.Interop.Word

Partial Friend Class AU3x8817 : Inherits AssignedUnitModel

''' <summary>
''' Members after the first take consecutive values in declaration order, so Init_Error is 74522124
''' and IsSourceCorrect_Error is 74522130; inserting a member in the middle renumbers every later
''' error code.
''' </summary>
Private Enum enuExceptionNumber As Integer
        AU3x8817_PreInit_Error = 74522123
        AU3x8817_Init_Error
        AU3x8817_InitComplete_Error
        AU3x8817_PreTest_Error
        AU3x8817_Test_Error
        AU3x8817_TestComplete_Error
        AU3x8817_GetCitationCount_Error
        AU3x8817_IsSourceCorrect_Error
    End Enum

    ''' <summary>
    ''' Filled by PreInit step 4 and read by Init (SaveParamDocument) and TestComplete (both restore
    ''' calls); it stays unset if PreInit returns early or throws before that step.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init, handed to the PreTest checks, read by Test and set back to Nothing in Test's
    ''' Finally block, so each Test needs a fresh PreTest first.
    ''' </summary>
    Dim document As Document = Nothing

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths with a typed view of the shared pioPaths field; CType on a reference
    ''' type throws InvalidCastException if pioPaths holds an object that is not a Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = CType(value, Component.Paths)
        End Set
    End Property

    ''' <summary>
    ''' Each step depends on the previous one: the folder is emptied and documents closed only once
    ''' the application is known to be valid, and user parameters are saved last so they reflect the
    ''' state after cleanup.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Etape 1 : On valide que l'exemple ouvert est conforme.
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state is returned unchanged, so the folder, open documents and
            ' userParameters are left as they were.
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If
            'Etape 2 : On vide le répertoire de travail au cas où.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.SourceFolder(Resources, False))
            'Etape 3 : On ferme tous les documents déjà ouverts
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)
            'Etape 4: Sauvegarder les parametres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type carry their own error number, so they are rethrown
            ' with Throw, which keeps the stack trace, instead of being wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the phase's error number and logged before being
            ' thrown; the same pattern repeats in every method of the class.
            Dim Except As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Except.ErrorNumber = enuExceptionNumber.AU3x8817_PreInit_Error
            ' Le préfixe d'erreur ajouté par la méthode LogError est : "Error :".
            Trace.TraceError("Error : " & Except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Except
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when all four steps succeed; the base class supplies the final ready state.
        Return MyBase.PreInit
    End Function


    ''' <summary>
    ''' Init must follow a successful PreInit, since it reads userParameters and relies on the
    ''' emptied folders.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim FileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            'Etape 1 : copier les fichiers dans le répertoire de travail
            Dim FolderInfos As New Client.Plugin.Base.Component.FolderInfos
            'Famille et label
            FolderInfos.SourceFolder = Paths.SourceFilePath
            ' Every file pair shares this one source and destination folder; only the file names
            ' differ.
            FolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            ' The three pairs are read from resource keys ending in 1 to 3: file 1 becomes the
            ' opened main document, files 2 and 3 are later inserted as subdocuments by
            ' InitComplete.
            FileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            FileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            FolderInfos.FileInfosList.Add(FileInfos)
            FileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_3"), Resources.GetStringValue("File_DestinationName_3"))
            FolderInfos.FileInfosList.Add(FileInfos)
            'Lancement de la copie des exemples
            Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            'Ouvrir le document
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activation makes this document the ActiveDocument and the owner of the Selection
            ' that InitComplete and the library calls below act on.
            document.Activate()
            'Ajuster le document pour l'exercice
            My.Component.Init.ManageInitialView(Paths)
            My.Component.Init.SaveParamDocument(userParameters)
            'Complete initialization
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim Except As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Except.ErrorNumber = enuExceptionNumber.AU3x8817_Init_Error
            ' Le préfixe d'erreur ajouté par la méthode LogError est : "Error :".
            Trace.TraceError("Error : " & Except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Except
        Finally
            ' Clears only the local reference; the copied files and the opened document are
            ' untouched.
            FileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Works entirely through the Application's Selection and ActiveDocument, so it assumes the
    ''' document activated in Init is still the active one.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Common As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The window stays minimized while the document is edited and is maximized again just
            ' before the save.
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMinimize
            ' Subdocuments are inserted in master document view, so the selection is moved to
            ' bookmark t02 before the view switch and the file 2 insert.
            My.Component.ApplicationManager.Application.Selection.GoTo(What:=WdGoToItem.wdGoToBookmark, Name:="t02")
            My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Type = WdViewType.wdMasterView
            ' AddFromFile below receives only a file name from resources, so the open directory is
            ' pointed at the working folder for that name to resolve to the copied file.
            My.Component.ApplicationManager.Application.ChangeFileOpenDirectory(Paths.WorkingFolder(Resources))
            ' File 2 goes at t02 and then file 3 at t03; both are opened writable, without
            ' conversion prompts or passwords.
            My.Component.ApplicationManager.Application.Selection.Range.Subdocuments.AddFromFile(Name:=Resources.GetStringValue("File_DestinationName_2"), ConfirmConversions:=False, [ReadOnly]:=False, PasswordDocument:=String.Empty, PasswordTemplate:=String.Empty, Revert:=False, WritePasswordDocument:=String.Empty, WritePasswordTemplate:=String.Empty)
            My.Component.ApplicationManager.Application.Selection.GoTo(What:=WdGoToItem.wdGoToBookmark, Name:="t03")
            My.Component.ApplicationManager.Application.Selection.Range.Subdocuments.AddFromFile(Name:=Resources.GetStringValue("File_DestinationName_3"), ConfirmConversions:=False, [ReadOnly]:=False, PasswordDocument:=String.Empty, PasswordTemplate:=String.Empty, Revert:=False, WritePasswordDocument:=String.Empty, WritePasswordTemplate:=String.Empty)

            ' Returns to print view, which PreTest's ViewIncorrect check later expects.
            My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Type = WdViewType.wdPrintView

            'Atteindre la fin du document
            My.Component.ApplicationManager.Application.Selection.EndKey(Unit:=WdUnits.wdStory)

            'Mettre à jour la table des matières
            My.Component.ApplicationManager.Application.ActiveDocument.TablesOfContents.Item(1).Update()

            'Atteindre la fin du document
            My.Component.ApplicationManager.Application.Selection.EndKey(Unit:=WdUnits.wdStory)

            'généralement je suis au top la, on peut donc ici ajouter l'index
            My.Component.ApplicationManager.Application.ActiveDocument.Indexes.Add(My.Component.ApplicationManager.Application.Selection.Range, HeadingSeparator:=WdHeadingSeparator.wdHeadingSeparatorNone, NumberOfColumns:=2)
            ' The index is added at the end of the document, after the table of contents is
            ' updated, and then given the formal style with two columns and no heading separator.
            My.Component.ApplicationManager.Application.ActiveDocument.Indexes.Format = WdIndexFormat.wdIndexFormal

            'Aller au début du document
            My.Component.ApplicationManager.Application.Selection.HomeKey(Unit:=WdUnits.wdStory)

            Common.PageScroll(6)

            'Remonter au début du document
            My.Component.ApplicationManager.Application.Selection.GoTo(What:=WdGoToItem.wdGoToBookmark, Name:="t01")


            'Effacement de tous les caches
            My.Component.ApplicationManager.Application.ActiveDocument.UndoClear()

            'Agrandir la fenêtre
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize

            'Sauvegarde explicite du document
            My.Component.ApplicationManager.Application.ActiveDocument.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim Except As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Except.ErrorNumber = enuExceptionNumber.AU3x8817_InitComplete_Error
            ' Le préfixe d'erreur ajouté par la méthode LogError est : "Error :".
            Trace.TraceError("Error : " & Except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Except
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' The document was saved just above, so later phases start from the assembled version on
        ' disk.
        Return MyBase.InitComplete
    End Function


    ''' <summary>
    ''' Checks run in a fixed order and the first non-Ok state is returned at once, so later checks
    ''' are skipped; only when every check passes does the base PreTest result come back.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Etape 1 : Fermer tous les documents ouverts sauf Mediaplus tel que défini dans le résultat de la fonction QueryTestBegin
            ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            'Etape 2 : activer l'application Office
            My.Component.ApplicationManager.Activate()
            'Etape 3 : Récupérer le document
            ReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            'Etape 4 : Vérifier que le document est actif
            ReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            'Etape 5 : Vérifier que la vue retournée est bien la vue “Mise en page”
            ReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            ' The ten bookmarks combine fixed names, three members of ResourceManager.Bookmarks
            ' turned into text, and one name from base resources; t01 to t03 are the marks
            ' InitComplete navigates to.
            Dim bookmarks() As String = {"e01", "e02", "s01", ResourceManager.Bookmarks.MacNeice.ToString, ResourceManager.Bookmarks.OBrien.ToString, ResourceManager.Bookmarks.Yeats.ToString, Resources.GetBaseStringValue("var_bookmarkInfo_Name"), "t01", "t02", "t03"}
            ReadyState = My.Component.PreTest.BookmarkExists(Resources, document, bookmarks)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            'Etape 6 : Compter le nombre de table des matières
            ReadyState = My.Component.PreTest.CountTableOfContents(Resources, document)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim Except As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Except.ErrorNumber = enuExceptionNumber.AU3x8817_PreTest_Error
            ' Le préfixe d'erreur ajouté par la méthode LogError est : "Error :".
            Trace.TraceError("Error : " & Except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Except
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grading outcomes go into result, while the returned ReadyState is Ok for every graded
    ''' answer, pass or fail; only exceptions signal a failure of the test itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        'On déclare nos variables
        Dim intCitation As Integer = 0
        Dim Field As Field = Nothing
        Dim Source As Source = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result replaces whatever the caller passed in, so no earlier score leaks into
        ' this run.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            'Récolte les citations
            intCitation = GetCitationCount(document, Field)
            ' Checks run from most to least basic: no citation, several citations, a QUOTE field,
            ' no linked source, wrong source type, wrong author; each failure scores 0 with its
            ' own resource message.
            If intCitation = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' For example, a document with two CITATION fields gives a count of 2 and the
            ' Html_Response_B message.
            If intCitation > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' GetCitationCount counts both CITATION and QUOTE fields, so a lone QUOTE field
            ' reaches here with a count of 1 and is rejected.
            If Field.Type = WdFieldType.wdFieldQuote Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Source is filled by reference; when this returns True it holds the bibliography
            ' source whose tag appears in the field code, and the two XML checks below read it.
            If IsSourceCorrect(document, Field, Source) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'La source n'est pas la bonne
            If Source.XML.ToLower.IndexOf("Book".ToLower) = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Both XML checks lower-case both sides and search for a substring, so the type check
            ' passes if "book" appears anywhere in the XML, while this one needs the exact author
            ' fragment with no whitespace or extra name elements between tags.
            If Source.XML.ToLower.IndexOf("<b:Author><b:Author><b:NameList><b:Person><b:Last>MacNeice</b:Last><b:First>Louis</b:First></b:Person></b:NameList></b:Author></b:Author>".ToLower) = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all six checks pass; the message comes from
            ' Resources.HtmlWellDone.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim Except As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            Except.ErrorNumber = enuExceptionNumber.AU3x8817_Test_Error
            ' Le préfixe d'erreur ajouté par la méthode LogError est : "Error :".
            Trace.TraceError("Error : " & Except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Except
        Finally
            ' Runs on success and failure alike, so the document reference is dropped after every
            ' Test.
            document = Nothing
        End Try

        'Réussite de l'exercice
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Fonction permettant de vérifier que la source reliée à la citation est bien la bonne.
    ''' voir ⇒ http://msdn.microsoft.com/en-us/library/bb219594.aspx
    ''' </summary>
    Private Function IsSourceCorrect(ByVal document As Document, ByVal field As Field, ByRef source As Source) As Boolean
        ' Returns True at the first source whose tag occurs in the citation's field code, and
        ' False if none does.
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsSourceCorrect")
        Try
            ' Bibliography sources are indexed from 1; with no sources the loop body never runs
            ' and the function returns False.
            For i As Integer = 1 To document.Bibliography.Sources.Count
                source = document.Bibliography.Sources.Item(i)

                ' The match is a case-insensitive substring test, so a short tag that is contained
                ' in a longer one also matches; when the result is False, source is left on the
                ' last source examined.
                If field.Code.Text.ToLower.IndexOf(source.Tag.ToLower) <> -1 Then
                    Trace.TraceInformation("Retour : True")
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsSourceCorrect", "Retour : True")
                    Return True 'sortie anticipée
                End If
            Next

            Trace.TraceInformation("Retour : False")
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSourceCorrect", "Retour : False")
            Return False

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSourceCorrect")
            Throw
        Catch ex As Exception
            Dim Except As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsSourceCorrect du point : " & Me.GetType.ToString, ex)
            Except.ErrorNumber = enuExceptionNumber.AU3x8817_IsSourceCorrect_Error
            ' Le préfixe d'erreur ajouté par la méthode LogError est : "Error :".
            Trace.TraceError("Error : " & Except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSourceCorrect")
            Throw Except
        End Try
    End Function

    ''' <summary>
    ''' Cleanup order matters: document parameters are restored before the working file is closed
    ''' without saving, and user parameters after other files are closed, before the working and
    ''' source folders are cleared of open files.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Etape 1 : Fermer tous les documents ouverts sauf Mediaplus tel que défini dans le résultat de la fonction QueryTestBegin
            ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None, files in both working folders are closed first;
                ' if that closing also fails its state is returned instead, otherwise the original
                ' non-Ok state is returned.
                If ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Erreur => On ferme les fichiers des répertoires de travail.
                    Dim CloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                    If CloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
            'Etape 2 : Restaurer les paramètres du document à la fin du test (méthode RestoreParamDocument de la bibliothèque).
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            'Etape 3 : Fermer le fichier en cours sans enregistrer (suivant analyse des tâches à réaliser en phase de TestComplete).
            My.Component.TestComplete.CloseWorkingFile(Resources, enuSaveChanges.NoSave)

            'Etape 4 : Fermer tous les fichiers autres que Mediaplus
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns early, so user parameters are not restored and the final
            ' tasks do not run.
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
            'Etape 5 : Restaurer les paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            'Etape 6 : Fermer tous les documents dans les répertoires de travail si nécessaire
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
            ' Repeats the folder-wide close from the error path on success, covering anything
            ' still open from the working or source folder.
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
            'Etape 7 : Executer les tâches terminales
            ReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim Except As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Except.ErrorNumber = enuExceptionNumber.AU3x8817_TestComplete_Error
            ' Le préfixe d'erreur ajouté par la méthode LogError est : "Error :".
            Trace.TraceError("Error : " & Except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Except
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every step returned Ok.
        Return MyBase.TestComplete
    End Function
    ''' <summary>
    ''' Le fichier de travail (File_DestinationName_1) est fermé sans être enregistré.
    ''' </summary>
    Private Enum enuSaveChanges
        ''' <summary>
        ''' The only member; its value 1 is what CloseWorkingFile receives for the working file.
        ''' </summary>
        NoSave = 1
    End Enum

    ''' <summary>
    ''' Nombre de citations (champs CITATION ou QUOTE) du document ; field reçoit la dernière.
    ''' </summary>
    Private Function GetCitationCount(ByVal document As Document, ByRef field As Field) As Integer
        ' Counts every field that is either a CITATION or a QUOTE and leaves field on the last one
        ' counted; with none found, field keeps the value passed in, which is Nothing from Test.
        TraceHelp.DebutTrace(Me.GetType.ToString, "GetCitationCount")
        Try
            Dim count As Integer = 0
            ' Document.Fields covers the main text story, so citations placed only in headers,
            ' footers or notes are not counted; for a CITATION followed by a QUOTE the result is 2
            ' and field is the QUOTE.
            For Each documentField As Field In document.Fields
                If documentField.Type = WdFieldType.wdFieldCitation Or documentField.Type = WdFieldType.wdFieldQuote Then
                    count += 1
                    field = documentField
                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "GetCitationCount", "Retour : " & count)
            Return count

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "GetCitationCount")
            Throw
        Catch ex As Exception
            Dim Except As New WindowsApplicationException("Une erreur est survenue durant le décompte des citations du point : " & Me.GetType.ToString, ex)
            Except.ErrorNumber = enuExceptionNumber.AU3x8817_GetCitationCount_Error
            Trace.TraceError("Error : " & Except.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "GetCitationCount")
            Throw Except
        End Try
    End Function

End Class
