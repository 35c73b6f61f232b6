' Runs one Outlook calendar exercise as an assigned unit, driven through the base lifecycle
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit saves the user's registry
' values and options into userParameters, and TestComplete restores them from the same object, so
' both phases must run on one instance. Init copies the exercise files and InitComplete applies a
' calendar view. Test then grades the first .ics attachment found in an open mail window by the
' date range written in it. Every phase turns unexpected exceptions into a
' WindowsApplicationException carrying its own error number.
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Interop.Outlook
Imports System.Globalization
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Friend Class AU7x6408
    Inherits AssignedUnitModel

#Region " Members "
    ''' <summary>
    ''' Filled by PreInit and read back by both branches of TestComplete; replacing it between
    ''' phases would restore nothing.
    ''' </summary>
    Private userParameters As New AssignedUnits.Tools.UserParameters()
    ''' <summary>
    ''' Applies the custom view in InitComplete and deletes it from the default calendar folder in
    ''' TestComplete.
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager()
    Private common As New Tools.Common()
    Private dialogBox As New DialogBox()
    Private group As NavigationGroup
    Private listGroups As List(Of NavigationGroup)
#End Region

    ''' <summary>
    ''' Error numbers put on wrapped exceptions, one per phase; each member after the first is one
    ''' higher, so TestComplete_Error is &amp;H28899F3 + 5.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x6408_PreInit_Error = &H28899F3
        AU7x6408_Init_Error
        AU7x6408_InitComplete_Error
        AU7x6408_PreTest_Error
        AU7x6408_Test_Error
        AU7x6408_TestComplete_Error
    End Enum

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Object that contains information about the paths of the current test.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
#Region " Getters  / Setters "
    ''' <summary>
    ''' Passes straight through to the base Paths; SourceFilePath and Workingfolder from it feed the
    ''' file copy and the temporary calendar file.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region " AU Methods "

    ''' <summary>
    ''' Runs the preparation checks in a fixed order and stops at the first ReadyState that is not
    ''' OK, returning it to the caller. Registry values are saved before the application tasks run
    ''' and user options after the account check, so both exist before anything is changed.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")
        Try

            ' resources initialization
            Dim r As ReadyState

            r = My.Component.PreInit.initAU(Resources)
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then Return r

            ' application check
            r = My.Component.PreInit.IsValidApplication()
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then Return r

            ' check if dialog box is opening
            r = My.Component.PreInit.IsDialogBoxClosed()
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then Return r

            ' save registry values
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' initialization of the Outlook application
            r = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then Return r

            ' check if we pass a correct account
            r = My.Component.PreInit.isCorrectAccount()
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then Return r

            ' save option and set it to default
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Shows the default calendar folder maximized before the final tasks run.
            common.displayExplorer(OlDefaultFolders.olFolderCalendar, OlWindowState.olMaximized)

            r = My.Component.PreInit.FinalTasks()
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
                Return r
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.[GetType]().ToString(), ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.AU7x6408_PreInit_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise files from the source path into the working folder, then shows the
    ''' active explorer's current folder.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Init")

        Dim folderInfo As FolderInfos
        Try
            Dim r As ReadyState

            r = My.Component.Init.CommonTasks()
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
                Return r
            End If

            ' Copy initial files of the test
            folderInfo = New FolderInfos
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.Workingfolder
            FileSystem.FileCopy(folderInfo, False)

            ' display of the explorer
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)


            My.Component.Init.FinalTasks()
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.[GetType]().ToString(), ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.AU7x6408_Init_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw exception
        Finally
            ' Runs on success and on failure, dropping the reference to the copy settings.
            folderInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Sets up the screen the exercise starts from. A non-OK ReadyState from either CommonTasks or
    ''' FinalTasks is returned as is.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")
        Try
            Dim attachmentsList As List(Of Attachment)
            Dim r As ReadyState

            r = My.Component.InitComplete.CommonTasks()
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
                Return r
            End If


            ' Applies the view named "JALRALOR" to the explorer's current folder as a calendar
            ' view sorted by day.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder, JalralorFolderManager.viewType.calendarView, JalralorFolderManager.sort.byDay, False)
            attachmentsList = getListOfMailCalendarOpened()
            ' Closes, with save, every open mail window that already holds an .ics attachment.
            ' Test, which looks for such windows, should then find only those the user opens
            ' later.
            attachmentsList.ForEach(AddressOf saveAndCloseWindow)


            r = My.Component.InitComplete.FinalTasks()
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
                Return r
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches Init's, so only the InitComplete error number tells the two
            ' phases apart.
            Dim exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.[GetType]().ToString(), ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.AU7x6408_InitComplete_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks that an explorer window exists, then activates the application before the final
    ''' pre-test tasks.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim [object] As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")
        Try
            Dim r As ReadyState

            r = My.Component.PreTest.CommonTasks()
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then Return r

            r = My.Component.PreTest.hasExplorer()
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then Return r

            My.Component.ApplicationManager.Activate(False)

            r = My.Component.PreTest.FinalTasks()
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return r
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.[GetType]().ToString(), ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.AU7x6408_PreTest_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the exercise by the date range in an .ics attachment of an open mail window. Result
    ''' is created before the Try, so every early return still hands the caller a filled Result, and
    ''' those early returns report OK. A missing attachment gives score 0 with message A. Missing or
    ''' wrong dates give score 0 with message B, and a matching range gives 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim attachment As Attachment = Nothing
        Dim endDate As String
        Dim _startDate As DateTime
        Dim _endDate As DateTime
        Dim attachmentsList As List(Of Attachment)
        Dim startFileName As String
        Dim startDate As String = String.Empty
        endDate = String.Empty
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Test")
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            attachmentsList = getListOfMailCalendarOpened()
            If attachmentsList.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If
            ' Only the first .ics attachment found is graded, following the order of the
            ' Inspectors collection and then of each mail's attachments.
            attachment = attachmentsList(0)

            ' The attachment is written to disk so it can be read line by line; the file is named
            ' calendar.txt in the working folder.
            startFileName = System.IO.Path.Combine(Paths.Workingfolder, "calendar.txt")
            attachment.SaveAsFile(startFileName)

            Dim sr As StreamReader
            sr = New StreamReader(startFileName)
            Dim line As String = Nothing
            ' Scans for the X-CLIPSTART and X-CLIPEND lines and keeps the text after each prefix.
            ' The loop ends at end of file or as soon as both values are non-empty, so if a key
            ' repeats, the last value read before that point is the one kept.
            Do
                line = sr.ReadLine()
                If line Is Nothing Then Exit Do
                If line.ToUpper.StartsWith("X-CLIPSTART:") Then startDate = line.Replace("X-CLIPSTART:", "")
                If line.ToUpper.StartsWith("X-CLIPEND:") Then endDate = line.Replace("X-CLIPEND:", "")
                If startDate <> String.Empty And endDate <> String.Empty Then Exit Do
            Loop While line IsNot Nothing
            sr.Close()

            ' A failure to delete the temporary file is swallowed, so cleanup cannot change the
            ' score.
            Try
                File.Delete(startFileName)
            Catch ex As Exception

            End Try


            ' Either key missing or empty makes the attachment fail with message B.
            If startDate = String.Empty Or endDate = String.Empty Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If
            ' The return values of TryParseExact are not checked. On a failed parse the variable
            ' holds DateTime.MinValue, whose year never equals the current one, so the range check
            ' below gives score 0.
            DateTime.TryParseExact(startDate, "yyyyMMddTHmsZ", CultureInfo.InvariantCulture, DateTimeStyles.None, _startDate)
            DateTime.TryParseExact(endDate, "yyyyMMddTHmsZ", CultureInfo.InvariantCulture, DateTimeStyles.None, _endDate)
            ' Passes only when the range matches one of two windows, compared by calendar day
            ' only, with time of day ignored. With today as day D, the first window is start D and
            ' end D+7, and the second is start D+1 and end D+8. For example, start D with end D+8
            ' fails both windows and scores 0.
            If (_startDate.Year <> Now.Year Or _startDate.Month <> Now.Month Or _startDate.Day <> Now.Day Or _endDate.Year <> Now.AddDays(7).Year Or _endDate.Month <> Now.AddDays(7).Month Or _endDate.Day <> Now.AddDays(7).Day) And (_startDate.Year <> Now.AddDays(1).Year Or _startDate.Month <> Now.AddDays(1).Month Or _startDate.Day <> Now.AddDays(1).Day Or _endDate.Year <> Now.AddDays(8).Year Or _endDate.Month <> Now.AddDays(8).Month Or _endDate.Day <> Now.AddDays(8).Day) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.[GetType]().ToString(), ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.AU7x6408_Test_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
        Return New ReadyState(ReadyState.EnuReadyState.OK)
    End Function

    ''' <summary>
    ''' Cleans up after the test. If CommonTasks does not return OK, registry values are still
    ''' restored, unless the state asks for a dialog and manual action, and that state is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")

        Try

            Dim attachmentsList As List(Of Attachment)
            Dim r As ReadyState
            r = My.Component.TestComplete.CommonTasks()
            If r.ReadyState <> ReadyState.EnuReadyState.OK Then
                If r.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return r
            End If

            attachmentsList = getListOfMailCalendarOpened()
            ' Closes, without saving, each open mail window that still holds an .ics attachment,
            ' before the options are restored.
            attachmentsList.ForEach(AddressOf forceCloseWindow)

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Removes the custom view from the default calendar folder, which is not necessarily
            ' the folder InitComplete applied it to.
            jalralorManager.deleteJalralorView(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderCalendar))

            ' restore registry values
            My.Component.TestComplete.RestoreRegistryValues(userParameters)


            ' Runs last, after the registry and user options are back in place.
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exception As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.[GetType]().ToString(), ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.AU7x6408_TestComplete_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Private "

    ''' <summary>
    ''' Walks the open inspectors and keeps those showing a MailItem that common.isInspectorOpened
    ''' accepts. From them it collects attachments whose display name ends with ".ics", matched
    ''' case-sensitively. It returns an empty list, never Nothing, when none is found.
    ''' </summary>
    Private Function getListOfMailCalendarOpened() As List(Of Attachment)
        Dim attachmentsList As New List(Of Attachment)
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "getListOfMailCalendarOpened")

        For Each inspector As Inspector In My.Component.ApplicationManager.Application.Inspectors
            If TypeOf inspector.CurrentItem Is MailItem AndAlso common.isInspectorOpened(inspector) Then
                For Each attachmentItem As Attachment In DirectCast(inspector.CurrentItem, MailItem).Attachments
                    If attachmentItem.DisplayName.EndsWith(".ics") Then attachmentsList.Add(attachmentItem)
                Next
            End If
        Next
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "getListOfMailCalendarOpened")
        Return attachmentsList
    End Function

    ''' <summary>
    ''' Closes the window of the attachment's parent mail and discards unsaved changes. An
    ''' attachment whose parent is not a MailItem is left alone.
    ''' </summary>
    Private Sub forceCloseWindow(item As Attachment)
        If TypeOf item.Parent Is MailItem Then
            DirectCast(item.Parent, MailItem).GetInspector.Close(OlInspectorClose.olDiscard)
        End If
    End Sub

    ''' <summary>
    ''' Same as forceCloseWindow, but saves changes while closing; InitComplete uses it so earlier
    ''' edits are kept.
    ''' </summary>
    Private Sub saveAndCloseWindow(item As Attachment)
        If TypeOf item.Parent Is MailItem Then DirectCast(item.Parent, MailItem).GetInspector.Close(OlInspectorClose.olSave)
    End Sub

#End Region

End Class
