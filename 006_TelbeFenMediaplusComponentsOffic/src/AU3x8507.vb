' Runs one Word table-sizing exercise through the host's assigned-unit phases. PreInit checks the
' application, empties the temporary folder and saves user settings. Init copies the exercise file
' into the working folder and opens it, and InitComplete records the starting sizes of its first
' table. PreTest validates the open document, Test grades the table sizes, and TestComplete
' restores settings and closes files. The fields carry state from phase to phase, so the phases
' must run in that order. Each phase wraps unexpected errors in a WindowsApplicationException with
' its own number, and it passes WindowsApplicationException from helpers through unchanged.
Option Strict Off
Option Explicit On 

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Friend Class AU3x8507
    Inherits AssignedUnitModel

#Region "Declaration"
    ''' <summary>
    ''' Filled in PreInit. Init passes it to SaveParamDocument, and TestComplete hands it to both
    ''' RestoreParamDocument and RestoreUserParameters, so it must stay set from PreInit through
    ''' TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init, read by InitComplete, PreTest and Test, and set to Nothing in Test's Finally
    ''' block, so it is no longer available after grading.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Reference sizes read from table 1 in InitComplete. Test fails the answer when column 1 or
    ''' rows 2 and 3 differ from them, while columns 2 and 3 and row 1 are compared with fixed
    ''' defaults instead.
    ''' </summary>
    Private widthColumn1 As Single
    Private heightRow2 As Single
    Private heightRow3 As Single
#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers placed on the WindowsApplicationException that each phase raises when it wraps
    ''' an unexpected exception, one number per phase.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8507_PreInit_Error = 74521718
        AU3x8507_Init_Error = 74521719
        AU3x8507_InitComplete_Error = 74521720
        AU3x8507_PreTest_Error = 74521721
        AU3x8507_Test_Error = 74521722
        AU3x8507_TestComplete_Error = 74521723
    End Enum

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Dim g As Guid
            Return g
        End Get
    End Property

    ''' <summary>
    ''' Property that provides pathes manager of current assigned Unit
    ''' </summary>
    ''' <returns>Paths manager</returns>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "Supertype methods"

    ''' <summary>
    ''' Stops with the validity state when the application check fails. Otherwise it empties the
    ''' temporary folder, runs the common closing tasks, saves the user parameters and ends with the
    ''' base PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            ' Check Application validity
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok returns here, before the folder is emptied, so
            ' userParameters stays unset in that case.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            ' Delete the temporary checkout folder contents (Dowloaded files and checkout)
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            ' Close some applications
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Save the users parameters and deactivate autorecovery
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Only exceptions that are not already WindowsApplicationException get here. They are
            ' wrapped with this phase's number and logged, while helper exceptions keep their own
            ' numbers through the bare Throw above.
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exception.ErrorNumber = enuExceptionNumber.AU3x8507_PreInit_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every step above has finished without a non-Ok state or an exception.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the single resource-named file from the source folder into the working folder and
    ''' opens that copy in Word. It then applies the initial view, the saved parameters and the
    ''' final tasks. The destination name resource used here is the same one PreTest uses to find
    ''' the document again.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            ' Copy files
            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos() With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths.WorkingFolder(Resources)
            }
            ' The source and destination names both come from resources, so the working copy can
            ' carry a different name from the original.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Open documents
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Makes the opened copy the active document before the view, option and final helpers
            ' run, since none of them is given the document.
            document.Activate()

            ' Manage view
            My.Component.Init.ManageInitialView(Paths)

            ' Set user options
            My.Component.Init.SaveParamDocument(userParameters)

            ' Final tasks
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exception.ErrorNumber = enuExceptionNumber.AU3x8507_Init_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw exception
        Finally
            ' Runs on success and on failure, so the file description is released either way.
            oFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Needs Init to have opened the document and the document's first table to have at least three
    ''' rows. If either is missing, the error is wrapped with the InitComplete number even though
    ''' the message reuses the Init wording.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            ' Store default cell size
            widthColumn1 = document.Tables(1).Columns(1).Width
            heightRow2 = document.Tables(1).Rows(2).Height
            heightRow3 = document.Tables(1).Rows(3).Height
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exception.ErrorNumber = enuExceptionNumber.AU3x8507_InitComplete_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs its checks as a chain, and the first state that is not Ok is returned at once. Later
    ''' checks therefore run only when the earlier ones passed. An Ok outcome yields the base
    ''' PreTest result.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            ' Check Application validity and close all files
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Activate Word application
            My.Component.ApplicationManager.Activate()

            ' Get the document
            oReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Check document state
            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Check the environment and restore default view
            oReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Check the presence of the bookmarks
            oReadyState = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01"})
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Check the table structure
            oReadyState = My.Component.PreTest.structureTableOk(Resources, document, 1, 1, 3, 3, 9)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exception.ErrorNumber = enuExceptionNumber.AU3x8507_PreTest_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Creates a new result before anything else, so the caller's reference is replaced even if
    ''' grading later throws. A failed answer is not an error: it sets Score 0 with a message and
    ''' still returns an Ok ready state. The checks run in order and the first mismatch decides the
    ''' message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' The default cell size depend of the unit setting
            Dim defaultColumnWidth As Single
            Dim defaultRowHeight As Single
            ' get current unit
            If My.Component.ApplicationManager.Application.Options.MeasurementUnit = Microsoft.Office.Interop.Word.WdMeasurementUnits.wdCentimeters Then
                defaultColumnWidth = 141.75
                defaultRowHeight = 28.35
            Else
                defaultColumnWidth = 144
                defaultRowHeight = 36
            End If

            ' Check columns 2 and 3 size.
            If document.Tables(1).Columns(2).Width <> defaultColumnWidth Or document.Tables(1).Columns(3).Width <> defaultColumnWidth Then
                'difference : test is failed
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Check columns 1 size.
            If document.Tables(1).Columns(1).Width <> widthColumn1 Then
                'difference : test is failed
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Check heading line size.
            If document.Tables(1).Rows(1).Height <> defaultRowHeight Then
                'difference : test is failed
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Check line 2 and 3 size.
            If document.Tables(1).Rows(2).Height <> heightRow2 Or document.Tables(1).Rows(3).Height <> heightRow3 Then
                'difference : test is failed
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'everything's fine so far : test is successful
            result.Score = 100
            ' Score 100 is given only when none of the four checks above returned early.
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exception.ErrorNumber = enuExceptionNumber.AU3x8507_Test_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw exception
        Finally
            ' Runs on every exit, including the early failing returns, so the document reference
            ' is always cleared after grading.
            document = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Performs the cleanup steps in a fixed order. It restores the document view, saves and closes
    ''' the working file, closes the other files and restores the user parameters. It then closes
    ''' the files in the working folders and runs the final tasks, and any non-Ok state from a
    ''' checked step stops the sequence there.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            ' Check Application validity and close all files
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still gets the working-folder files closed. If that close is not
                ' Ok, its state is returned instead of None. Other non-Ok states are returned
                ' without that attempt.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Close all the files in the working directory
                    Dim oCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If oCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restore document view mode and zoom
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' Save and close the working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Close all other files
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restore the users parameters like bukmarks, autorevorery...
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Close all the files in the working directory
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Final tasks
            oReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exception.ErrorNumber = enuExceptionNumber.AU3x8507_TestComplete_Error
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only after all the cleanup steps have returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
