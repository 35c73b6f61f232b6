' Runs a graded Word exercise through a fixed sequence of phases. PreInit checks the application
' and resources, empties the working folder and saves the user's settings. Init copies the source
' file into the working folder, opens it in Word and saves document settings. PreTest runs a chain
' of readiness checks on the open document, and Test scores it 0 or 100 from its first picture and
' paragraphs 2 and 3. TestComplete restores the saved settings and closes files. The document and
' userParameters fields carry state between phases, so the phases must run in this order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports Microsoft.Office.Interop
Imports System.Windows.Forms

''' <summary>
''' Each phase writes a start trace and an end trace on every exit path. A
''' WindowsApplicationException is rethrown unchanged, and any other exception is wrapped with that
''' phase's own error number from enuExceptionNumber.
''' </summary>
Friend Class AU3x8911
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit and consumed by SaveParamDocument in Init and by
    ''' both restore calls in TestComplete. It stays Nothing if PreInit returns early on a failed
    ''' application check.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init and handed to the PreTest checks, IsDocumentOk and Test. The Finally block in
    ''' Test sets it to Nothing whether scoring returns or throws, so nothing after Test reads it.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#Region "Assigned unit Properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member by name only, so code holding this object through a base-type
    ''' reference gets the base Paths instead of this pioPaths-backed one.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Assigned unit Methods"

#Region "PreInit"

    ''' <summary>
    ''' Verify if the Ressources exist and if we can have the Application
    ''' </summary>
    ''' <returns>Return the ReadyState of the check if the application or the resources are not valid</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim lerdState As AssignedUnit.ReadyState

            ' The application check runs before anything touches the file system. On any state
            ' other than Ok, the working folder is left as it is and userParameters is not saved.
            lerdState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If lerdState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lerdState
            End If

            'Vider le dossier de travail WorkingFolder
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            ' Runs after the working folder has been emptied and before the user parameters are
            ' captured. It receives the application process name from the resources, and the third
            ' argument is Nothing.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Sauvegarder les paramètres de l'utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack and error number. Only foreign exceptions are
            ' wrapped below, with AU3x8911_PreInit_Error.
            Throw
        Catch ex As Exception
            Dim lobjException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lobjException.ErrorNumber = enuExceptionNumber.AU3x8911_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & lobjException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lobjException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded. The phase result is then whatever the base
        ' PreInit returns.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim lobjFileInf As FileInfos
        Try
            ' Copies from the source folder into the working folder that PreInit emptied. The
            ' single FileInfos renames File_SourceName_1 to File_DestinationName_1, which is the
            ' name Documents.Open and PreTest use to find the copy.
            Dim loFolderInfos As New FolderInfos With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths.WorkingFolder(Me.Resources)}
            lobjFileInf = _
                New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            loFolderInfos.FileInfosList.Add(lobjFileInf)
            Client.Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos)

            'Open the file with Word application
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activates the document before ManageInitialView, which receives Paths, and before
            ' the document parameters are saved against userParameters.
            document.Activate()
            My.Component.Init.ManageInitialView(Me.Paths)

            'Sauvegarder les paramètres du document
            My.Component.Init.SaveParamDocument(userParameters)
            ' FinalTasks runs last, only after the document is open and its parameters are saved.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lobjException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lobjException.ErrorNumber = enuExceptionNumber.AU3x8911_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & lobjException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lobjException
        Finally
            ' Clears only the local FileInfos. The opened document stays in the document field for
            ' the later phases.
            lobjFileInf = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim lobjException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lobjException.ErrorNumber = enuExceptionNumber.AU3x8911_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & lobjException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lobjException
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' This phase does nothing but trace. Its outcome is the base InitComplete result, unless
        ' that call throws.
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim lerdState As AssignedUnit.ReadyState

            ' Each check in this chain returns its own non-Ok state at once, so later checks run
            ' only after earlier ones pass. The content check in IsDocumentOk comes last, after
            ' the document has been located and confirmed active.
            lerdState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If lerdState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lerdState
            End If

            'Activer Word
            My.Component.ApplicationManager.Activate()

            'Définir l'objet doc sur le fichier actif
            lerdState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If lerdState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lerdState
            End If

            ' Checks the document that GetDocument was handed. A non-Ok state returned here stops
            ' PreTest before the view and bookmark checks.
            lerdState = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If lerdState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lerdState
            End If

            'If Word is not in view [Normal] then ask to reset Word
            lerdState = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If lerdState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lerdState
            End If

            'Test if bookmark exists
            lerdState = My.Component.PreTest.BookmarkExists(Me.Resources, document, {"e01"})
            ' The bookmark named "e01" must exist, or PreTest stops with whatever state
            ' BookmarkExists produced.
            If lerdState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lerdState
            End If

            ' Passing this check guarantees at least one inline shape and three paragraphs. Test
            ' and IsMacroJalralorExecuted depend on that when they index InlineShapes(1),
            ' Paragraphs(2) and Paragraphs(3).
            lerdState = IsDocumentOk(document)
            If lerdState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lerdState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lobjException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lobjException.ErrorNumber = enuExceptionNumber.AU3x8911_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & lobjException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lobjException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All checks passed, so the base PreTest decides the final state.
        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is created before the Try, so the caller's ByRef variable always receives a
        ' fresh object, even when scoring throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' A first picture exactly 180 wide scores 0 without checking the macro. This check
            ' runs before IsMacroJalralorExecuted, so that check is never reached in this
            ' case.
            If document.InlineShapes(1).Width = 180 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'If not deleted or if you have the correct run macro Jalralor, you get a point 
            If Not IsMacroJalralorExecuted(document) Then
                ' A failed macro check gets the same score and message as the width case. Both
                ' paths still return Ok, because grading finished; the outcome is carried in
                ' result.Score.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' 100 is reached only when the first picture is not exactly 180 wide and all six macro
            ' conditions hold.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lobjException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lobjException.ErrorNumber = enuExceptionNumber.AU3x8911_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & lobjException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lobjException
        Finally
            ' Finally also runs on both early Return paths, so document is cleared after every
            ' Test call.
            document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim lerdState As AssignedUnit.ReadyState

            ' When CommonTasks returns None, files in the working and Jalralor folders are closed
            ' first. If that close fails, its state is returned instead. For example, None
            ' followed by a successful close still returns None. Any other non-Ok state is
            ' returned without closing anything.
            lerdState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If lerdState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If lerdState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lerdCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If lerdCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lerdCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lerdState
            End If

            'Restaurer les paramètres propres pour chaque document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Fermer tous les fichiers tout en enregistrant le document principal
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermer tous les autres fichiers
            lerdState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The order is fixed: restore document parameters, save and close working file 1,
            ' close the other files, restore user parameters, then close folder files. A failure
            ' at either checked step skips everything after it, including the user parameter
            ' restore.
            If lerdState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lerdState
            End If

            'Restaurer les paramètres de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermer tous fichiers dans Working et Jalralor
            lerdState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            ' This second folder sweep runs after the user parameters are restored. A non-Ok state
            ' here returns before the VBA editor is hidden and before the final tasks run.
            If lerdState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lerdState
            End If

            ' Hides the Visual Basic editor after all files are closed and before FinalTasks. The
            ' same Application object that opened the document in Init is used.
            My.Component.ApplicationManager.Application.ShowVisualBasicEditor = False

            'Tâches finales
            lerdState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If lerdState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lerdState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lobjException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lobjException.ErrorNumber = enuExceptionNumber.AU3x8911_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & lobjException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lobjException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when CommonTasks, both close steps and FinalTasks all returned Ok.
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

#Region "Others"

    ''' <summary>
    ''' Uses Or rather than OrElse, so both counts are always read. Either no inline shape or fewer
    ''' than three paragraphs produces ShowDialogAndStartAgain with a warning box. For example, one
    ''' picture and two paragraphs triggers the dialog, while one picture and three paragraphs gives
    ''' Ok.
    ''' </summary>
    Private Function IsDocumentOk(document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState

        Dim msgbx As New MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsDocumentOk")
        Try
            If document.InlineShapes.Count = 0 Or document.Range.Paragraphs.Count < 3 Then
                msgbx.Message = Resources.GetStringValue("General_Message_D")
                msgbx.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                msgbx.Buttons = MessageBoxButtons.OK
                msgbx.Icon = MessageBoxIcon.Exclamation
                TraceHelp.FinTrace(Me.GetType.ToString, "IsDocumentOk", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgbx)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "IsDocumentOk", "Ok")
            Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsDocumentOk")
            Throw
        Catch ex As Exception
            Dim lobjException As New WindowsApplicationException("Une erreur est survenue durant la vérification du nombre de InlineShapes", ex)
            lobjException.ErrorNumber = enuExceptionNumber.AU3x8911_IsDocumentOk_Error
            System.Diagnostics.Trace.TraceError("Error : " & lobjException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsDocumentOk")
            Throw lobjException
        End Try

    End Function

    ''' <summary>
    ''' Returns True only if all six hold: the first inline shape's line is not visible (msoFalse),
    ''' its brightness is 0.5, its contrast is 0.5, its colour type is grayscale, and paragraphs 2
    ''' and 3 are centred. Because Or is not short-circuiting, every property is read each time. For
    ''' example, brightness 0.5 with contrast 0.6 returns False.
    ''' </summary>
    Private Function IsMacroJalralorExecuted(document As Microsoft.Office.Interop.Word.Document) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsMacroJalralorExecuted")
        '-- Vérifier si la macro Jalralor a été réalisé ou non
        Try
            If document.InlineShapes(1).Line.Visible <> Microsoft.Office.Core.MsoTriState.msoFalse _
                Or (document.InlineShapes(1).PictureFormat.Brightness <> 0.5) _
                Or (document.InlineShapes(1).PictureFormat.Contrast <> 0.5) _
                Or (document.InlineShapes(1).PictureFormat.ColorType <> Microsoft.Office.Core.MsoPictureColorType.msoPictureGrayscale) _
                Or (document.Range.Paragraphs(2).Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphCenter) _
                Or (document.Range.Paragraphs(3).Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphCenter) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsMacroJalralorExecuted", "False")
                Return False
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "IsMacroJalralorExecuted", "True")
                Return True
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsMacroJalralorExecuted")
            Throw
        Catch ex As Exception
            Dim lobjException As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'exécution de la macro", ex)
            lobjException.ErrorNumber = enuExceptionNumber.AU3x8911_IsMacroJalralorExecuted_Error
            System.Diagnostics.Trace.TraceError("Error : " & lobjException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsMacroJalralorExecuted")
            Throw lobjException
        End Try
    End Function

#End Region

#Region "Enumerateurs"

    ''' <summary>
    ''' Each method has its own consecutive number. It is set as ErrorNumber on the wrapped
    ''' exception, so the phase that failed can be told apart in the trace.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8911_PreInit_Error = 74522281
        AU3x8911_Init_Error = 74522282
        AU3x8911_InitComplete_Error = 74522283
        AU3x8911_PreTest_Error = 74522284
        AU3x8911_Test_Error = 74522285
        AU3x8911_TestComplete_Error = 74522286
        AU3x8911_IsMacroJalralorExecuted_Error = 74522287
        AU3x8911_IsDocumentOk_Error = 74522288
    End Enum

#End Region

End Class
