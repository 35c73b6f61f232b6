' Runs one Word exercise through the plug-in lifecycle and also repairs the per-user custom
' dictionary configuration. PreInit validates the application, empties the extraction folder and
' saves the user parameters. It then deletes a dictionary file named by a resource and rewrites
' the Custom Dictionaries registry values without the entry that points to that file. Init copies
' the source file into the working folder and opens it in Word. PreTest checks the opened
' document, and TestComplete restores the saved parameters, closes files and quits Word.
' userParameters and document carry state between phases, so PreInit, Init, PreTest and
' TestComplete must run in that order.
Option Strict On
Option Explicit On
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools

Friend Class AU3x6310
    Inherits AssignedUnitModel

#Region "Enums"

    ''' <summary>
    ''' One error number per wrapped method; each catch block assigns the value matching its method
    ''' to ErrorNumber, so a logged error identifies the step that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x6310_PreInit_Error = 22372110
        AU3x6310_Init_Error = 22372111
        AU3x6310_InitComplete_Error = 22372112
        AU3x6310_PreTest_Error = 22372113
        AU3x6310_Test_Error = 22372114
        AU3x6310_TestComplete_Error = 22372115
        AU3x6310_GetDicRegistryValues_Error = 22372116
        AU3x6310_ClearDicRegistryValues_Error = 22372117
        AU3x6310_SetNewDicRegistryValues_Error = 22372118
        AU3x6310_DeleteDicoWords_Error = 22372119
    End Enum

#End Region

#Region "Private classs"

    ''' <summary>
    ''' Snapshot of one registry value (name, kind, data). Name is writable so
    ''' SetNewDicRegistryValues can renumber an entry before writing it back with its original kind.
    ''' </summary>
    Private Class RegistryValue

        Private pieType As Microsoft.Win32.RegistryValueKind

        Private pisName As String

        Private pioValue As Object

        Public Sub New(name As String, type As Microsoft.Win32.RegistryValueKind, value As Object)
            Me.Name = name
            Me.Type = type
            Me.Value = value
        End Sub

        Public Property Type As Microsoft.Win32.RegistryValueKind
            Get
                Return pieType
            End Get

            Set(value As Microsoft.Win32.RegistryValueKind)
                pieType = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return pisName
            End Get

            Set(value As String)
                pisName = value
            End Set
        End Property

        Public Property Value As Object
            Get
                Return pioValue
            End Get

            Set(value As Object)
                pioValue = value
            End Set

        End Property

    End Class

#End Region

#Region "Private variables"

    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit, then read by SaveParamDocument in Init and by
    ''' RestoreParamDocument and RestoreUserParameters in TestComplete, so PreInit must run first.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Nothing until Init opens the working copy; PreTest then hands it to GetDocument,
    ''' IsDocumentActive, BookmarkExists and IsNumberparagraphOK.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    ''' <summary>
    ''' Created with the instance and passed to IsNumberparagraphOK during PreTest.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager

    ''' <summary>
    ''' Filled from the same registry reads as registryNewDictionnaries, but through separate
    ''' RegistryValue objects, so it keeps the names as they were before renumbering.
    ''' </summary>
    Private registryOldDictionnaries As List(Of RegistryValue)

    ''' <summary>
    ''' Working copy of the dictionary values: sorted, filtered and renamed by
    ''' SetNewDicRegistryValues, then written back to the key.
    ''' </summary>
    Private registryNewDictionnaries As List(Of RegistryValue)

    ''' <summary>
    ''' Relative path under HKEY_CURRENT_USER whose values PreInit reads, clears and rewrites.
    ''' </summary>
    Private Const CUSTOM_DICTIONARY As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"

#End Region

#Region "Components"

    ''' <summary>
    ''' Return Guid of this component
    ''' </summary>
    ''' <value>A Guid static class</value>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Chemin source
    ''' utilisé pour le rafraichissement
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Casts the base-class field pioPaths; DirectCast throws InvalidCastException if that
            ' field holds an object of another type.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "Base Functions"

    ''' <summary>
    ''' effectue les opérations de pré initialisation
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Declared outside the Try so the Finally block can close the key on every exit path.
        Dim registryDictionaryKey As Microsoft.Win32.RegistryKey
        Try
            'test si l'application est valide
            Dim MyPreInit As ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            'test si l'initialisation avant ouverture 
            If MyPreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' Returns the failing state as is, without calling the base PreInit; the Finally
                ' block still runs, with the key still Nothing.
                Return MyPreInit
            End If

            'vide le dossier d'extraction des fichiers sources
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            'recupère le nom du processus étudié
            Dim strProcess As String = Resources.ApplicationProcessName

            'effectue les taches communes
            My.Component.PreInit.CommonTasks(strProcess, Resources, Nothing)

            'stockage et réinitialisation des paramètres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

            ' Suppression du Dictionnaire généré par 1T.
            DeleteDictionaryCreated()

            ' Opened writable because ClearDicRegistryValues and SetNewDicRegistryValues modify
            ' it; when the subkey is absent OpenSubKey returns Nothing and the whole registry step
            ' is skipped.
            registryDictionaryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CUSTOM_DICTIONARY, True)
            If registryDictionaryKey IsNot Nothing Then

                ' New lists on each PreInit so a repeated run does not carry over entries read
                ' earlier.
                registryOldDictionnaries = New List(Of RegistryValue)
                registryNewDictionnaries = New List(Of RegistryValue)

                ' Recuperation du registre Word (Dictionnaires)
                GetDicRegistryValues(registryDictionaryKey)

                ' Suppression de toutes les entrées sous Custom_dictionaries
                ClearDicRegistryValues(registryDictionaryKey)

                ' Mise en place des anciens dictionnaires sans le dictionnaire créer par 1T
                SetNewDicRegistryValues(registryDictionaryKey)

                registryDictionaryKey.Close()
            End If

        Catch ex As Exceptions.WindowsApplicationException
            ' Exceptions already wrapped by a helper pass through unchanged, so their specific
            ' error number is not replaced by AU3x6310_PreInit_Error.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exApp As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            ' Initialise le numéro unique de l'erreur
            exApp.ErrorNumber = enuExceptionNumber.AU3x6310_PreInit_Error

            ' Log l'erreur dans la log4net
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' Transmet l'exception à la couche supérieure
            Throw exApp
        Finally
            ' Runs after success, early return or exception, so the key is released even when a
            ' helper throws.
            If registryDictionaryKey IsNot Nothing Then registryDictionaryKey.Close()
            registryDictionaryKey = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when validation and all registry steps succeeded; the base result becomes
        ' the phase result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' effectue les opérations d'initialisation avant ouverture
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim infosFiles As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim infosFolders As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            ' One source/destination file pair, both names taken from resources, copied from
            ' SourceFilePath into the working folder.
            infosFolders = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            infosFolders.SourceFolder = Paths.SourceFilePath
            infosFolders.DestinationFolder = Paths.WorkingFolder(Resources)
            infosFiles = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            infosFolders.FileInfosList.Add(infosFiles)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(infosFolders)

            ' Opens the copy in the working folder under File_DestinationName_1, the same name
            ' PreTest passes to GetDocument.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            document.Activate()

            'gère le mode d'affichage initial
            My.Component.Init.ManageInitialView(Paths)

            ' Uses the parameters captured in PreInit; calling Init without PreInit passes Nothing
            ' here.
            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exApp As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            ' Initialise le numéro unique de l'erreur
            exApp.ErrorNumber = enuExceptionNumber.AU3x6310_Init_Error

            ' Log l'erreur dans la log4net
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            ' Transmet l'exception à la couche supérieure
            Throw exApp
        Finally
            ' The Finally only drops local references; the opened document stays referenced by the
            ' field.
            infosFolders = Nothing
            infosFiles = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' effectue les vérifications avant le test
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        ' Each check below returns the first non-Ok state immediately. Order matters: the document
        ' is fetched before its active state, view, bookmarks and paragraphs are checked. The base
        ' PreTest is reached only when every check is Ok.
        Dim state As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Effectue les taches communes
            state = My.Component.PreTest.CommonTasks(Resources, False)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Met en avant l'application Office
            My.Component.ApplicationManager.Activate()

            'Récupère le document à traiter
            state = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Vérifie si le document est actif
            state = My.Component.PreTest.IsDocumentActive(Resources, document)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Vérifie si la vue est correcte
            state = My.Component.PreTest.ViewIncorrect(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Vérification de la présence des signets
            state = My.Component.PreTest.BookmarkExists(Resources, document, "e01", "s01", "s02")
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exApp As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            ' Initialise le numéro unique de l'erreur
            exApp.ErrorNumber = enuExceptionNumber.AU3x6310_PreTest_Error

            ' Log l'erreur dans la log4net
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            ' Transmet l'exception à la couche supérieure
            Throw exApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' effectue les vérifications
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        ' Holds the result of the fallback file closing used when CommonTasks reports None.
        Dim closeState As ReadyState
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Effectue les tâches communes à tous les AU Word
            Dim state As ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            ' Any non-Ok state ends the phase. For None only, files in the working folders are
            ' closed first; if that closing fails, its state is returned instead of the original
            ' one.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                Return state
            End If

            'CONTROLES SPECIFIQUES
            'Restaure les paramètres initiaux du document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'ferme tous les autres fichiers document
            state = My.Component.TestComplete.CloseOtherFiles(Resources)

            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'FIN DES CONTROLES SPECIFIQUES

            'cloture l'exercice
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'vérifie que les seuls fichiers document ouverts se trouvent dans le dossier de travail
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'ferme les applications office
            My.Component.ApplicationManager.QuitApplication()

            'effectue les taches de fin du point de controle
            state = My.Component.TestComplete.FinalTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exApp As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            ' Initialise le numéro unique de l'erreur
            exApp.ErrorNumber = enuExceptionNumber.AU3x6310_TestComplete_Error

            ' Log l'erreur dans la log4net
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            ' Transmet l'exception à la couche supérieure
            Throw exApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Custom Functions"

    ''' <summary>
    ''' Supprime les mots contenus dans WordsToDelete du dictionnaire de Word SelectedDico
    ''' Pour les caractères invisibles, il faut les préfixer avec \R ou \r
    ''' </summary>
    Private Sub DeleteDicoWords(ByVal FileDico As String, ByVal WordsToDelete() As String)
        ' Reads the whole file as UTF-16 and removes every occurrence of each word with
        ' String.Replace. Matching is by substring, not by line: removing "cat" turns a line
        ' "catalog" into "alog" and leaves the line break. A missing file returns without change.
        ' An empty array rewrites the file unchanged. An empty string in the array makes Replace
        ' throw ArgumentException, which is wrapped with AU3x6310_DeleteDicoWords_Error.
        Dim objReader As System.IO.StreamReader = Nothing
        Dim strReader As String
        Dim objWriter As System.IO.StreamWriter = Nothing
        strReader = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString, "DeleteDicoWords")
        Try
            If System.IO.File.Exists(FileDico) = False Then
                Return
            End If
            'Charge le contenu du dictionnaire dans une string
            objReader = New System.IO.StreamReader(FileDico, System.Text.Encoding.Unicode)
            strReader = objReader.ReadToEnd()
            objReader.Close()
            'Supprime les mots non désirés
            For index As Integer = 0 To WordsToDelete.Length - 1
                strReader = strReader.Replace(WordsToDelete(index), String.Empty)
            Next
            'Ecrit le contenu du dictionnaire nettoyé dans un fichier
            objWriter = New System.IO.StreamWriter(FileDico, False, System.Text.Encoding.Unicode)
            objWriter.Write(strReader)
            objWriter.Close()
            TraceHelp.FinTrace(Me.GetType.ToString, "DeleteDicoWords")
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "DeleteDicoWords")
            Throw
        Catch ex As Exception

            Dim exApp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du DeleteDicoWords de la classe : " & Me.GetType.ToString, ex)
            ' Initialise le numéro unique de l'erreur
            exApp.ErrorNumber = enuExceptionNumber.AU3x6310_DeleteDicoWords_Error
            ' Log l'erreur dans la log4net
            Trace.TraceError("Error : " & exApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "DeleteDicoWords")
            ' Transmet l'exception à la couche supérieure
            Throw exApp
        Finally
            If objReader IsNot Nothing Then objReader.Dispose()
            If objWriter IsNot Nothing Then objWriter.Dispose()
            objReader = Nothing
            strReader = Nothing
            objWriter = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Combines the roaming application data folder with Microsoft\UProof. It is set when the
    ''' instance is built and used to locate the dictionary file.
    ''' </summary>
    Private uProofPath As String = System.IO.Path.Combine( _
                                            System.Environment.GetFolderPath( _
                                            System.Environment.SpecialFolder.ApplicationData), _
                                                "Microsoft\UProof")

    ' Suppression de fichier dictionnaire cree par 1T
    Private Sub DeleteDictionaryCreated()
        ' The file name comes from the Var_CustomDictionary resource. SetNewDicRegistryValues
        ' compares registry values against that same resource, so the file and its registry entry
        ' are removed together. A missing file is a no-op.
        If My.Computer.FileSystem.FileExists(uProofPath & "\" & Resources.GetStringValue("Var_CustomDictionary")) Then
            My.Computer.FileSystem.DeleteFile(uProofPath & "\" & Resources.GetStringValue("Var_CustomDictionary"))
        End If
    End Sub

    ' Recuperation des entrées au registre
    Private Sub GetDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        Dim name As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "GetDicRegistryValues")

        Try

            ' Two distinct RegistryValue objects are built per value, so renaming entries in the
            ' new list leaves the old list untouched. An empty key leaves both lists empty.
            For Each name In regKey.GetValueNames
                registryOldDictionnaries.Add(New RegistryValue(name, regKey.GetValueKind(name), regKey.GetValue(name)))
                registryNewDictionnaries.Add(New RegistryValue(name, regKey.GetValueKind(name), regKey.GetValue(name)))
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw
        Catch ex As Exception
            Dim exApp As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " & Me.GetType.ToString(), ex)

            ' Initialise le numéro unique de l'erreur
            exApp.ErrorNumber = enuExceptionNumber.AU3x6310_GetDicRegistryValues_Error


            ' Log l'erreur dans la log4net
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")

            ' Transmet l'exception à la couche supérieure
            Throw exApp

        End Try

    End Sub

    ' Suppression de toutes les entrées sous Custom_dictionaries
    Private Sub ClearDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        Dim name As String
        TraceHelp.DebutTrace(Me.GetType.ToString, "ClearDicRegistryValues")
        Try

            ' Deletes every value directly under the key; subkeys are not touched. Any failure is
            ' wrapped with AU3x6310_ClearDicRegistryValues_Error.
            For Each name In regKey.GetValueNames
                regKey.DeleteValue(name)
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "ClearDicRegistryValues")

        Catch ex As Exception
            Dim exApp As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction ClearDicRegistryValues du point : " & Me.GetType.ToString(), ex)

            ' Initialise le numéro unique de l'erreur
            exApp.ErrorNumber = enuExceptionNumber.AU3x6310_ClearDicRegistryValues_Error

            ' Log l'erreur dans la log4net
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "ClearDicRegistryValues")

            ' Transmet l'exception à la couche supérieure
            Throw exApp

        End Try

    End Sub

    ''' <summary>
    ''' Orders entries by leading number, then by name, for the sort in SetNewDicRegistryValues.
    ''' </summary>
    Private Function CompareRegistre(Registre1 As RegistryValue, Registre2 As RegistryValue) As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString, "CompareRegistre")

        TraceHelp.FinTrace(Me.GetType.ToString, "CompareRegistre")

        ' When both names start with digits and the numbers differ, they are compared numerically,
        ' so "10" sorts after "9", where a plain string comparison would put it first. Otherwise
        ' the full names are compared as strings: "2" against "2_Lang" share the number 2 and fall
        ' back to string order, as does "Foo" against "3".
        Dim number1 As Integer = LeadingNumber(Registre1.Name)
        Dim number2 As Integer = LeadingNumber(Registre2.Name)
        If number1 >= 0 AndAlso number2 >= 0 AndAlso number1 <> number2 Then
            Return number1.CompareTo(number2)
        End If
        Return Registre1.Name.CompareTo(Registre2.Name)
    End Function

    ''' <summary>
    ''' Returns the number formed by the leading digits of a name, or -1 if there is none.
    ''' </summary>
    Private Function LeadingNumber(name As String) As Integer
        ' Counts the digits at the start of the name, then parses them. An empty name or a name
        ' starting with a non-digit gives -1, and "12_Foo" gives 12. Digits that Integer.TryParse
        ' rejects, or a run too long for Int32, also give -1.
        Dim digits As Integer = 0
        While digits < name.Length AndAlso Char.IsDigit(name(digits))
            digits += 1
        End While
        Dim number As Integer
        If digits = 0 OrElse Not Integer.TryParse(name.Substring(0, digits), number) Then
            Return -1
        End If
        Return number
    End Function

    ' Mise en place des anciens dictionnaires sans le dictionnaire créer par 1T
    Private Sub SetNewDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)

        ' Index of the entry being removed; it stays 0 until a matching value with a leading
        ' number is found.
        Dim nameDictionnaryCustomizedIndex As Integer
        ' Becomes True at the first String value equal to the dictionary resource; only entries
        ' sorted after that point are renumbered.
        Dim findCustomizedEntry As Boolean = False
        Dim RegistryKeyStringBuilder As New Text.StringBuilder()
        nameDictionnaryCustomizedIndex = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "SetNewDicRegistryValues")

        Try

            ' Sorting by name makes renumbering depend on order: only entries that come after
            ' the tool's dictionary entry are shifted down. The comparison is by leading
            ' number, then by string.
            registryNewDictionnaries.Sort(AddressOf CompareRegistre)

            For Each item In registryNewDictionnaries
                Select Case item.Type
                    Case Microsoft.Win32.RegistryValueKind.String

                        ' Case-insensitive match of the whole value text against the resource. A
                        ' match is never written back, because Continue For skips the SetValue
                        ' call below.
                        If item.Value.ToString.ToLower() = Resources.GetStringValue("Var_CustomDictionary").ToLower() Then
                            findCustomizedEntry = True
                            ' Caractéristique de l'entrée cree par 1T
                            If LeadingNumber(item.Name) < 0 Then
                                Continue For
                            End If
                            nameDictionnaryCustomizedIndex = LeadingNumber(item.Name)
                            Continue For
                        ElseIf findCustomizedEntry = True Then
                            ' Maj du nom des entrées de dictionnaire
                            If (Integer.TryParse(item.Name, 0)) Then
                                If (CInt(item.Name.ToString()) = nameDictionnaryCustomizedIndex) Then
                                    Continue For
                                Else
                                    item.Name = (CInt(item.Name) - 1).ToString()
                                End If
                            ElseIf item.Name.IndexOf("_") <> -1 Then
                                ' For names like "3_x_y", only the first segment is decremented
                                ' when numeric, and the remaining segments are rejoined with "_",
                                ' giving "2_x_y".
                                Dim customerRegistryEntry = item.Name.Split("_"c)
                                If (Integer.TryParse(customerRegistryEntry(0), 0)) Then
                                    customerRegistryEntry(0) = (CInt(customerRegistryEntry(0)) - 1).ToString()
                                    RegistryKeyStringBuilder.Length = 0
                                    For Indexsplit = 1 To customerRegistryEntry.GetUpperBound(0)
                                        RegistryKeyStringBuilder.Append("_")
                                        RegistryKeyStringBuilder.Append(customerRegistryEntry(Indexsplit))
                                    Next
                                    item.Name = customerRegistryEntry(0) + RegistryKeyStringBuilder.ToString()
                                End If

                            End If
                        End If
                    Case Microsoft.Win32.RegistryValueKind.Binary
                        ' Binary values whose leading number equals the current index are dropped.
                        ' Before the match is found the index is still 0, so a Binary value with
                        ' leading number 0 is also skipped.
                        If LeadingNumber(item.Name) = nameDictionnaryCustomizedIndex Then
                            Continue For
                        Else
                            If findCustomizedEntry = True Then
                                Dim customerRegistryEntry = item.Name.Split("_"c)
                                If (Integer.TryParse(customerRegistryEntry(0), 0)) Then
                                    customerRegistryEntry(0) = (CInt(customerRegistryEntry(0)) - 1).ToString()
                                    RegistryKeyStringBuilder.Length = 0
                                    For Indexsplit = 1 To customerRegistryEntry.GetUpperBound(0)
                                        RegistryKeyStringBuilder.Append("_")
                                        RegistryKeyStringBuilder.Append(customerRegistryEntry(Indexsplit))
                                    Next
                                    item.Name = customerRegistryEntry(0) + RegistryKeyStringBuilder.ToString()
                                End If
                            End If
                        End If
                End Select
                ' Reached for each entry not skipped above, written with its possibly new name and
                ' its original kind. Kinds other than String and Binary pass through with their
                ' names unchanged.
                regKey.SetValue(item.Name, item.Value, item.Type)
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "SetNewDicRegistryValues")

        Catch ex As Exception
            Dim exApp As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction SetNewDicRegistryValues du point : " & Me.GetType.ToString(), ex)

            ' Initialise le numéro unique de l'erreur
            exApp.ErrorNumber = enuExceptionNumber.AU3x6310_SetNewDicRegistryValues_Error

            ' Log l'erreur dans la log4net
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "SetNewDicRegistryValues")

            ' Transmet l'exception à la couche supérieure
            Throw exApp
        End Try

    End Sub


    ' Vérifie si une liste de mots est autorisée par la correction orthographique
    Private Function HasWordsAdded(ByVal DicoFile As String, ByVal Words() As String) As Boolean
        ' Returns True only if every word appears as an exact whole line of the file. Lines are
        ' read until end of file or the first empty line, since in VB a Nothing string equals
        ' String.Empty. An empty word array yields True. Any exception, such as a missing file,
        ' yields False. A Nothing array throws before the Try and is not turned into False.
        Dim objStreamReader As System.IO.StreamReader = Nothing
        Dim strTemp As String = String.Empty
        Dim StateWord(Words.Length - 1) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasWordsAdded")
        Try
            objStreamReader = New System.IO.StreamReader(DicoFile)
            strTemp = objStreamReader.ReadLine
            Do While strTemp <> String.Empty
                For index As Integer = 0 To Words.Length - 1
                    If strTemp = Words(index) Then
                        StateWord(index) = True
                        Exit For
                    End If
                Next
                strTemp = objStreamReader.ReadLine
            Loop
            objStreamReader.Close()
            TraceHelp.FinTrace(Me.GetType.ToString, "HasWordsAdded")
            Return Array.TrueForAll(StateWord, AddressOf WordValid)
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "HasWordsAdded")
            Return False
        Finally
            If objStreamReader IsNot Nothing Then objStreamReader.Dispose()
            objStreamReader = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Identity predicate so Array.TrueForAll can test that every flag in StateWord is True.
    ''' </summary>
    Private Function WordValid(ByVal Word As Boolean) As Boolean

        Return Word
    End Function


#End Region

#End Region

End Class
