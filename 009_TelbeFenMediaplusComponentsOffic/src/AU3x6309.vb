' Runs a spell-check exercise in Word through the plugin steps PreInit, Init, InitComplete,
' PreTest and TestComplete. Each step overrides the base AssignedUnitModel step and calls the base
' version only after its own work succeeds. PreInit saves the user's parameters into
' userParameters, which Init and TestComplete later apply and give back. Init saves every value
' under the current user's custom-dictionary registry key into two lists, clears the key and
' writes it again with JALRALOR.DIC first; TestComplete clears it once more and writes the saved
' values back. InitComplete stores a paragraph count that PreTest checks, and every step wraps
' unexpected errors in a WindowsApplicationException numbered from the private enumeration.
Imports System.Collections.Generic
Imports Microsoft.Office.Interop
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

''' <summary>
''' Ajout au dictionnaire Jalralor de mots ou grabataux ou abréviations ou marques dans un document
''' </summary>
Class AU3x6309
    Inherits AssignedUnitModel

#Region "Types privées"

    ''' <summary>
    ''' Error numbers set on wrapped exceptions. A member without an explicit value is one more than
    ''' the member before it, so Init_Error is 22372537 and TestComplete_Error is 22372541. The
    ''' second block runs from 22372543 for GetDicRegistryValues_Error to 22372547 for
    ''' ResetRegistry_Error.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x6309_PreInit_Error = 22372536
        AU3x6309_Init_Error
        AU3x6309_InitComplete_Error
        AU3x6309_PreTest_Error
        AU3x6309_Test_Error
        AU3x6309_TestComplete_Error
        AU3x6309_GetDicRegistryValues_Error = 22372543
        AU3x6309_ClearDicRegistryValues_Error
        AU3x6309_SetNewDicRegistryValues_Error
        AU3x6309_RestoreDicRegistryValues_Error
        AU3x6309_ResetRegistry_Error
    End Enum

    ''' <summary>
    ''' Copy of one registry value under the custom-dictionary key, with its name, kind and data.
    ''' Name can be changed after construction, so SetNewDicRegistryValues can renumber the copy it
    ''' writes back.
    ''' </summary>
    Private Class RegistryValue

        'double declarations to avoid the use of property auto implemented
        Private pieType As Microsoft.Win32.RegistryValueKind
        Private pisName As String
        Private pioValue As Object

        Public Sub New(ByVal name As String, ByVal type As Microsoft.Win32.RegistryValueKind, ByVal value As Object)
            Me.Name = name
            Me.Type = type
            Me.Value = value
        End Sub

        Public Property Type() As Microsoft.Win32.RegistryValueKind
            Get
                Return pieType
            End Get
            Set(ByVal value As Microsoft.Win32.RegistryValueKind)
                pieType = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return pisName
            End Get
            Set(ByVal value As String)
                pisName = value
            End Set
        End Property

        Public Property Value() As Object
            Get
                Return pioValue
            End Get
            Set(ByVal value1 As Object)
                pioValue = value1
            End Set
        End Property

    End Class

#End Region

#Region "Déclaration des variables"

    'Instance du document
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    'Instance du documentManager
    Private documentManager As New TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools.DocumentManager

    'Données utilisateur
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Filled by GetDicRegistryValues. The old list keeps the original names for ResetRegistry to
    ''' write back, while the new list holds separate objects that SetNewDicRegistryValues renames.
    ''' Both stay Nothing when Init finds no custom-dictionary key.
    ''' </summary>
    Private registryOldDictionnaries As List(Of RegistryValue)
    Private registryNewDictionnaries As List(Of RegistryValue)

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Subkey opened with write access under HKEY_CURRENT_USER by Init and ResetRegistry; its
    ''' values are the dictionary entries that Init reorders and TestComplete restores.
    ''' </summary>
    Private Const CUSTOM_DICTIONARY As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"
    ''' <summary>
    ''' Reads and writes the inherited pioPaths field; Shadows hides the base member of the same
    ''' name, so every Paths use in this class goes through this property.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes autogénérées"

    ''' <summary>
    ''' Returns the environment check's state at once when it is not Ok, before the working folder
    ''' is touched. Otherwise it empties the working folder, runs the shared tasks and keeps the
    ''' user's parameters.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Vérification de l'environnement
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'pas valide : fin
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            ' récréer le répertoire de travail
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            ' Tâches communes a tous les composants
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            ' Kept for the whole run: Init passes it to SaveParamDocument, and TestComplete passes
            ' it to RestoreParamDocument and RestoreUserParameters, so PreInit must have completed
            ' before either of them.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch wex As WindowsApplicationException
            ' Already-wrapped errors pass through unchanged so their own error number survives;
            ' only other exceptions are wrapped below with PreInit_Error and the original kept as
            ' the inner exception.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As System.Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x6309_PreInit_Error
            Trace.TraceError("Error : " + wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wex
        End Try

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder and deletes any JALRALOR.DIC left in
    ''' the UProof folder. It then registers JALRALOR.DIC as custom dictionary "1" ahead of the
    ''' user's own, and opens the copy.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim FileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim FolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            ' The copy takes File_SourceName_1 from the source folder and writes it as
            ' File_DestinationName_1 in the working folder that PreInit emptied; Documents.Open
            ' below and PreTest's GetDocument use that same destination name.
            FolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            'déplacer le fichier AssignedUnitDocumentFile dans le répertoire de travail
            'source
            FolderInfos.SourceFolder = Paths.SourceFilePath
            'destination
            FolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            'sélectionner le fichier sur lequel on travaille (VF ou VR)
            FileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)


            'Supprimer l'existance du dictionnaire JALRALOR.DIC
            DeleteJalralorDictionary()

            'Mise à vide du dictionnaire par défaut défini sous le Custom Dictionnary
            Dim registryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CUSTOM_DICTIONARY, True)

            ' With no custom-dictionary key the registry is left as it is and both lists stay
            ' Nothing. The saving, clearing and rewriting below must run in this order, because
            ' clearing before saving would leave nothing for ResetRegistry to write back.
            If registryKey IsNot Nothing Then
                Try
                ' New lists on each Init, so GetDicRegistryValues appends to empty lists.
                registryOldDictionnaries = New List(Of RegistryValue)
                registryNewDictionnaries = New List(Of RegistryValue)

                'On sauvegarde les valeurs existantes dans la clé de registre pour les sauvegarder avant de recréer la nouvelle clé de registre
                GetDicRegistryValues(registryKey)

                'On supprime les valeurs existantes dans la clé de registre pour les sauvegarder avant de recréer la nouvelle clé de registre
                ClearDicRegistryValues(registryKey)

                'On recrée la nouvelle clé de registre
                SetNewDicRegistryValues(registryKey)

                Finally
                    ' Closed even when a step throws. Errors from the helper methods arrive
                    ' already wrapped, so they keep the helper's own number rather than Init_Error
                    ' when they pass through the outer catch.
                    registryKey.Close()
                End Try
            End If

            ' Opened only after the registry holds JALRALOR.DIC as entry 1, and kept in the
            ' document field that InitComplete and PreTest use.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            document.Activate()

            ' VueBandeaux, VueMarges et VueImages
            My.Component.Init.ManageInitialView(Paths)

            ' Tâches communes a tous les composants
            My.Component.Init.SaveParamDocument(userParameters)

            ' Tâches communes a tous les composants
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x6309_Init_Error
            Trace.TraceError("Error : " + wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wex

        Finally
            FolderInfos = Nothing
            FileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' Reached only when every step above succeeded; any exception leaves the method before the
        ' base Init runs.
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' Baseline paragraph count; PreTest passes the same documentManager to
            ' IsNumberparagraphOK to compare against it.
            documentManager.ParagraphsCount = document.Paragraphs.Count
            My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = True
            My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = True
            My.Component.ApplicationManager.Application.Options.CheckSpellingAsYouType = True
            My.Component.ApplicationManager.Application.Options.CheckGrammarAsYouType = True
            ' ResetIgnoreAll empties Word's list of words ignored with Ignore All. Setting
            ' SpellingChecked to False marks the document as unchecked, so Word flags words again
            ' instead of relying on an earlier pass.
            My.Component.ApplicationManager.Application.ResetIgnoreAll()
            My.Component.ApplicationManager.Application.ActiveDocument.SpellingChecked = False
        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x6309_InitComplete_Error
            Trace.TraceError("Error : " + wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function


    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Runs six checks in a fixed order and returns the first state that is not Ok without
        ' running the later checks; the base PreTest is called only when all six pass.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Tâches communes a tous les composants
            oReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01", "s02"})
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérifie que le numéro de la paragraph n'a pas été modifié en cours de route.
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If


        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x6309_PreTest_Error
            Trace.TraceError("Error : " + wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wex

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()


    End Function

    ''' <summary>
    ''' Closes the files, gives back the user's settings, removes JALRALOR.DIC and its
    ''' registration, and quits Word.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Dim oRegistryKey As Microsoft.Win32.RegistryKey

        Try
            Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' A None state from the shared tasks still triggers cleanup: the files are closed,
            ' JALRALOR.DIC is deleted and the registry is restored before None is returned. Any
            ' other state that is not Ok is returned at once without this cleanup.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    ' If closing fails, the dictionary file and the registry are left as Init set
                    ' them, and the close state is returned instead of None.
                    If oCloseReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return oCloseReadyState
                    End If
                    DeleteJalralorDictionary()
                    ResetRegistry()
                End If

                ' Returns the shared tasks' state even when the cleanup above succeeded, so the
                ' base TestComplete is not called on this path.
                Return oReadyState
            End If

            'Restauration des paramètres personnalisés du document 
            My.Component.TestComplete.RestoreParamDocument(userParameters)


            ' close working file but don't control the close
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' The result of CloseWorkingFile above is not checked, but a failure here stops the
            ' method before the user's parameters are restored.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' JALRALOR.DIC is deleted and the registry reset only after this close reports Ok; an
            ' earlier return leaves both in place.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            DeleteJalralorDictionary()

            ' Takes the JALRALOR.DIC entry out and gives the user's dictionaries back their
            ' original names.
            ResetRegistry()

            ' quit Office application
            My.Component.ApplicationManager.QuitApplication()


            ' Runs after Word has quit; a state that is not Ok is returned instead of calling the
            ' base TestComplete.
            oReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x6309_TestComplete_Error
            Trace.TraceError("Error : " + wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wex

        Finally
            oRegistryKey = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Méthodes personnaliséess"

    Private Sub ResetRegistry()
        ' Clears every value under the key, including JALRALOR.DIC as entry 1 and the renumbered
        ' entries, then writes back the values saved by Init under their original names. With no
        ' key present nothing is changed. Errors from the two helpers arrive already wrapped and
        ' pass through with their own numbers.
        Dim oRegistryKey As Microsoft.Win32.RegistryKey = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "ResetRegistry")

        Try

            'On restore la clé de registre avec les anciennes valeurs et sans la nouvelle valeur
            oRegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CUSTOM_DICTIONARY, True)

            If oRegistryKey IsNot Nothing Then
                ClearDicRegistryValues(oRegistryKey)
                RestoreDicRegistryValues(oRegistryKey)
                oRegistryKey.Close()
            End If

            TraceHelp.FinTrace(Me.GetType().ToString(), "ResetRegistry")
        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "ResetRegistry")
            Throw

        Catch ex As System.Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue dans la fonction ResetRegistry du point : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x6309_ResetRegistry_Error
            Trace.TraceError("Error : " + wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "ResetRegistry")
            Throw wex
        Finally
            If oRegistryKey IsNot Nothing Then
                oRegistryKey.Close()
            End If
        End Try
    End Sub

    Private Sub GetDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        ' Expects both lists to exist; Init creates them just before the call. Values are appended
        ' in the order GetValueNames returns, which is the order in which SetNewDicRegistryValues
        ' and RestoreDicRegistryValues later write them.
        Dim name As String

        TraceHelp.DebutTrace(Me.GetType.ToString(), "GetDicRegistryValues")

        Try

            'Récupère les valeurs existantes sous le Custom Dictionnary
            For Each name In regKey.GetValueNames()
                ' Two separate RegistryValue objects per value, so renaming an entry in the new
                ' list leaves the name kept in the old list unchanged; the kind and data are read
                ' again for the second object.
                registryOldDictionnaries.Add(New RegistryValue(name, regKey.GetValueKind(name), regKey.GetValue(name)))
                registryNewDictionnaries.Add(New RegistryValue(name, regKey.GetValueKind(name), regKey.GetValue(name)))
            Next

            TraceHelp.FinTrace(Me.GetType.ToString(), "GetDicRegistryValues")
        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "GetDicRegistryValues")
            Throw

        Catch ex As System.Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x6309_GetDicRegistryValues_Error
            Trace.TraceError("Error : " + wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetDicRegistryValues")
            Throw wex
        End Try
    End Sub

    Private Sub ClearDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        ' GetValueNames returns an array taken before the loop, so deleting values inside it does
        ' not disturb the enumeration. This method has no separate WindowsApplicationException
        ' catch, so any failure, even an already-wrapped one, is wrapped again with
        ' ClearDicRegistryValues_Error.
        Dim name As String
        TraceHelp.DebutTrace(Me.GetType.ToString(), "ClearDicRegistryValues")

        Try

            'Supprime les liens vers les anciens dictionnaires
            For Each name In regKey.GetValueNames()
                regKey.DeleteValue(name)
            Next

            TraceHelp.FinTrace(Me.GetType.ToString(), "ClearDicRegistryValues")
        Catch ex As System.Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ClearDicRegistryValues du point : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x6309_ClearDicRegistryValues_Error
            Trace.TraceError("Error : " + wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "ClearDicRegistryValues")
            Throw wex
        End Try
    End Sub
    ''' <summary>
    ''' Writes JALRALOR.DIC as value "1", then writes back every saved value with its leading
    ''' number raised by one. For example, "1" and "1_state" become "2" and "2_state". The
    ''' existing entries move down, and no saved value lands on "1". Expects the key to have
    ''' been cleared first.
    ''' </summary>
    Private Sub SetNewDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        ' One builder is reused for every value; its Length is set to 0 before each rebuild, so no
        ' suffix carries over from the previous name.
        Dim sbChemin As New Text.StringBuilder
        TraceHelp.DebutTrace(Me.GetType.ToString(), "SetNewDicRegistryValues")
        Try
            'On crée la nouvelle clé de registre 
            regKey.SetValue("1", "JALRALOR.DIC", Microsoft.Win32.RegistryValueKind.String)

            For Each oRegistryValue As RegistryValue In registryNewDictionnaries
                Dim sTabValueCheminInter As String()
                Dim iValueCheminInter As Integer

                ' Only String and Binary values are renamed. A value of any other kind, or one
                ' whose name does not start with a number, is written back under its unchanged
                ' name.
                Select Case oRegistryValue.Type
                    Case Microsoft.Win32.RegistryValueKind.String
                        'Modification de la clé s'il s'agit d'un numéric
                        Dim intCleEnter As Integer = 0
                        ' A name that parses whole as an integer is raised by one; CInt drops any
                        ' leading zeros, so "03" becomes "4".
                        If Integer.TryParse(oRegistryValue.Name, intCleEnter) Then
                            oRegistryValue.Name = (CInt(oRegistryValue.Name) + 1).ToString()
                        ElseIf oRegistryValue.Name.IndexOf("_") <> -1 Then
                            'Modification de la clé s'il s'agit d'un numéric
                            sTabValueCheminInter = oRegistryValue.Name.Split("_"c)
                            ' For a name with an underscore, only the part before the first
                            ' underscore is raised and the rest is joined back with underscores:
                            ' "3_a_b" splits into 3, a and b and becomes "4_a_b".
                            Dim niveauCheminInter As Integer = 0
                            If Integer.TryParse(sTabValueCheminInter(0), niveauCheminInter) Then
                                sTabValueCheminInter(0) = (CInt(sTabValueCheminInter(0)) + 1).ToString()
                                sbChemin.Length = 0
                                ' Runs from index 1 to the last element, so an empty trailing part
                                ' is kept: "2_" splits into "2" and an empty string and becomes
                                ' "3_".
                                For iValueCheminInter = 1 To sTabValueCheminInter.GetUpperBound(0)
                                    sbChemin.Append("_")
                                    sbChemin.Append(sTabValueCheminInter(iValueCheminInter))
                                Next
                                oRegistryValue.Name = sTabValueCheminInter(0) + sbChemin.ToString
                            End If

                        End If


                    Case Microsoft.Win32.RegistryValueKind.Binary
                        'Modification de la clé s'il s'agit d'un numéric
                        sTabValueCheminInter = oRegistryValue.Name.Split("_"c)
                        ' Binary names always go through the underscore split. A name without an
                        ' underscore yields a single part, so the loop adds nothing and "5"
                        ' becomes "6".
                        Dim niveauCheminInter As Integer = 0
                        If Integer.TryParse(sTabValueCheminInter(0), niveauCheminInter) Then
                            sTabValueCheminInter(0) = (CInt(sTabValueCheminInter(0)) + 1).ToString()
                            sbChemin.Length = 0
                            For iValueCheminInter = 1 To sTabValueCheminInter.GetUpperBound(0)
                                sbChemin.Append("_")
                                sbChemin.Append(sTabValueCheminInter(iValueCheminInter))
                            Next
                            oRegistryValue.Name = sTabValueCheminInter(0) + sbChemin.ToString
                        End If

                End Select

                ' Each value keeps its saved kind and data; only the name may differ from the
                ' saved copy.
                regKey.SetValue(oRegistryValue.Name, oRegistryValue.Value, oRegistryValue.Type)
            Next

            TraceHelp.FinTrace(Me.GetType().ToString(), "SetNewDicRegistryValues")
        Catch ex As System.Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction SetNewDicRegistryValues du point : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x6309_SetNewDicRegistryValues_Error
            Trace.TraceError("Error : " + wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "SetNewDicRegistryValues")
            Throw wex
        End Try
    End Sub

    Private Sub RestoreDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        TraceHelp.DebutTrace(Me.GetType.ToString(), "RestoreDicRegistryValues")

        ' Writes each saved value back with its original name, kind and data. When Init found no
        ' key and the old list is Nothing, nothing is written.
        Try
            'Remet les valeurs sauvegardées sous le Custom Dictionnary
            If registryOldDictionnaries IsNot Nothing Then
                For Each oRegistryValue As RegistryValue In registryOldDictionnaries
                    regKey.SetValue(oRegistryValue.Name, oRegistryValue.Value, oRegistryValue.Type)
                Next
            End If

            TraceHelp.FinTrace(Me.GetType().ToString(), "RestoreDicRegistryValues")
        Catch ex As System.Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction RestoreDicRegistryValues du point : " + Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x6309_RestoreDicRegistryValues_Error
            Trace.TraceError("Error : " + wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "RestoreDicRegistryValues")
            Throw wex
        End Try
    End Sub

    ''' <summary>
    ''' Removes JALRALOR.DIC from the UProof folder under the user's roaming application data,
    ''' if it is there. If the file is absent, nothing happens.
    ''' </summary>
    Private Sub DeleteJalralorDictionary()
        ' Builds the path from the roaming ApplicationData folder. Exceptions from the delete are
        ' not caught here and reach the caller's catch, so in Init they become Init_Error and in
        ' TestComplete TestComplete_Error.
        Dim sFullPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\UProof")

        If My.Computer.FileSystem.FileExists(sFullPath & "\JALRALOR.DIC") = True Then
            My.Computer.FileSystem.DeleteFile(sFullPath & "\JALRALOR.DIC")
        End If

    End Sub

#End Region

End Class
