Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools


Friend Class AU4x8814
    Inherits AssignedUnitModel

#Region " TYPES "

    ''' <summary>
    ''' Each phase wraps unexpected exceptions with its own number, so a reported error names the
    ''' phase it came from. Changing a value changes what is reported.
    ''' </summary>
    Private Enum enuExceptionNumber

        'Exceptions - AU4x8814
        AU4x8814_PreInit_Error = 64510821
        AU4x8814_Init_Error = 64510822
        AU4x8814_InitComplete_Error = 64510823
        AU4x8814_PreTest_Error = 64510825
        AU4x8814_Test_Error = 64510827
        AU4x8814_TestComplete_Error = 64510830
        AU4x8814_IsCorrectCombine_Error = 64510833

    End Enum


#End Region

#Region " DECLARATIONS "

    Private userParameters As Tools.UserParameters
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region " PROPRIETES "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim loGuid As System.Guid
            Return loGuid
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base property only when the object is seen as AU4x8814. Code holding a
    ''' base-typed reference uses the base member. Both share the pioPaths field.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " METHODES/FONCTIONS "

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Log
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        'Traitement
        Try

            'Vérifier que la version de l'application OFFICE lancée
            '	par EDIT est adaptée au contenu pédagogique
            Dim riReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' When the Office version check fails, this returns before CommonTasks and
            ' SaveUserParameters. In that case userParameters is never set, and TestComplete later
            ' passes it to RestoreUserParameters.
            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

                Return riReadyState


            End If

            'Effectuer les taches communes à tous les points PreInit
            Dim lsProcessName As String = Resources.ApplicationProcessName

            Dim loAU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(lsProcessName, loAU101)

            'Sauvegarder les paramétres utilisateur specifique aux point
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch exp As WindowsApplicationException

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw

        Catch exp As Exception

            Dim lNewExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, exp)
            lNewExp.ErrorNumber = enuExceptionNumber.AU4x8814_PreInit_Error

            'Log
            Trace.TraceError("Error : " + lNewExp.ToString())

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw lNewExp

        End Try

        'Log
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        'Fin appel de la classe mère
        Return MyBase.PreInit()

    End Function


    Public Overrides Function Init() As AssignedUnit.ReadyState

        'Log
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        'fichier original
        Dim loFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        'Initialisation
        Try

            ' Copie des fichiers sources nécessaire depuis JalralorData
            ' vers le dossier WorkingFolder
            Dim loFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            loFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            loFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            ' Two files are copied into the working folder, but only File_DestinationName_1 is
            ' opened. PreTest and Test both locate the workbook by that name.
            loFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            loFolderInfos.FileInfosList.Add(loFileInfos)

            loFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            loFolderInfos.FileInfosList.Add(loFileInfos)

            ' Copie des fichiers d'JalralorData vers le dossier WorkingFolder
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos)

            ' Ouverture du fichier
            Dim loWkb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            'Le focus courrant est basculé sur le classeur
            loWkb.Activate()

            ' Réduction de la fenetre pour libérer l'ordinateur
            If (Not loWkb Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized
            End If

            'Tâches finales        
            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Resources))

        Catch exp As WindowsApplicationException

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw

        Catch exp As Exception

            Dim lNewExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            lNewExp.ErrorNumber = enuExceptionNumber.AU4x8814_Init_Error

            'Log
            Trace.TraceError("Error : " & lNewExp.ToString())

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw lNewExp

        Finally

            loFileInfos = Nothing

        End Try

        'Log
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        'Fin appel de la classe mère
        Return MyBase.Init()

    End Function


    Public Overrides Function InitComplete() As AssignedUnit.ReadyState


        Dim objWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Log
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        'Traitement
        Try

            'Recupération du nombre de feuilles et du nom des feuilles
            objWkb = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Nombre de feuilles
            workbookManager.SheetsCount = objWkb.Sheets.Count

            'Parcours des feuilles du classeur pour les lister
            For i As Integer = 1 To objWkb.Sheets.Count
                ' Sheets is 1-based and also includes chart sheets. A chart sheet here fails the
                ' cast to Worksheet, and the error is reported as InitComplete_Error.
                workbookManager.SheetsNames.Add(CType(objWkb.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Sauvegarder le fichier
            objWkb.Save()

        Catch exp As WindowsApplicationException

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw

        Catch exp As Exception

            Dim lNewExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            lNewExp.ErrorNumber = enuExceptionNumber.AU4x8814_InitComplete_Error

            'Log
            Trace.TraceError("Error : " & lNewExp.ToString())

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw lNewExp

        Finally

            objWkb = Nothing

        End Try

        'Log
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        'Fin appel de la classe mère
        Return MyBase.InitComplete()

    End Function


    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim objWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Log
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        'Traitement
        Try

            'Effectuer les taches communes à tous les points PreTest
            'Préconditions du test - Test des données saisies par le candidat
            Dim riReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)

            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return riReadyState

            End If

            'Active le processus s'il n'est pas au premier plan
            My.Component.ApplicationManager.Activate()

            'Vérifie si on est en mode édition
            riReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return riReadyState

            End If

            'Get du classeur à corriger
            riReadyState = My.Component.PreTest.GetWorkBook(Resources, objWkb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return riReadyState

            End If

            'Vérifier si le classeur n'est pas masqué 
            '  Masquer créer un classeur caché
            'Retourne Ok si le classeur n'est pas masqué 
            '  Masquer créer un classeur caché
            riReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return riReadyState

            End If

            'Cette fonction permet de vérifier si le nom du classeur est le bon
            riReadyState = My.Component.PreTest.IsWorkBookActive(Resources, objWkb)

            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return riReadyState

            End If

            ' Vérifier le nombre de feuilles du classeur 
            riReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, objWkb, workbookManager.SheetsCount)

            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return riReadyState

            End If


            ' Vérifier le nom des feuilles
            riReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, objWkb, workbookManager.SheetsNames)

            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return riReadyState

            End If

            'Cette fonction permet de vérifier si les commentaires sont protégés par un mot de passe
            riReadyState = My.Component.PreTest.IsCommentOK(Resources, objWkb, workbookManager.CommentCells)

            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return riReadyState

            End If

            'Cette fonction permet de vérifier que le fichier n'est pas partagé
            riReadyState = My.Component.PreTest.IsShared(Resources, objWkb)

            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return riReadyState

            End If

        Catch exp As WindowsApplicationException

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw

        Catch exp As Exception

            Dim lNewExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            lNewExp.ErrorNumber = enuExceptionNumber.AU4x8814_PreTest_Error

            'Log
            Trace.TraceError("Error : " & lNewExp.ToString())

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw lNewExp

        Finally

            objWkb = Nothing

        End Try

        'Log
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        'Fin appel de la classe mère
        Return MyBase.PreTest()

    End Function


    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim objWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objRng As Microsoft.Office.Interop.Excel.Range = Nothing

        'Afecter un objet à result
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        'Log
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        'Traitement
        Try

            'Cette fonction permet d'affecter les classeurs dans une variable
            objWkb = My.Component.ApplicationManager.Application.ActiveWorkbook

            Dim ObjSheet As Microsoft.Office.Interop.Excel.Worksheet = CType(objWkb.Worksheets(2), Microsoft.Office.Interop.Excel.Worksheet)

            'Afficher la boite de dialogue Modifications en surbrillance
            objWkb.HighlightChangesOptions(Microsoft.Office.Interop.Excel.XlHighlightChangesTime.xlAllChanges)

            ' Setting this after HighlightChangesOptions makes Excel list the tracked changes on a
            ' separate history sheet. The two cells checked below are read from that sheet.
            objWkb.ListChangesOnNewSheet = True

            ' The history sheet's name depends on Excel's UI language, so it is looked up by
            ' language rather than written as a literal.
            Dim sSheetName As String = TOOLS.ResourceManager.GetWorksheetHistory(My.Component.ApplicationManager.GetUILanguage)

            'Si association de cellules faites
            objRng = CType(objWkb.Sheets(sSheetName), Microsoft.Office.Interop.Excel.Worksheet).Range("D4:D5")
            ' Both cells of D4:D5 on the history sheet must hold exactly the Var_NameUser2 value.
            ' The result is Score 0 and Failed otherwise, and Score 100 and Ok if so.
            If IsCorrectCombine(objRng) = False Then

                ' The history sheet is switched off again before returning, on this path and after
                ' a correct answer too.
                objWkb.ListChangesOnNewSheet = False

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko)

            End If

            objWkb.ListChangesOnNewSheet = False

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exp As WindowsApplicationException

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw

        Catch exp As Exception

            Dim lNewExp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            lNewExp.ErrorNumber = enuExceptionNumber.AU4x8814_Test_Error

            'Log
            Trace.TraceError("Error : " & lNewExp.ToString())

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw lNewExp

        Finally

            objWkb = Nothing
            objRng = Nothing

        End Try

        'Log
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'Log
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        'Traitement
        Try

            'Préconditions du test
            Dim riReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Il est fort possible que cette vérification fasse échouer la fin du test
                'Cela ne doit pas justifier à un arrêt, ce cas sera vu ultérieurement
                If (riReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then

                    'Fermeture de toutes les fenêtres développées par le joueur lors du test
                    Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                        'Log
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                        Return oReadyState

                    End If

                End If

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return riReadyState
            End If


            'Vérifie si on est en mode édition
            riReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return riReadyState

            End If

            'Fermeture du workbook de JalraLor
            '"True" = Enregistrer les modifications
            My.Component.TestComplete.CloseWorkingFile(Resources, CInt(Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized), True)

            'Fermeture des autres fichiers
            riReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return riReadyState

            End If

            'restauration des paramétres
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture de toutes les fenêtres développées par le joueur lors du test
            riReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If (riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return riReadyState

            End If

        Catch exp As WindowsApplicationException

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw

        Catch exp As Exception

            Dim lNewExp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            lNewExp.ErrorNumber = enuExceptionNumber.AU4x8814_TestComplete_Error

            'Log
            Trace.TraceError("Error : " & lNewExp.ToString())

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw lNewExp

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        'Log
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        'Fin appel de la classe mère
        Return MyBase.TestComplete()

    End Function

#Region " Fonctions propres au AU "

    ''' <summary>
    ''' Counts the cells in the range whose value, as a string, equals Var_NameUser2. It returns
    ''' True only when the count is exactly 2. Example: D4 and D5 both equal the name, so nb = 2 and
    ''' the result is True. If one of them is empty or has another name, nb = 1 and the result is
    ''' False.
    ''' </summary>
    Private Function IsCorrectCombine(ByVal range As Microsoft.Office.Interop.Excel.Range) As Boolean

        'Resultat à renvoyer
        Dim bResultat As Boolean
        Dim obj As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim nb As Integer = 0
        'Log
        TraceHelp.DebutTrace(Me.GetType.ToString(), "IsCorrectCombine")

        Try

            For Each obj In range

                ' Empty cells give Nothing and are skipped rather than compared, so a blank cell
                ' just doesn't count.
                If obj.Value2 IsNot Nothing Then
                    If obj.Value2.ToString = Resources.GetStringValue("Var_NameUser2") Then
                        nb = nb + 1
                    End If
                End If

            Next

            If nb = 2 Then
                'Log
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectCombine", "True")
                bResultat = True
                Return bResultat
            End If

        Catch exp As WindowsApplicationException

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectCombine")

            ' Exceptions that already carry an error number are rethrown unchanged, so the inner
            ' number is not overwritten with IsCorrectCombine_Error.
            Throw

        Catch exp As System.Exception

            Dim lNewExp As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCorrectCombine du point : " & Me.GetType.ToString(), exp)
            lNewExp.ErrorNumber = enuExceptionNumber.AU4x8814_IsCorrectCombine_Error

            'Log
            Trace.TraceError("Error : " & lNewExp.ToString())

            'Log
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectCombine")

            Throw lNewExp

        End Try

        'Log
        TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectCombine", "False")
        ' Reached both after a loop that found fewer or more than two matches and for an empty
        ' range.
        bResultat = False
        Return bResultat
    End Function

#End Region


#End Region

End Class
