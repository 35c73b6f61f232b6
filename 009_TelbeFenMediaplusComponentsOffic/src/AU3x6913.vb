' Grades a Word exercise. The unit copies a template into its working folder, opens the copy, and
' checks that bookmarks s01, s02 and s03 each hold exactly one control that is not ActiveX, and
' that all three controls are of the same kind (content control or form field). The phases depend
' on running in order: PreInit saves user parameters that Init and TestComplete reuse, and Init
' opens the document that PreTest and Test read. In Test, the s01 check stores the control kind
' that s02 and s03 are compared against. Every phase passes WindowsApplicationException through
' unchanged and wraps any other exception with its own number from enuExceptionNumber.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component


Partial Class AU3x6913
    Inherits AssignedUnitModel


#Region "Enum"
    ''' <summary>
    ''' Numbers written into ErrorNumber on the wrapping exception, one per phase and one per check,
    ''' so a logged failure points to the step that raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x6913_PreInit_Error = 22382211
        AU3x6913_Init_Error = 22382212
        AU3x6913_InitComplete_Error = 22382213
        AU3x6913_PreTest_Error = 22382214
        AU3x6913_Test_Error = 22382215
        AU3x6913_TestComplete_Error = 22382216

        AU3x6913_isSignetS1Ok_Error = 22382217
        AU3x6913_isSignetS2Ok_Error = 22382218
        AU3x6913_isSignetS3Ok_Error = 22382219
        AU3x6913_hasControlActiveX_Error = 22382220
        AU3x6913_ControlInRangeOk_Error = 22382222

    End Enum
#End Region

#Region "Variables membres"
    ''' <summary>
    ''' Captured by PreInit through SaveUserParameters, then handed to Init (SaveParamDocument) and
    ''' twice to TestComplete (RestoreParamDocument, RestoreUserParameters). It stays Nothing if
    ''' PreInit returned before step 4.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Working copy opened in Init and read by PreTest and Test. The Finally block in Test sets it
    ''' back to Nothing on every exit path.
    ''' </summary>
    Private document As Document = Nothing
    ''' <summary>
    ''' Control kind found in bookmark s01, either "ContentControl" or "FormControl", which s02 and
    ''' s03 must match. It stays empty until s01 passes.
    ''' </summary>
    Private typeControl As String = String.Empty
#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    '<summary>Gestionnaire des chemins de travail et fichiers de l'unité</summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Narrows the base pioPaths to Component.Paths. CType throws InvalidCastException if
            ' the base holds an object of another type.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthode des interfaces"

    '<summary>Pre-initialiser l'unité</summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace, including early returns and rethrows, so each
        ' DebutTrace is closed exactly once.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyStateResultIsValidApplication As AssignedUnit.ReadyState


            '1 - Test si environnement valide
            oReadyStateResultIsValidApplication = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state from IsValidApplication is returned as it is, so the unit folder is
            ' not emptied, the common tasks are skipped and userParameters stays unset.
            If oReadyStateResultIsValidApplication.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyStateResultIsValidApplication
            End If


            '2 - Vide le dossier de l'EU
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))


            '3 - Tâches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            '4 - Sauvegarde des paramètres utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)


        Catch ex As WindowsApplicationException
            ' Exceptions already of the project's own type are rethrown untouched, so the number
            ' and message set deeper in the call chain survive.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit number and logged before it is thrown.
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU3x6913_PreInit_Error
            Trace.TraceError("Error : " & winEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw winEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the final state then comes from the base class.
        Return MyBase.PreInit
    End Function

    '<summary>Initialiser l'unité</summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the outer Try so that its Finally can clear them whether the copy and
        ' open succeed or throw.
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Try

            ' The inner Try turns failures into the Init error number, while the outer Finally
            ' only releases the two locals.
            Try
                '1 - Copie du modèle
                oFolderInfos = New FolderInfos
                oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
                oFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
                ' Both file names come from the unit's resources. File_DestinationName_1 is also
                ' the key PreTest uses to rebuild the working-file path, so both phases point at
                ' the same copy.
                oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
                oFolderInfos.FileInfosList.Add(oFileInfos)
                ' The copy must exist before Documents.Open below, which opens the copy in the
                ' working folder and not the source template.
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

                '2 - Ouverture du document de travail
                Me.document = _
                    My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
                ' Brings the opened copy to the front before the view, parameter and final steps
                ' run.
                Me.document.Activate()

                '3 -Gestion de la vue initiale
                My.Component.Init.ManageInitialView(Me.Paths)

                '4 - Gestion des paramètres utilisateur
                My.Component.Init.SaveParamDocument(Me.userParameters)

                '5 - Tâches finales
                My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                winEx.ErrorNumber = enuExceptionNumber.AU3x6913_Init_Error
                Trace.TraceError("Error : " & winEx.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw winEx
            End Try
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    '<summary>Initialiser complementaire</summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU3x6913_InitComplete_Error
            Trace.TraceError("Error : " & winEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw winEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    '<summary>Pré-tester l'unité</summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check returns a ReadyState. The first non-Ok one is returned at once, and the
            ' remaining checks are skipped.
            Dim oReadyStateResult As AssignedUnit.ReadyState

            '1 - Tâches communes
            oReadyStateResult = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If oReadyStateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyStateResult
            End If

            '2 - Activation de l'application
            My.Component.ApplicationManager.Activate()

            '3 - Recuperation du docuemnt actif
            oReadyStateResult = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' GetDocument receives the document field and the same working-file path that Init
            ' opened, built from File_DestinationName_1.
            If oReadyStateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyStateResult
            End If

            '5 - Vérification si le document est actif
            oReadyStateResult = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If oReadyStateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyStateResult
            End If

            '6 -  Gestion de la vue 
            oReadyStateResult = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If oReadyStateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyStateResult
            End If

            '7 - Vérifier qu'un document contient tous les signets conformément à la consigne
            oReadyStateResult = My.Component.PreTest.BookmarkExists(Me.Resources, _
                                         Me.document, _
                                         "e01", _
                                         "s01", _
                                         "s02", _
                                         "s03")

            ' The names checked include s01, s02 and s03, which Test later reads through
            ' document.Bookmarks. Word's Bookmarks(name) throws for a missing name, and Test would
            ' wrap that as a signet error.
            If oReadyStateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyStateResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU3x6913_PreTest_Error
            Trace.TraceError("Error : " & winEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw winEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function


    '<summary>Tester l'unité</summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result is assigned to the ByRef parameter before any check, so the caller's
        ' variable already holds it even if a later step throws.
        result = New Interfaces.AssignedUnit.Result


        Try

            ' On déprotége le document si besoin
            If Me.document.ProtectionType <> Microsoft.Office.Interop.Word.WdProtectionType.wdNoProtection Then
                ' Missing.Value is passed for Unprotect's optional password argument, so no
                ' password is supplied.
                Dim points As Object = System.Reflection.Missing.Value
                Me.document.Unprotect(points)
            End If

            ' Order matters here: s01 stores typeControl, which s02 and s03 compare against, and a
            ' failing check stops the rest. A failed check still returns Ok, because the grade
            ' lives in result, where the check has already set Score 0 and its message.
            If isSignetS1Ok(Me.document, result) = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Test")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If isSignetS2Ok(Me.document, result) = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Test")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If isSignetS3Ok(Me.document, result) = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Test")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all three bookmarks pass, which is the one path that scores 100.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU3x6913_Test_Error
            Trace.TraceError("Error : " & winEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw winEx
        Finally
            ' Runs on every exit, including the early returns above, so the document reference is
            ' dropped after each Test.
            Me.document = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    '<summary>Completer le test</summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyStateResult As AssignedUnit.ReadyState

            '1 - Tâches communes
            oReadyStateResult = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If oReadyStateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, files in the working and unit folders are closed
                ' before its state is returned. If that close fails, its own state is returned
                ' instead. Any other non-Ok state is returned without closing anything.
                If oReadyStateResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyStateResultClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If oReadyStateResultClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateResultClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyStateResult
            End If

            '3 - Restitution des paramètres utilisateur
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            '5 - Fermeture du fichier de travail de l'UA courante 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '6 - Fermeture des autres fichiers ouverts d'JALRALOR
            oReadyStateResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A non-Ok state here ends the phase after the working file is already closed, but
            ' before RestoreUserParameters and the final folder close run.
            If oReadyStateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyStateResult
            End If

            '7 - Restitution des paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            '8 - Fermeture des fichiers d'Jalralor avant le démarage de l'ua
            oReadyStateResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            ' Same close call as in the None branch above, here run on the normal path before
            ' FinalTasks.
            If oReadyStateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyStateResult
            End If

            '8 - Tâches finales
            oReadyStateResult = My.Component.TestComplete.FinalTasks(Me.Resources)
            If oReadyStateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyStateResult
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU3x6913_TestComplete_Error
            Trace.TraceError("Error : " & winEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw winEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Reports whether the first inline shape in the range is an ActiveX control, recognised by a
    ''' field of type wdFieldOCX. Only InlineShapes(1) is inspected; any further inline shapes in
    ''' the range are not checked. An empty range returns False.
    ''' </summary>
    Private Function hasControlActiveX(ByVal rangeBookmark As Range) As Boolean
        Dim nbInlineShape As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "hasControlActiveX")
        Try
            nbInlineShape = rangeBookmark.InlineShapes.Count
            If nbInlineShape <> 0 Then
                ' Word collections are one-based, and an inline shape need not carry a field, so
                ' Field is checked for Nothing before its Type is read.
                If rangeBookmark.InlineShapes(1).Field IsNot Nothing Then
                    If rangeBookmark.InlineShapes(1).Field.Type = WdFieldType.wdFieldOCX Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "hasControlActiveX", "True")
                        Return True
                    End If
                End If
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "hasControlActiveX", "False")
            Return False

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "hasControlActiveX")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du signet s03", ex)
            winEx.ErrorNumber = enuExceptionNumber.AU3x6913_hasControlActiveX_Error
            Trace.TraceError("Error : " & winEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "hasControlActiveX")
            Throw winEx
        End Try

    End Function

    ''' <summary>
    ''' Decides whether one bookmark range holds exactly one control that is not ActiveX, and
    ''' reports its kind through typeControl. On failure it sets result to score 0 with a message
    ''' and returns False. The typeControl parameter shadows the field of the same name, so only the
    ''' caller's variable is written here.
    ''' </summary>
    Private Function ControlInRangeOk(ByRef result As Interfaces.AssignedUnit.Result, _
                                      ByVal rangeBookmark As Range, _
                                      ByVal messageNoControl As String, _
                                      ByVal messageTooManyControl As String, _
                                      ByRef typeControl As String) As Boolean

        Dim nbControlContent As Integer = 0
        Dim nbControlForm As Integer = 0
        Dim nbControl As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "ControlInRangeOk")
        Try

            '1 - Contrôle la présence de contrôle activeX
            If Me.hasControlActiveX(rangeBookmark) Then
                ' ActiveX is rejected before any counting, with Html_Response_H, whatever other
                ' controls the range contains.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "ControlInRangeOk", "Html_Response_H")
                Return False
            End If

            ' 2 - Contrôle les autres types de contrôles (Contenu riche et formulaire)
            nbControlContent = rangeBookmark.ContentControls.Count
            nbControlForm = rangeBookmark.FormFields.Count
            ' Content controls and form fields are counted together. For example, 1 content
            ' control plus 0 form fields gives 1 and passes, while 1 plus 1 gives 2 and fails as
            ' too many.
            nbControl = nbControlContent + nbControlForm

            If nbControl = 0 Then
                result.Score = 0
                result.Message = messageNoControl
                TraceHelp.FinTrace(Me.GetType.ToString, "ControlInRangeOk", result.Message)
                Return False
            End If

            ' The kind is written before the too-many check. If both kinds are present, the second
            ' assignment leaves "FormControl", but that case returns False below anyway. With zero
            ' controls the method has already returned and typeControl is left unchanged.
            If nbControlContent <> 0 Then
                typeControl = "ContentControl"
            End If

            If nbControlForm <> 0 Then
                typeControl = "FormControl"
            End If

            If nbControl > 1 Then
                result.Score = 0
                result.Message = messageTooManyControl
                TraceHelp.FinTrace(Me.GetType.ToString, "ControlInRangeOk", result.Message)
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "ControlInRangeOk", "True")
            Return True

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ControlInRangeOk")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du signet s01", ex)
            winEx.ErrorNumber = enuExceptionNumber.AU3x6913_ControlInRangeOk_Error
            Trace.TraceError("Error : " & winEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ControlInRangeOk")
            Throw winEx
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Signet s01 : un seul contrôle (contenu riche ou formulaire), dont le type est retenu pour
    ''' les signets s02 et s03.
    ''' </summary>
    Private Function isSignetS1Ok(ByVal document As Document, ByRef result As Interfaces.AssignedUnit.Result) As Boolean
        ' Each of the three wrappers only binds a bookmark name to its two message keys and its
        ' error number; the shared logic is in isSignetOk.
        Return isSignetOk(document, result, "s01", "Html_Response_A", "Html_Response_B", enuExceptionNumber.AU3x6913_isSignetS1Ok_Error)
    End Function

    '<summary>Signet s02 : un seul contrôle, du même type que celui du signet s01</summary>
    Private Function isSignetS2Ok(ByVal document As Document, ByRef result As Interfaces.AssignedUnit.Result) As Boolean
        ' Me.typeControl already holds the kind from s01 here, because Test calls this only after
        ' isSignetS1Ok returned True.
        Return isSignetOk(document, result, "s02", "Html_Response_C", "Html_Response_D", enuExceptionNumber.AU3x6913_isSignetS2Ok_Error)
    End Function

    '<summary>Signet s03 : un seul contrôle, du même type que celui du signet s01</summary>
    Private Function isSignetS3Ok(ByVal document As Document, ByRef result As Interfaces.AssignedUnit.Result) As Boolean
        Return isSignetOk(document, result, "s03", "Html_Response_E", "Html_Response_F", enuExceptionNumber.AU3x6913_isSignetS3Ok_Error)
    End Function

    ''' <summary>
    ''' Contrôle d'un signet : ControlInRangeOk sur sa plage ; s01 fixe le type de contrôle
    ''' attendu, un autre type dans s02 ou s03 donne Html_Response_G.
    ''' </summary>
    Private Function isSignetOk(ByVal document As Document, ByRef result As Interfaces.AssignedUnit.Result, ByVal bookmarkName As String, ByVal messageNoControl As String, ByVal messageTooManyControl As String, ByVal errorNumber As enuExceptionNumber) As Boolean
        ' The bookmark name is part of the trace label, so the traces for s01, s02 and s03 can be
        ' told apart.
        TraceHelp.DebutTrace(Me.GetType.ToString, "isSignetOk " & bookmarkName)
        Try
            ' Starts empty and is filled by ControlInRangeOk only when the range holds at least
            ' one control that is not ActiveX.
            Dim rangeType As String = String.Empty
            ' The message keys are resolved to text before the call. Bookmarks(bookmarkName)
            ' throws when the bookmark is absent, which lands in the generic handler below with
            ' this bookmark's error number.
            If Not ControlInRangeOk(result, document.Bookmarks(bookmarkName).Range, Me.Resources.GetStringValue(messageNoControl), Me.Resources.GetStringValue(messageTooManyControl), rangeType) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "isSignetOk " & bookmarkName, "False")
                Return False
            End If

            ' s01 sets the reference kind, and s02 and s03 must equal it. For example,
            ' ContentControl in s01 and FormControl in s02 gives Html_Response_G with score 0.
            If bookmarkName = "s01" Then
                Me.typeControl = rangeType
            ElseIf rangeType <> Me.typeControl Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "isSignetOk " & bookmarkName, "Html_Response_G")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "isSignetOk " & bookmarkName, "True")
            Return True

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isSignetOk " & bookmarkName)
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du signet " & bookmarkName, ex)
            ' The caller-supplied number keeps the S1, S2 and S3 error codes distinct although all
            ' three share this code.
            winEx.ErrorNumber = errorNumber
            Trace.TraceError("Error : " & winEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isSignetOk " & bookmarkName)
            Throw winEx
        End Try
    End Function

End Class
