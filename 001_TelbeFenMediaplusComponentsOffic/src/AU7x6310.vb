' Runs an Outlook notes exercise as an assigned unit through the base class's phase methods:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the environment,
' saves the user's settings and opens the default Notes folder. Init and InitComplete rebuild the
' exercise folder under Notes, apply the JALRALOR view and add three tagged notes. PreTest checks
' that the user is on that folder and view, and Test scores how the icon view is arranged and
' sorted. TestComplete restores the saved settings and removes the view and the folders.
' userParameters carries the saved values from PreInit to TestComplete, and every phase wraps
' unexpected exceptions in a WindowsApplicationException that carries that phase's error number.
Imports System.Dynamic
Imports System.Linq
Imports System
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component.Resources
Imports Microsoft.Office


Friend Class AU7x6310
    Inherits AssignedUnitModel
#Region "Attributes"
    ''' <summary>
    ''' Shared between the first and last phases. PreInit fills it through SaveRegistryValues and
    ''' SaveParamUser, and TestComplete reads it back through RestoreParamUser and
    ''' RestoreRegistryValues. The same instance must live for the whole run, or the saved values
    ''' are lost before they can be restored.
    ''' </summary>
    Private userParameters As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Creates, finds, views and deletes the exercise folder under the default Notes folder. Init,
    ''' InitComplete, PreTest and TestComplete all use it, and each passes olFolderNotes so they all
    ''' work on the same location.
    ''' </summary>
    Private jalralorManager As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.JalralorFolderManager
    ''' <summary>
    ''' Used only to bring Outlook content on screen: the maximized Notes explorer in PreInit and
    ''' the new exercise folder in Init.
    ''' </summary>
    Private common As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.Common
    ''' <summary>
    ''' Used only once, to arrange the note icons after InitComplete has added its three notes.
    ''' </summary>
    Private dialogBox As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.DialogBox
#End Region

    'enumeration qui répertorie tous les numeros d'erreur
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Only this member has an explicit value; the rest count up by one, so Init_Error is
        ''' 2224448 and TestComplete_Error is 2224452. Each phase's generic catch puts its own
        ''' member into ErrorNumber.
        ''' </summary>
        AU7x5310_PreInit_Error = 2224447
        AU7x5310_Init_Error
        AU7x5310_InitComplete_Error
        AU7x5310_PreTest_Error
        AU7x5310_Test_Error
        AU7x5310_TestComplete_Error
    End Enum

#Region " ENUMERATION"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim _Guid As System.Guid
            Return _Guid
        End Get
    End Property
#End Region

#Region "PROPERTIES"
    ''' <summary>
    ''' Re-types the base Paths as Component.Paths with DirectCast, which throws
    ''' InvalidCastException if the base holds any other type. The setter writes straight to the
    ''' base, so both views always share one value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region "METHODS"
    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first ReadyState that is not Ok. The base
    ''' PreInit is reached only when every step succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim ReadyState As ReadyState

            ' Registry values are saved only after the first three checks pass, and user
            ' parameters only after the account check. An early return therefore leaves nothing
            ' saved for TestComplete to restore.
            ReadyState = My.Component.PreInit.initAU(Resources)
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return ReadyState
            ReadyState = My.Component.PreInit.IsValidApplication()
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return ReadyState
            ReadyState = My.Component.PreInit.IsDialogBoxClosed()
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return ReadyState

            My.Component.PreInit.SaveRegistryValues(userParameters)

            ReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return ReadyState
            ReadyState = My.Component.PreInit.isCorrectAccount()
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return ReadyState
            My.Component.PreInit.SaveParamUser(userParameters)
            ' Opens the default Notes folder maximized. PreTest later requires an active explorer
            ' that shows note items.
            common.displayExplorer(Interop.Outlook.OlDefaultFolders.olFolderNotes, Interop.Outlook.OlWindowState.olMaximized)

            ReadyState = My.Component.PreInit.FinalTasks()
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5310_PreInit_Error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when FinalTasks returned Ok, so the phase result comes from the base class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Replaces any earlier exercise folder under Notes with a fresh one and shows it in the
    ''' explorer.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim _requiredFiles As FileInfos = Nothing
        Dim _requiredFolders As FolderInfos = Nothing
        Dim iFolder As Interop.Outlook.MAPIFolder = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            Dim ReadyState As ReadyState

            ReadyState = My.Component.Init.CommonTasks()
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return ReadyState
            End If

            _requiredFolders = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            _requiredFolders.SourceFolder = Me.Paths.SourceFilePath
            _requiredFolders.DestinationFolder = Me.Paths.Workingfolder
            ' Deletes before it creates, so folders and notes from an earlier run are gone. The
            ' three notes added in InitComplete are then the new folder's only content.
            jalralorManager.deleteJalralorExerciceFolders(Interop.Outlook.OlDefaultFolders.olFolderNotes)
            iFolder = jalralorManager.createJalralorExerciseFolder(Interop.Outlook.OlDefaultFolders.olFolderNotes)
            ' Displaying the folder makes it the explorer's current folder. PreTest's
            ' isFolderActive check and the view step in InitComplete both depend on that.
            common.displayFolder(iFolder)
            My.Component.Init.FinalTasks()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5310_Init_Error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newEx
        Finally
            ' The Finally block runs on success, on an early return and on an exception, and it
            ' clears both locals on every path.
            _requiredFolders = Nothing
            _requiredFiles = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Applies the JALRALOR view and adds three notes to the exercise folder. It fails if the
    ''' folder created in Init cannot be found.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As Interop.Outlook.MAPIFolder = Nothing
        Dim readyState As ReadyState
        Dim myNoteItem1 As Interop.Outlook.NoteItem = Nothing
        Dim myNoteItem2 As Interop.Outlook.NoteItem = Nothing
        Dim myNoteItem3 As Interop.Outlook.NoteItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            readyState = My.Component.InitComplete.CommonTasks()
            If (readyState.ReadyState <> readyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return readyState
            End If
            ' The view below is applied to ActiveExplorer.CurrentFolder rather than to
            ' jalralorFolder, so it relies on Init having already displayed the exercise
            ' folder in the explorer.
            jalralorFolder = jalralorManager.getJalralorExerciseFolder(Interop.Outlook.OlDefaultFolders.olFolderNotes)

            'Apply the update view on JALRALOR folder
            jalralorManager.applyFolderView("JALRALOR", ApplicationManager.Application.ActiveExplorer.CurrentFolder, Tools.JalralorFolderManager.viewType.noteView, Tools.JalralorFolderManager.sort.byObject, True)

            'Ajoute note 1
            myNoteItem1 = jalralorFolder.Items.Add(Interop.Outlook.OlItemType.olNoteItem)
            ' Each note's body comes from a resource key, var_contentnote1 to var_contentnote3.
            ' The three notes differ only in that key and in the number at the end of their tag.
            myNoteItem1.Body = My.Component.Resources.AuResources.GetStringValue("var_contentnote1")
            ' This adds a text user property named JALRALOR to the note.
            myNoteItem1.ItemProperties.Add("JALRALOR", Interop.Outlook.OlUserPropertyType.olText)
            ' The note is tagged with "JALRALORNote1" under this property tag. Notes 2 and 3
            ' use the same tag with their own number.
            myNoteItem1.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E", "JALRALORNote1")
            ' Each note is saved before the next one is created. An item added to a folder's Items
            ' is not stored until Save is called.
            myNoteItem1.Save()

            ' Ajoute note 2
            myNoteItem2 = jalralorFolder.Items.Add(Interop.Outlook.OlItemType.olNoteItem)
            myNoteItem2.Body = My.Component.Resources.AuResources.GetStringValue("var_contentnote2")
            myNoteItem2.ItemProperties.Add("JALRALOR", Interop.Outlook.OlUserPropertyType.olText)
            myNoteItem2.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E", "JALRALORNote2")
            myNoteItem2.Save()

            ' Ajoute note 3
            myNoteItem3 = jalralorFolder.Items.Add(Interop.Outlook.OlItemType.olNoteItem)
            myNoteItem3.Body = My.Component.Resources.AuResources.GetStringValue("var_contentnote3")
            myNoteItem3.ItemProperties.Add("JALRALOR", Interop.Outlook.OlUserPropertyType.olText)
            myNoteItem3.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E", "JALRALORNote3")
            myNoteItem3.Save()

            ' Runs only after all three notes are saved, so the arrangement covers every note in
            ' the folder.
            dialogBox.arrangeIcons()

            ' A FinalTasks result that is not Ok is returned after tracing. Ok falls through to
            ' the base InitComplete.
            readyState = My.Component.InitComplete.FinalTasks()
            If (readyState.ReadyState <> readyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return readyState
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5310_InitComplete_Error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks that the explorer, folder and view are all in place before Test reads the view. The
    ''' first ReadyState that is not Ok is returned.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As Interop.Outlook.MAPIFolder = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim ReadyState As ReadyState

            ReadyState = My.Component.PreTest.CommonTasks()
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return ReadyState
            ReadyState = My.Component.PreTest.hasExplorer()
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return ReadyState
            ' hasExplorer runs before this call, so an explorer exists when Outlook is activated
            ' and ActiveExplorer is read on the next line.
            ApplicationManager.Activate(False)
            ' Requires the active explorer to be showing note items, the kind of folder opened in
            ' PreInit and created in Init.
            ReadyState = My.Component.PreTest.hasCorrectExplorer(ApplicationManager.Application.ActiveExplorer(), Interop.Outlook.OlItemType.olNoteItem)
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return ReadyState

            ' The folder is looked up again here rather than kept from Init. FolderExists is
            ' checked before isFolderActive and the item count, because both of those work on the
            ' folder object.
            jalralorFolder = jalralorManager.getJalralorExerciseFolder(Interop.Outlook.OlDefaultFolders.olFolderNotes)
            ReadyState = My.Component.PreTest.FolderExists(jalralorFolder)
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return ReadyState
            ReadyState = My.Component.PreTest.isFolderActive(jalralorFolder)
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return ReadyState
            ReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(jalralorFolder)
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return ReadyState

            ' Verif si vue active sur dossier JALRALOR
            ReadyState = My.Component.PreTest.isCurrentViewActive("JALRALOR", Interop.Outlook.OlViewType.olIconView, ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            ' The active view must be the one named JALRALOR and of icon type. This is the
            ' condition that lets Test treat CurrentView as an IconView.
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return ReadyState

            ' Runs last, after every state check, and its result is returned after tracing when it
            ' is not Ok.
            ReadyState = My.Component.PreTest.FinalTasks()
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5310_PreTest_Error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the current view: 100 only if three checks pass in order. For example, a view set to
    ''' sort and auto-arrange with a single sort on the subject scores 100. The same view sorted by
    ''' subject and then by date fails the count check and gets message B.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' result is given a fresh object before the Try, so the caller's reference is replaced
        ' even when an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            Dim view As Interop.Outlook.IconView
            ' Assigning CurrentView to an IconView variable depends on PreTest having checked for
            ' an icon view. Any other view type fails the conversion and is wrapped as Test_Error.
            view = ApplicationManager.Application.ActiveExplorer.CurrentView

            'Check view used
            If (view.IconPlacement <> Interop.Outlook.OlIconViewPlacement.olIconSortAndAutoArrange) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Check quantity of sort used
            If (view.SortFields.Count <> 1) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Check sort order
            If (view.SortFields.Item(1).ViewXMLSchemaName <> "urn:schemas:httpmail:subject") Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Write result
            result.Score = 100
            ' Reached only when placement, sort count and sort field all match.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5310_Test_Error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
        ' Every path without an exception returns Ok, so the outcome of the exercise is carried
        ' only by result.Score and result.Message.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the user's settings and removes everything the exercise created.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim ReadyState As ReadyState
            ReadyState = My.Component.TestComplete.CommonTasks()
            If (ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                ' When CommonTasks is not Ok, registry values are restored unless the state is
                ' ShowDialogAndWaitForManualAction. In that case the saved values are left as they
                ' are before returning.
                If (ReadyState.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction) Then My.Component.TestComplete.RestoreRegistryValues(userParameters)
                Return ReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' The view is deleted before the folders, because finding the exercise folder for
            ' deleteJalralorView needs that folder to still exist.
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(Interop.Outlook.OlDefaultFolders.olFolderNotes))
            jalralorManager.deleteJalralorExerciceFolders(Interop.Outlook.OlDefaultFolders.olFolderNotes)
            ' Registry values are restored from the same userParameters that PreInit filled, just
            ' before FinalTasks receives the Paths.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            My.Component.TestComplete.FinalTasks(Paths)
            'Check if OK or NEXTPART is no necessary 
            'because it would have been already realised in FinalTasks method
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5310_TestComplete_Error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached whenever CommonTasks was Ok and no exception occurred. The result then comes
        ' from the base TestComplete.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
