Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports ExcelInterop = Microsoft.Office.Interop.Excel

''' <summary>
''' One exercise step that walks the learner's copy of the practice workbook through these
''' phases in order: PreInit, Init, InitComplete, PreTest, Test, TestComplete. userParameters is
''' filled in PreInit and put back in TestComplete. workbookManager is filled in InitComplete
''' and read in PreTest, then set to Nothing in TestComplete, so no phase that uses it can run
''' again on this instance.
''' </summary>
Friend Class AU4x6305
    Inherits AssignedUnitModel


#Region " Enum "

    ''' <summary>
    ''' Each generic catch in this class tags its wrapped exception with one of these numbers,
    ''' one per method. They must stay unique so a logged error number leads back to a single
    ''' method.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6305_PreInit_Error = 12360535
        AU4x6305_Init_Error = 12360536
        AU4x6305_InitComplete_Error = 12360537
        AU4x6305_PreTest_Error = 12360538
        AU4x6305_Test_Error = 12360539
        AU4x6305_TestComplete_Error = 12360540
        AU4x6305_HasFormatConditions_Error = 12360541
        AU4x6305_HasManyFormatConditions_Error = 12360542
        AU4x6305_HasCorrectFormatConditionType_Error = 12360543
        AU4x6305_HasCorrectFormatCondition_Error = 12360544
        AU4x6305_HasUniformFormatCondition_Error = 12360545
        AU4x6305_IsFormatConditionModified_Error = 12360546
        AU4x6305_IsFontColorModified_Error = 12360547
        AU4x6305_IsBackgroundColorModified_Error = 12360548
    End Enum


#End Region

#Region " Champs "

    ''' <summary>Fichier de paramétres utilisateurs</summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>Classe gérant un workbook</summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region " Proprietes "

    ''' <summary>
    ''' Guid de ce CMS
    ''' </summary>
    ''' <returns>Guid de ce CMS</returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim resGuid As System.Guid

            Return resGuid
        End Get
    End Property

    ''' <summary>
    ''' Hides the inherited Paths member and reads and writes pioPaths directly; every path used
    ''' below goes through this property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Pre-Initialisations "

    ''' <summary>
    ''' Cette fonction doit contenir toutes les méthodes appelées lors du PreInit de ce composant
    ''' Elle peut contenir des tests simples
    ''' Les tests lourds doivent être fait dans le test "PreInit" d'un AssignedUnit
    '''
    ''' Cycle de vie : Ensemble de l'UO
    ''' Tests : Le client doit-il passer cette AU pour cette UO ?
    ''' Pré-requis : Aucun
    ''' Post-requis : Aucun
    ''' </summary>
    ''' <returns>Un objet de type AssignedUnitReadyState positionné selon le résultat de la vérification et contenant un commentaire</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each return path, and each catch, closes the trace it opens here, so the start and
        ' end trace entries stay paired.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim resReadyState As AssignedUnit.ReadyState

        Try
            '-------------------------------------------
            'Controle de version d'Excel
            '-------------------------------------------
            resReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' A non-OK state is handed back as it is, and MyBase.PreInit is skipped. Only a
            ' fully OK pass reaches the base class.
            If resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return resReadyState
            End If


            '-------------------------------------------
            'fonctions propres aux UO
            '-------------------------------------------
            Dim processName As String = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing  'Initialisation à nothing pour ne pas avoir d'erreur à la compilation

            ' au101 is passed as Nothing, so this call gets no AU101 object
            ' from this class.
            My.Component.PreInit.CommonTasks(processName, au101)

            '-------------------------------------------
            'sauvegarde des paramètres utilisateurs (ceux spécifiés dans PreInit+PreInit.config)
            '-------------------------------------------
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown
            ' unchanged, keeping the error number of the method that first raised it. Only
            ' other exceptions are wrapped with this method's number below; every phase and
            ' helper uses the same pattern.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_PreInit_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWindows
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function


#End Region

#Region " Initialisation "

    ''' <summary>
    ''' Cycle de vie : Ensemble de l'UO
    ''' Tests : Ce composant a-t-il effectué correctement les tâches nécessaires à son utilisation dans les AU suivantes?
    ''' Pré-requis : Toutes les initialisations ont été passé avec succés
    ''' Post-requis : Toutes les autres assigneUnit peuvent travailler dans de bonnes conditions
    ''' </summary>
    ''' <returns>Un objet de type AssignedUnitReadyState positionné selon le résultat de la vérification et contenant un commentaire</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState


        ' The practice file is copied into the working folder and the copy is opened, so the
        ' learner only ever changes the copy.
        Dim file As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folder As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim workbook As ExcelInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'préparation
            folder = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folder.SourceFolder = Paths.SourceFilePath
            folder.DestinationFolder = Paths(Resources)

            ' The source and destination names both come from resources. The same
            ' File_DestinationName_1 is used in PreTest to find the workbook again, so it must
            ' match.
            file = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folder.FileInfosList.Add(file)

            'copie des fichiers
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folder)
            ' The copy must finish before Open, because Open reads the file from the
            ' destination folder.
            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Workbook exposes both an Activate method and an Activate event, so the call goes
            ' through the _Workbook interface, where only the method exists.
            CType(workbook, ExcelInterop._Workbook).Activate()

            'maximisation de la fenêtre
            If (workbook IsNot Nothing) Then
                ' This maximises the application's ActiveWindow, which is this workbook only
                ' because it was activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If
            'opérations finales
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_Init_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWindows
        Finally
            'libération des objets COM
            workbook = Nothing
            file = Nothing
            folder = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Cycle de vie : Ensemble de l'UO
    ''' Tests : Les autres composants sont-ils initialisés?
    ''' Pré-requis : Les autre AU ont été initialisés
    ''' Post-requis : Avant de démarrer le test, toutes les autres AU doivent être initialisées
    ''' </summary>
    ''' <returns>Un objet de type AssignedUnitReadyState positionné selon le résultat de la vérification et contenant un commentaire</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Prepares the learner's starting state and records the reference data PreTest
        ' compares against. It runs on whatever workbook is active, so Init must have opened
        ' and activated the copy first.
        Dim book As ExcelInterop.Workbook = Nothing
        Dim sheet As ExcelInterop.Worksheet = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' ActiveWorkbook and Sheets(1) mean the copy must still be the active workbook and
            ' the data must be on its first sheet.
            book = My.Component.ApplicationManager.Application.ActiveWorkbook
            'Cellules de commentaire à poser
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            ' The same CommentCells list is handed to IsCommentOK in PreTest, so the help
            ' comment is checked at the cell where it was placed here.
            My.Component.InitComplete.CreateComment(Resources, book, workbookManager.CommentCells)
            'Cellule active
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G1"))
            ' The active cell is set after the comment is created, so the learner starts on
            ' this cell.
            My.Component.InitComplete.ActiveCell(Resources, book, workbookManager.ActiveCells)


            '-------------------------------------
            '-- mémorisation des cellules à modifier
            sheet = book.Sheets(1)
            'Cellule avec des valeurs fixes
            For i As Integer = 4 To 18
                workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("K" & i, Convert.ToDouble(sheet.Range("K" & i).Value)))   'Valeur de départ (Avant Exercice)
            Next

            'Position de la fenêtre
            My.Component.ApplicationManager.Application.ActiveWindow.SmallScroll(, , 6)

            'Enregistrement du nombre de sheets présent dans ce workbook
            workbookManager.SheetsCount = book.Sheets.Count

            'Enregistrement des noms des sheets
            For i As Integer = 1 To book.Sheets.Count
                ' The names are kept in sheet order, so PreTest can detect a sheet that was
                ' renamed or moved as well as one that was added or deleted.
                workbookManager.SheetsNames.Add(CType(book.Sheets(i), ExcelInterop.Worksheet).Name)
            Next

            'Enregistrement des paramètres par défaut du workbook (pour affichage instroduction, essai, ...)
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_InitComplete_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWindows
        Finally
            'libération des objets COM
            book = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Cycle de vie : Ensemble de l'UO
    ''' Tests : Le client doit-il passer cette AU pour cette UO ?
    ''' Pré-requis : Aucun
    ''' Post-requis : Aucun
    ''' </summary>
    ''' <returns>Un objet de type AssignedUnitReadyState positionné selon le résultat de la vérification et contenant un commentaire</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Each check returns at its first non-OK state, and the order matters. Application and
        ' edit-mode checks come first, then the workbook's existence, visibility and
        ' activation, then the sheet structure, and only then cell contents and the help
        ' comment, which assume all of the above.
        Dim resReadyState As AssignedUnit.ReadyState
        Dim workbook As ExcelInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            '-------------------------------------------
            'doit-on lancer ce point
            '-------------------------------------------
            resReadyState = My.Component.PreTest.CommonTasks(Resources)

            If resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resReadyState
            End If

            '---------------------------------------------------------
            'fenêtre activée
            '---------------------------------------------------------
            My.Component.ApplicationManager.Activate()

            '-------------------------------------------
            'doit-on être en écoute
            '-------------------------------------------
            resReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resReadyState
            End If

            '---------------------------------------------------------
            ' Existence du workbook,
            '   Détection de la feuille,
            '---------------------------------------------------------
            resReadyState = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            If resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resReadyState
            End If

            '---------------------------------------------------------
            ' workbook caché ? (workBook.Windows(1).Visible = false)
            '   Existence fenêtres
            '   Fenêtre active
            '---------------------------------------------------------
            resReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resReadyState
            End If

            resReadyState = My.Component.PreTest.IsWorkBookActive(Resources, workbook)

            If resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resReadyState
            End If

            '---------------------------------------------------------
            ' nombre de feuilles
            '---------------------------------------------------------
            resReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)

            ' Compares against the count recorded in InitComplete. An added or deleted sheet
            ' stops the check here, before any cell is read.
            If resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resReadyState
            End If

            '---------------------------------------------------------
            ' nom + ordre des feuilles
            '---------------------------------------------------------
            resReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)

            If resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resReadyState
            End If

            '---------------------------------------------------------
            ' Validité des cellules
            '---------------------------------------------------------
            resReadyState = My.Component.PreTest.IsValidCell(Resources, CType(workbook.Sheets(1), ExcelInterop.Worksheet), "K4:K18")

            ' K4:K18 is validated before HasModifiedCells compares it numerically against the
            ' stored starting values.
            If resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resReadyState
            End If

            '-------------------------------------------
            'si l'utilisateur a rentré véritablement un pourcentage
            '-------------------------------------------
            resReadyState = My.Component.PreTest.HasModifiedCells(Of String, Double)(Resources, CType(workbook.Sheets(1), ExcelInterop.Worksheet), workbookManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)

            ' NUMERIC makes the comparison use the Double values recorded in InitComplete.
            If resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resReadyState
            End If

            '-------------------------------------------
            'Test si l'aide existe
            '-------------------------------------------
            resReadyState = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)

            If resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_PreTest_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWindows
        Finally
            'libération des objets COM
            workbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function


#End Region

#Region " Test "

    ''' <summary>
    ''' Test de la mise en forme conditionnelle
    ''' </summary>
    ''' <param name="result">Pourcentage de réussite aux tests</param>
    ''' <returns>Un objet de type AssignedUnitReadyState positionné selon le résultat de la vérification et contenant un commentaire</returns>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Scores the conditional format on K4:K18 as either 0 or 100, with no partial credit.
        ' Every outcome, failing ones included, returns an OK state; the verdict is carried
        ' only by result.Score and result.Message.
        Dim book As ExcelInterop.Workbook = Nothing
        Dim sheet As ExcelInterop.Worksheet = Nothing
        Dim range As ExcelInterop.Range = Nothing

        Dim common As New Tools.Common

        ' result is replaced before anything can fail, so callers never see a result left over
        ' from an earlier call.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        book = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Préparation des valeurs + cellule à tester
            ' ---------------------------------
            sheet = book.Sheets(1)
            ' This must be the same K4:K18 range used in InitComplete and PreTest.
            ' HasUniformFormatCondition also depends on K4 being its first cell.
            range = sheet.Range("K4:K18")
            ' ---------------------------------

            ' La plage de cellule n'a pas de format conditionnel
            If Not HasFormatConditions(range) Then
                ' The checks are chained in a fixed order, and each one relies on the ones
                ' before it. Once every cell is known to have exactly one condition, the later
                ' checks can read FormatConditions.Item(1) with no count check. Reordering
                ' them would let a cell with no condition throw instead of scoring 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                ' La plage de cellule contient plus d'un format conditionnel 
            ElseIf HasManyFormatConditions(range) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                ' Le format conditionel n'est pas de type 1 : "Valeur de la cellule"
            ElseIf Not HasCorrectFormatConditionType(range) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                ' Le format conditionnel n'est pas correct
            ElseIf Not HasCorrectFormatCondition(range) Then
                ' A wrong operator or value gets the same Html_Response_C message as a wrong
                ' condition type.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                ' Toutes les valeurs ne vérifient pas la condition
            ElseIf Not HasUniformFormatCondition(range) Then
                ' From here on all cells are known to share the same font and fill colours.
                ' The format checks below can therefore stop at the first cell that differs,
                ' and that cell speaks for the whole range.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                ' Vérification : formatage de la cellule est "valide"
                'Police : Couleur de remplissage;  Remplissage : aucun       mode dégradé+couleur+face ou motif non testé

                ' La plage de cellule contient "Rouge clair avec texte rouge foncé" 
            ElseIf Not IsFormatConditionModified(range) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                ' La couleur de police n'a pas été modifiée
            ElseIf Not IsFontColorModified(range) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                ' Le remplissage de la couleur n'a pas été modifié
            ElseIf Not IsBackgroundColorModified(range) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' OK
            result.Score = 100
            ' Reached only when every check above passed.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_Test_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWindows
        Finally
            'libération des objets COM
            book = Nothing
            sheet = Nothing
            range = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Vérifie s'il y a au moins un format conditionnel
    ''' </summary>
    ''' <param name="range">Plage de cellules</param>
    ''' <returns>True : Au moins un format conditionnel</returns>
    Private Function HasFormatConditions(ByVal range As ExcelInterop.Range) As Boolean

        ' Returns True only if every cell in the range has at least one condition; one cell
        ' with none is enough to return False. An empty range would return True.
        Dim cell As ExcelInterop.Range = Nothing
        Dim formatConditions As ExcelInterop.FormatConditions = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasFormatConditions")
        Try

            ' Boucle sur chaque cellule de la plage donnée
            ' --------------------------------------------
            For Each cell In range

                ' Récupéres les formats conditionnels de la cellule
                ' -------------------------------------------------
                formatConditions = cell.FormatConditions

                ' Test si la cellule possèdent des formats conditionnels
                ' -----------------------------------------------------
                If formatConditions.Count = 0 Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasFormatConditions", "False")
                    Return False
                End If

            Next

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasFormatConditions")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasFormatConditions du point : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_HasFormatConditions_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasFormatConditions")
            Throw exWindows
        Finally
            'libération des objets COM
            cell = Nothing
            formatConditions = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasFormatConditions", "True")
        Return True

    End Function

    ''' <summary>
    ''' Vérifie s'il y a plusieurs formats conditionnels
    ''' </summary>
    ''' <param name="range">Plage de cellules</param>
    ''' <returns>True : Plusieurs formats conditionnels</returns>
    Private Function HasManyFormatConditions(ByVal range As ExcelInterop.Range) As Boolean

        ' Returns True as soon as any single cell has more than one condition. When this
        ' returns False after HasFormatConditions passed, every cell has exactly one.
        Dim cell As ExcelInterop.Range = Nothing
        Dim formatConditions As ExcelInterop.FormatConditions = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasManyFormatConditions")

        Try

            ' Boucle sur chaque cellule de la plage donnée
            ' --------------------------------------------
            For Each cell In range

                ' Récupéres les formats conditionnels de la cellule
                ' -------------------------------------------------
                formatConditions = cell.FormatConditions

                ' Test s'il y a plus d'un format conditionnel
                ' -----------------------------------------------------
                If formatConditions.Count > 1 Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasManyFormatConditions", "True")
                    Return True
                End If

            Next

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasManyFormatConditions")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasManyFormatConditions du point : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_HasManyFormatConditions_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasManyFormatConditions")
            Throw exWindows
        Finally
            'libération des objets COM
            cell = Nothing
            formatConditions = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasManyFormatConditions", "False")
        Return False

    End Function

    ''' <summary>
    ''' Verifie que les condition sont du type "Valeur de la cellule"
    ''' </summary>
    ''' <param name="range">Plage de cellules</param>
    ''' <returns>True : Condition est de type "Valeur de la cellule"</returns>
    Private Function HasCorrectFormatConditionType(ByVal range As ExcelInterop.Range) As Boolean

        ' Returns False at the first cell whose only condition is not of the xlCellValue type.
        Dim cell As ExcelInterop.Range = Nothing
        Dim formatCondition As Object = Nothing
        Dim formatConditionType As ExcelInterop.XlFormatConditionType

        Dim formatConditions As ExcelInterop.FormatConditions = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectFormatConditionType")
        Try

            ' Boucle sur chaque cellule de la plage donnée
            ' --------------------------------------------
            For Each cell In range

                formatConditions = cell.FormatConditions

                'Contournement : Même condition que procédure HasFormatCondition
                'Formatcondition(1) n'existe pas car classement par ordre décroissant (Item(1)= dernier item)
                formatCondition = formatConditions.GetType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, formatConditions, New Object() {1})

                ' Type is read through late binding rather than by casting the item to
                ' FormatCondition, so this works whatever kind of format object Item returns.
                formatConditionType = formatCondition.GetType.InvokeMember("Type", System.Reflection.BindingFlags.GetProperty, Nothing, formatCondition, New Object() {})

                ' The value is compared as an XlFormatConditionType, so the late-bound result
                ' is converted to that enum before the comparison.
                If formatConditionType <> ExcelInterop.XlFormatConditionType.xlCellValue Then  'Valeur de la cellule / différent de 1
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatConditionType", "False")
                    Return False
                End If

            Next

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatConditionType")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectFormatConditionType du point : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_HasCorrectFormatConditionType_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatConditionType")
            Throw exWindows
        Finally
            'libération des objets COM
            cell = Nothing
            formatConditions = Nothing
            formatCondition = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatConditionType", "True")
        Return True

    End Function

    ''' <summary>
    ''' Verifie que la condition du format conditionnel est correct
    ''' </summary>
    ''' <param name="range">Plage de cellules</param>
    ''' <returns>True : Condition du format conditionnel est > 130 </returns>
    Private Function HasCorrectFormatCondition(ByVal range As ExcelInterop.Range) As Boolean

        ' Accepts only the xlGreater operator with Formula1 equal to the exact text "=130".
        ' The comparison is on text, not value, so a rule entered with a cell reference or an
        ' equivalent formula does not match.
        Dim cell As ExcelInterop.Range = Nothing
        Dim formatCondition As ExcelInterop.FormatCondition

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectFormatCondition")
        Try

            ' Boucle sur chaque cellule de la plage donnée
            ' --------------------------------------------
            For Each cell In range
                formatCondition = CType(cell.FormatConditions.Item(1), ExcelInterop.FormatCondition)
                ' Or is not short-circuited, so Formula1 is read even when the operator
                ' already differs.
                If (formatCondition.Operator <> ExcelInterop.XlFormatConditionOperator.xlGreater) Or (formatCondition.Formula1 <> "=130") Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatCondition", "False")
                    Return False
                End If
                formatCondition = Nothing

            Next

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatCondition")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectFormatCondition du point : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_HasCorrectFormatCondition_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatCondition")
            Throw exWindows
        Finally
            'libération des objets COM
            cell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatCondition", "True")
        Return True

    End Function

    ''' <summary>
    ''' Vérifie si le format conditionnel est le même sur toutes les cellules
    ''' </summary>
    ''' <param name="range">Plage de cellules</param>
    ''' <returns>True : Condition est même sur toutes les cellules</returns>
    Private Function HasUniformFormatCondition(ByVal range As ExcelInterop.Range) As Boolean

        ' Uses the colours of K4's condition as the reference and requires every other cell to
        ' match them. fontColor and interiorColor start at 0 until K4 has been read.
        Dim fontColor As Integer
        Dim interiorColor As Integer

        Dim cell As ExcelInterop.Range = Nothing
        Dim formatCondition As ExcelInterop.FormatCondition
        Dim msg As String = String.Empty

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasUniformFormatCondition")
        Try

            ' Boucle sur chaque cellule de la plage donnée
            ' --------------------------------------------
            For Each cell In range
                formatCondition = CType(cell.FormatConditions.Item(1), ExcelInterop.FormatCondition)
                ' Any failure reading or converting a colour, for this cell or the reference,
                ' counts as non-uniform and returns False instead of raising the method's
                ' error.
                Try
                    ' This relies on For Each visiting $K$4 before any other cell, which holds
                    ' while the range starts at K4. If the range start changes, this address
                    ' must change with it.
                    If cell.Address <> "$K$4" Then
                        ' CInt is applied because the interop colour properties are returned
                        ' as Object.
                        If (CInt(formatCondition.Font.Color) <> fontColor) Or (CInt(formatCondition.Interior.Color) <> interiorColor) Then
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasUniformFormatCondition", "False")
                            Return False
                        End If
                    Else 'Fixe couleurs K4
                        ' Assigned without CInt; a value that cannot be converted to Integer
                        ' throws here and is caught just below.
                        fontColor = formatCondition.Font.Color
                        interiorColor = formatCondition.Interior.Color
                    End If
                Catch ex As Exception
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasUniformFormatCondition", "False")
                    Return False
                End Try
                formatCondition = Nothing

            Next

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasUniformFormatCondition")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasUniformFormatCondition du point : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_HasUniformFormatCondition_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasUniformFormatCondition")
            Throw exWindows
        Finally
            'libération des objets COM
            cell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasUniformFormatCondition", "True")
        Return True

    End Function

    ''' <summary>
    ''' Vérifie que la mise en forme conditionnelle a - été modifiée
    ''' </summary>
    ''' <param name="range">Plage de cellules</param>
    ''' <returns>True : Mise en forme conditionnelle est str differente</returns>
    Private Function IsFormatConditionModified(ByVal range As ExcelInterop.Range) As Boolean

        ' Returns False if any cell still has the combination checked below: font colour
        ' 393372, interior colour 0 and an Interior.Pattern that is DBNull. Changing any one
        ' of the three on every cell is enough to pass.
        Dim cell As ExcelInterop.Range = Nothing
        Dim formatCondition As ExcelInterop.FormatCondition

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsFormatConditionModified")
        Try
            ' Boucle sur chaque cellule de la plage donnée
            ' --------------------------------------------
            For Each cell In range
                formatCondition = CType(cell.FormatConditions.Item(1), ExcelInterop.FormatCondition)
                ' All three conditions must hold together, so a cell whose font was changed
                ' but whose fill was not still passes this check. Those cases are caught by
                ' the two checks that follow.
                If (CInt(formatCondition.Font.Color) = 393372) And (CInt(formatCondition.Interior.Color) = 0) And (DBNull.Value.Equals(formatCondition.Interior.Pattern)) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFormatConditionModified", "False")
                    Return False
                End If
                formatCondition = Nothing

            Next

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFormatConditionModified")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsFormatConditionModified du point : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_IsFormatConditionModified_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFormatConditionModified")
            Throw exWindows
        Finally
            'libération des objets COM
            cell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFormatConditionModified", "True")
        Return True

    End Function

    ''' <summary>
    ''' Vérifie si la couleur de police a été modifiée
    ''' </summary>
    ''' <param name="range">Plage de cellules</param>
    ''' <returns>True : Couleur de police a été modifiée</returns>
    Private Function IsFontColorModified(ByVal range As ExcelInterop.Range) As Boolean

        ' Returns True as soon as one cell's font colour differs from 393372, the same value
        ' tested in IsFormatConditionModified. Because uniformity was checked first, the first
        ' cell decides in practice.
        Dim cell As ExcelInterop.Range = Nothing
        Dim formatCondition As ExcelInterop.FormatCondition

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsFontColorModified")
        Try
            ' Boucle sur chaque cellule de la plage donnée
            ' --------------------------------------------
            For Each cell In range
                formatCondition = CType(cell.FormatConditions.Item(1), ExcelInterop.FormatCondition)
                If (CInt(formatCondition.Font.Color) <> 393372) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFontColorModified", "True")
                    Return True
                End If
                formatCondition = Nothing

            Next
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFontColorModified")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsFontColorModified du point : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_IsFontColorModified_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFontColorModified")
            Throw exWindows
        Finally
            'libération des objets COM
            cell = Nothing
        End Try

        ' Every cell still has the font colour 393372.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFontColorModified", "False")
        Return False

    End Function

    ''' <summary>
    ''' Vérifie si le remplissage de la couleur a été modifiée
    ''' </summary>
    ''' <param name="range">Plage de cellules</param>
    ''' <returns>True : Remplissage de la couleur a été modifié</returns>
    Private Function IsBackgroundColorModified(ByVal range As ExcelInterop.Range) As Boolean

        ' Counts the fill as changed if the interior colour is not 0, or if Interior.Pattern
        ' holds an actual value instead of DBNull.
        Dim cell As ExcelInterop.Range = Nothing
        Dim formatCondition As ExcelInterop.FormatCondition

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsBackgroundColorModified")
        Try

            ' Boucle sur chaque cellule de la plage donnée
            ' --------------------------------------------
            For Each cell In range
                formatCondition = CType(cell.FormatConditions.Item(1), ExcelInterop.FormatCondition)
                If CInt(formatCondition.Interior.Color) <> 0 Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBackgroundColorModified", "True")
                    Return True
                End If

                ' This second test catches a fill that was changed while its colour still
                ' reads 0.
                If Not DBNull.Value.Equals(formatCondition.Interior.Pattern) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBackgroundColorModified", "True")
                    Return True
                End If
                formatCondition = Nothing
            Next

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBackgroundColorModified")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsBackgroundColorModified du point : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_IsBackgroundColorModified_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBackgroundColorModified")
            Throw exWindows
        Finally
            'libération des objets COM
            cell = Nothing
        End Try

        ' Every cell has colour 0 and a DBNull pattern, the state IsFormatConditionModified
        ' also treats as unchanged.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBackgroundColorModified", "False")
        Return False

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Cycle de vie : Ensemble de l'UO
    ''' Tests : Les autres composants n'ont-ils plus besoin de ce composant ?
    ''' Pré-requis : Aucun autre assigned unit n'a besoin de celui-ci
    ''' Post-requis : Tout doit être propre pour le stagiaire pour l'UO suivante
    ''' </summary>
    ''' <returns>Un objet de type AssignedUnitReadyState positionné selon le résultat de la vérification et contenant un commentaire</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' Closes the files and puts back the user settings saved in PreInit.
        Dim resReadyState As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '-------------------------------------------
            'doit-on lancer ce point
            '-------------------------------------------
            resReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If (resReadyState.ReadyState) <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' KO_END still closes every file in the working and template folders before
                ' the non-OK state is returned. Other non-OK states return without closing
                ' anything.
                If (resReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    '-------------------------------------------------
                    'Fermeture de tous les fichiers
                    '-------------------------------------------------
                    Dim resReadyStateClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    ' A failure to close replaces the KO_END state as the value returned.
                    If (resReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return resReadyStateClose
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resReadyState
            End If

            '-------------------------------------------
            'si on est pas en écoute, il ne faut pas lancer le testcomplete ?
            '-------------------------------------------
            resReadyState = My.Component.PreTest.IsInEditMode(Resources)

            ' The working file is closed only after the edit-mode check passes.
            If resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resReadyState
            End If

            '-------------------------------------------------
            'Fermeture du fichier de travail
            '-------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            '-------------------------------------------------
            'Fermeture des autres fichiers
            '-------------------------------------------------
            resReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' CloseWorkingFile has just closed the working file. The user settings are
            ' restored only after the other files close successfully, and before the final
            ' close of all files below.
            If (resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resReadyState
            End If

            'restitution des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            '-------------------------------------------------
            'Fermeture de tous les fichiers
            '-------------------------------------------------
            resReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            ' This last close covers both the working folder and the template folder.
            If (resReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exWindows As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU4x6305_TestComplete_Error
            Trace.TraceError("Error : " & exWindows.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWindows
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        'libération des objets COM
        workbookManager = Nothing

        ' workbookManager is now Nothing, so nothing after TestComplete may read it.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region


End Class
