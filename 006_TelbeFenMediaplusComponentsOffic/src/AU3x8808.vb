' Runs one graded Word exercise through a fixed lifecycle of PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, each an override that ends by returning the base class result. The phases
' share state through fields: PreInit saves the user's Word settings into userParameters, Init
' copies the exercise file into the working folder and opens it into document, and InitComplete
' stores the starting paragraph count in documentManager for PreTest to compare. Test grades the
' bookmark content, and TestComplete restores the saved settings and closes the files. Every phase
' brackets its work with DebutTrace and FinTrace and reports failures as a
' WindowsApplicationException carrying that phase's error number.
Option Explicit On

Imports MsWord = Microsoft.Office.Interop.Word
Imports Ressources = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Partial Friend Class AU3x8808
    Inherits AssignedUnitModel

#Region " Déclarations "
    ''' <summary>
    ''' Filled by PreInit and read back by Init and TestComplete, so it stays Nothing if PreInit
    ''' returns early or throws.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Reads and writes pioPaths, so this class and any other code that uses that field share one
    ''' Paths object.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
    ''' <summary>
    ''' One error number per phase plus one for the bookmark lookup, so a logged
    ''' WindowsApplicationException shows where it was raised.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8808_PreInit_Error = &H4711DCB
        AU3x8808_Init_Error = &H4711DCC
        AU3x8808_InitComplete_Error = &H4711DCD
        AU3x8808_PreTest_Error = &H4711DCE
        AU3x8808_Test_Error = &H4711DCF
        AU3x8808_TestComplete_Error = &H4711DD0
        AU3x8808_HasBookmark_Error = &H4711DD1
    End Enum
    ''' <summary>
    ''' Opened by Init and used by InitComplete and Test; Test sets it back to Nothing, so a second
    ''' Test call without a new Init would fail on the bookmark check.
    ''' </summary>
    Private document As MsWord.Document = Nothing
    ''' <summary>
    ''' Created with the instance; it carries the paragraph count from InitComplete to the check in
    ''' PreTest.
    ''' </summary>
    Private documentManager As Tools.DocumentManager = New Tools.DocumentManager
#End Region
#Region " Cycle de vie "
#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region
#Region "method"
#Region "PreInit"
    ''' <summary>
    ''' The steps run in order and stop at the first non-Ok state. An invalid application is
    ''' reported before the working folder is emptied or the application is force-closed, so nothing
    ''' is changed in that case.
    ''' </summary>
    Public Overrides Function PreInit() As Ressources.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Etape 1 : Vérification éditions
            Dim myReadyState As Ressources.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If myReadyState.ReadyState <> Ressources.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            'Etape 2 : supression du contenu du répertoire Cache de l'utilisateur (WorkingFolder)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))

            'Etape 3 : Fermeture forcée de l'application
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Etape 4 : Sauvegarde des paramètres utilisateurs
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch Ex As Common.Exceptions.WindowsApplicationException
            ' Errors that are already WindowsApplicationException are rethrown unchanged so their
            ' original error number is kept; only the trace is closed here.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number and logged before it is
            ' thrown, with the original exception kept as the inner exception.
            Dim NewEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                 & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU3x8808_PreInit_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw NewEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is reached only when all four steps succeed.
        Return MyBase.PreInit()

    End Function
#End Region
#Region "Init"
    ''' <summary>
    ''' The document is copied first and then opened from the working folder, so Word edits the copy
    ''' and never the source file. The destination name from File_DestinationName_1 is used both for
    ''' the copy and for the path that is opened, so the two must match.
    ''' </summary>
    Public Overrides Function Init() As Ressources.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside Try so the Finally block can clear it whether the copy succeeds or
        ' throws.
        Dim myFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            'Etape 1 : Copie des fichiers
            Dim myFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With { _
                .SourceFolder = Paths.SourceFilePath, _
                .DestinationFolder = Paths.WorkingFolder(Me.Resources)}

            'Jalralor01.doc
            myFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                                                             Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file is queued, so the single FileCopy call copies just this document from
            ' SourceFilePath into the working folder.
            myFolderInfos.FileInfosList.Add(myFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos)

            'Etape 2 : Ouverture des documents a partir du cache
            Me.document = _
                My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, _
                                                                           Me.Resources.GetStringValue( _
                                                                               "File_DestinationName_1")))
            ' Activating the opened document makes it the target of the application-level view and
            ' parameter steps that follow, which act on the application rather than on this
            ' Document object.
            Me.document.Activate()

            'Etape 3 : Vue , review et masquage des espaces blancs
            My.Component.Init.ManageInitialView(Me.Paths)

            'Etape 4 : Paramétrage du document
            My.Component.Init.SaveParamDocument(Me.userParameters)

            'Etape 5 : Instructions supplémentaires pour affiner le déroulement de l'étape
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch Ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim NewEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                 & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU3x8808_Init_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw NewEx
        Finally
            ' Runs on success and on failure; the document reference in Me.document is not
            ' affected.
            myFileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region
#Region "InitComplete"
    ''' <summary>
    ''' Needs Init to have opened document. The paragraph count stored here is the baseline that
    ''' PreTest later compares against, so it is taken before the cursor is moved and before the
    ''' user edits anything.
    ''' </summary>
    Public Overrides Function InitComplete() As Ressources.ReadyState
        Dim myCommon As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Etape 1 : Compte du nombre de paragraphes avant la phase de test
            Me.documentManager.ParagraphsCount = Me.document.Paragraphs.Count
            ' Each Word call here is late in the lifecycle of Init, so a missing document shows up
            ' as a NullReferenceException that is wrapped with the InitComplete error number.
            myCommon.PageScroll(2)

            'Etape 2 : se positionner sur la ligne indiquée du document
            My.Component.ApplicationManager.Application.Selection.GoTo( _
                MsWord.WdGoToItem.wdGoToLine, System.Type.Missing, System.Type.Missing, _
                Me.Resources.GetStringValue("Var_NumberLine"))
        Catch Ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim NewEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU3x8808_InitComplete_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw NewEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region
#Region "PreTest"
    ''' <summary>
    ''' Each check returns its own non-Ok state to the caller as soon as it fails, and later checks
    ''' are skipped. myDocument starts as Nothing and is passed to GetDocument; the same variable is
    ''' then handed to IsDocumentActive and IsNumberparagraphOK.
    ''' </summary>
    Public Overrides Function PreTest() As Ressources.ReadyState
        Dim myReadyState As Ressources.ReadyState
        Dim myDocument As MsWord.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Etape 1 : Vérifications du logiciel et de l'application
            myReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            ' The False argument is passed through unchanged to the shared PreTest CommonTasks
            ' routine.
            If myReadyState.ReadyState <> Ressources.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'Etape 2 : activer l'application Word dans le cas où le logiciel va être lancé via cet SharedAssignedUnits
            My.Component.ApplicationManager.Activate()

            'Etape 3 : Vérifications de validité du document se trouvant dans le répertoire de l'utilisateur
            myReadyState = My.Component.PreTest.GetDocument(Me.Resources, myDocument, _
                                                            Me.Paths.WorkingFile(Me.Resources, (Me.Resources.GetStringValue("File_DestinationName_1"))), _
                                                            Me.Paths)
            ' GetDocument is given the working-file path built from the same
            ' File_DestinationName_1 resource that Init used for the copy.
            If myReadyState.ReadyState <> Ressources.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'Etape 4 : sélection de fenetre contenant le document du cache et sélection de l'option Visualisation de
            'la reconnaissance du style
            myReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, myDocument)
            If myReadyState.ReadyState <> Ressources.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'Etape 5 : affichage document
            myReadyState = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If myReadyState.ReadyState <> Ressources.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If
            'Etape 6 Vérifie que le nombre de paragraphe avant insertion=nombre de paragraphes après suppression
            myReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, myDocument, Me.documentManager)
            ' Compares the document against the count that InitComplete stored in documentManager,
            ' so PreTest relies on InitComplete having run on this instance.
            If myReadyState.ReadyState <> Ressources.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If
        Catch Ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Ex As Exception
            Dim NewEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " _
                & Me.GetType.ToString, Ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU3x8808_PreTest_Error

            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw NewEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' The checks run in a fixed order and the first failing one sets the score to 0 and its
    ''' message. Each of those exits returns an Ok state, so a wrong answer is reported through
    ''' result and not through the ReadyState.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Ressources.ReadyState

        Dim myText As String = String.Empty
        ' Character code 13 is a carriage return, which Word uses as the paragraph mark, so the
        ' expected text spans two paragraphs.
        Dim myVbCrLf As Char = Convert.ToChar(13)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Assigned before Try, so the caller always receives a new Result object, even when an
        ' exception is thrown afterwards.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' A document with more than three bookmarks fails with Html_Response_A before the target
        ' bookmark is even looked up.
        Try
            'Vérification Si c'est juste  
            If document.Bookmarks.Count > 3 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If
            ' The bookmark name is the enum member's name as text. A missing bookmark gives
            ' Html_Response_SRF, and myText then stays String.Empty.
            If Not HasBookmark(Me.document, ResourceManager.Bookmarks.Yeats.ToString, myText) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' The bookmark text must match one of two forms: Var_Text1, a carriage return, then
            ' Var_Text2, with or without a trailing carriage return. For example, if the resources
            ' were "A" and "B", both "A" CR "B" and "A" CR "B" CR pass and anything else gives
            ' Html_Response_B.
            If myText <> Me.Resources.GetStringValue("Var_Text1") & myVbCrLf & Me.Resources.GetStringValue("Var_Text2") And myText <> Me.Resources.GetStringValue("Var_Text1") & myVbCrLf & Me.Resources.GetStringValue("Var_Text2") & myVbCrLf Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all three checks pass.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch Ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Ex As Exception
            Dim NewEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & _
                Me.GetType.ToString, Ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU3x8808_Test_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw NewEx
        Finally
            ' Cleared on every exit, including the early returns and exceptions, which releases
            ' the Word document reference held by this instance.
            document = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region
#Region "TestComplete"
    ''' <summary>
    ''' Settings are restored and the files closed in a fixed order, and each non-Ok state from a
    ''' step is returned at once.
    ''' </summary>
    Public Overrides Function TestComplete() As Ressources.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Etape 1 : Vérifications du logiciel et de l'application
            Dim myReadyState As Ressources.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' Any non-Ok state from CommonTasks is returned here, and the restore and close steps
            ' below are skipped.
            If myReadyState.ReadyState <> Ressources.ReadyState.EnuReadyState.Ok Then
                'où : -ni le document cache-a été modifié
                '     -l'un des deux était introuvable,
                If myReadyState.ReadyState = Ressources.ReadyState.EnuReadyState.None Then
                    'Etape 1.5 : fermer le document cache SANS sauvegarde

                    Dim myCloseState As Ressources.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources), Me.Resources)
                    ' When the cache close fails, its state replaces the one from CommonTasks, so
                    ' the caller sees the close failure.
                    If myCloseState.ReadyState <> Ressources.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return myCloseState
                    End If
                End If

                ' After a successful close for None, or for any other non-Ok state, the state from
                ' CommonTasks itself is returned.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState

            End If

            'Etape 2 : restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'Etape 3 : fermeture des fichiers dans le dossier de l'utilisateur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Etape 4 : Fermeture des autres fichiers OUVERTS mais étrangers à l'JALRALOR
            myReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A non-OK state here returns before RestoreUserParameters and before the Jalralor
            ' files are closed.
            If myReadyState.ReadyState <> Ressources.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            'Etape 5 : restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Etape 6 : fermeture des fichiers JALRALOR
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources), Me.Resources)
            ' Called with the same arguments as the close in the None branch, now after both sets
            ' of parameters have been restored.
            If myReadyState.ReadyState <> Ressources.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            'Etape 7 : Procédures de sécurité
            myReadyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            ' Its non-Ok state is returned directly; the base TestComplete runs only after every
            ' step returns Ok.
            If myReadyState.ReadyState <> Ressources.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If
        Catch Ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim NewEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                 & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU3x8808_TestComplete_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw NewEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when CommonTasks, CloseOtherFiles, the JALRALOR close and FinalTasks all
        ' returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region
#End Region
#End Region

    ''' <summary>
    ''' Vrai si le document a le signet de ce nom ; text reçoit alors son texte.
    ''' </summary>
    Private Function HasBookmark(ByVal document As Microsoft.Office.Interop.Word.Document, ByVal bookmarkName As String, ByRef text As String) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasBookmark")
        Try
            ' Checking Exists first turns a missing bookmark into a plain False result instead of
            ' an exception, and text is then left as the caller passed it.
            If Not document.Bookmarks.Exists(bookmarkName) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBookmark", "False")
                Return False
            End If
            ' Range.Text includes any paragraph marks inside the bookmark, which is why Test
            ' accepts the form with a trailing carriage return.
            text = document.Bookmarks(bookmarkName).Range.Text
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBookmark", "True")
            Return True
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBookmark")
            Throw
        Catch ex As Exception
            ' The bookmark name is included in the message so the log shows which lookup failed,
            ' and the HasBookmark error number is used rather than the Test one.
            Dim err As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la recherche du signet " & bookmarkName & " de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8808_HasBookmark_Error
            Trace.TraceError("Error : " & err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBookmark")
            Throw err
        End Try
    End Function

End Class
