' Grades a Word exercise by running one assigned unit through its phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the application, empties the
' working folder, starts the Word session and stores the user parameters in userParameters. Init
' copies the source file into the working folder, opens the copy into document and saves document
' parameters from userParameters. PreTest checks that the document is open and active, the view
' and the bookmark "e01"; Test scores 0 or 100 from the document's comments; TestComplete restores
' parameters and closes the files. PreInit must run before Init, and Init before PreTest and Test,
' because those later phases read the two fields the earlier ones fill.
Imports Microsoft.Office.Interop
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools


''' <summary>
''' Each override returns a ReadyState. A non-Ok state is returned at once and skips the rest of
''' that phase and its base call. Every phase has the same error shape: a
''' WindowsApplicationException is rethrown unchanged, and any other exception is wrapped with that
''' phase's own number from enuExceptionNumber.
''' </summary>
Friend Class AU3x8903
    Inherits AssignedUnitModel

#Region "Attributes"

    'Paramètres utilisateur
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by Init from Documents.Open, passed to the PreTest checks and read by Test. Test's
    ''' Finally sets it back to Nothing, so Init has to run again before another PreTest or Test.
    ''' </summary>
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region "Properties"

    'Guid
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths. DirectCast passes Nothing through but throws
    ''' InvalidCastException if pioPaths holds a different type. Every phase builds its folders and
    ''' file paths from this property.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            ' No conversion is attempted, only a cast. Assigning through the setter is what keeps
            ' the stored object castable here.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' PreInit     : Initialisation des données AVANT traitement de la première unité
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>ModuleEditor version 3.x</remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each DebutTrace is matched by a FinTrace on every exit path: each early Return, each
        ' Throw and the normal end. Any new exit added to a phase needs its own FinTrace call.
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        ' The steps run in a fixed order: check the application, empty the working folder (called
        ' with False), start and configure the Word session, then save the user parameters.
        ' userParameters is only filled when every earlier step succeeded.
        Try

            ' *************************************************************************************************************************************************************
            ' Vérification de la présence de MS OFFICE
            Dim rst As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' If Office is not valid, the state from IsValidApplication goes straight back to the
            ' caller. The folder is not emptied and no session is started.
            If rst.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rst
            End If

            ' *************************************************************************************************************************************************************
            ' Suppression des fichiers du répertoire Files
            FileSystem.EmptyTheFolder(Paths.WorkingFolder(Me.Resources, False))

            ' *************************************************************************************************************************************************************
            ' Démarrage, connexion et configuration de la session Word
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' *************************************************************************************************************************************************************
            ' Sauvegarde des paramètres utilisateur           
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            ' Already a WindowsApplicationException, so it is rethrown as is and keeps its own
            ' ErrorNumber instead of the PreInit one.
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped, with the original exception as the inner exception. It
            ' is then numbered, logged through Trace.TraceError and thrown.
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU3x8903_PreInit_Error
            Trace.TraceError("Error : " & Err.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw Err
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every PreInit step finished without an early return. From here the
        ' base PreInit supplies the result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Init        : Initialisation des données AVANT traitement de l'unité
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>ModuleEditor version 3.x</remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so the Finally block can reach it and clear it.
        Dim fi As FileInfos
        Try

            ' *************************************************************************************************************************************************************
            ' Copie du fichier source (dans le répertoire Files\..\Source) vers le répertoire de travail
            Dim files As New FolderInfos
            ' The copy reads from the source file path and writes into the working folder. Here
            ' the working folder is requested with the one-argument overload, unlike the False
            ' form used in PreInit.
            files.SourceFolder = Paths.SourceFilePath
            files.DestinationFolder = Paths.WorkingFolder(Me.Resources)

            ' Both file names come from resources. The File_DestinationName_1 key is used again in
            ' this method and in PreTest to build the working file path, so the copied name and
            ' the later lookups always agree.
            fi = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            files.FileInfosList.Add(fi)

            ' The copy has to finish before Documents.Open, which opens the working copy and not
            ' the source file.
            FileSystem.FileCopy(files)

            ' *************************************************************************************************************************************************************
            ' Ouverture du fichier de travail
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the freshly opened copy makes it the active document. The view and
            ' parameter steps that follow act on it, and PreTest later checks this with
            ' IsDocumentActive.
            document.Activate()

            ' *************************************************************************************************************************************************************
            ' Vue du document
            My.Component.Init.ManageInitialView(Paths)

            ' *************************************************************************************************************************************************************
            ' Sauvegarde des paramètres utilisateur
            My.Component.Init.SaveParamDocument(userParameters)

            ' *************************************************************************************************************************************************************
            ' Autres tâches
            My.Component.Init.FinalTasks(Me.Resources, Paths)

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU3x8903_Init_Error
            Trace.TraceError("Error : " & Err.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw Err
        Finally
            ' This only clears the local reference. The same FileInfos object was also added to
            ' files.FileInfosList.
            fi = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' Only reached when the open and setup steps did not throw.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete        : Initialisation des données APRES traitement de l'unité
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>ModuleEditor version 3.x</remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' The Try body is empty, so the catch blocks cannot fire from it. The phase only traces
        ' and returns the base InitComplete result.
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' *************************************************************************************************************************************************************
            ' AUCUNE INTERVENTION 
            ' Contactez le développeur si vous constatez une erreur

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU3x8903_InitComplete_Error
            Trace.TraceError("Error : " & Err.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw Err
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest     : Tâches avant le regroupement des tests de l'unité
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>ModuleEditor version 3.x</remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            ' *************************************************************************************************************************************************************
            ' Tâches courantes (démarrage application, activation/affichage fenêtre)
            Dim rst As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            ' The checks run in order, and the first non-Ok state is returned. Here a failure in
            ' the common tasks stops the phase before Word is activated or the document is looked
            ' up.
            If rst.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rst
            End If
            ' Activation happens only after CommonTasks reported Ok.
            My.Component.ApplicationManager.Activate()

            ' *************************************************************************************************************************************************************
            ' Ouverture du fichier de travail et vérification qu'il est bien ouvert
            ' Attention à la position de l'appel de cette section (nécessité d'avoir commencé à travailler sur le document)
            rst = My.Component.PreTest.GetDocument(Me.Resources, document, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The working file path is rebuilt from the same File_DestinationName_1 key that Init
            ' used for the copy. GetDocument receives the document field together with that path.
            If rst.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rst
            End If
            ' Run only after GetDocument returned Ok.
            rst = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If rst.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rst
            End If

            ' *************************************************************************************************************************************************************
            ' On vérifie que le mode d'affichage des commentaires est incorrect
            rst = My.Component.PreTest.ViewIncorrect(Me.Resources)
            ' A non-Ok state from ViewIncorrect ends PreTest before the bookmark is checked.
            If rst.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rst
            End If

            ' *************************************************************************************************************************************************************
            ' Le signet existe-t-il ?
            rst = My.Component.PreTest.BookmarkExists(Me.Resources, document, New String() {"e01"})
            ' The bookmark names go in as an array; here it holds the single name "e01". A non-Ok
            ' state is returned unchanged.
            If rst.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rst
            End If

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU3x8903_PreTest_Error
            Trace.TraceError("Error : " & Err.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw Err
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Reached only when all five checks returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test        : Tâches du test
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>ModuleEditor version 3.x</remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Starts empty. It is only filled from the comment's body once the count and scope checks
        ' have passed.
        Dim StartMessage As String = String.Empty
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' A new Result is assigned before the Try. If an exception is thrown later, the caller's
        ' variable still holds this fresh, unfilled Result.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' Holds document.Comments.Count, the number of comments in the document, as the three
        ' branches below use it.
        Dim PageNumber As Integer
        Try
            ' *************************************************************************************************************************************************************
            '   Y a-t-il un commentaire ?
            PageNumber = document.Comments.Count
            ' No comment at all: score 0, Html_Response_SRF message. The phase state is still Ok,
            ' because the grade is carried by result and not by the ReadyState.
            If PageNumber = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' *************************************************************************************************************************************************************
            '   S'il y a plus d'un commentaire
            If PageNumber > 1 Then
                ' Two or more comments always score 0 with Html_Response_B. Only a document with
                ' exactly one comment reaches Comments(1), which is 1-based in Word.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' *************************************************************************************************************************************************************
            '   Le texte du commentaire est-il celui prévu (par ex d. 2500)
            If document.Comments(1).Scope.Text.TrimEnd <> Me.Resources.GetStringValue("Var_CommentText") Then
                ' Scope is the text the comment is anchored to. TrimEnd drops trailing whitespace
                ' only, so a scope ending in a space still matches Var_CommentText, while a
                ' leading space makes it fail with Html_Response_D.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' *************************************************************************************************************************************************************
            ' Contenu du commentaire non nul
            StartMessage = document.Comments(1).Range.Text
            ' Range.Text is the comment's own body. Checking for Nothing here is what lets the
            ' later Trim call run without a null reference.
            If StartMessage Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '   Y a-t-il une image dans le commentaire?
            If document.Comments(1).Range.InlineShapes.Count <> 0 Then
                ' A body containing any inline shape fails with Html_Response_C, even if it also
                ' holds text. The same message covers three separate cases, and the trace records
                ' the same tag for each.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '   Le contenu du commentaire est-il différent de vide?
            If StartMessage.Trim() = String.Empty Then
                ' A body of only spaces trims to String.Empty and fails with Html_Response_C.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' ************************************************************************************************************************************
            'Bravo ...
            result.Score = 100
            ' Full score needs all of: exactly one comment, a scope matching the expected text,
            ' and a non-empty text body with no inline shape. This message comes from the
            ' Resources.HtmlWellDone property rather than GetStringValue.
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' This branch and the wrapping one below run before the Finally. Either way, document
            ' is cleared as the exception leaves.
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU3x8903_Test_Error
            Trace.TraceError("Error : " & Err.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw Err
        Finally
            ' Finally also runs on each early Return above. After any Test call, the document
            ' field is Nothing, whatever the score or outcome.
            document = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' The state is Ok for both scores. A failed answer is reported through result.Score and
        ' result.Message, not through the ReadyState.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete    : Tâches après le test
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>ModuleEditor version 3.x</remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            ' *************************************************************************************************************************************************************
            ' Tâches courantes
            Dim rst As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)

            ' Si la macro courante se déroule mal, on regarde si c'est parce qu'un fichier bloque en mode Edition dans un dossier traité par l'éditeur (Source ou Working)
            ' Ce genre de problème arrive souvent lorsque l'on effectue des copier-coller de dossier dans Mes Documents
            If rst.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers a recovery attempt, closing files in the working
                ' folders in both forms. If that fails, its state is returned. If it succeeds, the
                ' original non-Ok rst is still returned, so TestComplete does not go on.
                If rst.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rstClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.WorkingFolder(Me.Resources, False), Me.Resources)
                    If rstClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return rstClose
                    End If
                End If

                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rst
            End If


            ' *************************************************************************************************************************************************************
            ' Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' *************************************************************************************************************************************************************
            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' *************************************************************************************************************************************************************
            ' Fermeture des autres fichiers (fichie REF ...)
            rst = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' By this point RestoreParamDocument has run, then the working file was closed with
            ' argument 1, then CloseOtherFiles ran. Only CloseOtherFiles returns a state that is
            ' checked; the first two calls are not checked.
            If rst.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rst
            End If

            ' *************************************************************************************************************************************************************
            ' Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' *************************************************************************************************************************************************************
            ' Sauvegarde des fichiers dans le dossier de l'apprenant
            rst = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.WorkingFolder(Me.Resources, False), Me.Resources)
            ' This is the same close call as in the recovery branch, now run as a normal step
            ' after RestoreUserParameters. The user parameters are therefore restored before the
            ' files are closed in the working folders.
            If rst.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rst
            End If

            ' *************************************************************************************************************************************************************
            ' Autres tâches finales
            rst = My.Component.TestComplete.FinalTasks(Me.Resources)
            ' FinalTasks is the last step. Its non-Ok state is returned as it is; otherwise the
            ' base TestComplete result is used.
            If rst.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rst
            End If

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU3x8903_TestComplete_Error
            Trace.TraceError("Error : " & Err.ToString())
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw Err
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every checked step in TestComplete returned Ok.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Erreurs pouvant etre levées par le code de cette classe
    ''' </summary>
    ''' <remarks>ModuleEditor version 3.x</remarks>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>PreInit : erreur de code</summary>
        AU3x8903_PreInit_Error = 74522229
        ''' <summary>Init : erreur de code</summary>
        AU3x8903_Init_Error = 74522230
        ''' <summary>InitComplete : erreur de code</summary>
        AU3x8903_InitComplete_Error = 74522231
        ''' <summary>PreTest : erreur de code</summary>
        AU3x8903_PreTest_Error = 74522232
        ''' <summary>Test : erreur de code</summary>
        AU3x8903_Test_Error = 74522233
        ''' <summary>TestComplete : erreur de code</summary>
        AU3x8903_TestComplete_Error = 74522234
    End Enum

#End Region

End Class
