' Stand-in for Word's object model (Microsoft.Office.Interop.Word): Word can't run here. The
' application holds its documents in memory; creating one starts the stand-in Word process
' (WINWORD, stubs/Office/Process) of its version, Quit ends it. One stand-in serves Word 2013
' (15.0) and Word 2016 (16.0).
Imports System.Runtime.InteropServices
Imports Microsoft.Office.StandIn

Namespace Global.Microsoft.Office.Interop.Word

    ''' <summary>
    ''' Word's application. The running instances are kept in Running, as Windows' running object
    ''' table keeps them, so that the learner's work can be done on the same objects.
    ''' </summary>
    <ProgId("Word.Application")>
    Public Class _Application
        Implements Microsoft.Office.Core.ICommandBarsOwner

        Private Shared ReadOnly pioRunning As New List(Of Application)
        Private ReadOnly pioVersion As String
        Private pioProcess As Process
        Private pioBusyUntil As DateTime = DateTime.MinValue
        Private pioActiveDocument As Document

        ''' <summary>The instances created and not quit, the last created last.</summary>
        Public Shared ReadOnly Property Running As List(Of Application)
            Get
                SyncLock pioRunning
                    Return New List(Of Application)(pioRunning)
                End SyncLock
            End Get
        End Property

        ''' <summary>Word of the Office installed here (OFFICE_VERSION, by default 16.0).</summary>
        Protected Sub New()
            Me.New(If(Environment.GetEnvironmentVariable("OFFICE_VERSION"), "16.0"))
        End Sub

        Protected Sub New(ByVal version As String)
            pioVersion = version
            Documents = New Documents(DirectCast(Me, Application))
            Options = New Options(DirectCast(Me, Application))
            Windows = New Windows(DirectCast(Me, Application))
            CommandBars = New Microsoft.Office.Core.CommandBars(Me)
            pioProcess = OfficeProcess.Start("WINWORD", "Word", version)
            SyncLock pioRunning
                pioRunning.Add(DirectCast(Me, Application))
            End SyncLock
        End Sub

        Public ReadOnly Property Version As String
            Get
                Return pioVersion
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return "Microsoft Word"
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return DirectCast(Me, Application)
            End Get
        End Property

        ''' <summary>Refuses calls while a modal dialog is open, as Word does (RPC_E_CALL_REJECTED).</summary>
        Friend Sub CheckNotBusy()
            If DateTime.Now < pioBusyUntil Then Throw New COMException("Call was rejected by callee.", &H80010001)
        End Sub

        Friend Sub SetBusy(ByVal timeOut As Integer)
            pioBusyUntil = DateTime.Now.AddMilliseconds(timeOut)
        End Sub

        Private pioDocuments As Documents
        Public Property Documents As Documents
            Get
                CheckNotBusy()
                Return pioDocuments
            End Get
            Private Set(value As Documents)
                pioDocuments = value
            End Set
        End Property

        Public ReadOnly Property Options As Options
        Public ReadOnly Property Windows As Windows
        Public ReadOnly Property MailingLabel As New MailingLabel
        Public ReadOnly Property Dialogs As New Dialogs(DirectCast(Me, Application))
        Public ReadOnly Property TaskPanes As New TaskPanes
        Public ReadOnly Property Templates As New Templates
        Public ReadOnly Property CommandBars As Microsoft.Office.Core.CommandBars
        Public ReadOnly Property LanguageSettings As New Microsoft.Office.Core.LanguageSettings
        Public ReadOnly Property RecentFiles As New RecentFiles
        Public Property DisplayDocumentInformationPanel As Boolean
        Public Property ShowStylePreviews As Boolean
        ''' <summary>The folder that a file named without its folder is opened from.</summary>
        Friend OpenDirectory As String
        Public Sub ChangeFileOpenDirectory(ByVal Path As String)
            OpenDirectory = Path
        End Sub
        Public Property ShowVisualBasicEditor As Boolean
        ''' <summary>
        ''' Does nothing here, unlike Word, which clears the list of words the spelling check was
        ''' told to ignore.
        ''' </summary>
        Public Sub ResetIgnoreAll()
        End Sub
        Public Property Visible As Boolean
        Public Property ScreenUpdating As Boolean = True
        Public Property WindowState As WdWindowState = WdWindowState.wdWindowStateNormal
        Public Property UserName As String = ""
        Public Property UserInitials As String = ""
        Public Property UserAddress As String = ""
        Public Property Caption As String = "Word"

        Public ReadOnly Property ActiveDocument As Document
            Get
                CheckNotBusy()
                If pioActiveDocument Is Nothing OrElse Not pioDocuments.Contains(pioActiveDocument) Then
                    If pioDocuments.Count = 0 Then Throw New COMException("This command is not available because no document is open.", &H800A1098)
                    pioActiveDocument = pioDocuments(pioDocuments.Count)
                End If
                Return pioActiveDocument
            End Get
        End Property

        Friend Sub SetActive(ByVal document As Document)
            pioActiveDocument = document
        End Sub

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return ActiveDocument.ActiveWindow
            End Get
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return ActiveDocument.ActiveWindow.Selection
            End Get
        End Property

        Public Sub Activate()
        End Sub

        Public Property PrintPreview As Boolean

#Region "Ribbon commands"
        Private Sub ExecuteMso(ByVal idMso As String) Implements Microsoft.Office.Core.ICommandBarsOwner.ExecuteMso
            Select Case idMso
                Case "PrintPreviewClose"
                    PrintPreview = False
                Case "ReplaceDialog"
                    ' The Find and Replace box: no window opens here.
                Case Else
                    Throw New COMException("The control '" & idMso & "' is not available.", &H80004005)
            End Select
        End Sub

        Private Function GetPressedMso(ByVal idMso As String) As Boolean Implements Microsoft.Office.Core.ICommandBarsOwner.GetPressedMso
            ' Always False, whatever the control, where Word reports whether the toggle control is
            ' pressed.
            Return False
        End Function

        ''' <summary>Undo is enabled once the active document has changed since it was opened or saved.</summary>
        Private Function GetEnabledMso(ByVal idMso As String) As Boolean Implements Microsoft.Office.Core.ICommandBarsOwner.GetEnabledMso
            If idMso = "Undo" Then Return pioDocuments.Count > 0 AndAlso Not ActiveDocument.Saved
            Return True
        End Function

        Private Sub ExecuteControl(ByVal control As Microsoft.Office.Core.CommandBarControl) Implements Microsoft.Office.Core.ICommandBarsOwner.ExecuteControl
        End Sub
#End Region

        ''' <summary>Closes the documents without saving and ends the Word process.</summary>
        Public Sub Quit(Optional ByRef SaveChanges As Object = Nothing, Optional ByRef OriginalFormat As Object = Nothing, Optional ByRef RouteDocument As Object = Nothing)
            ' SaveChanges is handed on to each document's Close, but OriginalFormat and
            ' RouteDocument are ignored, while Word uses them when it saves.
            For Each document As Document In pioDocuments.ToArray()
                document.Close(SaveChanges)
            Next
            SyncLock pioRunning
                pioRunning.Remove(DirectCast(Me, Application))
            End SyncLock
            If pioProcess IsNot Nothing AndAlso Not pioProcess.HasExited Then
                pioProcess.Kill()
                pioProcess.WaitForExit(5000)
            End If
        End Sub

    End Class

    ''' <summary>Word's application (the interop's _Application); New starts Word of this machine's Office.</summary>
    <ProgId("Word.Application")>
    Public Class Application
        Inherits _Application
        Public Sub New()
            MyBase.New()
        End Sub
        Protected Sub New(ByVal version As String)
            MyBase.New(version)
        End Sub
    End Class

    <ProgId("Word.Application")>
    Public Class ApplicationClass
        Inherits Application
        Public Sub New()
            MyBase.New()
        End Sub
        Protected Sub New(ByVal version As String)
            MyBase.New(version)
        End Sub
    End Class

    ''' <summary>Word 2013.</summary>
    <ProgId("Word.Application.15")>
    Public Class Application15
        Inherits ApplicationClass
        Public Sub New()
            MyBase.New("15.0")
        End Sub
    End Class

    ''' <summary>Word 2016.</summary>
    <ProgId("Word.Application.16")>
    Public Class Application16
        Inherits ApplicationClass
        Public Sub New()
            MyBase.New("16.0")
        End Sub
    End Class

    Public Class Documents
        Implements IEnumerable

        Private ReadOnly pioApplication As Application
        Private ReadOnly pioList As New List(Of Document)

        Friend Sub New(ByVal application As Application)
            pioApplication = application
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioList.Count
            End Get
        End Property

        ''' <summary>By position (from 1) or by name.</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As Document
            Get
                If TypeOf index Is String Then
                    Dim found As Document = pioList.FirstOrDefault(Function(d) String.Equals(d.Name, CStr(index), StringComparison.OrdinalIgnoreCase) OrElse String.Equals(d.FullName, CStr(index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("The requested member of the collection does not exist.", &H800A1735)
                    Return found
                End If
                ' A position outside 1 to Count raises the list's ArgumentOutOfRangeException
                ' here, where Word raises a COMException saying that the requested member does not
                ' exist.
                Return pioList(CInt(index) - 1)
            End Get
        End Property

        Friend Function Contains(ByVal document As Document) As Boolean
            Return pioList.Contains(document)
        End Function

        Friend Function ToArray() As Document()
            Return pioList.ToArray()
        End Function

        Friend Sub Remove(ByVal document As Document)
            pioList.Remove(document)
        End Sub

        ''' <summary>Opens a file: it must exist; a file saved by this stand-in gives back its state.</summary>
        Public Function Open(ByRef FileName As Object, Optional ByRef ConfirmConversions As Object = Nothing, Optional ByRef [ReadOnly] As Object = Nothing,
                             Optional ByRef AddToRecentFiles As Object = Nothing, Optional ByRef PasswordDocument As Object = Nothing, Optional ByRef PasswordTemplate As Object = Nothing,
                             Optional ByRef Revert As Object = Nothing, Optional ByRef WritePasswordDocument As Object = Nothing, Optional ByRef WritePasswordTemplate As Object = Nothing,
                             Optional ByRef Format As Object = Nothing, Optional ByRef Encoding As Object = Nothing, Optional ByRef Visible As Object = Nothing,
                             Optional ByRef OpenAndRepair As Object = Nothing, Optional ByRef DocumentDirection As Object = Nothing, Optional ByRef NoEncodingDialog As Object = Nothing,
                             Optional ByRef XMLTransform As Object = Nothing) As Document
            Dim file As String = Path.GetFullPath(If(pioApplication.OpenDirectory Is Nothing, CStr(FileName), Path.Combine(pioApplication.OpenDirectory, CStr(FileName))))
            If Not IO.File.Exists(file) Then Throw New COMException("Sorry, we couldn't find your file. " & file, &H800A13E9)
            Dim opened As Document = pioList.FirstOrDefault(Function(d) String.Equals(d.FullName, file, StringComparison.OrdinalIgnoreCase))
            If opened IsNot Nothing Then Return opened
            Dim document As New Document(pioApplication, file)
            document.Load(file)
            Add(document)
            If Not Given(AddToRecentFiles) OrElse CBool(AddToRecentFiles) Then
                pioApplication.RecentFiles.List.Add(New RecentFile With {.Name = IO.Path.GetFileName(file), .Path = IO.Path.GetDirectoryName(file), .Owner = pioApplication.RecentFiles})
            End If
            Return document
        End Function

        ''' <summary>A new document, from a template saved by this stand-in when one is named.</summary>
        Public Function Add(Optional ByRef Template As Object = Nothing, Optional ByRef NewTemplate As Object = Nothing, Optional ByRef DocumentType As Object = Nothing, Optional ByRef Visible As Object = Nothing) As Document
            Dim document As New Document(pioApplication, Nothing)
            If Given(Template) AndAlso TypeOf Template Is String AndAlso IO.File.Exists(CStr(Template)) Then
                document.Load(CStr(Template))
                document.AttachedTemplate = New Template(CStr(Template))
            End If
            Add(document)
            Return document
        End Function

        Private Sub Add(ByVal document As Document)
            pioList.Add(document)
            pioApplication.SetActive(document)
        End Sub

        Public Sub Close(Optional ByRef SaveChanges As Object = Nothing, Optional ByRef OriginalFormat As Object = Nothing, Optional ByRef RouteDocument As Object = Nothing)
            For Each document As Document In pioList.ToArray()
                document.Close(SaveChanges)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioList.ToList().GetEnumerator()
        End Function

    End Class

    Public Class Options
        Private ReadOnly pioApplication As Application
        Private ReadOnly pioPaths As New Dictionary(Of WdDefaultFilePath, String)

        Friend Sub New(ByVal application As Application)
            pioApplication = application
        End Sub

        Public Property DefaultFilePath(ByVal Path As WdDefaultFilePath) As String
            Get
                Dim value As String = Nothing
                If pioPaths.TryGetValue(Path, value) Then Return value
                If Path = WdDefaultFilePath.wdDocumentsPath Then Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates")
            End Get
            Set(value As String)
                pioPaths(Path) = value
            End Set
        End Property

        Public Property WarnBeforeSavingPrintingSendingMarkup As Boolean
        Public Property SaveInterval As Integer = 10
        Public Property CheckSpellingAsYouType As Boolean = True
        Public Property CheckGrammarAsYouType As Boolean = True
        Public Property MeasurementUnit As WdMeasurementUnits = WdMeasurementUnits.wdCentimeters
        Public Property ReplaceSelection As Boolean = True
    End Class

    Public Class MailingLabel
        Public Property DefaultLabelName As String = ""
    End Class

    Public Class Template
        Public Sub New(ByVal fullName As String)
            Me.FullName = fullName
        End Sub
        Public ReadOnly Property FullName As String
        Public ReadOnly Property BuildingBlockEntries As New BuildingBlockEntries
        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(FullName)
            End Get
        End Property
        Public ReadOnly Property Path As String
            Get
                Return IO.Path.GetDirectoryName(FullName)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Indexed from 0 as a List, while Word's Templates collection counts from 1.
    ''' </summary>
    Public Class Templates
        Inherits List(Of Template)
    End Class

    Public Class TaskPane
        Public Property Visible As Boolean
    End Class

    Public Class TaskPanes
        Private ReadOnly pioPanes As New Dictionary(Of WdTaskPanes, TaskPane)
        Default Public ReadOnly Property Item(ByVal Index As WdTaskPanes) As TaskPane
            Get
                If Not pioPanes.ContainsKey(Index) Then pioPanes(Index) = New TaskPane
                Return pioPanes(Index)
            End Get
        End Property
    End Class

    ''' <summary>Word's built-in dialog boxes.</summary>
    Public Class Dialogs
        Private ReadOnly pioApplication As Application
        Friend Sub New(ByVal application As Application)
            pioApplication = application
        End Sub
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Dialog
            Get
                ' Index is ignored: each call gives a new Dialog for the same application, where
                ' Word gives the built-in dialog that the index names.
                Return New Dialog(pioApplication)
            End Get
        End Property
    End Class

    Public Class Dialog
        Private ReadOnly pioApplication As Application
        Friend Sub New(ByVal application As Application)
            pioApplication = application
        End Sub
        ''' <summary>
        ''' Shows the dialog; it closes itself after TimeOut milliseconds. While it is open, Word
        ''' refuses the other callers' calls.
        ''' </summary>
        Public Function Show(Optional ByRef TimeOut As Object = Nothing) As Integer
            ' Without TimeOut the wait is 0, so Show returns at once and no calls are refused,
            ' whereas Word keeps the dialog open until the user closes it.
            Dim wait As Integer = If(Given(TimeOut), CInt(TimeOut), 0)
            pioApplication.SetBusy(wait)
            Threading.Thread.Sleep(wait)
            ' Always -1, Word's value for the OK button, whereas Word returns the value of
            ' whichever button closed the dialog.
            Return -1
        End Function
    End Class

    Public Class Windows
        Implements IEnumerable
        Private ReadOnly pioApplication As Application
        Friend Sub New(ByVal application As Application)
            pioApplication = application
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return pioApplication.Documents.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As Window
            Get
                Return pioApplication.Documents(Index).ActiveWindow
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioApplication.Documents.ToArray().Select(Function(d) d.ActiveWindow).GetEnumerator()
        End Function
    End Class

    Public Class Window
        Public Sub New(ByVal document As Document)
            Me.Document = document
            Selection = New Selection(document)
        End Sub
        Public ReadOnly Property Document As Document
        Public ReadOnly Property View As New View
        Public ReadOnly Property Selection As Selection
        Public Property DisplayScreenTips As Boolean = True
        Public Property DisplayVerticalScrollBar As Boolean = True
        Public Property DisplayRulers As Boolean
        Public Property WindowState As WdWindowState
        Public Property Caption As String
        Public ReadOnly Property Panes As New List(Of Pane) From {New Pane(Me)}
        Public ReadOnly Property ActivePane As Pane
            Get
                Return Panes(0)
            End Get
        End Property
        Public Sub Activate()
            Document.Activate()
        End Sub
        ''' <summary>
        ''' SmallScroll and PageScroll have empty bodies and move nothing, unlike Word, which
        ''' scrolls the window.
        ''' </summary>
        Public Sub SmallScroll(Optional ByRef Down As Object = Nothing, Optional ByRef Up As Object = Nothing, Optional ByRef ToRight As Object = Nothing, Optional ByRef ToLeft As Object = Nothing)
        End Sub
        Public Sub PageScroll(Optional ByRef Down As Object = Nothing, Optional ByRef Up As Object = Nothing)
        End Sub
    End Class

    Public Class Pane
        Private ReadOnly pioWindow As Window
        Friend Sub New(ByVal window As Window)
            pioWindow = window
        End Sub
        Public ReadOnly Property View As View
            Get
                Return pioWindow.View
            End Get
        End Property
        Public Property DisplayRulers As Boolean
            Get
                Return pioWindow.DisplayRulers
            End Get
            Set(value As Boolean)
                pioWindow.DisplayRulers = value
            End Set
        End Property
    End Class

    Public Class View
        Public Property Type As WdViewType = WdViewType.wdPrintView
        Public ReadOnly Property Zoom As New Zoom
        Public Property ShowPicturePlaceHolders As Boolean
        Public Property Magnifier As Boolean
        Public Property ShowAll As Boolean
        Public Property ShowFieldCodes As Boolean
        Public Property SeekView As WdSeekView
        Public Property Draft As Boolean
        Public Property ShowTabs As Boolean
        Public Property ShowSpaces As Boolean
        Public Property ShowParagraphs As Boolean
        Public Property ShowObjectAnchors As Boolean
        Public Property ShowHyphens As Boolean
        Public Property ShowHiddenText As Boolean
        Public Property TableGridlines As Boolean = True
        Public Property DisplayPageBoundaries As Boolean = True
    End Class

    Public Class Zoom
        Public Property Percentage As Integer = 100
        Public Property PageFit As WdPageFit = WdPageFit.wdPageFitNone
        Public Property PageColumns As Integer = 1
    End Class

End Namespace
