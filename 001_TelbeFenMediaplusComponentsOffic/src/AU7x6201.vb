Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component.Resources
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Class AU7x6201
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The same instance has to survive from PreInit to TestComplete, because it holds the values
    ''' that are saved and then restored.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New Tools.DialogBox

#Region "ENUM"
    ''' <summary>
    ''' Exception Numbers Enumeration
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One error number per phase, set on the WindowsApplicationException built in that phase's
        ''' generic Catch.
        ''' </summary>
        AU7x6201_PreInit_Error = 42506586
        AU7x6201_Init_Error = 42506587
        AU7x6201_InitComplete_Error = 42506588
        AU7x6201_PreTest_Error = 42506589
        AU7x6201_Test_Error = 42506590
        AU7x6201_TestComplete_Error = 42506591
    End Enum
#End Region

    ''' <summary>
    ''' GUID of the assigned unit
    ''' </summary>
    ''' <value></value>
    ''' <returns>Guid representing the KB component GUID</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Get a path management instance giving all useful paths in the assigned unit
    ''' </summary>
    ''' <value>Instance of TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths</value>
    ''' <returns>Instance of TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths</returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            ' The base Paths is cast to the Outlook Paths type. DirectCast throws
            ' InvalidCastException if another type was stored.
            Return DirectCast(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' This function will be called before opening all kb open documents (launched by the InfiniteKB 
    ''' component as launcher).
    ''' Use this function preferably to handle some settings which could prevent your kb to run properly.
    ''' </summary>
    ''' <returns>ReadyState enumeration value corresponding to the result of the step</returns>
    ''' <remarks>This method should NEVER display an error except if required</remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        'trace in les dll : fichier file et debutrace et fintrace methodes 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Appel de la pré-initialisation
            Dim preInit_Status As Client.Plugin.Base.AssignedUnit.ReadyState
            preInit_Status = My.Component.PreInit.initAU(Resources)
            ' Each check returns its status on the first result that is not Ready, and the
            ' remaining steps are skipped.
            If (preInit_Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return preInit_Status
            End If
            ' Testing Outlook Application
            preInit_Status = My.Component.PreInit.IsValidApplication()
            If (preInit_Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return preInit_Status
            End If

            ' Testing if dialog box are open
            preInit_Status = My.Component.PreInit.IsDialogBoxClosed()
            If (preInit_Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return preInit_Status
            End If

            'sauvegarde des valeurs registre qui peuvent etre modifiées par l'AU
            My.Component.PreInit.SaveRegistryValues(userParameters)


            preInit_Status = My.Component.PreInit.CommonTasks(AuResources.ApplicationProcessName, Paths)

            If (preInit_Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return preInit_Status
            End If

            'controle le compte par defaut
            preInit_Status = My.Component.PreInit.isCorrectAccount()
            If (preInit_Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return preInit_Status
            End If

            'sauvegarde des parametres utilisateurs
            My.Component.PreInit.SaveParamUser(userParameters)
            ' The Inbox is shown maximized before FinalTasks, giving Init a known explorer state
            ' to start from.
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)
            preInit_Status = My.Component.PreInit.FinalTasks()
            If (preInit_Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return (preInit_Status)
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' A WindowsApplicationException passes through unchanged. Any other exception is
            ' wrapped with this phase's error number and traced before being rethrown.
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6201_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every check returned Ready.
        Return MyBase.PreInit
    End Function
 
    ''' <summary>
    ''' Initilize the kb behavior - Menus customization, classnames registering, object instances, etc.
    ''' &lt;BR/&gt;Sequence in component : First step of the sequence above Test
    ''' </summary>
    ''' <returns>ReadyState enumeration value corresponding to the result of the step</returns>
    ''' <remarks>This method should NEVER display an error except if required</remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        'trace in les dll : fichier file et debutrace et fintrace methodes 
        Dim ffolder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos, folderInfos1 As Client.Plugin.Base.Component.FolderInfos
        Try

            Dim init_status As Client.Plugin.Base.AssignedUnit.ReadyState
            init_status = My.Component.Init.CommonTasks()
            If (init_status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return (init_status)
            End If

            folderInfos = New Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.Workingfolder
            fileInfos = New Client.Plugin.Base.Component.FileInfos(AuResources.GetStringValue("File_SourceName_1"), AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            ' Copies File_SourceName_1 from the source path into the working folder as
            ' File_DestinationName_1, before the exercise items are created.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            ' The exercise folder is created under the Inbox. PreTest, Test and TestComplete all
            ' find it again through getJalralorExerciseFolder.
            ffolder = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            jalralorManager.createJalralorItems(ffolder, Paths)

            common.displayFolder(ffolder)

            My.Component.Init.FinalTasks()

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6201_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx

        Finally
            folderInfos = Nothing
            fileInfos = Nothing
            folderInfos1 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Post initialization method that is guaranteed to be executed after the application main framework is fully loaded and 
    ''' initialized. Use this method to instanciate controls and dialogboxes to be used to monitor the users actions.
    ''' &lt;BR/&gt;Sequence in component : First step of the sequence after Test
    ''' </summary>
    ''' <returns>ReadyState enumeration value corresponding to the result of the step</returns>
    ''' <remarks>This method should NEVER display an error except if required</remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'trace in les dll : fichier file et debutrace et fintrace methodes 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            Dim initComplete_Status As Client.Plugin.Base.AssignedUnit.ReadyState
            initComplete_Status = My.Component.InitComplete.CommonTasks()
            If (initComplete_Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return (initComplete_Status)
            End If


            ' The JALRALOR view goes on the explorer's current folder, which is the exercise
            ' folder displayed at the end of Init. TestComplete deletes the view from that same
            ' folder, so the name must stay the same in both places.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, Tools.JalralorFolderManager.viewType.messageView, Tools.JalralorFolderManager.sort.byReceivedDate, True)

            ' The working folder filled by the file copy in Init is emptied here, after the
            ' exercise items have been created.
            common.emptyTheFolder(Paths.Workingfolder)

            ' Test reads the live search box text. Clearing it here means a search left over from
            ' before the exercise cannot match the criteria by itself.
            My.Component.ApplicationManager.Application.ActiveExplorer.ClearSearch()
            initComplete_Status = My.Component.InitComplete.FinalTasks()
            If (initComplete_Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return (initComplete_Status)
            End If
        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6201_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' This method must be used to perform any preliminary task that must be done before launching the test phase
    ''' &lt;BR/&gt;Sequence in component : First step of the sequence after CheckInstruction
    ''' </summary>
    ''' <returns>ReadyState enumeration value corresponding to the result of the step</returns>
    ''' <remarks>This method should NEVER display an error except if required</remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        'trace in les dll : fichier file et debutrace et fintrace methodes 
        Dim ffolder As MAPIFolder = Nothing
        Dim mail As MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim pretest_status As Client.Plugin.Base.AssignedUnit.ReadyState
            pretest_status = My.Component.PreTest.CommonTasks()
            If (pretest_status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return (pretest_status)
            End If

            'verifier s'il y a une instance de l'explorater d'apres la classe avant d'activer l'explorer
            pretest_status = My.Component.PreTest.hasExplorer()
            If (pretest_status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return (pretest_status)
            End If

            ' The application is activated before the folder lookup and item checks.
            ApplicationManager.Activate(False)

            ffolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            ' A missing exercise folder stops PreTest with that status before the item check is
            ' reached.
            pretest_status = My.Component.PreTest.FolderExists(ffolder)
            If (pretest_status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return (pretest_status)
            End If


            ' The test phase only starts if the item "mail-5" is present in the exercise folder.
            pretest_status = My.Component.PreTest.hasCorrectItemInFolder("mail-5", ffolder, True)
            If (pretest_status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return (pretest_status)
            End If

            pretest_status = My.Component.PreTest.FinalTasks()
            If (pretest_status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (pretest_status)
            End If


        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6201_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Launches the component test process to analyse user actions.
    ''' &lt;BR/&gt;Sequence in component : First step of the sequence after PreTest
    ''' </summary>
    ''' <returns>ReadyState enumeration value corresponding to the result of the step</returns>
    ''' <remarks>This method should NEVER display an error except if required</remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        'trace in les dll : fichier file et debutrace et fintrace methodes 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' The result is created before the Try, so the ByRef argument is never left as Nothing,
        ' even when an exception is thrown.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            Dim handle As IntPtr
            ' The explorer window is located by its caption. This handle is the root that
            ' hasSearchText searches from.
            handle = dialogBox.getHwndWindow(ApplicationManager.Application.ActiveExplorer.Caption, False, 0, False)
            ' Scoring has three outcomes. A wrong or missing search text gives 0 with
            ' Html_Response_A. The right text in any folder other than the exercise folder, or
            ' with no current folder, gives 0 with Html_Response_B. The right text in the exercise
            ' folder gives 100 with HtmlWellDone.
            If (hasSearchText(handle, AuResources.GetStringValue("var_searchcriteria"))) Then
                If ApplicationManager.Application.ActiveExplorer.CurrentFolder IsNot Nothing Then
                    ' Folder paths are compared case-insensitively. The exercise folder is looked
                    ' up again here instead of being kept from Init.
                    If ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower() <> jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox).FolderPath.ToLower() Then
                        result.Score = 0
                        result.Message = AuResources.GetStringValue("Html_Response_B")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    result.Score = 0
                    result.Message = AuResources.GetStringValue("Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                result.Score = 100
                result.Message = AuResources.HtmlWellDone
            Else
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6201_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        ' Reached only on the 100 score path. The zero-score paths return from inside the Try.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' The testcomplete operations must be developed for releasing a passed control or restock a failed user action 
    ''' that was inducing without any reparation suggestion.
    ''' &lt;BR/&gt;Sequence in component : First step of the sequence after test
    ''' </summary>
    ''' <returns>ReadyState enumeration value corresponding to the result of the step</returns>
    ''' <remarks>This method should NEVER display an error except if required</remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'trace in les dll : fichier file et debutrace et fintrace methodes 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            Dim testcomplete_Status As Client.Plugin.Base.AssignedUnit.ReadyState
            testcomplete_Status = My.Component.TestComplete.CommonTasks()
            If (testcomplete_Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' If CommonTasks fails, the registry is restored unless the unit must be
                ' reinitialized. Either way, the search clearing, parameter restore and view
                ' deletion below are skipped.
                If (testcomplete_Status.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction) Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If


                Return (testcomplete_Status)
            End If

            ' ActiveExplorer is Nothing when no explorer window is open. The count check keeps
            ' ClearSearch from being called on Nothing.
            If ApplicationManager.Application.Explorers.Count > 0 Then
                ApplicationManager.Application.ActiveExplorer.ClearSearch()
            End If
            ' Restore order is user parameters, then the exercise folder view, then registry
            ' values, then FinalTasks. This mirrors the saves made in PreInit.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox))
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            My.Component.TestComplete.FinalTasks(Paths)

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6201_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Decides whether the learner typed the expected text into the explorer's search box. It walks
    ''' down a fixed chain of child windows: folderbar/AfxWndW, then
    ''' NUIDocumentWindow/NetUINativeHWNDHost, then NetUIHWND, then NetUICtrlNotifySink. If any
    ''' level is missing, the result is False rather than an exception, so Test scores the attempt
    ''' as "no search" (Html_Response_A).
    ''' </summary>
    Private Function hasSearchText(ByVal parentHandle As IntPtr, ByVal searchText As String) As Boolean
        TraceHelp.DebutTrace("DialogBox", "hasSearchText")
        Try
            Dim handle, handle1, handle2, handle0 As IntPtr
            Dim listChildHandles As List(Of IntPtr)
            handle = dialogBox.findHwndWindowEx(parentHandle, "folderbar", "AfxWndW")
            If handle = IntPtr.Zero Then
                Return False
            End If
            handle1 = dialogBox.findHwndWindowEx(handle, "NUIDocumentWindow", "NetUINativeHWNDHost")
            If handle1 = IntPtr.Zero Then
                Return False
            End If
            handle2 = dialogBox.findHwndWindowEx(handle1, "", "NetUIHWND")
            If handle2 = IntPtr.Zero Then
                Return False
            End If
            handle0 = dialogBox.findHwndWindowEx(handle2, "", "NetUICtrlNotifySink")
            If handle0 = IntPtr.Zero Then
                Return False
            End If
            listChildHandles = dialogBox.GetChildWindows(handle0, False)
            If listChildHandles.Count = 0 Then
                Return False
            End If

            ' Only the first child of the notify sink is checked. It must be a RICHEDIT60W control
            ' whose text matches the criteria, ignoring case. Because And does not short-circuit,
            ' GetText and getWindowClassName both run every time.
            If dialogBox.GetText(listChildHandles(0)).ToLower = searchText.ToLower And dialogBox.getWindowClassName(listChildHandles(0)) = "RICHEDIT60W" Then
                Return True
            Else
                Return False
            End If


        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace("DialogBox", "hasSearchText")

            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException(("Une erreur est survenue durant l'appel de la fonction DialogBox.getSearchElements pour la recherche des éléments dans le volet de recherche par API"), ex)
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace("DialogBox", "hasSearchText")
            Throw newEx
        End Try

    End Function

End Class
