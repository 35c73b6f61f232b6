' Runs a six-phase Outlook exercise and grades it. PreInit checks the environment, saves registry
' and user settings into userParameters, and opens the Inbox. Init copies a model file into the
' working folder, then builds and shows an exercise folder under the Inbox. InitComplete applies a
' view and empties the working folder, and PreTest checks the explorer, the folder and the item
' tagged "mail-4". Test scores that item's flag and task dates, and TestComplete restores the
' saved settings and removes the view. Most phases stop at the first helper whose ReadyState is
' not Ok, and on success they return the base class result.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports AU = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Friend Class AU7x6210
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Les paramètres utilisateurs qui doivent etre sauvegardés puis restaurés
    ''' </summary>
    ''' <remarks></remarks>
    Dim userParameters As New UserParameters

    ''' <summary>
    ''' Init, PreTest, Test and TestComplete all find the exercise folder through this one manager
    ''' by the same Inbox lookup, so they all act on the folder Init created.
    ''' </summary>
    Dim jalralorManager As New JalralorFolderManager
    Dim commonTools As New Tools.Common
    Dim dialogBox As New DialogBox

    ''' <summary>
    ''' Only the first member has an explicit value, and each later member adds one. So Init_Error
    ''' is 42506645 and TestComplete_Error is 42506649. Each phase's catch block tags its wrapped
    ''' exception with its own member.
    ''' </summary>
    Friend Enum enuExceptionNumber
        'erreurs 
        AU7x6210_PreInit_Error = 42506644
        AU7x6210_Init_Error
        AU7x6210_InitComplete_Error
        AU7x6210_PreTest_Error
        AU7x6210_Test_Error
        AU7x6210_TestComplete_Error
    End Enum


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#Region "Propriétés du composant"

    ''' <summary>
    ''' Shadows re-types the base Paths property to the Outlook component's Paths type. Both
    ''' accessors forward to MyBase.Paths, so the base class and this class read and write the same
    ''' value.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region "1ère phase : PREINIT"
    '*************************************************************************************************
    ' définition des taches de la première phase
    '*************************************************************************************************
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim tmpReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            '----------------- taches communes -----------------
            tmpReadyState = My.Component.PreInit.initAU(Resources)
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then Return tmpReadyState

            tmpReadyState = My.Component.PreInit.IsValidApplication
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then Return tmpReadyState

            tmpReadyState = My.Component.PreInit.IsDialogBoxClosed
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then Return tmpReadyState


            ' Registry values go into userParameters ahead of CommonTasks. TestComplete restores
            ' them from this same object, including on most of its early-failure paths.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            tmpReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then Return tmpReadyState

            tmpReadyState = My.Component.PreInit.isCorrectAccount
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then Return tmpReadyState

            ' This runs only after the account check passes. It pairs with RestoreParamUser in
            ' TestComplete.
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Opens the Inbox in a maximized explorer window. Init later switches the display to
            ' the exercise folder inside it.
            commonTools.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)


            ' The FinalTasks result is returned only when it is not Ok. When it is Ok, the method
            ' falls through, and MyBase.PreInit supplies the phase result.
            tmpReadyState = My.Component.PreInit.FinalTasks
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReadyState
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch exp As System.Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, exp)
            excep.ErrorNumber = enuExceptionNumber.AU7x6210_PreInit_Error
            Trace.TraceError("Error : " & excep.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw excep
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function
#End Region

#Region "2ème phase : INIT"
    '*************************************************************************************************
    ' définition des taches de la deuxième phase
    '*************************************************************************************************
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim _jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim fi As Client.Plugin.Base.Component.FileInfos
        Dim fos As Client.Plugin.Base.Component.FolderInfos
        Dim fis As Client.Plugin.Base.Component.FolderInfos

        Try
            Dim tmpReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            '----------------- taches spécifiques à l'AU -----------------
            tmpReadyState = My.Component.Init.CommonTasks
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return tmpReadyState
            End If

            'copy from model file to exercie file
            fos = New Client.Plugin.Base.Component.FolderInfos
            fos.SourceFolder = Paths.SourceFilePath
            fos.DestinationFolder = Paths.Workingfolder
            fi = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
            My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fos.FileInfosList.Add(fi)
            Base.Component.FileSystem.FileCopy(fos, False)

            ' Creates the exercise folder under the Inbox and fills it with items using Paths,
            ' then shows it. PreTest later requires this folder to exist, be active, hold the
            ' right item count and contain "mail-4".
            _jalralorFolder = jalralorManager.createJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            jalralorManager.createJalralorItems(_jalralorFolder, Paths)
            commonTools.displayFolder(_jalralorFolder)

            ' Unlike the other phases, the FinalTasks result is not checked here. On any outcome
            ' that does not throw, the phase returns MyBase.Init.
            My.Component.Init.FinalTasks()

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch exp As System.Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, exp)
            excep.ErrorNumber = enuExceptionNumber.AU7x6210_Init_Error
            Trace.TraceError("Error : " & excep.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw excep
        Finally
            ' Clears the local references whether the phase succeeded or threw.
            fos = Nothing
            fi = Nothing
            fis = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function
#End Region

#Region "3ème phase : INIT_COMPLETE"
    '*************************************************************************************************
    ' définition des taches de la troisième phase
    '*************************************************************************************************
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim tmpReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            '----------------- taches spécifiques à l'AU -----------------
            tmpReadyState = My.Component.InitComplete.CommonTasks
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpReadyState
            End If

            ' The "JALRALOR" view applied here is deleted in TestComplete through
            ' deleteJalralorView.
            jalralorManager.applyFolderView("JALRALOR", _
                                       My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, _
                                       JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)

            ' Empties the working folder that Init copied the model file into, once the view has
            ' been applied.
            commonTools.emptyTheFolder(Paths.Workingfolder)

            tmpReadyState = My.Component.InitComplete.FinalTasks
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpReadyState
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exp As System.Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, exp)
            excep.ErrorNumber = enuExceptionNumber.AU7x6210_InitComplete_Error
            Trace.TraceError("Error : " & excep.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw excep
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "4ème phase : PRE_TEST"
    '*************************************************************************************************
    ' définition des taches de la quatrième phase
    '*************************************************************************************************
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim _jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim tmpReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            '----------------- taches spécifiques à l'AU -----------------
            tmpReadyState = My.Component.PreTest.CommonTasks
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then Return tmpReadyState

            tmpReadyState = My.Component.PreTest.hasExplorer
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then Return tmpReadyState

            ' Brings the application forward so that ActiveExplorer on the next line refers to its
            ' current window.
            My.Component.ApplicationManager.Activate(False)

            tmpReadyState = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer(), Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then Return tmpReadyState

            _jalralorFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            tmpReadyState = My.Component.PreTest.FolderExists(_jalralorFolder)
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then Return tmpReadyState

            tmpReadyState = My.Component.PreTest.isFolderActive(_jalralorFolder)
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then Return tmpReadyState


            tmpReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(_jalralorFolder)
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then Return tmpReadyState

            ' Requires the item tagged "mail-4", which is the same tag Test reads and grades.
            tmpReadyState = My.Component.PreTest.hasCorrectItemInFolder("mail-4", _jalralorFolder, True)
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then Return tmpReadyState

            tmpReadyState = My.Component.PreTest.FinalTasks
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exp As System.Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, exp)
            excep.ErrorNumber = enuExceptionNumber.AU7x6210_PreTest_Error
            Trace.TraceError("Error : " & excep.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw excep
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region "5ème phase : TEST"
    '*************************************************************************************************
    ' définition des taches de la cinquième phase
    '*************************************************************************************************
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState


        Dim _jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
        Dim objLocalMsg As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        ' Today carries a time of midnight, so this value is tomorrow at 00:00. Task dates are
        ' compared to it for exact equality, so a date that carries any other time of day does not
        ' match.
        Dim TmpStartDate As Date = Today.AddDays(1)
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' The ByRef result is replaced with a fresh object before any work, so no earlier score or
        ' message carries over.
        result = New Plugin.Interfaces.AssignedUnit.Result

        Try
            'récupérer l'objet
            _jalralorFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            objLocalMsg = jalralorManager.getObjectTaggedFromFolder("mail-4", _jalralorFolder)

            ' Grading works in three cases. An item that is not flagged scores 0 with
            ' Html_Response_A. A flagged item whose start or due date is not tomorrow scores 0
            ' with Html_Response_B. Only a flagged item with both dates equal to tomorrow scores
            ' 100.
            If objLocalMsg.FlagStatus <> Microsoft.Office.Interop.Outlook.OlFlagStatus.olFlagMarked Then
                'mark score as 0 and return
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                ' A wrong answer is still an Ok ReadyState, because a score of 0 is a normal
                ' outcome and not a phase failure.
                Return New Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Marquer ce courrier d aujourd'hui + 1 pour une tâche urgente
            If objLocalMsg.TaskStartDate <> TmpStartDate Or objLocalMsg.TaskDueDate <> TmpStartDate Then
                result.Score = 0 'Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exp As System.Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, exp)
            excep.ErrorNumber = enuExceptionNumber.AU7x6210_Test_Error
            Trace.TraceError("Error : " & excep.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw excep
        Finally
            ' Releases the mail item reference on every path, including the early returns that
            ' hand back a score of 0.
            objLocalMsg = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Test builds its own Ok state instead of calling the base class implementation.
        Return New Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "6ème phase : TEST_Complete"
    '*************************************************************************************************
    ' définition des taches de la sixième phase
    '*************************************************************************************************
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim _jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim tmpReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            '----------------- taches spécifiques à l'AU -----------------
            tmpReadyState = My.Component.TestComplete.CommonTasks
            ' When CommonTasks is not Ok, the registry is still restored unless the state is
            ' ShowDialogAndWaitForManualAction. In that case the phase returns with the saved
            ' values not yet written back.
            If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                If tmpReadyState.ReadyState <> AU.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If

                Return tmpReadyState
            End If

            '----------------- taches spécifiques à l'AU -----------------
            My.Component.TestComplete.RestoreParamUser(userParameters)
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            '----------------- taches communes -----------------
            My.Component.TestComplete.FinalTasks(Paths)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exp As System.Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, exp)
            excep.ErrorNumber = enuExceptionNumber.AU7x6210_TestComplete_Error
            Trace.TraceError("Error : " & excep.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw excep
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result becomes the phase result only when every step above
        ' completed without throwing.
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
