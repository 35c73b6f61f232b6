' Runs one Outlook exercise through the plugin phases PreInit, Init, InitComplete, PreTest, Test
' and TestComplete, and any phase whose helper reports a ReadyState other than Ok stops and passes
' that state back. Setup copies a source file into the working folder, builds a tagged exercise
' folder in the Inbox, moves the mail tagged mail-11 into Sent Mail, opens it, and keeps its
' EntryID and body in fields. Test gives 100 only when an open inspector for that tagged mail
' shows a visible button labelled by the var_FromName resource inside its nested windows, and its
' body differs from the stored one. TestComplete closes those inspectors, deletes the moved mail
' by its EntryID, and restores the user parameters and registry values saved in PreInit, so the
' phases rely on fields set earlier.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

Friend Class AU7x6405
    Inherits AssignedUnitModel

#Region "Resourcemanager"
    ''' <summary>
    ''' Resource manager for this unit, which adds the account type of the default store so that the
    ''' question text can change when no account is configured. SetResource installs it as
    ''' pioResources, and the casts in PreInit, PreTest and Test depend on that.
    ''' </summary>
    Public Class ResourceManager
        Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        ''' <summary>
        ''' Stays Exchange until PreInit or PreTest overwrites it with the account type detected at
        ''' that moment.
        ''' </summary>
        Private stateAccount As Tools.Common.enuAccountType = Tools.Common.enuAccountType.Exchange

        ''' <summary>
        ''' Picks the question text from the stored account type: None selects
        ''' Html_Query_NotAccount, and any other value, including the Exchange default, selects
        ''' Html_Query.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery As String
            Get
                If DefaultStoreType = Tools.Common.enuAccountType.None Then
                    Return GetStringValue("Html_Query_NotAccount")
                Else
                    Return GetStringValue("Html_Query")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Written by PreInit and PreTest from commonTools.getCurrentAccountType, and read by
        ''' HtmlQuery and by the first check in Test.
        ''' </summary>
        Public Property DefaultStoreType As Tools.Common.enuAccountType
            Get
                Return stateAccount
            End Get
            Set(value As Tools.Common.enuAccountType)
                stateAccount = value
            End Set
        End Property

#Region "New"
        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)

            ' Call constructeur of ancestors object 
            MyBase.New(typeName, resourceAssembly)
        End Sub
#End Region

    End Class
#End Region

#Region "Global Variable"

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit, and handed back to the restore
    ''' calls in TestComplete, so the same instance has to survive from the first phase to the last.
    ''' </summary>
    Private userParams As New UserParameters
    Private jalralorManager As New JalralorFolderManager
    Private commonTools As New Tools.Common
    Private dialogBoxTools As New DialogBox
    ''' <summary>
    ''' Body of the moved mail as it was when first opened in InitComplete; getMailModified compares
    ''' each candidate against it to decide whether the user changed anything.
    ''' </summary>
    Private initBodyMail As String = String.Empty
    ''' <summary>
    ''' EntryID of the mail after it was moved to Sent Mail, set in InitComplete and used by
    ''' TestComplete to find that item again for deletion.
    ''' </summary>
    Private entryId As String

#End Region

#Region "Guid"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Property Paths"
    ''' <summary>
    ''' Shadows the base Paths with the Outlook component's Paths type, so Init, InitComplete and
    ''' TestComplete can use SourceFilePath and Workingfolder without casting each time; the setter
    ''' still stores into the base property.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            ' substitution des types  
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get

        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            ' set de MyBase.Paths
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region "PreInit"
    ''' <summary>
    ''' Checks resources, the application and open dialog boxes, saves registry and user values,
    ''' confirms the account, then shows the Inbox maximized. Any step that is not Ok ends the phase
    ''' at once and returns that state, so later steps such as saving user parameters do not run.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim tmpReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            tmpReadyState = My.Component.PreInit.initAU(Resources)
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreInit.IsValidApplication()
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreInit.IsDialogBoxClosed()
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If

            ' Saved before CommonTasks and the account check, so registry values are already
            ' recorded if a later step stops the phase; TestComplete restores them even when its
            ' own CommonTasks fails, except while waiting for a manual action.
            My.Component.PreInit.SaveRegistryValues(userParams)

            tmpReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreInit.isCorrectAccount()
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If
            ' The cast works only because SetResource put this unit's ResourceManager into
            ' pioResources.
            CType(Me.pioResources, ResourceManager).DefaultStoreType = commonTools.getCurrentAccountType
            My.Component.PreInit.SaveParamUser(userParams)

            commonTools.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            tmpReadyState = My.Component.PreInit.FinalTasks()
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return tmpReadyState
            End If

        Catch ex As WindowsApplicationException
            ' WindowsApplicationException already carries an error number, so it is rethrown
            ' unchanged; every other exception is wrapped below with this phase's number so the
            ' trace shows which step failed.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6405_PreInit_Error

            Trace.TraceError("Error : " & err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies one source file into the working folder under the name in File_DestinationName_1,
    ''' then builds the exercise folder in the Inbox, fills it from Paths and shows it. InitComplete
    ''' later clears that working folder.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim directoryInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try

            Dim tmpReadyState = My.Component.Init.CommonTasks()
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return tmpReadyState
            End If

            ' Parameters of the directoryInfos and fileInfos
            directoryInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            directoryInfos.SourceFolder = Paths.SourceFilePath
            directoryInfos.DestinationFolder = Paths.Workingfolder
            ' Source and destination names come from the resources File_SourceName_1 and
            ' File_DestinationName_1; this is the only file added to the list, so only one file is
            ' copied.
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            directoryInfos.FileInfosList.Add(fileInfos)

            ' copying the file
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(directoryInfos, False)

            ' The folder returned here is passed straight to createJalralorItems and
            ' displayFolder; InitComplete finds it again through getJalralorExerciseFolder rather
            ' than through a field.
            jalralorFolder = jalralorManager.createJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            jalralorManager.createJalralorItems(jalralorFolder, Paths)
            commonTools.displayFolder(jalralorFolder)

            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6405_Init_Error

            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw err
        Finally
            directoryInfos = Nothing
            fileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Gets the mail tagged mail-11 from the exercise folder, moves it to Sent Mail, opens it, and
    ''' records the EntryID and starting body that Test and TestComplete rely on.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            Dim tmpReadyState = My.Component.InitComplete.CommonTasks()
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return tmpReadyState
            End If

            Dim jalralorFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            ' The result is used without a null check, so a folder with no item tagged mail-11
            ' makes Move fail, and that failure is wrapped with the InitComplete error number.
            Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem = jalralorManager.getObjectTaggedFromFolder("mail-11", jalralorFolder)

            ' Activate the MailItem
            Dim newMail As Microsoft.Office.Interop.Outlook.MailItem = mailItem.Move(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail))
            ' The item returned by Move, not the original mailItem, is kept, and its EntryID is
            ' what TestComplete passes to GetItemFromID.
            entryId = newMail.EntryID
            ' Display opens the inspector and Activate brings it to the front;
            ' getListHwndInspectors later finds this window by the mail-11 tag.
            newMail.GetInspector.Display()
            newMail.GetInspector.Activate()
            ' Read after the inspector opens, so the baseline is the body as the user first sees
            ' it in the opened mail.
            initBodyMail = newMail.Body

            ' The files copied by Init are removed here, after createJalralorItems has built the
            ' items from Paths.
            commonTools.emptyTheFolder(Paths.Workingfolder)

            tmpReadyState = My.Component.InitComplete.FinalTasks()
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return tmpReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6405_InitComplete_Error

            Trace.TraceError("Error : " & err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Checks that an explorer exists and that the tagged mail is open in an inspector, then reads
    ''' the account type again so that Test and HtmlQuery use the account current at test time.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Try
            Dim tmpReadyState = My.Component.PreTest.CommonTasks()
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreTest.hasExplorer()
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If

            ' Looks up the mail-11 item through the open inspectors, not the exercise folder;
            ' isObjectOpened decides whether its result counts as open.
            mailItem = commonTools.getObjectTaggedFromInspector("mail-11", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)

            tmpReadyState = My.Component.PreTest.isObjectOpened(mailItem)
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return tmpReadyState
            End If
            ' Get the default Store (PST, Exchange)
            CType(Me.pioResources, ResourceManager).DefaultStoreType = commonTools.getCurrentAccountType

            My.Component.ApplicationManager.Activate(False)

            tmpReadyState = My.Component.PreTest.FinalTasks()
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return tmpReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6405_PreTest_Error

            Trace.TraceError("Error : " & err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Always returns an Ok ready state, and the outcome goes only into result. For example, with
    ''' an Exchange account and one tagged inspector whose button is visible but whose body equals
    ''' initBodyMail, the third check sets Score 0 with Html_Response_B.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Get the default Store (PST, Exchange)
            If CType(Me.pioResources, ResourceManager).DefaultStoreType = Tools.Common.enuAccountType.None Then
                result.Score = 0
                result.Message = Me.pioResources.GetStringValue("Html_Response_A_NotAccount")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' An empty list means no tagged inspector reached the visible button within the
            ' polling limits, which is scored 0 with Html_Response_A.
            Dim listHwndMail = getListHwndMail()
            If listHwndMail.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            Dim mailModified = getMailModified(listHwndMail)
            If mailModified Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Brings the first modified mail's inspector to the front before the result is filled
            ' in.
            mailModified.GetInspector.Activate()

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6405_Test_Error

            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cleans up after the test: discards every open tagged mail inspector, deletes the mail moved
    ''' in InitComplete, and restores user parameters and registry values before the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try
            Dim tmpReadyState = My.Component.TestComplete.CommonTasks()
            If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' When the state asks to wait for a manual action, nothing is restored before
                ' returning; every other failed state restores the registry values first.
                If tmpReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If
                Return tmpReadyState
            End If

            Dim listHwndInspectors = getListHwndInspectors()
            ' Each entry is the two-element array from getListHwndInspectors, and index 1 holds
            ' the MailItem whose inspector is closed with olDiscard, so unsaved edits are dropped.
            For Each data As Object In listHwndInspectors
                If commonTools.isInspectorOpened(DirectCast(DirectCast(data, Array).GetValue(1), Microsoft.Office.Interop.Outlook.MailItem).GetInspector) Then
                    DirectCast(DirectCast(data, Array).GetValue(1), Microsoft.Office.Interop.Outlook.MailItem).GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                End If
            Next

            Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(entryId)
            ' GetItemFromID uses the EntryID kept in InitComplete; the delete happens only when an
            ' item comes back.
            If mailItem IsNot Nothing Then jalralorManager.deleteCompleteItem(mailItem, "JALRALORMail405")

            My.Component.TestComplete.RestoreParamUser(userParams)
            My.Component.TestComplete.RestoreRegistryValues(userParams)

            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6405_TestComplete_Error

            Trace.TraceError("Error : " & err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "List Of Hwnd Window"

    ''' <summary>
    ''' Returns one two-element array per open inspector that shows a mail item tagged mail-11:
    ''' index 0 is the foreground window handle and index 1 is the MailItem. A new mail item is
    ''' created on each pass only so its class property can be compared with the inspector's current
    ''' item.
    ''' </summary>
    Private Function getListHwndInspectors() As List(Of Object)
        Dim listHwndInspectors As New List(Of Object)

        TraceHelp.DebutTrace(Me.GetType().ToString, "getListHwndInspectors")

        Try
            Dim item As Object
            Dim insp As Microsoft.Office.Interop.Outlook.Inspector
            For Each insp In My.Component.ApplicationManager.Application.Inspectors
                item = My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
                If commonTools.getClassProperty(insp.CurrentItem).Contains(commonTools.getClassProperty(item)) AndAlso (jalralorManager.isInspectorTagged(insp, "mail-11")) Then
                    ' Activating first makes this inspector the foreground window, so
                    ' getForegroundHwnd on the next lines returns this inspector's handle and not
                    ' the one handled before.
                    insp.Activate()
                    ' Dim data(1) creates indexes 0 and 1, matching the GetValue(0) and
                    ' GetValue(1) calls in getListHwndMail, getMailModified and TestComplete.
                    Dim data(1) As Object
                    data(0) = dialogBoxTools.getForegroundHwnd
                    data(1) = CType(insp.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
                    listHwndInspectors.Add(data)
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "getListHwndInspectors")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du getListHwndInspectors de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6405_getListHwndInspectors_Error

            Trace.TraceError("Error : " & err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "getListHwndInspectors")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "getListHwndInspectors")
        Return listHwndInspectors
    End Function

    ''' <summary>
    ''' Keeps the inspector pairs where a chain of child windows can be found: AfxWndW under the
    ''' inspector, AfxWndW under that, a dialog of class #32770, and in it a visible Button whose
    ''' text is the var_FromName resource. A missing level skips the rest for that inspector.
    ''' </summary>
    Private Function getListHwndMail() As List(Of Object)
        Dim listHwndMail As New List(Of Object)
        Dim listHwndInspector As New List(Of Object)
        Dim hwndWinMailItem As IntPtr
        Dim hwndWinDocument As IntPtr
        Dim hwndWinDialog As IntPtr
        Dim hwndButton As IntPtr

        TraceHelp.DebutTrace(Me.GetType().ToString, "getListHwndMail")

        Try
            listHwndInspector = getListHwndInspectors()

            For Each data As Object In listHwndInspector
                ' Find the window classname = "AfxWndW" of the mailitem
                Dim cpt = 1
                ' Polls up to 30 times with a 100 ms sleep after each miss, so one level waits
                ' about 3 seconds at most; with all four levels found only on their last try, one
                ' inspector can take about 12 seconds plus the final 500 ms.
                Do
                    hwndWinMailItem = dialogBoxTools.findHwndWindowEx(DirectCast(data, Array).GetValue(0), "", "AfxWndW")
                    If hwndWinMailItem.ToInt32 = 0 Then
                        Threading.Thread.Sleep(100)
                    Else
                        Exit Do
                    End If
                    cpt += 1
                Loop Until cpt > 30

                If hwndWinMailItem.ToInt32 <> 0 Then
                    ' Find the window classname = " AfxWndW" of the Document
                    Dim cpt2 = 1
                    Do
                        ' Searches under the handle just found, not the inspector, so the second
                        ' AfxWndW must be nested inside the first.
                        hwndWinDocument = dialogBoxTools.findHwndWindowEx(hwndWinMailItem, "", "AfxWndW")
                        If hwndWinDocument.ToInt32 = 0 Then
                            Threading.Thread.Sleep(100)
                        Else
                            Exit Do
                        End If
                        cpt2 += 1
                    Loop Until cpt2 > 30

                    If hwndWinDocument.ToInt32 <> 0 Then
                        ' Find the window classname = "#32770" of the dialog
                        Dim cpt3 = 1
                        Do
                            hwndWinDialog = dialogBoxTools.findHwndWindowEx(hwndWinDocument, "", "#32770")
                            If hwndWinDialog.ToInt32 = 0 Then
                                Threading.Thread.Sleep(100)
                            Else
                                Exit Do
                            End If
                            cpt3 += 1
                        Loop Until cpt3 > 30

                        If hwndWinDialog.ToInt32 <> 0 Then
                            ' Find the window classname = "Button" of the dialog
                            Dim cpt4 = 1
                            Do
                                ' Unlike the earlier levels, this search also matches the window
                                ' text, using the localized var_FromName string from the unit
                                ' resources.
                                hwndButton = dialogBoxTools.findHwndWindowEx(hwndWinDialog, My.Component.Resources.AuResources.GetStringValue("var_FromName"), "Button")
                                If hwndButton.ToInt32 = 0 Then
                                    Threading.Thread.Sleep(100)
                                Else
                                    Exit Do
                                End If
                                cpt4 += 1
                            Loop Until cpt4 > 30

                            ' A button that exists but is hidden does not count, so that inspector
                            ' is not added.
                            If hwndButton.ToInt32 <> 0 AndAlso (hwndButton.ToInt32 <> 0 And dialogBoxTools.IsWindowVisibleHwnd(hwndButton)) Then
                                Threading.Thread.Sleep(500)
                                listHwndMail.Add(data)
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "getListHwndMail")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du getListHwndMail de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6405_getListHwndMail_Error

            Trace.TraceError("Error : " & err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "getListHwndMail")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "getListHwndMail")
        Return listHwndMail

    End Function

#End Region

#Region "Get Mail Modified"

    ''' <summary>
    ''' Returns the first mail in the list whose Body differs from initBodyMail, and Nothing when
    ''' the list is empty or every body is identical. For example, with two pairs where only the
    ''' second mail was edited, the second MailItem is returned.
    ''' </summary>
    Private Function getMailModified(ByVal list As List(Of Object)) As Microsoft.Office.Interop.Outlook.MailItem
        Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "getMailModified")

        Try
            For Each data As Object In list
                mailItem = DirectCast(data, Array).GetValue(1)
                If mailItem.Body <> initBodyMail Then Return mailItem
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "getMailModified")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du getMailModified de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6405_getMailModified_Error

            Trace.TraceError("Error : " & err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "getMailModified")
            Throw err
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "getMailModified")
        Return Nothing
    End Function

#End Region

#Region "SetResource"
    ''' <summary>
    ''' Installs the nested ResourceManager, named after this class, as pioResources; the casts to
    ''' ResourceManager in PreInit, PreTest and Test fail unless this runs first.
    ''' </summary>
    Public Overrides Sub SetResource(resourceAssembly As System.Reflection.Assembly)
        Me.pioResources = New ResourceManager(Me.GetType().Name, resourceAssembly)
    End Sub
#End Region

#Region "Enu"
    ''' <summary>Liste des numéros d'erreurs utilisés dans AU7x6405</summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase and helper wraps unexpected exceptions with its own number, so a logged error
        ''' tells which step failed.
        ''' </summary>
        AU7x6405_PreInit_Error = 42506451
        AU7x6405_Init_Error = 42506452
        AU7x6405_InitComplete_Error = 42506453
        AU7x6405_PreTest_Error = 42506454
        AU7x6405_Test_Error = 42506455
        AU7x6405_TestComplete_Error = 42506456
        AU7x6405_getListHwndInspectors_Error = 42506705
        AU7x6405_getListHwndMail_Error = 42506708
        AU7x6405_getMailModified_Error = 42506712
    End Enum
#End Region

End Class
