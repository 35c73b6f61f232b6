' An Outlook exercise unit that runs the host's phases in order: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Each phase calls the shared My.Component helpers for that phase
' and returns the first ReadyState that is not Ok. Otherwise it finishes by returning the matching
' base-class method. Init copies a file into the working folder, creates the exercise folder under
' the Inbox, fills it with tagged items and shows it. Test then scores how the user handled the
' item tagged "mail-3". The userParams field is filled in PreInit and restored in TestComplete, so
' both phases must run on the same instance.
#Region "Imports"

Imports System.IO
Imports System.Runtime.InteropServices
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Constants.ActionJobs
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop.Outlook
Imports office = Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Cst
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base


#End Region

Friend Class AU7x8113
    Inherits AssignedUnitModel


#Region " Attributes "
    ''' <summary>
    ''' Holds the registry and user settings captured in PreInit so that TestComplete can put them
    ''' back, including when TestComplete's cleanup fails.
    ''' </summary>
    Private userParams As Tools.UserParameters = New Tools.UserParameters()
    ''' <summary>
    ''' Creates, finds, fills, sets the view of and removes the view of the exercise folder; every
    ''' phase from Init to TestComplete goes through it.
    ''' </summary>
    Private jalralorManager As Tools.JalralorFolderManager = New Tools.JalralorFolderManager()
    Private commonTool As Tools.Common = New Tools.Common()
    Private dialogBoxTool As Tools.DialogBox = New Tools.DialogBox()
#End Region
#Region " Constructor "

#End Region

#Region " Types "

    ''' <summary>
    ''' One number per phase, set as ErrorNumber on an unexpected exception after it is wrapped, so
    ''' a logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x8113_PreInit_Error = 74541749
        AU7x8113_Init_Error = 74541750
        AU7x8113_InitComplete_Error = 74541751
        AU7x8113_PreTest_Error = 74541752
        AU7x8113_Test_Error = 74541753
        AU7x8113_TestComplete_Error = 74541754
    End Enum

#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Shadows the base Paths and casts it to Component.Paths, so callers here get the derived
    ''' members such as SourceFilePath and Workingfolder without casting each time.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType throws an InvalidCastException if the base holds a Paths object that is not a
            ' Component.Paths.
            Return CType(MyBase.Paths, Component.Paths)
        End Get

        ' This property is defined to make the IDE completion easier.
        Set(ByVal value As Component.Paths)
            ' Writes straight through to the base, so the base and this class always see the same
            ' object.
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region " Methods "

#Region " PreInit, Init & Complete & PreTest & test & TestComplete "

    Public Overrides Function [PreInit]() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' The checks run in a fixed order and stop at the first status that is not Ok; that
            ' status goes back to the host unchanged.
            Dim status As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return status
            End If

            status = My.Component.PreInit.IsValidApplication()
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return status
            End If

            status = My.Component.PreInit.IsDialogBoxClosed()
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return status
            End If


            'Enregistrement des valeurs de la base de registre
            My.Component.PreInit.SaveRegistryValues(userParams)


            ' Runs after the registry values are saved, so what userParams captures is the state
            ' before these common tasks run.
            status = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return status
            End If


            ' The account check comes after CommonTasks and before the user settings are saved, so
            ' a wrong account returns before anything about the user is recorded.
            status = My.Component.PreInit.isCorrectAccount()
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return status
            End If


            'Enregistrement  de l'utilisateur
            My.Component.PreInit.SaveParamUser(userParams)


            'vide toutes les fenêtres d'explorer
            commonTool.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)


            ' If FinalTasks returns Ok, control falls out of the Try and the phase finishes by
            ' returning the base PreInit.
            status = My.Component.PreInit.FinalTasks()
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return status
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'permet une remontée avec une trace complete
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception that is already a WindowsApplicationException is rethrown as it is,
            ' keeping its original error number and stack, and it is not wrapped a second time.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit number from
            ' enuExceptionNumber, logged and thrown.
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8113_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Declared outside the Try so that the Finally block can clear it on every path.
        Dim fileInfo As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim workingfolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            Dim status As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks

            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return status
            End If


            ' copie des fichiers dans les répertoires adéquats
            Dim myFolders As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths.Workingfolder
            }
            ' Exactly one file pair, named by the resource keys File_SourceName_1 and
            ' File_DestinationName_1, is copied from SourceFilePath into Workingfolder.
            fileInfo = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            myFolders.FileInfosList.Add(fileInfo)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(myFolders, False)

            ' crée le dossier d'exercice
            jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            ' recupérer le dossier Inbox de Jalralor
            workingfolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            ' générer les messages utilisés pour l'exercice
            jalralorManager.createJalralorItems(workingfolder, Paths)

            ' Affiche uniquement le dossier d'exercice jalralor
            commonTool.displayFolder(workingfolder)

            'Ajouter les taches personnalisées au flux standard
            My.Component.Init.FinalTasks()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'permet une remontée avec une trace complete
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8113_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx

        Finally
            ' Runs on success, on an early return and on a throw alike, and releases the reference
            ' to the FileInfos object.
            fileInfo = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only after every Init step has succeeded.
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim status As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks

            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return status
            End If

            'suppression des mails du exeice precedent
            Dim itmRst As Items = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems).Items.Restrict("[Subject]='" & My.Component.Resources.AuResources.GetStringValue("mail-3_property_subject") & "' AND [SenderName]='Marc DUVAL'")

            ' Counts down from Count to 1 because the Outlook Items collection is 1-based and
            ' shifts when an item is deleted; counting up would skip items. This clears matches
            ' left in Deleted Items from an earlier run so that Test sees only the current one.
            For i As Integer = itmRst.Count To 1 Step -1
                ' The Boolean from deleteObject is not checked, so an item that fails to delete
                ' stays in place and the loop goes on.
                Me.deleteObject(itmRst.Item(i))
            Next i


            ' The view is applied to whatever folder the active explorer is showing when this
            ' runs, not to a folder looked up by name, so it depends on Init having displayed the
            ' exercise folder.
            jalralorManager.applyFolderView(
                 "JALRALOR",
                 My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder,
                 JalralorFolderManager.viewType.messageView,
                 JalralorFolderManager.sort.byReceivedDate,
                 True
                 )


            'vide les dossiers de travail dans temp
            commonTool.emptyTheFolder(Paths.Workingfolder)


            'Ajouter les taches personnalisées au flux standard
            status = My.Component.InitComplete.FinalTasks(True)

            ' FinalTasks is given True here, while the other phases call their FinalTasks without
            ' a flag.
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return status
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'permet une remontée avec une trace complete
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8113_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'action personnalisée (content à exécuter la classe)
            Dim status As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks

            ' Returns here leave PreTest without calling FinTrace; only the FinalTasks branch and
            ' the normal end close the trace.
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return status
            End If

            'vérification de la présence d'un explorateur
            status = My.Component.PreTest.hasExplorer()
            ' The explorer check comes before Activate, so the application is only brought forward
            ' when an explorer exists.
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return status
            End If


            'activation de l'application
            My.Component.ApplicationManager.Activate(False)


            ' vérifier la présence du dossier de travail
            status = My.Component.PreTest.FolderExists(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox))
            ' The exercise folder is looked up again here rather than cached from Init, so it
            ' reflects the current state of the mailbox.
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return status
            End If


            ' If FinalTasks returns Ok, control falls through to the base PreTest.
            status = My.Component.PreTest.FinalTasks()
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return status
            End If


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'permet une remontée avec une trace complete
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8113_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()


    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Both folder variables stay Nothing until each check reaches them.
        Dim jalralorFolder As MAPIFolder = Nothing
        Dim inBox As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The result is created before the Try, so the caller gets a fresh Result object even when
        ' a check fails early.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            'recuperer le dossier jalralor exercices
            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            ' The first check: if "mail-3" is still in the exercise folder, the score is 0 with
            ' the SRF message. A ReadyState of Ok only means the test ran; pass or fail is carried
            ' in result.
            If jalralorManager.getObjectTaggedFromFolder("mail-3", jalralorFolder) IsNot Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Checks the eight tags from "mail-1" to "mail-9" without "mail-3" and stops at the
            ' first one missing. For example, if mail-5 was also removed, the loop returns at i =
            ' 5 with the C message.
            For i As Integer = 1 To 9
                If i = 3 Then
                    Continue For
                End If
                If jalralorManager.getObjectTaggedFromFolder("mail-" & i.ToString, jalralorFolder) Is Nothing Then
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            'recuperer le dossier des éléments supprimés
            inBox = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)

            'recuperation du mail deplace
            If inBox.Items.Restrict("[Subject]='" & My.Component.Resources.AuResources.GetStringValue("mail-3_property_subject") & "' AND [SenderName]='Marc DUVAL'").Count = 0 Then
                ' Despite its name, inBox holds Deleted Items. If no item there has the mail-3
                ' subject and the fixed sender name, the score is 0 with the B message.
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'le dossier d'acceuil du folder view a tester
            If My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.FolderPath.ToLower() <> inBox.FolderPath.ToLower() Then
                ' Folder paths are compared after ToLower, so a difference only in case still
                ' counts as a match. The last check requires the user to be viewing Deleted Items.
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Reached only when all four checks pass. Because the checks run in this order, a user
            ' who makes several mistakes gets the message for the first one.
            result.Score = 100


            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'permet une remontée avec une trace complete
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8113_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' The grade is already in result, so the phase reports Ok directly instead of calling the
        ' base Test.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'tache personnalisée
            Dim status As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks

            ' When CommonTasks fails, the registry is restored before returning, except for
            ' ShowDialogAndWaitForManualAction; in that case the saved values are left in place
            ' and the cleanup below is skipped.
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If (status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction) Then
                    'Il y a eu une erreur dans l'action personnalisée - restaurer le paramétrage 
                    My.Component.TestComplete.RestoreRegistryValues(userParams)

                End If

                Return status
            End If

            ' User settings are restored before the mail cleanup and outside the inner Try, so a
            ' failure here skips both the cleanup and the registry restore.
            My.Component.TestComplete.RestoreParamUser(userParams)
            ' The inner Finally makes sure the registry values are restored even if deleting items
            ' or removing the view throws; that exception then reaches the outer Catch blocks.
            Try

            'suppression des mails du exeice precedent
            Dim itmRst As Items = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems).Items.Restrict("[Subject]='" & My.Component.Resources.AuResources.GetStringValue("mail-3_property_subject") & "' AND [SenderName]='Marc DUVAL'")

            ' Same backward deletion as in InitComplete, so the mail-3 copies moved by the user do
            ' not stay in Deleted Items after the run.
            For i As Integer = itmRst.Count To 1 Step -1
                Me.deleteObject(itmRst.Item(i))
            Next i

            ' Looked up by its default folder rather than taken from the active explorer, so the
            ' view is removed even if the user has moved to another folder.
            Dim jalralorFolder As MAPIFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            ' suppression de la vue personnalisée de JALRALOR
            jalralorManager.deleteJalralorView(jalralorFolder)
            Finally

            'restaurer le paramétrage 
            My.Component.TestComplete.RestoreRegistryValues(userParams)
            End Try

            ' Runs only after the registry restore has finished, and it receives Paths, unlike the
            ' FinalTasks of the other phases.
            status = My.Component.TestComplete.FinalTasks(Paths)
            If status.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return status
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'permet une remontée avec une trace complete
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8113_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when FinalTasks returns Ok.
        Return MyBase.TestComplete()

    End Function


#End Region

#Region "ANNEXE"

    ''' <summary>
    ''' Deletes any Outlook item without knowing its COM type by calling its Delete method
    ''' late-bound. Returns True if the call succeeds and False on any exception, which is caught,
    ''' traced and not rethrown.
    ''' </summary>
    Private Function deleteObject(ByVal item As Object) As Boolean

        TraceHelp.DebutTrace("Common", "deleteObject")
        Try

            ' InvokeMember with InvokeMethod and an empty argument array calls the item's own
            ' parameterless Delete through the object's runtime type.
            item.GetType.InvokeMember("Delete", Reflection.BindingFlags.InvokeMethod, Nothing, item, New Object() {})

        Catch ex As Exception

            TraceHelp.FinTrace("Common", "deleteObject")

            Return False
        End Try

        TraceHelp.FinTrace("Common", "deleteObject")

        Return True

    End Function

#End Region

#End Region

End Class
