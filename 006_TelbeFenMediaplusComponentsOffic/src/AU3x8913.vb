' Runs one Word exercise through the plugin's assigned-unit lifecycle. PreInit checks the Office
' version, empties a folder and saves the user's settings. Init copies the exercise file into the
' working folder, opens it in Word and saves document settings. PreTest checks the open document
' and its bookmarks e01, s01, s02 and s03, and Test runs three bookmark checks, scoring 100 only
' if all pass. TestComplete restores the saved settings and closes files; the userParameters and
' document fields carry state between phases, so the phases depend on being called in this order.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result


Partial Friend Class AU3x8913
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Nothing until PreInit reaches SaveUserParameters; Init then passes it to SaveParamDocument,
    ''' and TestComplete passes the same object to RestoreParamDocument and RestoreUserParameters.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Set by Init to the document opened from the working copy, read by PreTest and Test, and set
    ''' back to Nothing by Test's Finally block.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    Private typeControl As String = String.Empty

    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths; CType throws InvalidCastException if pioPaths holds
    ''' an object of an incompatible type, and passes Nothing through as Nothing.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Returns the first non-Ok state from IsValidApplication without touching the file system;
        ' only a valid application leads to emptying the folder, running the common tasks and
        ' saving user parameters.
        Dim MethodName As String = "PreInit"

        TraceHelp.DebutTrace(Me.GetType.ToString, MethodName)

        Try

            'Vérifie que la version d'Office est supportée par le composant
            PreInit = My.Component.PreInit.IsValidApplication(Resources)

            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

                ' Exit Function returns the value already assigned to PreInit, so the caller sees
                ' the validation's own state and not the base class's.
                Exit Function

            End If

            ' Emptied before the user parameters are saved; TestComplete passes this same
            ' folder to CloseAllFilesInJalralorFolders.
            FileSystem.EmptyTheFolder(Paths(Resources, False))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Runs last, after the folder is emptied and the common tasks succeed; Init and
            ' TestComplete both need the object it returns.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex2 As TelbeFen.Common.Exceptions.WindowsApplicationException

            ' A WindowsApplicationException is rethrown with a bare Throw, so the error number set
            ' where it was first raised and its stack trace are kept; only the trace is closed
            ' here.
            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw

        Catch ex As Exception

            ' Any other exception is wrapped, with the class name in the message and the original
            ' as inner exception, given this method's number, logged and thrown; the other phases
            ' repeat this pattern with their own numbers.
            Dim oException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            oException.ErrorNumber = enuExceptionNumber.AU3x8913_PreInit_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

        ' Reached only when all three PreInit steps succeed; the returned state then comes from
        ' the base class, not from IsValidApplication.
        Return MyBase.PreInit

    End Function

    '*********************************************************************
    '************************ Tasks INIT *********************************
    '*********************************************************************
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim MethodName As String = "Init"

        TraceHelp.DebutTrace(Me.GetType.ToString, MethodName)

        ' Declared outside the Try so that the Finally block can clear it on every path.
        Dim oFileInfo As FileInfos

        Try

            ' Describes a single copy from the source folder to the working folder; each FileInfos
            ' pairs a source name with a destination name, both read from Resources.
            Dim oFileCopyInfo As New FolderInfos()

            oFileCopyInfo.SourceFolder = Paths.SourceFilePath
            oFileCopyInfo.DestinationFolder = Paths.WorkingFolder(Resources)

            'Fichiers 
            oFileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                       Resources.GetStringValue("File_DestinationName_1"))
            oFileCopyInfo.FileInfosList.Add(oFileInfo)

            FileSystem.FileCopy(oFileCopyInfo)

            ' Opens the file named by File_DestinationName_1, the name the copy was given, through
            ' Word's Documents collection; the result stays in the document field for PreTest and
            ' Test.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))


            ' Makes this document the active one before the view and document-parameter steps that
            ' follow.
            document.Activate()
            My.Component.Init.ManageInitialView(Paths)

            ' Relies on userParameters saved in PreInit; TestComplete later hands the same object
            ' to RestoreParamDocument.
            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)


        Catch ex2 As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw

        Catch ex As Exception

            Dim oException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            oException.ErrorNumber = enuExceptionNumber.AU3x8913_Init_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw oException

        Finally
            ' Cleared whether Init succeeds or rethrows.
            oFileInfo = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Has no tasks of its own: the Try block is empty, so it only opens and closes the trace
        ' and returns the base class's state.
        Dim MethodName As String = "InitComplete"

        TraceHelp.DebutTrace(Me.GetType.ToString, MethodName)

        Try


        Catch ex2 As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw

        Catch ex As Exception

            Dim oException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            oException.ErrorNumber = enuExceptionNumber.AU3x8913_InitComplete_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

        Return MyBase.InitComplete

    End Function


    '*********************************************************************
    '************************ Tasks PRETEST *******************************
    '*********************************************************************

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Runs its checks in a fixed order and returns the first state that is not Ok, skipping
        ' every later check; if all pass, the base class's state is returned.
        Dim MethodName As String = "PreTest"

        TraceHelp.DebutTrace(Me.GetType.ToString, MethodName)

        Try

            'PRE TEST des taches communes
            PreTest = My.Component.PreTest.CommonTasks(Resources)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                Exit Function
            End If

            My.Component.ApplicationManager.Activate()


            'Ouverture du document
            PreTest = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            ' GetDocument receives the document field and the path of the working copy made in
            ' Init; a non-Ok state ends PreTest before the document is checked for being active.
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                Exit Function
            End If


            ' Runs only after GetDocument has returned Ok, against the same document field.
            PreTest = My.Component.PreTest.IsDocumentActive(Resources, document)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                Exit Function
            End If

            'Vérifie que la vue est correcte
            PreTest = My.Component.PreTest.ViewIncorrect(Resources)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                Exit Function
            End If

            '************* Signets ******************
            PreTest = My.Component.PreTest.BookmarkExists(Resources, document, {"e01", "s01", "s02", "s03"})
            ' All four bookmark names are passed in one call; a non-Ok state here stops PreTest
            ' before Test can run.
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                Exit Function
            End If


        Catch ex2 As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw

        Catch ex As Exception

            Dim oException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            oException.ErrorNumber = enuExceptionNumber.AU3x8913_PreTest_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

        Return MyBase.PreTest

    End Function

    '*********************************************************************
    '************************ Tasks TEST *********************************
    '*********************************************************************

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As  _
               TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' The returned lifecycle state is Ok on every path that does not throw; the grade is
        ' carried only in result.
        Dim MethodName As String = "Test"

        TraceHelp.DebutTrace(Me.GetType.ToString, MethodName)

        ' A fresh Result replaces whatever the caller passed in, so nothing from an earlier call
        ' leaks into this grade.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' Unprotect is called only on a protected document.
            If document.ProtectionType <> Microsoft.Office.Interop.Word.WdProtectionType.wdNoProtection Then
                document.Unprotect()
            End If

            ' The three checks run in order s1, s2, s3; the first that returns False ends the test
            ' with Ok, leaving result as that check left it, and the later checks are not run.
            If Not isSignetS1Ok(document, result) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not isSignetS2Ok(document, result) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not isSignetS3Ok(document, result) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all three checks return True; for example, if S1 and S2 pass but
            ' S3 fails, the method returns at the S3 check and Score is never set to 100 here.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex2 As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw


        Catch ex As Exception

            Dim oException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            oException.ErrorNumber = enuExceptionNumber.AU3x8913_Test_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw oException

        Finally
            ' Runs on every exit, including the early returns above and thrown exceptions, so
            ' after Test the document field is always Nothing.
            document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, MethodName, "Ok")

        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '*********************************************************************
    '************************ Tasks TESTCOMPLETE *************************
    '*********************************************************************

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim MethodName As String = "TestComplete"

        TraceHelp.DebutTrace(Me.GetType.ToString, MethodName)

        Try

            ' The CommonTasks state decides the path: Ok continues with the full cleanup, None
            ' still tries to close the files in the working folder and in the folder emptied by
            ' PreInit before returning, and any other state returns at once.
            TestComplete = My.Component.TestComplete.CommonTasks(Resources, False)

            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If TestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' On None, a failed close wins and its state replaces None as the return
                    ' value; if the close succeeds, None is still what the method returns.
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)

                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                        TestComplete = closeState
                        Exit Function
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                Exit Function

            End If

            ' Restores the document parameters saved in Init before CloseWorkingFile runs.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' Its outcome is not checked, unlike the close and restore calls that follow it.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            TestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                Exit Function
            End If

            ' User settings are restored after the document parameters, the reverse of the order
            ' in which PreInit and Init saved them.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Same call as in the None branch, given the working folder and the folder emptied in
            ' PreInit.
            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                Exit Function
            End If

            TestComplete = My.Component.TestComplete.FinalTasks(Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
                Exit Function
            End If

        Catch ex2 As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw

        Catch ex As Exception

            Dim oException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            oException.ErrorNumber = enuExceptionNumber.AU3x8913_TestComplete_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete

    End Function

#Region " Private Methods "

    ''' <summary>
    ''' One error number for each method that wraps exceptions, consecutive from PreInit_Error
    ''' upward; each wrapped WindowsApplicationException carries the number of the method that
    ''' raised it.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU3x8913_PreInit_Error = 74522296
        AU3x8913_Init_Error = 74522297
        AU3x8913_InitComplete_Error = 74522298
        AU3x8913_PreTest_Error = 74522299
        AU3x8913_Test_Error = 74522300
        AU3x8913_TestComplete_Error = 74522301
        AU3x8913_isSignetS1Ok_Error = 74522302
        AU3x8913_isSignetS2Ok_Error = 74522303
        AU3x8913_isSignetS3Ok_Error = 74522304
        AU3x8913_hasControlActiveX_Error = 74522305
        AU3x8913_ControlInRangeOk_Error = 74522306

    End Enum

    '*********************************************************************
    '**************************** TEST S3*************************************
    '*********************************************************************

    Private Function hasControlActiveX(ByVal rangeBookmark As Microsoft.Office.Interop.Word.Range) As Boolean

        ' Looks only at the first inline shape of the range and returns True when it has a field
        ' of type wdFieldOCX, the field type Word gives an ActiveX control; any later inline
        ' shapes are not examined.
        Dim MethodName As String = "hasControlActiveX"

        TraceHelp.DebutTrace(Me.GetType.ToString, MethodName)

        Try

            ' AndAlso short-circuits, so InlineShapes(1) is never read on an empty range, where
            ' the 1-based Word collection would fail, and Field.Type is never read on a shape
            ' without a field.
            If rangeBookmark.InlineShapes.Count <> 0 AndAlso rangeBookmark.InlineShapes(1).Field IsNot Nothing Then

                If rangeBookmark.InlineShapes(1).Field.Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldOCX Then
                    TraceHelp.FinTrace(Me.GetType.ToString, MethodName, "True")
                    Return True
                End If

            End If

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName, "False")

            Return False

        Catch ex2 As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw

        Catch ex As Exception

            Dim oException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du signet s03", ex)

            oException.ErrorNumber = enuExceptionNumber.AU3x8913_hasControlActiveX_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw ex

        End Try

    End Function

    '*********************************************************************
    ' Fonction qui vérifie que la présence uniquement d'un seul contrôle dans une range
    '       Renseigne le message, le score
    '       Renvoi le type de contrôle trouvé
    '*********************************************************************

    Private Function ControlInRangeOk(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result, ByVal rangeBookmark As Microsoft.Office.Interop.Word.Range, ByVal messageNoControl As String, ByVal messageTooManyControl As String, ByRef typeControl As String) As Boolean

        ' An ActiveX control fails the range first; otherwise content controls and form fields are
        ' counted together and exactly one is required. Each failure sets Score to 0, sets a
        ' message and returns False, while success leaves result as it was.
        Dim NbFormFields As Integer = 0
        Dim NbContentControls As Integer = 0
        Dim NbControls As Integer = 0

        Dim MethodName As String = "ControlInRangeOk"

        TraceHelp.DebutTrace(Me.GetType.ToString, MethodName)

        Try
            'Vérification de l'absence du ContentControl ActiveX
            If Me.hasControlActiveX(rangeBookmark) Then

                ' An ActiveX control fails the range whatever other controls it holds, with the
                ' fixed Html_Response_H message instead of the caller's messages.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")

                TraceHelp.FinTrace(Me.GetType.ToString, MethodName, "Html_Response_H")

                Return False

            End If

            'On recherche la présence de Content Control et/ou de Form
            NbContentControls = rangeBookmark.ContentControls.Count
            NbFormFields = rangeBookmark.FormFields.Count

            ' For example, 0 content controls and 1 form field give 1, which passes, while 2
            ' content controls give 2, which fails with messageTooManyControl.
            NbControls = NbContentControls + NbFormFields

            'Pas de contrôle
            If NbControls = 0 Then
                result.Score = 0
                result.Message = messageNoControl
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName, result.Message)
                Return False
            End If

            'Des ContentControls et/ou FormField
            If (NbContentControls) Then typeControl = "ContentControl"
            ' Integer counts used as conditions are True when nonzero, and the form-field test
            ' runs second, so a range with one of each ends with FormControl. The type is set
            ' before the count check, so the caller receives a type even when the range fails for
            ' having too many controls. The ByRef parameter typeControl hides the field of the
            ' same name, so these writes reach the caller's variable.
            If (NbFormFields) Then typeControl = "FormControl"

            If (NbControls > 1) Then
                result.Score = 0
                result.Message = messageTooManyControl
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName, result.Message)
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName, "True")

            Return True

        Catch ex2 As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw

        Catch ex As Exception

            Dim oException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du signet s01", ex)

            oException.ErrorNumber = enuExceptionNumber.AU3x8913_ControlInRangeOk_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)

            Throw ex

        End Try

    End Function

#End Region
End Class
