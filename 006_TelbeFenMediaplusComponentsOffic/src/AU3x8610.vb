' Runs one Word exercise check through the PreInit, Init, PreTest, Test and TestComplete phases of
' an AssignedUnitModel. PreInit checks the application, empties a folder and saves the user's
' settings into userParameters. Init copies a source file into the working folder and opens the
' copy as document. PreTest runs a chain of checks on that document, ending with isPreTest610Ok on
' document and picture, and Test grades the single shape or field that AnalyseShapes finds against
' picture. TestComplete restores the saved settings and closes the files, so userParameters,
' document and picture are shared across phases and rely on this call order.
#Region "Imports"


Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Imports Microsoft.Office.Interop.Word
#End Region

Partial Friend Class AU3x8610
    Inherits AssignedUnitModel


#Region "Constantes"
    'Enumeration(s) privée(s)
    Private Enum enuExceptionNumber
        AU3x8610_PreInit_Error = 74521877
        AU3x8610_Init_Error = 74521878
        AU3x8610_InitComplete_Error = 74521879
        AU3x8610_PreTest_Error = 74521880
        AU3x8610_Test_Error = 74521881
        AU3x8610_TestComplete_Error = 74521882
        AU3x8610_isPreTest610Ok_Error = 74521883
        AU3x8610_AnalyseShapes_Error = 74521884
    End Enum
#End Region

#Region "Membres"
    'Variable(s) privée(s)
    Private userParameters As Tools.UserParameters

#Region "document"
    ''' <summary>
    ''' Read in Test for its Top and Height, which set the limit the graded shape must sit below. It
    ''' is passed to isPreTest610Ok in PreTest, and Test's Finally block sets it back to Nothing.
    ''' </summary>
    Private picture As Microsoft.Office.Interop.Word.Shape = Nothing
    ''' <summary>
    ''' Opened in Init, passed again to GetDocument and the other checks in PreTest, and set to
    ''' Nothing at the end of Test, so PreTest must run before each Test.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#End Region

#Region "Initialisations"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region


#Region "Proprietes"
    ''' <summary>
    ''' Every phase builds its folder and file locations from this value, together with Resources.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Initialisations"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim ReadyState As Base.AssignedUnit.ReadyState
            ' If the application is not valid, the method returns at once with that state, before
            ' any folder is emptied or any setting is saved.
            ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If

            ' The folder is emptied before the common tasks run and before the user's parameters
            ' are saved.
            Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)
            ' The saved settings are put back later by RestoreParamDocument and
            ' RestoreUserParameters in TestComplete, so this must run before Init and TestComplete
            ' use userParameters.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ExternalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch Exception As System.Exception
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), Exception)
            lioEx.ErrorNumber = AU3x8610.enuExceptionNumber.AU3x8610_PreInit_Error
            Trace.TraceError("Error : " & lioEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw lioEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try block so the Finally block can clear it on every exit path.
        Dim oFileInfo As Base.Component.FileInfos
        Try

            Dim oSourceDestinationFolder As New Base.Component.FolderInfos With _
                                    {.SourceFolder = Paths.SourceFilePath,
                                      .DestinationFolder = Paths.WorkingFolder(Resources)}

            ' The source file is copied under the destination name and only the copy is opened, so
            ' the exercise always works on a fresh copy and never on the source file itself.
            oFileInfo = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oSourceDestinationFolder.FileInfosList.Add(oFileInfo)

            Base.Component.FileSystem.FileCopy(oSourceDestinationFolder)

            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            document.Activate()
            ' These run only after the copy has been opened and activated, because they act on the
            ' open document.
            My.Component.Init.ManageInitialView(Paths)

            ' The document parameters are saved here from userParameters, so this step depends on
            ' PreInit having filled that field.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch ExternalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch Exception As System.Exception
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), Exception)
            lioEx.ErrorNumber = AU3x8610.enuExceptionNumber.AU3x8610_Init_Error
            Trace.TraceError("Error : " & lioEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw lioEx
        Finally
            oFileInfo = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "Operations"

    ''' <summary>
    ''' Each check returns the first state that is not Ok, which stops the remaining checks, so the
    ''' order matters. MyBase.PreTest runs only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim ReadyState As Base.AssignedUnit.ReadyState

            ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' Finds the working copy again by its path and passes it in as document, because Test
            ' sets the document field to Nothing.
            ReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' The document must still contain the bookmarks "e01" and "s01" before it can be
            ' graded.
            ReadyState = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01"})
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.hasShapesOk(Resources, document)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Runs last, after the generic checks, and receives the picture field that Test later
            ' uses as its position reference.
            ReadyState = isPreTest610Ok(document, picture)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

        Catch ExternalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch Exception As System.Exception
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), Exception)
            lioEx.ErrorNumber = AU3x8610.enuExceptionNumber.AU3x8610_PreTest_Error
            Trace.TraceError("Error : " & lioEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw lioEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the document by returning early with the first failing case, each with a score of 0
    ''' and its own message. Only a shape that passes every check reaches the score of 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim oShapes As List(Of Shape) = Nothing
        Dim oFieldList As List(Of Field) = Nothing

        ' Stores the user's current field-code view so the Finally block can put it back, even on
        ' early returns and on exceptions.
        Dim isViewFieldCodesEnabled As Boolean = False

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        result = New Interfaces.AssignedUnit.Result()
        Try
            isViewFieldCodesEnabled = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
            ' AnalyseShapes is relied on to fill both lists, whose Count values are read next.
            AnalyseShapes(document, oShapes, oFieldList)

            ' None found gives SRF, more than one gives B, so the grading below always sees
            ' exactly one candidate. For example, two shapes and one field make 3 and give B.
            If (oShapes.Count + oFieldList.Count) = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If (oShapes.Count + oFieldList.Count) > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Field codes are hidden before any text is read, so the text read below shows
            ' displayed results rather than field codes. The original setting was saved first and
            ' is restored in Finally.
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = False

            If oShapes.Count <> 0 Then

                ' The text must start with "1". Text such as "21" gives index 1 and "abc" gives
                ' -1, and both lead to C.
                If oShapes(0).TextFrame.TextRange.Text.IndexOf("1") <> 0 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Text that starts with "1" but is only "1" once trimmed, such as "1 " or "1",
                ' leads to D, so something must follow the "1".
                If oShapes(0).TextFrame.TextRange.Text.Trim() = "1" Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                    Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' The shape's top must not be above the bottom edge of picture. For example, with
                ' picture Top 100 and Height 50, a shape with Top 149 gets E, and one with Top 150
                ' or more passes.
                If oShapes(0).Top < (picture.Top + picture.Height) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                    Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            End If

            If oFieldList.Count <> 0 Then

                ' Word's Sentences collection starts at index 1, so item 1 is the first sentence
                ' of the field result. A result with no sentences skips both text checks.
                If oFieldList(0).Result.Sentences.Count <> 0 Then
                    If oFieldList(0).Result.Sentences(1).Text.IndexOf("1") <> 0 Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                        Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                    If oFieldList(0).Result.Sentences(1).Text.Trim() = "1" Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_D")
                        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                        Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If

                ' A field never scores 100. Any field that passes the text checks, or has no
                ' sentences, still ends with E here.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the single candidate is a shape that passed the C, D and E checks.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ExternalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch Exception As System.Exception
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), Exception)
            lioEx.ErrorNumber = AU3x8610.enuExceptionNumber.AU3x8610_Test_Error
            Trace.TraceError("Error : " & lioEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw lioEx
        Finally
            ' Runs on every exit, including the early returns. Clearing picture and document here
            ' means another Test needs PreTest to set document again.
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = isViewFieldCodesEnabled

            oShapes = Nothing
            oFieldList = Nothing

            picture = Nothing
            document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim ReadyState As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            ' Passing False matches the flag PreTest passes to its own CommonTasks.
            ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the state is None, all files in the folders are closed first. If that close
                ' fails, its state is returned. Otherwise the original None state is returned, and
                ' any other state other than Ok is returned directly.
                If ReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim FlagReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
                    If FlagReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return FlagReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ' The document parameters saved in Init are restored while the working file is still
            ' open, and it is then closed with the argument 1.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ' The user parameters saved in PreInit are restored only after the other files have
            ' closed successfully, because a failed CloseOtherFiles returns before this line.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The same folder cleanup as in the None case above, which now runs on the normal path
            ' before the final tasks.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

        Catch ExternalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch Exception As System.Exception
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), Exception)
            lioEx.ErrorNumber = AU3x8610.enuExceptionNumber.AU3x8610_TestComplete_Error
            Trace.TraceError("Error : " & lioEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw lioEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every cleanup step above returned Ok.
        Return MyBase.TestComplete
    End Function
#End Region

End Class
