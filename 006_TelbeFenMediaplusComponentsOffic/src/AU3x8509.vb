' Runs one Word exercise through a fixed lifecycle: PreInit checks the application, empties the
' unit's folders and saves user settings; Init copies a source file into the working folder and
' opens the copy; PreTest runs a chain of checks; Test grades the first table's shape;
' TestComplete restores settings and closes files. Two fields carry state between phases:
' userParameters is captured in PreInit and restored in TestComplete, and document is opened in
' Init, read by PreTest and Test, and cleared by Test. In every phase a
' WindowsApplicationException is rethrown unchanged, and any other exception is wrapped with that
' phase's number from enuExceptionNumber.
Option Strict On
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Friend Class AU3x8509
    Inherits AssignedUnitModel

#Region "Enums"
    ''' <summary>
    ''' Each value becomes the ErrorNumber of the WindowsApplicationException built when the
    ''' matching method wraps an exception of another type.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8509_PreInit_Error = 74521730
        AU3x8509_Init_Error = 74521731
        AU3x8509_InitComplete_Error = 74521732
        AU3x8509_PreTest_Error = 74521733
        AU3x8509_Test_Error = 74521734
        AU3x8509_TestComplete_Error = 74521735
        AU3x8509_isTableOk509_Error = 74521737
    End Enum
#End Region

#Region "Declaration"
    ''' <summary>
    ''' Set by PreInit only when the application check passes, then passed to Init.SaveParamDocument
    ''' and to the two restore calls in TestComplete.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened by Init and read by PreTest and Test; the Finally block in Test sets it back to
    ''' Nothing.
    ''' </summary>
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region "Properties"
    ''' <summary>
    ''' Guid -  Identifiant unique de l'unité
    ''' </summary>
    ''' <remarks>à modifier pour chaque unité</remarks>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base class's pioPaths, used for every folder and file path in this
    ''' class.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            ' CType throws InvalidCastException when pioPaths holds an object of another type;
            ' inside the public methods that exception is wrapped with the method's error number.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Public Methods"

#Region "PreInit"
    ''' <summary>
    ''' PreInit : Contient tout ce qui doit être réalisé AVANT que l'application Office ne soit ouverte
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreInit() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim returnValue As ReadyState

            ' On a non-Ok state the method returns at once, so the folders are not emptied,
            ' userParameters stays unset and MyBase.PreInit is not called.
            returnValue = My.Component.PreInit.IsValidApplication(Me.Resources)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return returnValue
            End If

            ' Vider les dossiers de l'unité
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Me.Resources))
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.SourceFolder(Me.Resources))

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Saved after the common tasks have run; this is the value TestComplete hands back to
            ' RestoreParamDocument and RestoreUserParameters.
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped so callers always receive a
            ' WindowsApplicationException, with the inner exception kept and the PreInit error
            ' number set.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            ex2.ErrorNumber = CInt(enuExceptionNumber.AU3x8509_PreInit_Error)
            Trace.TraceError("Error : " + ex2.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw ex2
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base PreInit is reached only when every step above has succeeded.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Init : Contient tout ce qui doit être réalisé a l'ouverture de s fichiers Office
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear it on both the success and the
        ' failure paths.
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            ' Copier les fichiers dans le dossier de travail
            Dim foldersInfos As New Client.Plugin.Base.Component.FolderInfos
            ' The source is Paths.SourceFilePath, while PreInit emptied
            ' Paths.SourceFolder(Resources); the destination is the same working folder that
            ' PreInit emptied.
            foldersInfos.SourceFolder = Paths.SourceFilePath
            foldersInfos.DestinationFolder = Paths.WorkingFolder(Me.Resources)

            ' The File_DestinationName_1 resource is also used on the Open line below and in
            ' PreTest to rebuild the working file path, so all three uses name the same copied
            ' file.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            foldersInfos.FileInfosList.Add(fileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos)

            ' Word opens the copy in the working folder, not the source file, and the returned
            ' Document is kept for the later phases.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            Me.document.Activate()


            ' Runs after the document is activated, so the view and parameter calls apply while
            ' the opened copy is the active document.
            My.Component.Init.ManageInitialView(Me.Paths)

            ' Takes the userParameters captured in PreInit; if PreInit returned early, this
            ' receives the field's unset value.
            My.Component.Init.SaveParamDocument(Me.userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            ex2.ErrorNumber = CInt(enuExceptionNumber.AU3x8509_Init_Error)
            Trace.TraceError("Error : " + ex2.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw ex2

        Finally
            ' Runs whether the copy and open succeeded or threw.
            fileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' InitComplete : Contient tout ce qui doit être réalisé APRES que tous les fichiers soient chargés et L'INTERFACE PRESENTEE A L'USAGER
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function InitComplete() As ReadyState

        ' The Try block below holds no statements, so this phase only writes the trace and returns
        ' the base class's result.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")


        Try

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            ex2.ErrorNumber = CInt(enuExceptionNumber.AU3x8509_InitComplete_Error)
            Trace.TraceError("Error : " + ex2.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' PreTest : Contient tout ce qui doit être réalisé AVANT que le test ne soit réalisé
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreTest() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim returnValue As ReadyState
            ' Each check returns a ReadyState and the first non-Ok state is returned unchanged, so
            ' later checks do not run; the order is common tasks, Word activation, getting and
            ' activating the document, the view check, the bookmark check and finally the
            ' single-table check.
            returnValue = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            My.Component.ApplicationManager.Activate()

            ' Receives both the current document field and the working file path built from the
            ' same File_DestinationName_1 resource that Init used.
            returnValue = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            returnValue = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            returnValue = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            ' Both bookmarks, "e01" and "s01", must be present in the document before grading can
            ' proceed.
            returnValue = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01", "s01"})
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If

            ' Guarantees that exactly one table exists, so Tables(1) in Test refers to that one
            ' table.
            returnValue = Me.isTableOk509(Me.Resources, Me.document)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return returnValue
            End If



        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            ex2.ErrorNumber = CInt(enuExceptionNumber.AU3x8509_PreTest_Error)
            Trace.TraceError("Error : " + ex2.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Test : Contient tout ce qui doit être réalisé POUR TESTER la réponse de l'usager
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' A new Result is assigned on every call, so the caller never sees a score left over from
        ' an earlier run.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' Word collections are 1-based, so Tables(1) is the first table; it must report 3 rows
            ' and 3 columns, and Or evaluates both counts before the condition is decided.
            If Me.document.Tables(1).Rows.Count <> 3 Or Me.document.Tables(1).Columns.Count <> 3 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Any exception thrown while reading the columns or cells is graded as Html_Response_A
            ' with score 0 rather than wrapped as an error.
            Try

                ' The first column must consist of one cell, meaning its three rows are merged; a
                ' plain 3x3 table has 3 cells there and gets Html_Response_SRF.
                If Me.document.Tables(1).Columns(1).Cells.Count <> 1 Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' With column 1 merged into one cell and the other two columns left whole, the
                ' table holds 1 + 3 + 3 = 7 cells; any further merge or split changes this count
                ' and is graded Html_Response_A.
                If Me.document.Tables(1).Range.Cells.Count <> 7 Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")

                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As Exception

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try



            ' The score of 100 is reached only when the dimension check, the merged first column
            ' and the total of 7 cells all pass.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            ex2.ErrorNumber = CInt(enuExceptionNumber.AU3x8509_Test_Error)
            Trace.TraceError("Error : " + ex2.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw ex2
        Finally
            ' Finally also runs on each early Return above, so after Test the document field is
            ' always Nothing.
            Me.document = Nothing
        End Try

        ' Only the passing path reaches this trace; the failing grades return Ok from inside the
        ' Try with their own trace label.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' TestComplete : Contient tout ce qui doit être réalisé APRES que le test soit réalisé
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim returnValue As ReadyState

            ' When CommonTasks returns a non-Ok state, none of the restore and close steps below
            ' run; only the None state first triggers closing the files in both unit folders.
            returnValue = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If returnValue.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeValue As ReadyState
                    closeValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources), Me.Resources)

                    ' A failure while closing takes precedence and is returned instead of the
                    ' CommonTasks state.
                    If closeValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeValue
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValue
            End If

            ' Restoration happens in a fixed order: document parameters first, then the working
            ' file, then other open files, and only then the user parameters.
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            returnValue = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValue
            End If

            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Both the working and the source folder are passed, the same two folders that PreInit
            ' emptied.
            returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources), Me.Resources)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValue
            End If

            ' The final tasks run only after every close step has returned Ok.
            returnValue = My.Component.TestComplete.FinalTasks(Me.Resources)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return returnValue
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            ex2.ErrorNumber = CInt(enuExceptionNumber.AU3x8509_TestComplete_Error)
            Trace.TraceError("Error : " + ex2.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw ex2

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' The base TestComplete is reached only when every step above returned Ok.
        Return MyBase.TestComplete()


    End Function
#End Region

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Uses its parameters rather than the document field, and asks the caller to show a warning
    ''' and start again when the document holds zero tables or more than one.
    ''' </summary>
    Private Function isTableOk509(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document) As ReadyState
        Dim messageBoxParam As New MessageBoxContent

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "isTableOk509")

        Try
            If document.Tables.Count <> 1 Then
                messageBoxParam = New MessageBoxContent()
                messageBoxParam.Message = resources.GetStringValue("General_Message_D")
                messageBoxParam.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxParam.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                messageBoxParam.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

                ' The ShowDialogAndStartAgain state carries the warning text, title, OK button and
                ' exclamation icon for the caller to display.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk509", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxParam)
            End If
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk509", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk509")
            Throw
        Catch ex As Exception
            Dim finalException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction isTableOk509 du point : " + Me.GetType.ToString(), ex)
            finalException.ErrorNumber = CInt(enuExceptionNumber.AU3x8509_isTableOk509_Error)
            Trace.TraceError("Error : " + finalException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk509")
            Throw finalException
        End Try

    End Function

#End Region

End Class
