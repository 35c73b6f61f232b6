' Drives one assigned unit of an Outlook exercise through its lifecycle phases. Each phase is
' wrapped in start and end traces and in a catch that rethrows WindowsApplicationException
' untouched and wraps anything else with that phase's number from enuExceptionNumber. PreInit
' checks the environment, saves registry and user settings into userParameters and opens the
' calendar maximized. Init copies source files into the working folder, and InitComplete applies
' the JALRALOR calendar view and saves and closes open mails carrying an .ics attachment. Test
' grades the first such attachment by its X-CLIPSTART and X-CLIPEND lines, and TestComplete
' discards and deletes those mails, removes the view and restores what PreInit saved into
' userParameters.
Option Explicit On
Option Strict On

Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42353
Friend Class AU7x8408
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.AssignedUnitModel

#Region "Enumerations Declarations"
    ''' <summary>
    ''' Error numbers assigned to the wrapping WindowsApplicationException, one per phase, so a
    ''' caught error tells which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x8408_PreInit_Error = 74542021
        AU7x8408_Init_Error = 74542022
        AU7x8408_InitComplete_Error = 74542023
        AU7x8408_PreTest_Error = 74542024
        AU7x8408_Test_Error = 74542025
        AU7x8408_TestComplete_Error = 74542026
    End Enum
#End Region

#Region "Constants Declarations"

#End Region

#Region "Variables Declarations"
    ''' <summary>
    ''' Shared between phases: PreInit fills it through SaveRegistryValues and SaveParamUser, and
    ''' TestComplete hands it back to RestoreParamUser and RestoreRegistryValues, so PreInit must
    ''' have run for the restore to have saved values.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Applies the JALRALOR view in InitComplete, then removes that view and deletes the graded
    ''' mails in TestComplete.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager()
    ''' <summary>
    ''' Used to show the explorer and the current folder, and to tell whether a mail inspector
    ''' counts as opened when attachments are collected.
    ''' </summary>
    Private common As New Tools.Common()
    Private dialogBox As New Tools.DialogBox()
    Private group As NavigationGroup
    Private listGroups As List(Of NavigationGroup)
#End Region

#Region "Constructors"

#End Region

#Region "Properties"
    ''' <summary>
    ''' 'GUID de identifiant de l'unité
    ''' c'est un Guid qui identifie de manière unique l'au
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property so callers get the typed Component.Paths with SourceFilePath and
    ''' Workingfolder; DirectCast throws if the base holds a value of another type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
        Get
            Return DirectCast(MyBase.Paths, Component.Paths)
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Runs the checks in order and returns the first ReadyState that is not Ok, so later steps
    ''' such as saving registry values run only once the earlier checks pass.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            'On test l'état de l'unité précédente
            Dim result As ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If
            'S'assurer que l'application est bien celle attendu
            result = My.Component.PreInit.IsValidApplication
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If
            'on test si une boîte de dialog est ouverte
            result = My.Component.PreInit.IsDialogBoxClosed()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'Créer un tableau de sauvegarde 
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Execute les taches commune
            result = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreInit.isCorrectAccount()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If
            'Enregistrement des valeurs de l'utilisateur dans un tableau
            My.Component.PreInit.SaveParamUser(userParameters)
            'on affiche la fenetre de l'explorateur
            common.displayExplorer(OlDefaultFolders.olFolderCalendar, OlWindowState.olMaximized)

            'Taches finales
            result = My.Component.PreInit.FinalTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return result
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown unchanged; only other exceptions are wrapped below.
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x8408_PreInit_Error
            Trace.TraceError("Error : " + exception.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw exception
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every step returned Ok; the base class then supplies the final state.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            Dim result As ReadyState = My.Component.Init.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return result
            End If


            ' Copies the files from the source path into the working folder, which Test later also
            ' uses for its temporary calendar.txt.
            Dim filesInfo As FolderInfos = New FolderInfos
            filesInfo.SourceFolder = Me.Paths.SourceFilePath
            filesInfo.DestinationFolder = Me.Paths.Workingfolder
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(filesInfo, False)

            ' Displays whatever folder the active explorer currently shows, which after PreInit is
            ' the calendar.
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            My.Component.Init.FinalTasks()

        Catch eDialogBoxException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x8408_Init_Error
            Trace.TraceError("Error : " + exception.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw exception

        Finally

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            Dim result As ReadyState = My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return result
            End If

            ' Sets the JALRALOR view on the current folder as a calendar view sorted by day;
            ' TestComplete deletes this view from the default calendar folder.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder, Tools.JalralorFolderManager.viewType.calendarView, Tools.JalralorFolderManager.sort.byDay, False)

            ' Each open mail with an .ics attachment is saved and closed, so the exercise starts
            ' with no such mail open and Test only sees mails opened afterwards.
            attachmentCalendarInMailOpened().ForEach(AddressOf saveAndCloseWindow)
            result = My.Component.InitComplete.FinalTasks(True)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return result
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x8408_InitComplete_Error
            Trace.TraceError("Error : " + exception.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw exception
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function


    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim result As ReadyState = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Stops with that state if hasExplorer does not report Ok, before the application is
            ' activated.
            result = My.Component.PreTest.hasExplorer()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            My.Component.ApplicationManager.Activate(False)
            result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x8408_PreTest_Error
            Trace.TraceError("Error : " + exception.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw exception
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grading is carried in the ByRef result (score 0 or 100 and an HTML message); the returned
    ''' ReadyState is Ok on every graded path, and only exceptions signal failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim start As String = String.Empty
        Dim [end] As String = String.Empty
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            Dim attachments As List(Of Attachment) = attachmentCalendarInMailOpened()

            ' No open mail with an .ics attachment means nothing to grade, so score 0 with the
            ' Html_Response_SRF message.
            If attachments.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Only the first collected attachment is graded, in Inspectors order, even if several
            ' mails are open.
            Dim attachment As Attachment = attachments.Item(0)
            ' The attachment is written to calendar.txt in the working folder so its text can be
            ' read line by line.
            Dim saveTo As String = IO.Path.Combine(Me.Paths.Workingfolder, "calendar.txt")
            attachment.SaveAsFile(saveTo)
            Dim objReader As New IO.StreamReader(saveTo)
            Dim sLine As String = Nothing

            ' Reading stops once both markers have been found or the end of the file is reached; a
            ' later duplicate marker line is never read once both are set.
            Do
                sLine = objReader.ReadLine()
                If sLine Is Nothing Then Exit Do
                If sLine.ToUpper().StartsWith("X-CLIPSTART:") Then
                    start = sLine.Replace("X-CLIPSTART:", "")
                End If
                If sLine.ToUpper().StartsWith("X-CLIPEND:") Then
                    [end] = sLine.Replace("X-CLIPEND:", "")
                End If
            Loop Until start <> String.Empty And [end] <> String.Empty OrElse sLine Is Nothing

            objReader.Close()
            Try
                ' Deleting the temporary file is best effort, and any failure is ignored so it
                ' cannot change the grade.
                IO.File.Delete(saveTo)
            Catch ex As Exception

            End Try

            ' A calendar missing either marker line scores 0 with Html_Response_A.
            If start = String.Empty Or [end] = String.Empty Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            Dim startDateTime As Date
            Dim endDateTime As Date

            ' If the text does not match the format, TryParseExact leaves the Date at its default
            ' value, whose day matches neither window below, so the grade becomes 0.
            Date.TryParseExact(start, "yyyyMMddTHmsZ", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, startDateTime)
            Date.TryParseExact([end], "yyyyMMddTHmsZ", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, endDateTime)

            ' Passes when the start falls on today and the end seven days later, or the start
            ' falls on tomorrow and the end eight days later; only year, month and day are
            ' compared, so the time of day is ignored. For example, a start tomorrow with an end
            ' seven days from today fails both branches.
            If (startDateTime.Year <> Now.Year Or startDateTime.Month <> Now.Month Or startDateTime.Day <> Now.Day _
                Or endDateTime.Year <> Now.AddDays(7).Year Or endDateTime.Month <> Now.AddDays(7).Month Or endDateTime.Day <> Now.AddDays(7).Day) _
                And (startDateTime.Year <> Now.AddDays(1).Year Or startDateTime.Month <> Now.AddDays(1).Month Or startDateTime.Day <> Now.AddDays(1).Day _
                Or endDateTime.Year <> Now.AddDays(8).Year Or endDateTime.Month <> Now.AddDays(8).Month Or endDateTime.Day <> Now.AddDays(8).Day) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Both dates fit one of the two windows, so full marks.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x8408_Test_Error
            Trace.TraceError("Error : " + exception.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim result As ReadyState = My.Component.TestComplete.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks is not Ok, registry values are restored before returning,
                ' except when the state is ShowDialogAndWaitForManualAction, which returns without
                ' restoring them.
                If result.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return result
            End If
            Dim calendarAttachments As New List(Of Attachment)
            Dim parentMails As New List(Of Object)
            ' An attachment whose Parent is already in parentMails is skipped, so a mail with
            ' several .ics files is closed and deleted through its first attachment only.
            For Each calendarAttachment As Attachment In attachmentCalendarInMailOpened()
                If Not parentMails.Contains(calendarAttachment.Parent) Then
                    parentMails.Add(calendarAttachment.Parent)
                    calendarAttachments.Add(calendarAttachment)
                End If
            Next
            calendarAttachments.ForEach(AddressOf forceCloseWindowAndDelete)
            ' Restores what PreInit saved, removes the JALRALOR view from the default calendar,
            ' then restores registry values before the final tasks run with the unit's paths.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            jalralorManager.deleteJalralorView(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderCalendar))
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            result = My.Component.TestComplete.FinalTasks(Me.Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x8408_TestComplete_Error
            Trace.TraceError("Error : " + exception.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw exception
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Collects .ics attachments from every inspector showing a MailItem that
    ''' common.isInspectorOpened accepts; returns an empty list when none match. EndsWith here is
    ''' case-sensitive, so a name ending in ".ICS" is not collected.
    ''' </summary>
    Private Function attachmentCalendarInMailOpened() As List(Of Attachment)
        Dim listOfEmail As New List(Of Attachment)
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "getListOfMailCalendarOpened")

        For Each insp As Inspector In My.Component.ApplicationManager.Application.Inspectors
            If TypeOf insp.CurrentItem Is MailItem Then
                If common.isInspectorOpened(insp) Then
                    For Each attachment As Attachment In DirectCast(insp.CurrentItem, MailItem).Attachments
                        If attachment.DisplayName.EndsWith(".ics") Then
                            listOfEmail.Add(attachment)
                        End If
                    Next
                End If
            End If
        Next
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "getListOfMailCalendarOpened")
        Return listOfEmail
    End Function

    ''' <summary>
    ''' Closes the mail's inspector discarding unsaved changes, then deletes the mail through
    ''' jalralorManager with the "JALRALORMail408" argument; parents that are not mails are ignored.
    ''' </summary>
    Private Sub forceCloseWindowAndDelete(item As Attachment)
        If (TypeOf item.Parent Is MailItem) Then
            DirectCast(item.Parent, MailItem).GetInspector.Close(OlInspectorClose.olDiscard)
            jalralorManager.deleteCompleteItem(item.Parent, "JALRALORMail408")
        End If
    End Sub

    ''' <summary>
    ''' Closes the mail's inspector keeping its changes, unlike forceCloseWindowAndDelete, which
    ''' discards them and deletes the mail; parents that are not mails are ignored.
    ''' </summary>
    Private Sub saveAndCloseWindow(item As Attachment)
        If (TypeOf item.Parent Is MailItem) Then
            DirectCast(item.Parent, MailItem).GetInspector.Close(OlInspectorClose.olSave)
        End If
    End Sub

#End Region

#Region "Event Procedures"

#End Region

#Region "Functions"

#End Region

End Class
#Enable Warning BC42353
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
