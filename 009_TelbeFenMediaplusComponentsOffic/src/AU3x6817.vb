' Runs one Word exercise through its lifecycle. PreInit empties the source folder and saves the
' user's settings. Init copies three files into the working folder and opens the first.
' InitComplete builds them into one master document with a refreshed table of contents and an
' index, and PreTest checks that the document, view, bookmarks and table of contents are still
' usable. Test scores the single citation by the bibliography source it points to, and
' TestComplete restores the settings and closes the files. The document and the saved parameters
' are fields shared by these phases, so the phases rely on running in this order.
Imports Microsoft.Office.Interop.Word

Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Exceptions = TelbeFen.Common.Exceptions

Friend Class AU3x6817
    Inherits AssignedUnitModel

#Region "Constantes, Mmebres, Enumération"

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase or helper. Only the first member
    ''' has an explicit value, so each following member is one more than the one before, and the
    ''' codes are consecutive in declaration order.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x6817_PreInit_Error = 22382163
        AU3x6817_Init_Error
        AU3x6817_InitComplete_Error
        AU3x6817_PreTest_Error
        AU3x6817_Test_Error
        AU3x6817_TestComplete_Error
        AU3x6817_GetCitationCount_Error
        AU3x6817_IsSourceCorrect_Error

    End Enum

    ''' <summary>
    ''' Set when Init opens the first working file, then read by PreTest and Test. Test's Finally
    ''' block sets it back to Nothing on every exit, so a later Test needs the document assigned
    ''' again.
    ''' </summary>
    Private document As Document = Nothing
    ''' <summary>
    ''' Filled in PreInit before the exercise changes anything, then passed to Init and to both
    ''' restore calls in TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Propriété définissant le Guid unique pour identifier la tâche. 
    ''' </summary>
    ''' <value>Un Guid</value>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get

    End Property

    ''' <summary>
    ''' Members to handle the Component.Paths class
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Both accessors go straight to pioPaths, and every folder and file path used by the
            ' lifecycle methods is resolved through this object.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Pre Init"

    ''' <summary>
    ''' Fonction de chargement avant l'initialisation de l'unité assignée
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim ConditionChargement As AssignedUnit.ReadyState

            ' If the application check fails, its non-Ok state is returned as is, and no folder is
            ' emptied and no settings are saved.
            ConditionChargement = My.Component.PreInit.IsValidApplication(Resources)

            If ConditionChargement.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then


                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

                Return ConditionChargement

            End If

            ' Clears the source folder before the common tasks run, so files left by an earlier
            ' run cannot be picked up.
            BaseComponent.FileSystem.EmptyTheFolder(Paths.SourceFolder(Resources, False))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            ' Kept in a field because Init and TestComplete need the same settings object later.
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As Exceptions.WindowsApplicationException

            ' Exceptions already of the framework type are rethrown with Throw alone, which keeps
            ' their stack and error number; only the trace is closed here.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw
        Catch ex As Exception

            ' Any other exception is wrapped with the PreInit error number, logged and thrown, so
            ' callers only ever see the framework exception type.
            Dim applicationException As Exceptions.WindowsApplicationException = _
                       New Exceptions.WindowsApplicationException( _
                           String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex)
            applicationException.ErrorNumber = enuExceptionNumber.AU3x6817_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw applicationException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' The base result is reached only when every step above succeeded without an early return.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' Fonction d'initialisation de l'unité assignée
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim srcToDstSet As BaseComponent.FolderInfos
        Dim fileInfo As BaseComponent.FileInfos

        Try
            ' One FolderInfos describes a single copy from the source file path to the working
            ' folder, with one FileInfos per file pair.
            srcToDstSet = New BaseComponent.FolderInfos

            srcToDstSet.SourceFolder = Paths.SourceFilePath
            srcToDstSet.DestinationFolder = Paths.WorkingFolder(Resources)

            ' Source and destination names for each of the three files come from resource keys
            ' with the suffixes 1 to 3; destination 1 is the main document and destinations 2 and
            ' 3 are later inserted as subdocuments.
            fileInfo = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            srcToDstSet.FileInfosList.Add(fileInfo)

            fileInfo = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            srcToDstSet.FileInfosList.Add(fileInfo)

            fileInfo = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_3"), Resources.GetStringValue("File_DestinationName_3"))
            srcToDstSet.FileInfosList.Add(fileInfo)

            ' The copy must finish before the Open below, because the document is opened from the
            ' working folder, not from the source.
            BaseComponent.FileSystem.FileCopy(srcToDstSet)
            ' Only the first destination file is opened; the other two stay closed until
            ' InitComplete inserts them.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            Me.document.Activate()

            My.Component.Init.ManageInitialView(Paths)

            ' Saves the parameters taken in PreInit, which TestComplete later restores with
            ' RestoreParamDocument.
            My.Component.Init.SaveParamDocument(Me.userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw

        Catch ex As Exception

            Dim applicationException As Exceptions.WindowsApplicationException = _
                       New Exceptions.WindowsApplicationException( _
                           String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            applicationException.ErrorNumber = enuExceptionNumber.AU3x6817_Init_Error
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw applicationException

        Finally
            ' Runs on success and on failure and only drops the local references.
            srcToDstSet = Nothing
            fileInfo = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        ' Reached only when the copy, open and setup calls all succeeded.
        Return MyBase.Init()

    End Function
#End Region

#Region "Init Complete"
    ''' <summary>
    ''' InitComplete : Fonction lancée par le bouton résoudre du guide pour effectuer les modif
    ''' </summary>
    ''' <returns>un readystate</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Helper used only for the PageScroll call near the end of this method.
        Dim pioCommon As New Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' Every call in this block acts on the active window, selection and active document,
            ' so it relies on the document opened and activated in Init still being active.
            With My.Component.ApplicationManager.Application

                'Réduction de la fenêtre pendant les modifications
                .ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMinimize

                'On  positionne le point d'insertion en début de doc 
                .Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t02")
                'affichage en mode document maître
                .ActiveWindow.ActivePane.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdMasterView
                ' AddFromFile below gets only a bare file name from the resources, so the Word
                ' open directory is set to the working folder where Init copied the files;
                ' otherwise the name would resolve against whatever directory Word last used.
                .ChangeFileOpenDirectory(Me.Paths.WorkingFolder(Resources))

                'Ajout sous doc 2
                .Selection.Range.Subdocuments.AddFromFile(Resources.GetStringValue("File_DestinationName_2"), False, False, String.Empty, String.Empty, False, String.Empty, String.Empty)

                'On se positionne à la fin du document 2
                .Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t03")

                'Ajout sous doc 3
                .Selection.Range.Subdocuments.AddFromFile(Resources.GetStringValue("File_DestinationName_3"), False, False, String.Empty, String.Empty, False, String.Empty, String.Empty)

                'affichage en page 
                .ActiveWindow.ActivePane.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView

                'On se place à la fin du document
                .Selection.EndKey(Unit:=Microsoft.Office.Interop.Word.WdUnits.wdStory)

                'Mise à jour du sommaire de ajlfonc1.doc
                .ActiveDocument.TablesOfContents(1).Update()

                'On se place à la fin du document
                .Selection.EndKey(Unit:=Microsoft.Office.Interop.Word.WdUnits.wdStory)

                'création des entrées d'index 

                With .ActiveDocument
                    ' The index is created at the selection, which EndKey has just put at the end
                    ' of the story, so it is built after all inserted subdocument text; it uses
                    ' two columns and no heading separator.
                    .Indexes.Add(Range:=My.Component.ApplicationManager.Application.Selection.Range, HeadingSeparator:=Microsoft.Office.Interop.Word.WdHeadingSeparator.wdHeadingSeparatorNone, NumberOfColumns:=2)
                    .Indexes.Format = Microsoft.Office.Interop.Word.WdIndexFormat.wdIndexFormal
                End With

                'puis on se positionne au tt début du doc
                .Selection.HomeKey(Unit:=Microsoft.Office.Interop.Word.WdUnits.wdStory)

                ' The PageScroll call is made after HomeKey has put the insertion point at the
                ' start of the document.
                pioCommon.PageScroll(6)
                'On se positionne sur le t01
                .Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t01")
                ' Clears the undo list after all setup edits, so the user cannot undo the
                ' subdocument insertion, the table of contents update or the index.
                .ActiveDocument.UndoClear()

                'Passage du document en plein écran
                .ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

                ' Saves the assembled document, so the subdocuments, table of contents and index
                ' are stored in the working file.
                .ActiveDocument.Save()

            End With 'My.Component.ApplicationManager.Application

        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw
        Catch ex As Exception

            Dim applicationException As Exceptions.WindowsApplicationException = _
                       New Exceptions.WindowsApplicationException( _
                           String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            applicationException.ErrorNumber = enuExceptionNumber.AU3x6817_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw applicationException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        ' The base result is returned only when every Word operation above succeeded.
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Pre Test"
    ''' <summary>
    ''' Fonction de chargement avant le test de l'unité assignée
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            Dim BookmarkNames As String()
            Dim ConditionChargement As AssignedUnit.ReadyState


            ' Each check below runs only if all earlier ones returned Ok; the first non-Ok state
            ' is returned, and the later checks are skipped.
            ConditionChargement = My.Component.PreTest.CommonTasks(Resources, False)

            If ConditionChargement.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then


                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return ConditionChargement

            End If

            ' Word is brought to the front before the document lookup and the active-document
            ' check that follow.
            My.Component.ApplicationManager.Activate()

            ' Looks up the document against the working copy of the first destination file, the
            ' same path Init opened.
            ConditionChargement = My.Component.PreTest.GetDocument(Resources, Me.document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            If ConditionChargement.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return ConditionChargement

            End If

            ' Runs after the lookup, so it checks the document reference that the step above has
            ' just verified.
            ConditionChargement = My.Component.PreTest.IsDocumentActive(Resources, Me.document)

            If ConditionChargement.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then


                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return ConditionChargement

            End If

            ' A non-Ok state from the view check stops the chain before the bookmarks are checked.
            ConditionChargement = My.Component.PreTest.ViewIncorrect(Resources)

            If ConditionChargement.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then


                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return ConditionChargement

            End If

            'le tableau des signets du document
            BookmarkNames = New String() {"e01", "e02", "s01", ResourceManager.Bookmarks.MacNeice.ToString(), ResourceManager.Bookmarks.OBrien.ToString(), ResourceManager.Bookmarks.Yeats.ToString(), Resources.GetBaseStringValue("var_bookmarkInfo_Name"), "t01", "t02", "t03"}

            'On vérifie que tous les signets sont présents dans le doc ouvert. 
            'Si aucun signets, la tache sera bloquée.
            ConditionChargement = My.Component.PreTest.BookmarkExists(Resources, Me.document, BookmarkNames)

            ' The list has ten names: three fixed ones, three taken from
            ' ResourceManager.Bookmarks, one from a base resource, and t01 to t03, which
            ' InitComplete uses to place the insertion point.
            If ConditionChargement.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then


                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return ConditionChargement

            End If

            'Calcul du nb de sommaires
            ConditionChargement = My.Component.PreTest.CountTableOfContents(Resources, Me.document)

            ' Last check, made only once every bookmark exists; a non-Ok state from it is
            ' returned.
            If ConditionChargement.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return ConditionChargement

            End If

        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw
        Catch ex As Exception

            Dim applicationException As Exceptions.WindowsApplicationException = _
                       New Exceptions.WindowsApplicationException( _
                           String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), ex)
            applicationException.ErrorNumber = enuExceptionNumber.AU3x6817_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw applicationException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' Reached only when all the checks above returned Ok.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Fonction de test de l'unité assignée
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Exactly one matching field must be found; CitationField and CitationSource are filled
        ' through ByRef by the two helpers before they are read.
        Dim countCitations As Integer = 0
        Dim CitationField As Field = Nothing
        Dim CitationSource As Source = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' A new Result is assigned before the Try, so the caller gets a Result object even if an
        ' exception is thrown.
        result = New Interfaces.AssignedUnit.Result

        Try

            ' Counts CITATION and QUOTE fields together; CitationField ends up as the last one
            ' found, or stays Nothing when the count is 0.
            countCitations = GetCitationCount(Me.document, CitationField)

            ' With no matching field the exercise is scored 0 with message A, and the ready state
            ' is still Ok because grading finished normally.
            If countCitations = 0 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Two or more matches also score 0, with message B, so the later checks only ever see
            ' a document with exactly one field.
            If countCitations > 1 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Vérifier si le type de champs est une citation
            If CitationField.Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldQuote Then
                ' The single field was counted but is a QUOTE field rather than a CITATION field,
                ' so it scores 0 with message E.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Vérifie que le champs est bien une source de citation
            If Not IsSourceCorrect(Me.document, CitationField, CitationSource) Then
                ' No bibliography source tag was found in the field code. CitationSource may then
                ' be Nothing or the last source examined, so it is not read on this path.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Vérifier si le champs de type citation a un tag commençant par 'Book'
            If CitationSource.XML.ToLower().IndexOf("Book".ToLower()) = -1 Then
                ' Case-insensitive substring test: the source passes if "book" appears anywhere in
                ' its XML. For example, a source whose XML contains
                ' "<b:SourceType>Book</b:SourceType>" gives an index of 0 or more and goes on to
                ' the author check.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Vérifier si le champs de type citation est valide avec qu'elle se produisent tenir compte de cas
            If CitationSource.XML.ToLower().IndexOf("<b:Author><b:Author><b:NameList><b:Person><b:Last>MacNeice</b:Last><b:First>Louis</b:First></b:Person></b:NameList></b:Author></b:Author>".ToLower()) = -1 Then
                ' Both sides are lowercased, so letter case is ignored. The nested author elements
                ' must appear in exactly this sequence, though, and any whitespace or extra name
                ' element between them makes IndexOf return -1 and scores 0 with message D.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Full score only when exactly one CITATION field exists, its code holds a source tag,
            ' and that source's XML passes both substring tests.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw
        Catch ex As Exception

            Dim applicationException As Exceptions.WindowsApplicationException = _
                       New Exceptions.WindowsApplicationException( _
                           "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            applicationException.ErrorNumber = enuExceptionNumber.AU3x6817_Test_Error
            Trace.TraceError("Error : " & applicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw applicationException

        Finally
            ' Runs on every exit, including the early Returns above, so the document field is
            ' always Nothing after Test.
            Me.document = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Ok signals that grading finished; pass or fail is carried by result.Score, not by this
        ' state.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "Test Complete"

    ''' <summary>
    ''' Fonction pour effectuer les derniers contrôles avant de fermer l'UA
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim functionReturnValue As AssignedUnit.ReadyState

            ' Non-Ok states from the common tasks are returned here, and the restore and close
            ' steps below are skipped.
            functionReturnValue = My.Component.TestComplete.CommonTasks(Resources, False)

            If functionReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only for the None state, the files in the working and source folders are closed
                ' before returning; a failed close is returned in place of the None state.
                If functionReturnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim closeReturnValue As AssignedUnit.ReadyState = _
                        My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                                Paths.WorkingFolder(Resources), _
                                Paths.SourceFolder(Resources, False), _
                                Resources)

                    ' A failed close takes precedence, so the caller sees the close failure
                    ' instead of the None state.
                    If closeReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                        Return closeReturnValue

                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return functionReturnValue

            End If

            ' Restores the document parameters saved in Init, before the working file is closed.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'fermeture des différents documents
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' The close of working file 1 above is not checked, but a non-Ok state from closing
            ' the other files stops the remaining steps, including the user-parameter restore.
            functionReturnValue = My.Component.TestComplete.CloseOtherFiles(Resources)

            If functionReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then


                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return functionReturnValue

            End If

            'Restaure les paramètres de l'utilisateur avant la correction
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Runs after the user parameters are restored, so a failure here still leaves those
            ' settings restored.
            functionReturnValue = _
                My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                    Paths.WorkingFolder(Resources), _
                    Paths.SourceFolder(Resources, False), _
                    Resources)

            If functionReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return functionReturnValue

            End If

            ' Last step; its non-Ok state is returned, and the base TestComplete is skipped.
            functionReturnValue = My.Component.TestComplete.FinalTasks(Resources)


            If functionReturnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return functionReturnValue

            End If

        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw
        Catch ex As Exception

            Dim applicationException As Exceptions.WindowsApplicationException = _
                       New Exceptions.WindowsApplicationException( _
                           String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), ex)
            applicationException.ErrorNumber = enuExceptionNumber.AU3x6817_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw applicationException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only when every close and restore step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Fonctions"

    ''' <summary>
    ''' Vérifie que le champs est bien une source de citation 
    ''' </summary>
    ''' <param name="document">Le document à vérifier</param>
    ''' <param name="field">Le champ de citation</param>
    ''' <param name="source">La source trouvée</param>
    ''' <returns>True si une source du document correspond au champ</returns>
    Private Function IsSourceCorrect(ByVal document As Document, ByVal field As Field, ByRef source As Source) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "IsSourceCorrect")

        ' variable d'index de boucle
        Dim index As Integer

        Try

            ' Vérifier que le champ soit une source de la citation et contien un tag
            For index = 1 To document.Bibliography.Sources.Count

                ' Bibliography sources are 1-based, and the ByRef source is overwritten on each
                ' pass, so on True it holds the first source whose tag matched. With no sources
                ' the loop body never runs, and source keeps the value the caller passed in.
                source = document.Bibliography.Sources(index)

                ' Case-insensitive substring test of the source tag against the field code text.
                ' For a field code containing " CITATION Abc01 " and a source tagged "abc01",
                ' IndexOf finds the tag and the method returns True.
                If (field.Code.Text.ToLower().IndexOf(source.Tag.ToLower())) <> -1 Then

                    Trace.TraceInformation("Retour : True")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsSourceCorrect", "Retour : True")

                    Return True

                End If

            Next index

            ' No tag matched, so False is returned with source left at the last source tried, or
            ' unchanged if there were none.
            Trace.TraceInformation("Retour : False")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsSourceCorrect", "Retour : False")
            Return False

        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsSourceCorrect")

            Throw

        Catch ex As Exception

            Dim applicationException As Exceptions.WindowsApplicationException = _
                            New Exceptions.WindowsApplicationException( _
                                                "Une erreur est survenue durant la vérification de la fonction IsSourceCorrect du point : " & Me.GetType.ToString(), ex)
            applicationException.ErrorNumber = enuExceptionNumber.AU3x6817_IsSourceCorrect_Error
            Trace.TraceError("Error : " & applicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "IsSourceCorrect")

            Throw applicationException

        End Try

    End Function

#End Region

    ''' <summary>
    ''' Nombre de citations (champs CITATION ou QUOTE) du document ; field reçoit la dernière.
    ''' </summary>
    Private Function GetCitationCount(ByVal document As Document, ByRef field As Field) As Integer
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "GetCitationCount")
        Try
            ' Walks every field in the document's Fields collection once; nothing stops the loop
            ' early, so the count covers all matching fields.
            Dim count As Integer = 0
            For Each documentField As Field In document.Fields
                ' CITATION and QUOTE fields are counted together, so Test can tell "none" from
                ' "several" before checking which type the single field is.
                If documentField.Type = WdFieldType.wdFieldCitation Or documentField.Type = WdFieldType.wdFieldQuote Then
                    count += 1
                    ' Overwritten on each match, so with three matches field holds the third; with
                    ' none, the caller's value is left unchanged.
                    field = documentField
                End If
            Next
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "GetCitationCount", "Retour : " & count)
            ' Test treats 0 and any value above 1 as failures and reads field only when this is
            ' exactly 1.
            Return count

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "GetCitationCount")
            Throw
        Catch ex As Exception
            Dim Except As New Exceptions.WindowsApplicationException("Une erreur est survenue durant le décompte des citations du point : " & Me.GetType.ToString(), ex)
            Except.ErrorNumber = enuExceptionNumber.AU3x6817_GetCitationCount_Error
            Trace.TraceError("Error : " & Except.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "GetCitationCount")
            Throw Except
        End Try
    End Function

End Class
