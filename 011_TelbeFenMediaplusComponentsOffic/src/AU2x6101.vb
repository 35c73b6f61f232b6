Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Friend Class AU2x6101
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One number per phase, used as ErrorNumber on the wrapped exception thrown by that phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6101_PreInit_Error = 22492404
        AU2x6101_Init_Error = 22492405
        AU2x6101_InitComplete_Error = 22492406
        AU2x6101_PreTest_Error = 22492407
        AU2x6101_Test_Error = 22492408
        AU2x6101_TestComplete_Error = 22492409
    End Enum
    Private userParameters As UserParameters
    Private startTag As Integer
    Private AppManager101 As My.Component.PreInit.AU101

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property


#Region "Properties"
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            ' Casts the base paths to the PowerPoint Paths type. CType throws
            ' InvalidCastException if the base holds an incompatible object.
            Return CType(MyBase.pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property
#End Region

#Region "Phase d'execution"
    ''' <summary>
    ''' Phase de pré-initialisation de l'unité d'affectation
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim CurrentRsRetuFct As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Ouverture de la pile des appels.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            'Vérification de la présence de l'application sur le poste du candidat.
            CurrentRsRetuFct = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Each step must return OK before the next runs. On any other state, the trace is
            ' closed and that state goes back to the caller unchanged.
            If CurrentRsRetuFct.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermeture de la pile des appels.
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return CurrentRsRetuFct
            End If
            'Verification de l'état de l'application
            CurrentRsRetuFct = My.Component.PreInit.IsApplicationStarted(Resources)
            If CurrentRsRetuFct.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermeture de la pile des appels.
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return CurrentRsRetuFct
            End If

            ' The recent-file lists are cleaned here, before Init copies the exercise file in.
            cleanRegistry(Resources.GetStringValue("var_registrypath"))

            'Initialisation des informations lors de la pré-initialisation.
            AppManager101 = New My.Component.PreInit.AU101()
            ' AppManager101 is kept in a field and is also passed to CommonTasks.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, AppManager101)

            'Fin des traitements.    
            CurrentRsRetuFct = My.Component.PreInit.FinalTasks(Resources)
            If CurrentRsRetuFct.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermeture de la pile des appels.
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return CurrentRsRetuFct
            End If

        Catch ObjexcpAppli As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fermeture de la pile des appels.
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch objexcp As Exception
            'Création et envoi de l'exception
            Dim objExcpAppli As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, objexcp)
            ' Other exceptions are wrapped with the number of this phase. Each phase has its
            ' own number in enuExceptionNumber.
            objExcpAppli.ErrorNumber = enuExceptionNumber.AU2x6101_PreInit_Error
            Trace.TraceError("Error : " & objExcpAppli.ToString())
            'Fermeture de la pile des appels.
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw objExcpAppli
        End Try

        'Fermeture de la pile des appels.
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Phase de l'initialisation de l'unité d'affectation.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration des variables
        Dim CurrentRsltFunct As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim fileInfo As FileInfos
        Dim folderInfo As FolderInfos

        'Ouverture de la pile des appels.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            'Traitement commun 
            CurrentRsltFunct = My.Component.Init.CommonTasks(Resources, Paths)
            If CurrentRsltFunct.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return CurrentRsltFunct
            End If

            'copy
            folderInfo = New FolderInfos()
            ' Copies File_SourceName_1 from the source folder into Paths(Resources) under the
            ' name File_DestinationName_1, which is the name Test and cleanRegistryMRU look
            ' for.
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths(Resources)
            fileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo, False)
        Catch eex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim jalralorWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            jalralorWinApp.ErrorNumber = enuExceptionNumber.AU2x6101_Init_Error
            Trace.TraceError("Error : " & jalralorWinApp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorWinApp

        Finally
            'Destruction des objets creés
            folderInfo = Nothing
            fileInfo = Nothing
        End Try
        'Fermeture de la pile des appels.
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Phase de l'initialisation complete de l'unité d'affectation.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration des variables.
        Dim RsltForIniFct As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Ouverture de la pile des appels.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            RsltForIniFct = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If RsltForIniFct.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return RsltForIniFct
            End If


        Catch objexcpAppli As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fermeture de la pile des appels.
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch objexcp As Exception
            'Création et envoi de l'exception.
            Dim jalralorWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), objexcp)
            jalralorWinApp.ErrorNumber = enuExceptionNumber.AU2x6101_InitComplete_Error
            Trace.TraceError("Error : " & jalralorWinApp.ToString)
            'Fermeture de la pile des appels.
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw jalralorWinApp

        End Try
        'Fermeture de la pile des appels.
        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Phase de pré-test de l'unité d'affectation.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration des variables
        Dim RsltFobjex As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Ouverture de la pile des appels.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            RsltFobjex = My.Component.PreTest.CommonTasks(Resources)
            If RsltFobjex.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermeture de la pile des appels.
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return RsltFobjex
            End If

            ' The application is activated between the common and final pre-test tasks.
            ApplicationManager.Activate(False)

            RsltFobjex = My.Component.PreTest.FinalTasks(Resources)
            If RsltFobjex.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermeture de la pile des appels.
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return RsltFobjex
            End If


        Catch objexcpAppli As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fermeture de la pile des appels.
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch objexcp As Exception
            'appel de la création et envoi de l'exception.
            Dim jalralorWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), objexcp)
            jalralorWinApp.ErrorNumber = enuExceptionNumber.AU2x6101_PreTest_Error
            Trace.TraceError("Error : " & jalralorWinApp.ToString)
            'Fermeture de la pile des appels 
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw jalralorWinApp

        End Try
        'Fermeture de la pile des appels.
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Phase du test de l'unité d'affectation.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        'Déclaration des variables.
        Dim boolFichierTrouve As Boolean = False
        Dim boolPath As Boolean = False
        Dim boolActiveDoc As Boolean = False
        Dim objTag As New Tag
        Dim i As Integer

        'Ouverture de la pile des appels.
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        'Initialisation du resultat du test.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try


            ' With no presentation open, the candidate gets the same message as for a missing
            ' file.
            If ApplicationManager.Application.Presentations.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Every scored outcome returns OK, and pass or fail is carried only by
                ' result.Score.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Presentations is 1-based. The loop never exits early, and each flag stays True
            ' once any presentation sets it.
            For i = 1 To ApplicationManager.Application.Presentations.Count
                ' Matches the open presentation by name, either as it stands or with ".pptx"
                ' appended, ignoring case. For example, a Name of "Report" becomes
                ' "report.pptx". Both sides of Or are always evaluated.
                If (CStr(ApplicationManager.Application.Presentations.Item(i).Name & ".pptx").ToLower = Resources.GetStringValue("File_DestinationName_1").ToLower Or ApplicationManager.Application.Presentations.Item(i).Name.ToLower = Resources.GetStringValue("File_DestinationName_1").ToLower) Then
                    boolFichierTrouve = True
                End If

                ' The full path is normalised with formatLocalSkyDrivePath and encodePath
                ' before it is compared, ignoring case, with the expected working file.
                If (Paths.encodePath(Paths.formatLocalSkyDrivePath(ApplicationManager.Application.Presentations.Item(i).FullName, Resources, "")).ToLower = Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")).ToLower) Then
                    boolPath = True

                    ' The active check is made only for a presentation whose path matches, so
                    ' an active copy opened from another folder does not count.
                    If (ApplicationManager.Application.Presentations.Item(i) Is ApplicationManager.Application.ActivePresentation) Then
                        boolActiveDoc = True
                    End If
                End If
            Next

            ' The checks run in this order: name, then folder, then active. The first one that
            ' fails decides the message.
            If boolFichierTrouve = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If boolPath = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If boolActiveDoc = False Then
                'resultat avec le tag est mauvais
                result.Score = 0
                'Libellé du message obtenus.
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                result.Message = Resources.GetStringValue("Html_Response_C")

                'Execution reussis.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'Verification des tags du fichier.
            If (startTag = objTag.TagPresentationSlides(ApplicationManager.Application.ActivePresentation) Or Not ApplicationManager.Application.ActivePresentation.Slides.Count = 3) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'resultat avec les 2 tags est bon
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ObjexcpAppli As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fermeture de la pile des appels.
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch objexcp As Exception
            'appel de la création et envoi de l'exception.
            Dim jalralorWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), objexcp)
            jalralorWinApp.ErrorNumber = enuExceptionNumber.AU2x6101_Test_Error
            Trace.TraceError("Error : " & jalralorWinApp.ToString)
            'Fermeture de la pile des appels.
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw jalralorWinApp
        Finally
            'Libération de la mémoire de l'object Tag créé (remplace le Delete)
            objTag = Nothing
        End Try

        'Fermeture de la pile des appels.
        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Phase du test complete de l'unité d'affectation.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'déclaration des variables et constantes
        Dim RsltForPreTFct As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim RsltForCloseFct As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Ouverture de la pile des appels.
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Traitements communs vis à vis du site support ( Fermeture et echange des fichiers) 
            RsltForPreTFct = My.Component.TestComplete.CommonTasks(Resources)
            ' Only a KO state triggers closing the files in the working and template folders.
            ' If that closing fails, the user parameters are restored and its state is
            ' returned.
            If RsltForPreTFct.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If RsltForPreTFct.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    RsltForCloseFct = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If RsltForCloseFct.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        'Fermeture de la pile des appels
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return RsltForCloseFct
                    End If
                End If
                ' Restores the saved application parameters on every non-OK path that reaches
                ' here, then returns the state from CommonTasks.
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return RsltForPreTFct
            End If

            'Traitement spécifique par rapport à le PreTest de l'unité d'affectation.
            ApplicationManager.QuitApplication()

            'Traitements finaux
            RsltForPreTFct = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If RsltForPreTFct.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermeture de la pile des appels.
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RsltForPreTFct
            End If


        Catch objexcpAppli As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fermeture de la pile des appels.
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch objexcp As Exception
            'Appel de la  création et envoi de l'exception.
            Dim jalralorWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, objexcp)
            jalralorWinApp.ErrorNumber = enuExceptionNumber.AU2x6101_TestComplete_Error
            Trace.TraceError("Error : " & jalralorWinApp.ToString)
            Throw jalralorWinApp
        End Try
        'Fermeture de la pile des appels.
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    Public Sub cleanRegistry(ByVal pathRegistry As String)
        ' Cleans the per-account lists under "User MRU" first (subkey scan), then the lists
        ' directly under the given path.
        cleanRegistryMRU(pathRegistry & "\User MRU", False)
        cleanRegistryMRU(pathRegistry, True)
    End Sub

    Public Sub cleanRegistryMRU(ByVal pathRegistry As String, ByVal isLocalAccount As Boolean)
        Dim fileMRU As Microsoft.Win32.RegistryKey = Nothing
        Dim placeMRU As Microsoft.Win32.RegistryKey = Nothing
        Dim fileMRUName() As String
        Dim placeMRUName() As String
        Dim cpt As Integer
        Dim cpt2 As Integer
        Dim bFileMRU As Boolean = False
        Dim bPlaceMRU As Boolean = False
        Tracehelp.DebutTrace(Me.GetType.ToString, "cleanRegistryMRU")

        Dim oregJalralorSite As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(pathRegistry)

        If Not oregJalralorSite Is Nothing Then
            fileMRU = getMRUKey(oregJalralorSite, "File MRU", isLocalAccount)
            If Not fileMRU Is Nothing Then
                fileMRUName = fileMRU.GetValueNames

                ' The names were captured before the loop, so deleting values inside it does
                ' not disturb the iteration.
                For cpt = 0 To fileMRUName.Length - 1
                    ' A recent-file entry is dropped if it mentions the exercise file name or
                    ' the destination folder, compared case-insensitively. Recent-place
                    ' entries below are matched on the folder only.
                    If fileMRU.GetValue(fileMRUName(cpt)).ToString.ToLower().Contains(Resources.GetStringValue("File_DestinationName_1").ToLower()) Or fileMRU.GetValue(fileMRUName(cpt)).ToString.ToLower().Contains(Paths(Resources).ToLower()) Then
                        fileMRU.DeleteValue(fileMRUName(cpt))
                        bFileMRU = True
                    End If
                Next
                fileMRU.Close()
            End If

            placeMRU = getMRUKey(oregJalralorSite, "Place MRU", isLocalAccount)
            If Not placeMRU Is Nothing Then
                placeMRUName = placeMRU.GetValueNames

                For cpt2 = 0 To placeMRUName.Length - 1
                    If placeMRU.GetValue(placeMRUName(cpt2)).ToString.ToLower().Contains(Paths(Resources).ToLower()) Then
                        placeMRU.DeleteValue(placeMRUName(cpt2))
                        bPlaceMRU = True
                    End If
                Next
                placeMRU.Close()
            End If
            oregJalralorSite.Close()
        End If

        ' Renumbering runs only when something was removed. It reopens the key because the
        ' handles above are already closed.
        If bFileMRU Then
            renameMRUList(pathRegistry, "File MRU", isLocalAccount)
        End If

        If bPlaceMRU Then
            renameMRUList(pathRegistry, "Place MRU", isLocalAccount)
        End If

        Tracehelp.FinTrace(Me.GetType.ToString, "cleanRegistryMRU")
    End Sub

    Public Sub renameMRUList(ByVal pathRegistry As String, ByVal keyName As String, ByVal isLocalAccount As Boolean)
        Dim MRU As Microsoft.Win32.RegistryKey

        Tracehelp.DebutTrace(Me.GetType.ToString, "renameMRUList")
        Dim oregJalralorSite As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(pathRegistry)

        If Not oregJalralorSite Is Nothing Then
            MRU = getMRUKey(oregJalralorSite, keyName, isLocalAccount)
            If Not MRU Is Nothing Then
                manageRegValues(MRU)
                MRU.Close()
            End If
            oregJalralorSite.Close()
        End If
        Tracehelp.FinTrace(Me.GetType.ToString, "renameMRUList")
    End Sub

    ''' <summary>
    ''' With isLocalAccount, keyName is opened directly under the base key. Otherwise each
    ''' subkey is tried in order and only the first one containing keyName is returned, so any
    ''' later matches are left untouched. The key is opened writable because callers delete and
    ''' set values on it. Returns Nothing when it is not found.
    ''' </summary>
    Private Function getMRUKey(ByVal regBaseKey As Microsoft.Win32.RegistryKey, ByVal keyName As String, ByVal isLocalAccount As Boolean) As Microsoft.Win32.RegistryKey
        Dim regMUUKey As Microsoft.Win32.RegistryKey
        Dim regMUU As Microsoft.Win32.RegistryKey
        If isLocalAccount Then
            regMUU = regBaseKey.OpenSubKey(keyName, True)
            If Not regMUU Is Nothing Then
                Return regMUU
            End If
        Else
            Dim sSubKeyNames() As String = regBaseKey.GetSubKeyNames
            For i As Integer = 0 To sSubKeyNames.Length - 1
                regMUUKey = regBaseKey.OpenSubKey(sSubKeyNames(i))
                If Not regMUUKey Is Nothing Then
                    regMUU = regMUUKey.OpenSubKey(keyName, True)
                    If Not regMUU Is Nothing Then
                        Return regMUU
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

    'Cette methode pemet de renommer les valeurs d'une clé MRUlist de la base de registre
    Private Sub manageRegValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        Dim regList As New List(Of Object())
        Dim sSubKeyNames() As String
        Dim itemIndice As Integer
        Dim valueKind As Microsoft.Win32.RegistryValueKind
        Dim value As Object

        'Récupération des valeurs de la clé
        sSubKeyNames = regKey.GetValueNames

        ' All values are read before any is deleted, because a new name such as "item 2" may
        ' match an old name that has not been read yet. Registry value names are
        ' case-insensitive.
        For i As Integer = 0 To sSubKeyNames.Length - 1
            itemIndice = i + 1 'Recupère la position de l'item dans le registre
            value = regKey.GetValue(sSubKeyNames.ElementAt(i))
            valueKind = regKey.GetValueKind(sSubKeyNames.ElementAt(i))
            'On stocke les informations de l'item de la liste
            regList.Add(New Object() {regKey, "item " & itemIndice.ToString, value, valueKind})
        Next
        'On supprime les items du registre
        For i As Integer = 0 To sSubKeyNames.Length - 1
            regKey.DeleteValue(sSubKeyNames.ElementAt(i))
        Next
        'On reecrit les items dans le registre 
        regList.ForEach(AddressOf addRegistry)
    End Sub

    'Défini la façon d'écrire avec la méthode ForEach
    Private Sub addRegistry(ByVal item As Object())
        Dim currentkey As Microsoft.Win32.RegistryKey = CType(item(0), Microsoft.Win32.RegistryKey)
        Dim Name As String = item(1).ToString()
        Dim value As Object = item(2)
        Dim valueKind As Microsoft.Win32.RegistryValueKind = CType(item(3), Microsoft.Win32.RegistryValueKind)
        currentkey.SetValue(Name, value, valueKind)
    End Sub
#End Region

End Class
