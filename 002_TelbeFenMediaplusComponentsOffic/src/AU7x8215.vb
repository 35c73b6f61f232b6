' Runs one Outlook exercise through the AssignedUnitModel lifecycle: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit checks the Outlook setup and saves user and registry
' settings into userParameters, and TestComplete restores them from that same object. Init copies
' a source file, builds the exercise folder and an inbox subfolder whose EntryID it keeps in
' initFolderId. InitComplete moves the mail tagged "mail-5" into that subfolder. Test scores the
' exported file in the working folder, and TestComplete deletes the subfolder, detaches matching
' stores and may close Outlook before emptying the working folder. Every phase stops at the first
' non-Ok ReadyState, and any exception other than WindowsApplicationException is wrapped with that
' phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component.Resources
Imports System.IO

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports System.Threading
Friend Class AU7x8215
    Inherits AssignedUnitModel

#Region "Shared"
    ''' <summary>
    ''' One value per lifecycle phase, assigned to ErrorNumber on the exception that phase's generic
    ''' Catch builds, so a logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        AU7x8215_PreInit_Error = 74541893
        AU7x8215_Init_Error = 74541894
        AU7x8215_InitComplete_Error = 74541895
        AU7x8215_PreTest_Error = 74541896
        AU7x8215_Test_Error = 74541897
        AU7x8215_TestComplete_Error = 74541898
    End Enum

#End Region

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Casts the base Paths to the Outlook component's Paths type, which exposes SourceFilePath,
    ''' Workingfolder and TemplateFolder; if the base holds another type, CType throws and the
    ''' calling phase wraps the error.
    ''' </summary>
    Protected Shadows Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths
        Get
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, then read back in TestComplete by
    ''' RestoreParamUser and RestoreRegistryValues, so the same instance must live across all
    ''' phases.
    ''' </summary>
    Dim userParameters As UserParameters = New UserParameters()
    Dim jalralorManager As JalralorFolderManager = New JalralorFolderManager()
    Dim common As Tools.Common = New Tools.Common()
    ''' <summary>
    ''' Set in Init and read in InitComplete to find the tagged mail, so InitComplete depends on
    ''' Init having run on this instance.
    ''' </summary>
    Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
    ''' <summary>
    ''' Also the loop variable of Init's search, so after that loop it holds the matched folder or
    ''' is reassigned to a newly added one; InitComplete moves a mail into it.
    ''' </summary>
    Dim folderTech As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
    ''' <summary>
    ''' EntryID saved in Init; TestComplete looks the folder up by this ID rather than by name,
    ''' because it renames the folder before deleting it.
    ''' </summary>
    Private initFolderId As String

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)

            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' The checks run in this order, and the first non-Ok result is returned as is, so
            ' later checks and the settings save never run for a setup that fails an earlier one.
            result = My.Component.PreInit.IsValidApplication()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreInit.IsDialogBoxClosed()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' save registry values if already not existing 
            My.Component.PreInit.SaveRegistryValues(userParameters)
            'commun tasks
            result = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreInit.isCorrectAccount()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Runs only after the account check passes, so user parameters are captured just for a
            ' valid account.
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Opens the inbox in a maximized explorer before the final tasks, so the session
            ' starts from a known window state.
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            result = My.Component.PreInit.FinalTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException from a helper is rethrown unchanged, keeping its own
            ' ErrorNumber; only other exceptions are wrapped below.
            Throw

        Catch ex As Exception

            Dim unitEX As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)

            unitEX.ErrorNumber = enuExceptionNumber.AU7x8215_PreInit_Error
            Trace.TraceError("Error : " + unitEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw unitEX
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok; the base class gives the final ReadyState.
        Return MyBase.PreInit()
    End Function
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it on every exit path.
        Dim SourceFileInfo As FileInfos
        Try

            Dim result As ReadyState = My.Component.Init.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            ' define the file system infos to copy for initialization
            Dim fileInfos As New FolderInfos() With {
               .SourceFolder = paths.SourceFilePath,
               .DestinationFolder = Paths.Workingfolder
           }

            ' Build the collection of files to copy in the working folder for initialization 
            SourceFileInfo = New FileInfos(AuResources.GetStringValue("File_SourceName_1"), AuResources.GetStringValue("File_DestinationName_1"))
            ' A single pair of resource-named source and destination files is copied; since
            ' overwrite is False, a destination file that already exists is kept.
            fileInfos.FileInfosList.Add(SourceFileInfo)
            ' we do the copy now, don't overwrite the file if it already exists
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fileInfos, False)
            jalralorFolder = jalralorManager.createJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            ' Deletes every inbox subfolder whose name matches var_folder_name, ignoring case, so
            ' each run starts without a leftover copy of that folder.
            For Each folder As Microsoft.Office.Interop.Outlook.MAPIFolder In ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox).Folders
                If folder.Name.ToLower() = AuResources.GetStringValue("var_folder_name").ToLower() Then
                    jalralorManager.deleteCompleteFolder(folder)
                End If
            Next

            Dim isAuTechFolder As Boolean = False
            ' Looks for an existing subfolder named var_text, ignoring case; when found, its items
            ' are emptied and the loop exits with folderTech pointing at it.
            For Each folderTech In ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox).Folders
                If folderTech.Name.ToLower() = AuResources.GetStringValue("var_text").ToLower() Then
                    isAuTechFolder = True
                    jalralorManager.deleteCompleteItems(folderTech)
                    Exit For
                End If
            Next

            ' When no match was found, a new inbox subfolder is added under the var_folder_name
            ' resource name and assigned to folderTech.
            If isAuTechFolder = False Then
                folderTech = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox).Folders.Add(AuResources.GetStringValue("var_folder_name"), System.Type.Missing)
            End If

            initFolderId = folderTech.EntryID

            ' Fills the exercise folder created above with its items, using Paths for any files it
            ' needs.
            jalralorManager.createJalralorItems(jalralorFolder, Paths)

            ' InitComplete applies its view to the active explorer's current folder, so what is
            ' displayed here decides which folder gets that view.
            common.displayFolder(jalralorFolder)

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception

            Dim unitEX As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)

            unitEX.ErrorNumber = enuExceptionNumber.AU7x8215_Init_Error
            Trace.TraceError("Error : " + unitEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw unitEX
        Finally
            SourceFileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' do the quick common tasks here or explicitely call methods of the component
            ' Use the return of the common itincomplete to customize the sequence
            Dim result As ReadyState = My.Component.InitComplete.CommonTasks
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If
            ' Applies the message view, sorted by received date, to the folder the active explorer
            ' currently shows.
            jalralorManager.applyFolderView("JALRALOR", ApplicationManager.Application.ActiveExplorer().CurrentFolder, JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)
            ' Clears the working folder after Init's copy, so no file left there before the
            ' learner acts can satisfy Test's existence check.
            common.emptyTheFolder(Paths.Workingfolder)

            ' Deplacer un mail du folder Jalralor
            Dim jalralorMail As Microsoft.Office.Interop.Outlook.MailItem = jalralorManager.getObjectTaggedFromFolder("mail-5", jalralorFolder)
            jalralorMail.Move(folderTech)

            result = My.Component.InitComplete.FinalTasks(True)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim unitEX As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            unitEX.ErrorNumber = enuExceptionNumber.AU7x8215_InitComplete_Error
            Trace.TraceError("Error : " + unitEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw unitEX
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' this the first call during a test execution, nothing but the mandatory quick common tasks here
            Dim result As ReadyState = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If
            ' Makes sure an explorer window exists before Outlook is brought to the foreground
            ' below.
            result = My.Component.PreTest.hasExplorer()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If
            ' Switch Outlook to the foreground
            ApplicationManager.Activate(False)

            ' call the last common tasks that should be very short
            result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim unitEX As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            unitEX.ErrorNumber = enuExceptionNumber.AU7x8215_PreTest_Error
            Trace.TraceError("Error : " + unitEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw unitEX
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result is assigned before any check, so the caller's reference is replaced even
        ' when an exception is thrown later.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try

            ' The core of the test should reside in a specific class inside of the component.
            ' There might be many helper classes to do the job, it's why it's name must be meaningfull : 
            '
            '       Component.Tests.UnitTest1

            'Result is an object with a Score property and a Message property. The score property is checked by the 
            'framework. If the score is zero, the Message is displayed as soon as the Test method returns to the user. 
            'If the score is one hundred, then the string resource named HtmlWellDone 
            ' is displayed and the Message property is ignored.  
            Dim testFileInfo As FileInfo = New FileInfo(Path.Combine(Paths.Workingfolder, AuResources.GetStringValue("var_filexport_name")))
            ' A missing export file gives score 0 with the Html_Response_SRF message; the
            ' ReadyState is still Ok because the score, not the state, carries the outcome.
            If (Not testFileInfo.Exists) Then
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The size must match var_filesize exactly in bytes: a file one byte larger or smaller
            ' scores 0 with Html_Response_A. If the resource is not numeric, CLng throws and the
            ' error is wrapped as a Test error.
            If (testFileInfo.Length <> CLng(AuResources.GetStringValue("var_filesize"))) Then
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the file exists with the exact size; per the comment above, the
            ' framework then shows HtmlWellDone instead of this Message.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim unitEX As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            unitEX.ErrorNumber = enuExceptionNumber.AU7x8215_Test_Error
            Trace.TraceError("Error : " + unitEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw unitEX
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim targetFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' When the common tasks report non-Ok, files are closed and the result of that close
            ' is returned, skipping the folder, store and working-folder cleanup below.
            Dim result As ReadyState = My.Component.TestComplete.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Workingfolder, Paths.TemplateFolder, AuResources)
                If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace("FinalTasks", "TestComplete")
                    Return result
                End If
                If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return result
            End If

            Try
                ' Fails when the folder saved in Init no longer exists; the error is swallowed and
                ' targetFolder stays Nothing, so the deletion step is skipped.
                targetFolder = ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(Me.initFolderId)
            Catch ex As Exception
                ' erreur acceptable on ne fait rien
            End Try
            If targetFolder IsNot Nothing Then
                Try
                    Dim rootFoler As Microsoft.Office.Interop.Outlook.MAPIFolder = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
                    ' Renames the folder to the display name of the default Deleted Items folder
                    ' and pauses half a second; if the rename fails, the deletion below still
                    ' runs.
                    targetFolder.Name = rootFoler.Name
                    Thread.Sleep(500)
                Catch ex As Exception
                    ' erreur acceptable on ne fait rien
                End Try
                ' supprimer tous les dossiers Deleted Items
                jalralorManager.deleteCompleteFolder(targetFolder)
            End If
            ' User parameters are restored, then the exercise folder's view is deleted, then
            ' registry values are restored, all from the userParameters captured in PreInit.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            Dim needStore As Boolean = False
            Dim needCleanNoPst As Boolean = False
            ' Stores without a FilePath are skipped; a store whose path contains the working
            ' folder or the export file name, ignoring case, is detached through its root folder
            ' and flags needStore.
            For Each store As Microsoft.Office.Interop.Outlook.Store In ApplicationManager.Application.Session.Stores
                If store.FilePath IsNot Nothing Then

                    If store.FilePath.ToLower().Contains(Paths.Workingfolder.ToLower()) Or store.FilePath.ToLower().Contains(AuResources.GetStringValue("var_filexport_name").ToLower()) Then
                        needStore = True
                        ApplicationManager.Application.Session.RemoveStore(store.GetRootFolder)
                    End If
                End If
            Next

            ' Detaching a store leads to closing Outlook with a one-second pause, and
            ' needCleanNoPst then routes the final step to CloseAllFilesInJalralorFolders.
            If needStore = True Then
                needCleanNoPst = True
                ApplicationManager.CloseApplication(True)

                Thread.Sleep(1000)
            End If

            common.emptyTheFolder(Paths.Workingfolder)

            ' If a file with the exact extension ".pst" is still in the working folder after
            ' emptying, Outlook is closed, the code waits a second and empties the folder once
            ' more; a second such file does not repeat this, and ".PST" in capitals does not
            ' match.
            For Each file As FileInfo In New DirectoryInfo(Paths.Workingfolder).GetFiles()
                'Suppression des fichiers
                If file.Extension = ".pst" Then

                    ApplicationManager.CloseApplication(True)

                    needCleanNoPst = True
                    Thread.Sleep(1000)

                    common.emptyTheFolder(Paths.Workingfolder)
                    Exit For
                End If
            Next

            ' Whenever Outlook was closed above, the files are closed through
            ' CloseAllFilesInJalralorFolders instead of FinalTasks.
            If needCleanNoPst = False Then

                ' Runs only when Outlook was not closed above; a non-Ok result ends the phase
                ' before the base call.
                result = My.Component.TestComplete.FinalTasks(Paths)
                If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return result
                End If

            Else
                ' Runs whenever Outlook was closed by either step above, using the working and
                ' template folders with the unit's resources.
                result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Workingfolder, Paths.TemplateFolder, AuResources)
                If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace("FinalTasks", "TestComplete")
                    Return result
                End If
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim unitEX As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            unitEX.ErrorNumber = enuExceptionNumber.AU7x8215_TestComplete_Error
            Trace.TraceError("Error : " + unitEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw unitEX
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step succeeded; the base class gives the final
        ' ReadyState.
        Return MyBase.TestComplete()
    End Function
End Class
