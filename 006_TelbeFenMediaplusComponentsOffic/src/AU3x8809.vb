Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools


' Vérifie également s'il n'y a qu'un seul champ par document.

''' <summary>
''' Grades one step of the exercise: the learner must insert exactly one page-reference field
''' that points to the Yeats bookmark, omits the \p switch and sits right after the expected
''' text. A failed grade is reported through the Result with score 0, not through the
''' ReadyState.
''' </summary>
Friend Class AU3x8809
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The member names are used through ToString as the bookmark names in the practice
    ''' document, so renaming a member breaks the lookups. The numeric values are not used.
    ''' </summary>
    Private Enum bookmarkNames
        MacNeice = 0
        OBrien
        Yeats
    End Enum

    ''' <summary>
    ''' Members after the first are numbered consecutively from 74522066, so inserting or
    ''' reordering members changes the error numbers of the ones after it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8809_PreInit_Error = 74522066
        AU3x8809_Init_Error
        AU3x8809_InitComplete_Error
        AU3x8809_PreTest_Error
        AU3x8809_Test_Error
        AU3x8809_TestComplete_Error
        AU3x8809_PlaceOk_Error
    End Enum

    Private userParameters As Tools.UserParameters
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    Private documentManager As New DocumentManager

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            'Uses GuidTool.vbs to set this guid on all your classes (except for V1.AssignedUnit.xxx). 
            'V1.AssignedUnit.xxx classes will get this as default, and you should keep it like this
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

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' On an invalid application, the method returns before the folders are emptied and
            ' before userParameters is set.
            Dim oReturn As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If

            'Vide le répertoire "JalralorWork" et le répertoire "ressource".
            Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))

            'Les tâches communes à TOUTES les AU.
            'On désactive la lecture auto du test.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'On stocke les préférences de Word dans userParameters
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type are rethrown unchanged, so they keep their
            ' original ErrorNumber. Only other exceptions are wrapped with this class's
            ' number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8809_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfos As Base.Component.FileInfos

        Try

            'Copie du fichier source vers le répertoire JalralorWork
            Dim foldersInfos As New Base.Component.FolderInfos
            foldersInfos.SourceFolder = Paths.SourceFilePath
            foldersInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            ' The destination name is read again in Init and PreTest to find the working file,
            ' so both resource keys must name the same file.
            fileInfos = New Base.Component.FileInfos( _
                Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foldersInfos.FileInfosList.Add(fileInfos)
            Base.Component.FileSystem.FileCopy(foldersInfos)

            'Ouverture du document.
            document = My.Component.ApplicationManager.Application.Documents.Open( _
                Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            document.Activate()

            'Gère la vue initiale.
            My.Component.Init.ManageInitialView(Paths)

            'On stocke les paramètres du document (position, modèle) dans paramDocument
            My.Component.Init.SaveParamDocument(userParameters)

            'Les taches finales communes à TOUTES les AU.
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8809_Init_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            fileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim commonTools As New AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Placer des traitements qui pourront être exécutés après la fin de l'Init de tous les composants d'une publication.
            'Par exemple la mémorisation de l'état de la compatibilité ascendante ou du nombre de paragraphes dans le
            '  document, si ces données ont pu être modifiées par d'autres tâches de ce composant ou d'autres composants.
            documentManager.ParagraphsCount = document.Paragraphs.Count

            'Assure le défilement au début du document.
            commonTools.PageScroll(1)

            'Ici, on positionne le curseur en début de ligne (DEBRALIGNE).
            ' - Si le champ est en début de paragraphe, on se rend au signet.
            '    Le champ est affiché quelque soit le code de champ.
            ' - Si le champ n'est pas en début de paragraphe, on se met au début de la ligne contenant le champ.
            '    Le champ est affiché quelque soit le code de champ.
            My.Component.ApplicationManager.Application.Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:=bookmarkNames.MacNeice.ToString)
            My.Component.ApplicationManager.Application.Selection.HomeKey(Unit:=Microsoft.Office.Interop.Word.WdUnits.wdLine)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8809_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim oReturn As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'Le document en cours devient l'application active.
            My.Component.ApplicationManager.Activate()

            'Et prend le document dans Words.
            oReturn = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'On vérifie si le document est actif.
            oReturn = My.Component.PreTest.IsDocumentActive(Resources, document)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'Protéger l'affichage.
            oReturn = My.Component.PreTest.ViewIncorrect(Resources)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'On vérifie les signets dans le document.
            oReturn = My.Component.PreTest.BookmarkExists(Resources, document, New String() {bookmarkNames.MacNeice.ToString, bookmarkNames.OBrien.ToString, bookmarkNames.Yeats.ToString})
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'Vérifie si les paragraphes ont été modifiés.
            oReturn = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8809_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim commonTools As New AssignedUnits.Tools.Common
        Dim commandLine As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Result is replaced at the start, so each early return below sets both Score and
        ' Message on a new object. Score 100 is reached only after every check passes.
        result = New Interfaces.AssignedUnit.Result

        Try

            'On vérifie si il n'y a qu'un seul champ dans le document.
            If document.Fields.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' With more than one field, no single field can be graded, so any extra field
            ' fails the step.
            If document.Fields.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que c'est un champ ou un signet.
            If document.Fields(1).Type <> Microsoft.Office.Interop.Word.WdFieldType.wdFieldPageRef Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Spaces are stripped so the bookmark name starts at a fixed index. For example, "
            ' PAGEREF Yeats \h " becomes "PAGEREFYeats\h". "PAGEREF" is 7 characters, so index
            ' 7 begins the name, and 5 characters there give "Yeats". This relies on the code
            ' starting with the keyword and no other characters before it.
            commandLine = document.Fields(1).Code.Text.Replace(Convert.ToChar(32), String.Empty)

            'On vérifie la ligne de commande.
            Dim result2 As Boolean = True
            ' The name is compared without regard to case, so "yeats" and "YEATS" both match
            ' the bookmark.
            If commonTools.safeSubstring(commandLine, 7, bookmarkNames.Yeats.ToString.Length).ToUpper <> bookmarkNames.Yeats.ToString.ToUpper Then
                result2 = False
            ElseIf commandLine.Contains("\p") Then
                result2 = False
            End If

            If result2 = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'On vérifie si le texte en avant du champ et le champ lui-même sont sur la même ligne.
            If PlaceOk(document) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Tout a réussi.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim result2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            result2.ErrorNumber = enuExceptionNumber.AU3x8809_Test_Error
            Trace.TraceError("Error : " & result2.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw result2
        Finally
            ' The reference is cleared on every outcome, including exceptions. After Test this
            ' class no longer holds the Word document, and TestComplete does not use it.
            document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Les tâches communes à TOUTES les AU.
            Dim oReturn As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On a fatal error without an abort button, the work folders are closed before
                ' returning. If closing fails, its state is returned instead of the original
                ' one.
                If oReturn.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeReturn As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
                    If closeReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReturn
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            'On restaure les propriétés du document (position, modèle, ...).
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'On ferme le document Word.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'On ferme les autres fichiers (ht** par exemple).
            oReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            'On restaure les préférences de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'On ferme tous les fichiers du dossier JalralorWork et le dossier Enisample.
            oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            'Les tâches finales communes à TOUTES les AU.
            oReturn = My.Component.TestComplete.FinalTasks(Resources)
            If oReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8809_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Returns True only when the document text contains the expected text, one space, the
    ''' field, and ")" in a row. The field-code display setting is changed only for this search.
    ''' </summary>
    Private Function PlaceOk(ByVal document As Microsoft.Office.Interop.Word.Document) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "PlaceOk")

        Try
            Dim isShowFieldCodes As Boolean = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
            ' Field codes are shown while the document text is read, so the field appears as
            ' its code between the marks and matches toSearch. The previous setting is
            ' restored before each return below.
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True

            'Le champ est en première position.
            Dim toSearch As String = Resources.GetStringValue("Var_TextBeforexx") & Convert.ToChar(32) & Convert.ToChar(19) & document.Fields(1).Code.Text & Convert.ToChar(21) & ")"
            If document.Content.Text.IndexOf(toSearch) = -1 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = isShowFieldCodes

                Trace.TraceInformation("Retour : False")
                TraceHelp.FinTrace(Me.GetType.ToString, "PlaceOk")
                Return False
            End If

            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = isShowFieldCodes

            Trace.TraceInformation("Retour : True")
            TraceHelp.FinTrace(Me.GetType.ToString, "PlaceOk", "Retour : True")
            Return True

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PlaceOk")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction PlaceOk du point : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8809_PlaceOk_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PlaceOk")
            Throw wae
        End Try

    End Function

End Class
