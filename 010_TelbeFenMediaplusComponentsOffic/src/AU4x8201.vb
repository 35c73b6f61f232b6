Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Win32
Imports TelbeFen.Common.Exceptions
Imports System.IO
Imports System.Text

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU4x8201
    Inherits AssignedUnitModel


#Region " Private Types "
    ''' <summary>
    ''' Holds the name, kind and data of one registry value so it can be written back with the
    ''' same kind. Instances in registryNewDictionnaries are renamed in place.
    ''' </summary>
    Private Class RegistryValue

        Private valueType As RegistryValueKind
        Private valueName As String
        Private objectValue As Object

        Public Sub New(ByVal newName As String, ByVal newType As RegistryValueKind, ByVal newValue As Object)
            Me.Name = newName
            Me.Type = newType
            Me.Value = newValue
        End Sub

        Public Property Type() As RegistryValueKind
            Get
                Return Me.valueType
            End Get
            Set(ByVal Value As Microsoft.Win32.RegistryValueKind)
                Me.valueType = Value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return Me.valueName
            End Get
            Set(ByVal Value As String)
                Me.valueName = Value
            End Set
        End Property

        Public Property Value() As Object
            Get
                Return Me.objectValue
            End Get
            Set(ByVal Value As Object)
                Me.objectValue = Value
            End Set
        End Property
    End Class

#End Region

#Region " Private Enumerations "
    ''' <summary>
    ''' Error numbers set on the wrapped exception to tell which method failed. Each method with
    ''' a Try uses its own number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8201_PreInit_Error = 64509798
        AU4x8201_Init_Error = 64509799
        AU4x8201_InitComplete_Error = 64509800
        AU4x8201_PreTest_Error = 64509801
        AU4x8201_Test_Error = 64509802
        AU4x8201_TestComplete_Error = 64509803
        AU4x8201_ResetRegistry_Error = 64509804
        AU4x8201_GetDicRegistryValues_Error = 64509805
        AU4x8201_ClearDicRegistryValues_Error = 64509806
        AU4x8201_SetNewDicRegistryValues_Error = 64509807
        AU4x8201_RestoreDicRegistryValues_Error = 64509808
    End Enum

#End Region

#Region " Private Constants "
    ''' <summary>
    ''' Relative to HKEY_CURRENT_USER. Init and ResetRegistry open it writable because they
    ''' delete and set values.
    ''' </summary>
    Private Const CUSTOM_DICTIONARY As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"
#End Region

#Region " Private fields "
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' The values as they were before Init, written back by ResetRegistry. This stays Nothing
    ''' until Init finds the key.
    ''' </summary>
    Private registryOldDictionnaries As List(Of RegistryValue)
    ''' <summary>
    ''' Copies of the same values, which SetNewDicRegistryValues renumbers before writing.
    ''' </summary>
    Private registryNewDictionnaries As List(Of RegistryValue)
    ''' <summary>
    ''' The learner's spelling language, read in Init and restored in TestComplete.
    ''' </summary>
    Private userDictLang As Integer = 0
    Private workbookManager As WorkbookManager = New WorkbookManager()
#End Region

#Region " Public properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#Region " Public methods "

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "PreInit")
        Try
            'Vérification de la version du produit
            Dim oRs As ReadyState
            oRs = My.Component.PreInit.IsValidApplication(MyBase.Resources)

            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "PreInit")
                Return oRs
            End If

            Dim sProcessName As String = MyBase.Resources.ApplicationProcessName 'Recupère le nom du processus à fermer
            Dim oAU101 As My.Component.PreInit.AU101 = Nothing

            'Croisement du path
            My.Component.PreInit.CommonTasks(sProcessName, oAU101)

            ' The settings saved here are put back by TestComplete through
            ' RestoreUserParameters, and only on its full path.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "PreInit")
            'relance l'exception
            Throw

        Catch oEx As Exception
            ' A WindowsApplicationException is rethrown as is. Any other exception is wrapped
            ' once with this method's error number, and the original stays as the inner
            ' exception. Every method below follows the same pattern.
            Dim oVbEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType().ToString(), oEx)

            oVbEx.ErrorNumber = enuExceptionNumber.AU4x8201_PreInit_Error
            Trace.TraceError("Error : " & oVbEx.ToString())

            TraceHelp.FinTrace(MyBase.GetType().ToString, "PreInit")
            'relance l'exception
            Throw oVbEx
        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString, "PreInit")
        'Appel du traitement fonctionnel de la classe
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Copies the two working files, deletes any existing JALRALOR.DIC, rewrites the custom
    ''' dictionary entries with JALRALOR.DIC first, opens the first working file and switches
    ''' the spelling language.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFileInfos As FileInfos
        Dim oWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oRegKey As RegistryKey = Nothing

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "Init")
        Try
            'Copie des fichiers de travail de l'active unit
            Dim oFolderInfos As New FolderInfos()

            'Renseignement des dossiers source et de destination
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(MyBase.Resources)

            'Determine les differents fichiers de travail a copier
            oFileInfos = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            oFileInfos = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_2"), MyBase.Resources.GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Copie les fichiers de travail
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Lignes a modifier pour la creation du dico
            ' ----------Debut--------------------------------------------

            ' pour commencer on va effacer le fichier JALRALOR.dic s'il existe
            Me.DeleteJalralorDictionary()

            ' puis effacer toutes les lignes existantes de la base de registre
            oRegKey = Registry.CurrentUser.OpenSubKey(Me.CUSTOM_DICTIONARY, True)

            ' When the key does not exist, nothing is saved, cleared or written. Both lists
            ' then stay Nothing and JALRALOR.DIC is not registered.
            If Not oRegKey Is Nothing Then

                '   collecter les valeurs des lignes du dictionnaire (pour le testcomplete)
                Me.registryOldDictionnaries = New List(Of RegistryValue)()
                Me.registryNewDictionnaries = New List(Of RegistryValue)()
                ' The order matters. Values are read before clearing, otherwise there is
                ' nothing to restore, and they are cleared before the renumbered list is
                ' written.
                Me.GetDicRegistryValues(oRegKey)

                '   effacer les lignes existantes de la base de registre
                Me.ClearDicRegistryValues(oRegKey)

                '   créer une liste de valeurs à insérer
                Me.SetNewDicRegistryValues(oRegKey)

                '   fermeture de la valeur de registre
                oRegKey.Close()

            End If
            'Lignes a modifier pour la creation du dico
            ' ----------Fin--------------------------------------------

            'Ouvre le fichier exemple
            oWkb = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")))
            oWkb.Activate()

            ' The learner's spelling language is kept so TestComplete can put it back. It must
            ' be read before the assignment below overwrites it.
            userDictLang = My.Component.ApplicationManager.Application.SpellingOptions.DictLang

            ' A failure to switch the language is swallowed, so Init goes on with the
            ' learner's language left in place.
            Try
                My.Component.ApplicationManager.Application.SpellingOptions.DictLang = My.Component.ApplicationManager.InitialCultureInfo.LCID
            Catch oEx As Exception

            End Try

            If oWkb IsNot Nothing Then
                'Affiche le fichier
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Mise a jour du fichier
            My.Component.Init.FinalTasks(Paths(MyBase.Resources))

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "Init")
            'relance l'exception
            Throw

        Catch oEx As Exception
            Dim oVbEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType().ToString(), oEx)

            oVbEx.ErrorNumber = enuExceptionNumber.AU4x8201_Init_Error
            Trace.TraceError("Error : " & oVbEx.ToString())

            TraceHelp.FinTrace(MyBase.GetType().ToString, "Init")
            'relance l'exception
            Throw oVbEx

        Finally
            oWkb = Nothing
            oFileInfos = Nothing
        End Try

        'Mise a jour de l'horodateur 
        TraceHelp.FinTrace(MyBase.GetType().ToString, "Init")
        'Initialise le temps de test
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "InitComplete")

        Try
            oWkb = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Creation de commentaires de consignes specifiques
            'Exemple:
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "L11"))
            ' Each entry pairs a sheet index with a cell address. The same list is passed to
            ' PreTest.IsCommentOK, so changing it here changes what PreTest checks.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "E13"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "D11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(4, "D11"))
            'Appel de la méthode
            My.Component.InitComplete.CreateComment(MyBase.Resources, oWkb, workbookManager.CommentCells)

            ' The reference texts below are taken from sheet 1 before the learner edits
            ' anything. Test treats a cell that still contains its captured text as
            ' uncorrected.
            oSheet = oWkb.Sheets(1)

            'Creation d'une dictionnaire de donnée de cellules (reference et valeur)
            'Exemple:
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("G6", oSheet.Range("G6").Text.ToString()))
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("G9", oSheet.Range("G9").Text.ToString()))
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("H12", oSheet.Range("H12").Text.ToString()))

            'Positionnement sur la cellule A1
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            'Appel de la méthode
            My.Component.InitComplete.ActiveCell(MyBase.Resources, oWkb, workbookManager.ActiveCells)

            'Memorisation du nombre de feuille afin de savoir si un test a ete rajoute ou non dans le fichier
            workbookManager.SheetsCount = oWkb.Sheets.Count
            'recuperation du nom des feuilles
            For iSheet As Integer = 1 To oWkb.Sheets.Count
                ' SheetsCount and these names are the baseline PreTest compares against to
                ' detect an added, removed or renamed sheet. The save that follows keeps the
                ' comments and active cells in the working file.
                workbookManager.SheetsNames.Add(CType(oWkb.Sheets(iSheet), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Sauvegarde le fichier de travail apres avoir mis les commentaires et positionné la cellule active
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "InitComplete")
            'relance l'exception
            Throw

        Catch oEx As Exception
            Dim oVbEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType().ToString(), oEx)

            oVbEx.ErrorNumber = enuExceptionNumber.AU4x8201_InitComplete_Error
            Trace.TraceError("Error : " & oVbEx.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString, "InitComplete")
            'relance l'exception
            Throw oVbEx
        Finally
            oWkb = Nothing
        End Try

        'Mise a jour de l'horodateur 
        TraceHelp.FinTrace(MyBase.GetType().ToString, "InitComplete")
        'Prépare l'interface pour l'étudiant
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks run in a fixed order, and the first one that is not Ready is returned at once, so
    ''' each later check assumes the earlier ones passed. oWkb is filled by GetWorkBook and used
    ''' by every check after it.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oRs As ReadyState

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "PreTest")
        Try
            'Verifie les applications en cours
            oRs = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return oRs
            End If

            'Positionne le focus 
            My.Component.ApplicationManager.Activate()

            'Verifie si le document est en mode edition
            oRs = My.Component.PreTest.IsInEditMode(MyBase.Resources)
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return oRs
            End If

            'Renvoi le wokrbook
            oRs = My.Component.PreTest.GetWorkBook(MyBase.Resources, oWkb, Paths.WorkingFile(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return oRs
            End If

            'on verifie que le document existe bel et bien
            oRs = My.Component.PreTest.IsWorkBookHide(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return oRs
            End If
            'verifie si c'est le bon fichier question
            oRs = My.Component.PreTest.IsWorkBookActive(MyBase.Resources, oWkb)
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return oRs
            End If

            'verifie si le nombre de feuille est celui attendu
            oRs = My.Component.PreTest.IsSheetNumberOK(MyBase.Resources, oWkb, workbookManager.SheetsCount)
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return oRs
            End If
            'verifie si le nom des feuilles a change
            oRs = My.Component.PreTest.IsSheetsNameOK(MyBase.Resources, oWkb, workbookManager.SheetsNames)
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return oRs
            End If

            'vérifie si la feuille de calcul est la bonne
            oRs = My.Component.PreTest.IsSheetActive(MyBase.Resources, oWkb.Sheets(1))
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return oRs
            End If

            'Verifie que la cellule saisie par la proc est correcte
            oRs = My.Component.PreTest.IsValidCell(MyBase.Resources, oWkb.Sheets(1), New String() {"G6", "G9", "H12"})
            ' These are the same cells Test compares. Keep this list in step with
            ' CellsReferenceText.
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return oRs
            End If

            'Verification des commentaires saisie par la proc et du CommentCell
            oRs = My.Component.PreTest.IsCommentOK(MyBase.Resources, oWkb, workbookManager.CommentCells)
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
                Return oRs
            End If

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
            'relance l'exception
            Throw

        Catch oEx As Exception
            Dim oVbEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType().ToString(), oEx)

            oVbEx.ErrorNumber = enuExceptionNumber.AU4x8201_PreTest_Error
            Trace.TraceError("Error : " & oVbEx.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
            'relance l'exception
            Throw oVbEx

        Finally
            oWkb = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Dim sSheetCellText As String

        ' A new result is created on every call, so the caller's reference is always replaced.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        oWkb = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(MyBase.GetType().ToString, "Test")
        Try
            oSheet = oWkb.Sheets(1)
            Dim iNumberCorrection As Integer = 1
            ' The counter ties each cell to a correction resource by position: G6 is checked
            ' against Var_Correction1, G9 against Var_Correction2 and H12 against
            ' Var_Correction3. Reordering CellsReferenceText in InitComplete changes which
            ' text each cell must hold.
            For Each kvp As KeyValuePair(Of String, String) In workbookManager.CellsReferenceText
                ' Text is the displayed text, the same form captured in InitComplete, so the
                ' comparison works on what the cell shows rather than on its stored value.
                sSheetCellText = oSheet.Range(kvp.Key).Text.ToString()
                'Verifie si la cellule contient encore le texte initial ou ne contient pas la variable de correction correspondante.
                If sSheetCellText.Contains(kvp.Value) OrElse Not sSheetCellText.Contains(MyBase.Resources.GetStringValue("Var_Correction" & iNumberCorrection)) Then
                    'Procedure non effectuee
                    result.Score = 0
                    'Aucune action n'a été faite par la procédure
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_SRF")
                    ' A failed check is a normal result: score 0 with a Ready state, not an
                    ' exception. The first failing cell ends the test, and later cells are not
                    ' read.
                    TraceHelp.FinTrace(MyBase.GetType().ToString, "Test", "Html_Response_SRF")

                    Return New AssignedUnit.ReadyState(enuReadyState.Ok)
                End If
                iNumberCorrection += 1
            Next

            'Test de validation concluant
            result.Score = 100
            ' Reached only when all three cells both lost their initial text and contain their
            ' correction text.
            result.Message = MyBase.Resources.HtmlWellDone

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "Test")
            'relance l'exception
            Throw

        Catch oEx As Exception
            Dim oVbEx As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & MyBase.GetType().ToString(), oEx)

            oVbEx.ErrorNumber = enuExceptionNumber.AU4x8201_Test_Error
            Trace.TraceError("Error : " & oVbEx.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString, "Test")
            'relance l'exception
            Throw oVbEx

        Finally
            oWkb = Nothing
            oSheet = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString, "Test")
        Return New AssignedUnit.ReadyState(enuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes what Init set up: spelling language, open files, user settings, the JALRALOR.DIC
    ''' file and the registry entries.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "TestComplete")
        ' The spelling language is restored first, before any early return, so every exit path
        ' that gets this far tries to put the learner's language back.
        Try
            'Remet la langue par defaut
            Try
                My.Component.ApplicationManager.Application.SpellingOptions.DictLang = userDictLang
            Catch oEx As Exception

            End Try

            Dim oRs As ReadyState
            oRs = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If oRs.ReadyState <> enuReadyState.Ok Then
                Dim oRs2 As ReadyState
                If oRs.ReadyState = enuReadyState.None Then
                    'Ferme tous les fichiers ouvert dans les dossier jalralor du user
                    oRs2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
                    If oRs2.ReadyState <> enuReadyState.Ok Then
                        TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
                        Return oRs2
                    End If
                End If

                'Si le navigateur est fermé ou n'a jamais été initialisé
                Dim appliSate As My.Component.ApplicationManager.ApplicationSate = My.Component.ApplicationManager.IsApplicationAlive()
                ' On an early return, the registry is reset only when the application is not
                ' visible or has exited. Otherwise the entries stay as Init left them.
                ' JALRALOR.DIC is deleted only on the full path below.
                If appliSate = My.Component.ApplicationManager.ApplicationSate.NotVisible _
                Or appliSate = My.Component.ApplicationManager.ApplicationSate.HasExited Then
                    'Remet les valeurs du registre par defaut
                    Me.ResetRegistry()
                End If

                TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
                Return oRs
            End If

            'Verifie si le document est en mode edition
            oRs = My.Component.PreTest.IsInEditMode(MyBase.Resources)
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
                Return oRs
            End If

            'Ferme le document de travail
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1, True)

            'Ferme les fichiers qui ont pu etre ouvert à la place des autres
            oRs = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
                Return oRs
            End If

            ' User settings are restored only on this path, after the working file and any
            ' other files are closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Ferme tous les fichiers ouvert dans les dossier jalralor du user
            oRs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
            ' The dictionary file is deleted only after all files in the folders are closed,
            ' and the registry entries are rewritten last.
            If oRs.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
                Return oRs
            End If

            'détruit le fichier dic
            Me.DeleteJalralorDictionary()

            'Restaure les valeurs de registre
            Me.ResetRegistry()

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
            'relance l'exception
            Throw

        Catch oEx As Exception
            Dim oVbEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType().ToString(), oEx)

            oVbEx.ErrorNumber = enuExceptionNumber.AU4x8201_TestComplete_Error
            Trace.TraceError("Error : " & oVbEx.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
            'relance l'exception
            Throw oVbEx

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Puts the custom dictionary key back to the state saved in Init: all current values are
    ''' removed, then the saved ones are rewritten. It is called at the end of the full
    ''' TestComplete path and on an early return when the application is gone.
    ''' </summary>
    Private Sub ResetRegistry()
        Dim oRegKey As Microsoft.Win32.RegistryKey = Nothing

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "ResetRegistry")

        Try

            'lance la recuperation dans la base de registre

            oRegKey = Registry.CurrentUser.OpenSubKey(Me.CUSTOM_DICTIONARY, True)

            If Not oRegKey Is Nothing Then

                '   effacer les lignes actuelles de la base de registre
                Me.ClearDicRegistryValues(oRegKey)

                '   restaurer les lignes initiales de la base de registre
                Me.RestoreDicRegistryValues(oRegKey)

                '   fermeture de la valeur de registre
                oRegKey.Close()

            End If
            TraceHelp.FinTrace(MyBase.GetType().ToString, "ResetRegistry")

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "ResetRegistry")
            'relance l'exception
            Throw

        Catch oEx As Exception
            Dim oVbEx As New WindowsApplicationException("Une erreur est survenue dans la fonction ResetRegistry du point : " & MyBase.GetType().ToString(), oEx)

            oVbEx.ErrorNumber = enuExceptionNumber.AU4x8201_ResetRegistry_Error
            Trace.TraceError("Error : " & oVbEx.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString, "ResetRegistry")
            'relance l'exception
            Throw oVbEx
        End Try

    End Sub

    ''' <summary>
    ''' Takes a snapshot of every value under the custom dictionary key before anything is
    ''' deleted. Both lists must already be created by the caller.
    ''' </summary>
    Private Sub GetDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        Dim regValue As RegistryValue

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "GetDicRegistryValues")
        Try
            'Lignes à modifier pour la création du dico

            For Each cell As String In regKey.GetValueNames()
                ' Two separate objects are made per value because SetNewDicRegistryValues
                ' renames the entries of registryNewDictionnaries in place. The old list must
                ' keep the original names for RestoreDicRegistryValues.
                regValue = New RegistryValue(cell, regKey.GetValueKind(cell), regKey.GetValue(cell))
                Me.registryOldDictionnaries.Add(regValue)
                regValue = New RegistryValue(cell, regKey.GetValueKind(cell), regKey.GetValue(cell))
                Me.registryNewDictionnaries.Add(regValue)
            Next

            TraceHelp.FinTrace(MyBase.GetType().ToString, "GetDicRegistryValues")
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "GetDicRegistryValues")
            'relance l'exception
            Throw

        Catch oEx As Exception
            Dim oVbEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " & MyBase.GetType().ToString(), oEx)

            oVbEx.ErrorNumber = enuExceptionNumber.AU4x8201_GetDicRegistryValues_Error
            Trace.TraceError("Error : " & oVbEx.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString, "GetDicRegistryValues")
            'relance l'exception
            Throw oVbEx
        End Try

    End Sub

    Private Sub ClearDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "ClearDicRegistryValues")
        Try
            'Lignes à modifier pour la création du dico

            For Each cell As String In regKey.GetValueNames()
                ' GetValueNames returns an array, so deleting values while looping over it
                ' does not disturb the iteration.
                regKey.DeleteValue(cell)
            Next

            TraceHelp.FinTrace(MyBase.GetType().ToString, "ClearDicRegistryValues")
        Catch oEx As Exception
            Dim oVbEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ClearDicRegistryValues du point : " & MyBase.GetType().ToString(), oEx)

            oVbEx.ErrorNumber = enuExceptionNumber.AU4x8201_ClearDicRegistryValues_Error
            Trace.TraceError("Error : " & oVbEx.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString, "ClearDicRegistryValues")
            'relance l'exception
            Throw oVbEx
        End Try

    End Sub

    ''' <summary>
    ''' Registers JALRALOR.DIC as entry "1" and shifts every saved entry up by one number so the
    ''' existing dictionaries stay listed after it. This must run after ClearDicRegistryValues.
    ''' The key is empty at this point, so writing "1" cannot overwrite a saved entry. The
    ''' shifted names cannot collide either, because every numbered name moves by the same step.
    ''' </summary>
    Private Sub SetNewDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        Dim regValue As RegistryValue
        Dim sb As New StringBuilder()
        Dim keyParts() As String


        TraceHelp.DebutTrace(MyBase.GetType().ToString, "SetNewDicRegistryValues")
        Try
            'Lignes à modifier pour la création du dico

            ' si il n'existe pas déjà on va insérer la première ligne JALRALOR.dic
            regKey.SetValue("1", "JALRALOR.DIC", RegistryValueKind.String)

            ' puis ajouter les autres lignes du dictionnaire (et renuméroter)
            For Each regValue In Me.registryNewDictionnaries
                ' Renumbering example: saved names "1", "1_x" and "2_a_b" are written back as
                ' "2", "2_x" and "3_a_b". Only the first part of an underscored name changes,
                ' so "1_2" becomes "2_2". String names that are neither a whole integer nor
                ' contain an underscore, and values of any other kind, keep their names.
                Select Case regValue.Type
                    Case RegistryValueKind.String
                        Dim cellNumber As Integer = 0
                        ' si la chaîne complète est un entier, la ligne
                        ' est de la forme "x" où x est un entier
                        If Int32.TryParse(regValue.Name, cellNumber) Then
                            ' TryParse has already checked that the whole name is an integer,
                            ' so this conversion cannot fail here.
                            regValue.Name = (CType(regValue.Name, Integer) + 1).ToString()

                            ' si la chaîne contient un underscore, la ligne est
                            ' de la forme "x_y" ou "x_y_z"
                        ElseIf regValue.Name.IndexOf("_") <> -1 Then
                            keyParts = regValue.Name.Split(New Char() {"_"c})

                            ' si la première partie de la clé est un entier c'est que
                            ' c'est un numéro de ligne, dans ce cas on libère le stringbuilder
                            ' on l'incrémente et avec les autres parties de la clé
                            If Int32.TryParse(keyParts(0), cellNumber) Then
                                keyParts(0) = (CType(keyParts(0), Integer) + 1).ToString()

                                ' The builder is shared across all iterations, so it is
                                ' cleared here to keep the suffix of a previous value out of
                                ' this name.
                                sb.Length = 0

                                For i As Integer = 1 To keyParts.GetUpperBound(0)
                                    sb.Append("_")
                                    sb.Append(keyParts(i))
                                Next

                                regValue.Name = keyParts(0) + sb.ToString()
                            End If
                        End If

                    Case RegistryValueKind.Binary

                        ' A name without an underscore splits into a single part. The loop
                        ' below then does not run, and the name becomes just the incremented
                        ' number.
                        keyParts = regValue.Name.Split(New Char() {"_"c})
                        Dim cellNumber As Integer = 0

                        ' si la première partie de la clé est un entier c'est que
                        ' c'est un numéro de ligne, dans ce cas on libère le stringbuilder
                        ' on l'incrémente et avec les autres parties de la clé
                        If Int32.TryParse(keyParts(0), cellNumber) Then
                            keyParts(0) = (CType(keyParts(0), Integer) + 1).ToString()

                            sb.Length = 0

                            For i As Integer = 1 To keyParts.GetUpperBound(0)
                                sb.Append("_")
                                sb.Append(keyParts(i))
                            Next

                            regValue.Name = keyParts(0) + sb.ToString()
                        End If

                End Select
                ' Writes each value with the kind read from the registry, so binary data stays
                ' binary. Entries that were not renamed are written back under their old
                ' names.
                regKey.SetValue(regValue.Name, regValue.Value, regValue.Type)
            Next

            TraceHelp.FinTrace(MyBase.GetType().ToString, "SetNewDicRegistryValues")
        Catch oEx As Exception
            Dim oVbEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction SetNewDicRegistryValues du point : " & MyBase.GetType().ToString(), oEx)

            oVbEx.ErrorNumber = enuExceptionNumber.AU4x8201_SetNewDicRegistryValues_Error
            Trace.TraceError("Error : " & oVbEx.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString, "SetNewDicRegistryValues")
            'relance l'exception
            Throw oVbEx
        End Try

    End Sub


    ''' <summary>
    ''' Writes back the values with the names and kinds they had before Init. When Init found no
    ''' key, the list is Nothing and nothing is written.
    ''' </summary>
    Private Sub RestoreDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "RestoreDicRegistryValues")
        Try
            'ajouter les lignes initiales des valeurs du dico 
            If Me.registryOldDictionnaries IsNot Nothing Then
                For Each regValue As RegistryValue In Me.registryOldDictionnaries
                    regKey.SetValue(regValue.Name, regValue.Value, regValue.Type)
                Next
            End If

            TraceHelp.FinTrace(MyBase.GetType().ToString, "RestoreDicRegistryValues")
        Catch oEx As Exception
            Dim oVbEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction RestoreDicRegistryValues du point : " & MyBase.GetType().ToString(), oEx)

            oVbEx.ErrorNumber = enuExceptionNumber.AU4x8201_RestoreDicRegistryValues_Error
            Trace.TraceError("Error : " & oVbEx.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString, "RestoreDicRegistryValues")
            'relance l'exception
            Throw oVbEx
        End Try

    End Sub

    Private Sub DeleteJalralorDictionary()
        ' The file is looked for in the roaming application data folder under
        ' Microsoft\UProof. Nothing happens when it does not exist.
        Dim sUserDicFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\UProof")

        If My.Computer.FileSystem.FileExists(sUserDicFolder & "\JALRALOR.DIC") Then
            My.Computer.FileSystem.DeleteFile(sUserDicFolder & "\JALRALOR.DIC")
        End If

    End Sub

#End Region

End Class
