Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports System.IO
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports Microsoft.Win32
Imports TelbeFen.Common.Exceptions

''' <summary>
''' Grades the Outlook 2013 signature exercise. It passes when a JALRALOR signature folder exists
''' under the user's signatures directory.
''' </summary>
Friend Class AU7x6211
    Inherits AssignedUnitModel

    'Classe de gestion des paramètres utilisateur pouvant être modifiés par l'UA
    Private userParameters As New UserParameters()
    'Classe de gestion des répertoires
    Private jalralorManager As New Tools.JalralorFolderManager()
    'Classe contenant les variables commune à l'ensemble des AU du module
    Private common As New Tools.Common()

#Region "Enumération des exceptions"
    ''' <summary>
    ''' Numéro d'erreur lié aux exceptions
    ''' (Dernier numéro utilisé : 42506656)
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own number, so a traced error identifies the failing phase. New
        ''' values must not reuse these.
        ''' </summary>
        AU7x6211_PreInit_Error = 42506650
        AU7x6211_Init_Error = 42506651
        AU7x6211_InitComplete_Error = 42506652
        AU7x6211_PreTest_Error = 42506653
        AU7x6211_Test_Error = 42506654
        AU7x6211_TestComplete_Error = 42506655
        AU7x6211_getTextFile_Error = 42506656
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    'Chemins utilisés pendant les étapes préparatoires et la réalisation de l'UA
    Protected Shadows Property Paths As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            ' CType throws InvalidCastException if the base Paths holds an object of another type.
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Checks Outlook is usable, saves the registry and user settings that TestComplete restores,
    ''' and shows the inbox.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            '-----------------------
            ' Opérations communes 
            '-----------------------
            Dim state = My.Component.PreInit.initAU(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If
            '-----------------------
            ' Vérifie que Outlook est ouvert
            '-----------------------
            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If
            '-----------------------
            ' Vérifie qu'aucune boite de dialogue n'est ouverte
            '-----------------------
            state = My.Component.PreInit.IsDialogBoxClosed
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If
            '-----------------------
            ' Opérations à effectuer avant chaque AU
            '-----------------------
            My.Component.PreInit.SaveRegistryValues(userParameters)
            '-----------------------
            '  Opérations sur les processus
            '-----------------------
            state = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If
            '-----------------------
            '  Vérifie que le profil est correct 
            '-----------------------
            state = My.Component.PreInit.isCorrectAccount()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If
            '-----------------------
            ' Sauvegarde des paramètres utilisateur modifiés par l'UA
            '-----------------------
            My.Component.PreInit.SaveParamUser(userParameters)

            '-----------------------
            ' Affiche l'explorateur de la boîte de réception
            '-----------------------
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            '-----------------------
            ' Opérations à effectuer à la fin du preinit (Ne pas modifier)
            '-----------------------
            state = My.Component.PreInit.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The inner exception is kept, so the original cause stays visible in the trace.
            Dim pluginEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            pluginEx.ErrorNumber = enuExceptionNumber.AU7x6211_PreInit_Error
            Trace.TraceError("Error : " & pluginEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pluginEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        '-----------------------
        ' Retour SUCCES
        '-----------------------
        Return MyBase.PreInit()


    End Function

    ''' <summary>
    ''' Shows the current folder of the active explorer before the user starts.
    ''' </summary>
    Public Overloads Overrides Function Init() As AssignedUnit.ReadyState

        '===============================
        ' Déclaration des variables
        '==============================


        Dim CurrentExplorer As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folders As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim cmpFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            Dim state = My.Component.Init.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            '---------------------------------------------------------
            ' Instance d'une nouvelle classe contenant les informations du dossier
            ' et mise en place des répertoires du dossier dst dans le dossier src
            '---------------------------------------------------------
            folders = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Le répertoire src à compléter, il sera le répertoire source pour la vérification
            folders.SourceFolder = Paths.SourceFilePath
            ' Le répertoire de destination pour les mises à jour
            folders.DestinationFolder = Paths.Workingfolder

            ' ActiveExplorer returns Nothing when no explorer window is open. The resulting
            ' exception is wrapped with the Init error number.
            common.displayFolder(CType(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).ActiveExplorer(), Microsoft.Office.Interop.Outlook._Explorer).CurrentFolder)

            '----------------------------------------------------------------
            ' Opérations à effectuer a la fin de l'initialisation (Ne pas modifier)
            ' Toujours à terminer par cet appel
            '----------------------------------------------------------------
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim pluginEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pluginEx.ErrorNumber = enuExceptionNumber.AU7x6211_Init_Error
            Trace.TraceError("Error : " & pluginEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pluginEx
        Finally
            folders = Nothing
            fileInfos = Nothing
            cmpFolderInfos = Nothing
        End Try
        '----------------------------------------------------------------
        ' Opérations à effectuer a la fin de la phase init, Cette opération est Obligatoire
        '----------------------------------------------------------------
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Called only on the success path. Every failure returns or throws before this line.
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Removes exercise signatures left by earlier runs.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim state = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            '---------------------------------------------------------
            ' Suppression de la signature JALRALOR dans les répertoires de l'utilisateur
            '---------------------------------------------------------
            deleteJalralorSignature()

            '----------------------------------------------------------------
            ' Opérations à effectuer a la fin de la phase initcomplete
            '----------------------------------------------------------------
            state = My.Component.InitComplete.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim pluginEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pluginEx.ErrorNumber = enuExceptionNumber.AU7x6211_InitComplete_Error
            Trace.TraceError("Error : " & pluginEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pluginEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks that an explorer is open and that the signature has the expected format before
    ''' grading.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        '===============================
        ' Déclaration des variables
        '==============================
        Dim CurrentExplorer As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim state = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            '-----------------------
            ' Vérifie qu'un explorateur Outlook est ouvert
            '-----------------------
            state = My.Component.PreTest.hasExplorer()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            My.Component.ApplicationManager.Activate(False)

            '-----------------------
            ' Vérifie que la signature est au bon format
            '-----------------------

            state = My.Component.PreTest.isValidSignature()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If
            '-----------------------
            ' Opérations à effectuer à la fin du pretest (Ne pas modifier)
            '-----------------------
            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim pluginEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            pluginEx.ErrorNumber = enuExceptionNumber.AU7x6211_PreTest_Error
            Trace.TraceError("Error : " & pluginEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pluginEx
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Scores 0 or 100 depending on whether the expected signature folder exists.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        '-----------------------
        ' Déclaration des variables
        '-----------------------
        Dim pathSignature As String = String.Empty
        Dim pathJalralorFolder As String = String.Empty
        Dim pathJALRALOR_x0020_JALRALOR_FOLDER As String = String.Empty
        Dim signatureFolderName As String = String.Empty

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The ByRef result is always replaced, so any instance passed in by the caller is
        ' discarded.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            '========================================================================================
            ' Vérification que les signatures (texte & rtf) sont contiennent bien la variable JALRALOR
            '========================================================================================
            signatureFolderName = getSignatureFolderName()
            ' The result is %AppData%\Microsoft\<name>, where <name> comes from the Office 15.0
            ' registry value. For example, with no value set this gives
            ' %AppData%\Microsoft\Signatures.
            pathSignature = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), _
                                                                        "Microsoft\" & signatureFolderName)

            ' These two names must stay identical to those built in deleteJalralorSignature.
            ' Otherwise cleanup would leave a folder that makes the next run pass without any
            ' work.
            pathJALRALOR_x0020_JALRALOR_FOLDER = Path.Combine(pathSignature, "JALRALOR_" & Resources.GetStringValue("var_directoryinfo"))
            pathJalralorFolder = Path.Combine(pathSignature, "JALRALOR-" & Resources.GetStringValue("var_directoryinfo"))

            ' Score 0 only when neither folder exists. Either separator, "JALRALOR_" or
            ' "JALRALOR-" followed by the same resource value, counts as a pass, and the files
            ' inside are not inspected.
            If Not Directory.Exists(pathJALRALOR_x0020_JALRALOR_FOLDER) And Not Directory.Exists(pathJalralorFolder) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                ' A missing folder is a wrong answer, not a failure, so the phase still reports
                ' NoError with score 0.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim pluginEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            pluginEx.ErrorNumber = enuExceptionNumber.AU7x6211_Test_Error
            Trace.TraceError("Error : " & pluginEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pluginEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the saved settings and removes the signature created during the exercise.
    ''' </summary>
    Public Overloads Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim state = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Si erreur sévère, ne pas restaurer les valeurs de registry.
                If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return state
            End If
            '----------------------------------------------------------------
            ' Opérations à effectuer à la fin du testComplete
            '----------------------------------------------------------------
            ' restauration des paramètres utilisateur.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' Runs after Test, so the user's signature is graded before it is deleted. Runs before
            ' the registry restore.
            deleteJalralorSignature()
            ' restauration des paramètres Registry.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            My.Component.TestComplete.FinalTasks(Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim pluginEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            pluginEx.ErrorNumber = enuExceptionNumber.AU7x6211_TestComplete_Error
            Trace.TraceError("Error : " & pluginEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pluginEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Retourne le texte du fichier JALRALOR.txt sans espace
    ''' </summary>
    ''' <param name="filePath">chemin du répertoire </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getTextFile(ByVal filePath As String) As String
        Dim lineText As StreamReader = Nothing
        Dim textLineRead As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString, "getTextFile")

        Try
            ' The file is read from inside the folder given, not from filePath itself.
            lineText = New StreamReader(System.IO.Path.Combine(filePath, "JALRALOR.txt"))
            While Not lineText.EndOfStream
                ' Lines are joined with no separator. For example, "Jean Dupont" and "Paris"
                ' become "Jean DupontParis", and then "JeanDupontParis" after the spaces are
                ' removed.
                textLineRead += lineText.ReadLine()
            End While
            lineText.Close()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getTextFile")
            Throw
        Catch ex As Exception
            Dim pluginEx As WindowsApplicationException
            pluginEx = New WindowsApplicationException("Une erreur est survenue durant la phase du getTextFile de la classe : " & Me.GetType.ToString, ex)
            pluginEx.ErrorNumber = enuExceptionNumber.AU7x6211_getTextFile_Error
            Trace.TraceError("Error : " & pluginEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getTextFile")
            Throw pluginEx
        Finally
            ' Closing again here also releases the reader when reading throws before the Close
            ' above.
            If lineText IsNot Nothing Then
                lineText.Close()
            End If
            lineText = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "getTextFile")

        ' Only plain spaces are removed. Tabs and other whitespace are kept.
        Return textLineRead.Replace(" ", "")
    End Function


    ''' <summary>
    ''' Supprime la signature JALRALOR dans les répertoires de l'utilisateur
    ''' </summary> 
    ''' <remarks></remarks>
    Private Sub deleteJalralorSignature()
        Dim pathSignature As String = String.Empty
        Dim pathJalralorFolder As String = String.Empty
        Dim pathJALRALOR_x0020_JALRALOR_FOLDER As String = String.Empty
        Dim signatureFolderName As String = String.Empty
        Dim signatureEnifolderOld As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString, "deleteJalralorSignature")

        Try

            ' Suppression du répertoire des signatures existant
            signatureFolderName = getSignatureFolderName()
            pathSignature = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), _
                                                                        "Microsoft\" & signatureFolderName)

            pathJALRALOR_x0020_JALRALOR_FOLDER = System.IO.Path.Combine(pathSignature, "JALRALOR_" & Resources.GetStringValue("var_directoryinfo"))
            pathJalralorFolder = System.IO.Path.Combine(pathSignature, "JALRALOR-" & Resources.GetStringValue("var_directoryinfo"))

            ' Suppression du répertoire existant 
            If System.IO.Directory.Exists(pathJALRALOR_x0020_JALRALOR_FOLDER) Then
                ' Top-level files are removed, then the folder is deleted with its subfolders.
                ' A locked file still makes it throw. The catch below then skips every later
                ' deletion in this method.
                For Each pf In System.IO.Directory.GetFiles(pathJALRALOR_x0020_JALRALOR_FOLDER)
                    System.IO.File.Delete(pf)
                Next
                System.IO.Directory.Delete(pathJALRALOR_x0020_JALRALOR_FOLDER, True)
            End If

            If System.IO.Directory.Exists(pathJalralorFolder) Then
                For Each pf In System.IO.Directory.GetFiles(pathJalralorFolder)
                    System.IO.File.Delete(pf)
                Next
                System.IO.Directory.Delete(pathJalralorFolder, True)
            End If

            '------------------------------------------------
            ' Suppression des fichiers JALRALOR.rtf et JALRALOR.txt s'il existe à la racine des signatures
            '------------------------------------------------
            If System.IO.File.Exists(System.IO.Path.Combine(pathSignature, "JALRALOR.txt")) Then
                System.IO.File.Delete(System.IO.Path.Combine(pathSignature, "JALRALOR.txt"))
            End If

            If System.IO.File.Exists(System.IO.Path.Combine(pathSignature, "JALRALOR.rtf")) Then
                System.IO.File.Delete(System.IO.Path.Combine(pathSignature, "JALRALOR.rtf"))
            End If

            If System.IO.File.Exists(System.IO.Path.Combine(pathSignature, "JALRALOR.html")) Then
                System.IO.File.Delete(System.IO.Path.Combine(pathSignature, "JALRALOR.html"))
            End If

            If System.IO.File.Exists(System.IO.Path.Combine(pathSignature, "JALRALOR.htm")) Then
                System.IO.File.Delete(System.IO.Path.Combine(pathSignature, "JALRALOR.htm"))
            End If

        Catch ex As Exception
            Dim pluginEx As New WindowsApplicationException("Une erreur est survenue durant la phase du deleteJalralorSignature de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & pluginEx.ToString)
        Finally
            TraceHelp.FinTrace(Me.GetType.ToString, "deleteJalralorSignature")
        End Try
    End Sub

    ''' <summary> 
    ''' Récupération du nom du répertoire contenant les signatures pour Office 2013
    ''' </summary>
    Public Function getSignatureFolderName() As String

        Dim registrymanager As RegistryKey = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "getSignatureFolderName")

        ' Reads the per-user Office 15.0 (2013) key read-only. If the key or the "Signatures"
        ' value is absent, the default folder name "Signatures" is returned.
        registrymanager = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\General", False)
        Try

        If registrymanager IsNot Nothing Then
            If registrymanager.GetValue("Signatures") IsNot Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getSignatureFolderName")
                Return registrymanager.GetValue("Signatures").ToString()
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "getSignatureFolderName")
                Return "Signatures"
            End If
        End If
        Finally
            If registrymanager IsNot Nothing Then
                registrymanager.Close()
            End If
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "getSignatureFolderName")
        Return "Signatures"

    End Function

End Class
