Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports ExcelApp = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces


Class AU4x8213
    Inherits AssignedUnitModel
#Region "Declaration des variables"

    ''' <summary>
    ''' Saved in PreInit and restored in TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    'Stocke le nom des feuilles des classeurs ouverts
    Private workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' One number per method, set on the wrapping exception, so a logged number shows where the
    ''' failure occurred. Keep them unique.
    ''' </summary>
    Private Enum enuExceptionNumber
        'Exceptions spécifiques de la classe AU4x8213
        AU4x8213_PreInit_Error = 64509901
        AU4x8213_Init_Error = 64509902
        AU4x8213_InitComplete_Error = 64509903
        AU4x8213_PreTest_Error = 64509904
        AU4x8213_Test_Error = 64509905
        AU4x8213_TestComplete_Error = 64509906
        AU4x8213_HasErrorValue_Error = 64509907
        AU4x8213_HasFormula_Error = 64509909
        AU4x8213_HasCorrectValues_Error = 64509910
        AU4x8213_HasCorrectCopy_Error = 64509911
    End Enum

#End Region

#Region "Guid"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "Paths"
    ''' <summary>
    ''' CType throws InvalidCastException when pioPaths holds another Paths type.
    ''' </summary>
    Protected Property Paths() As Excel.Component.Paths
        Get
            Return CType(pioPaths, Excel.Component.Paths)
        End Get
        Set(ByVal value As Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "PreInit"
    'Summary
    'Cette fonction est appellée lors de la pré-initialisation de l'assigned unit.
    'Vous pouvez y réaliser toutes les actions de préparation de l'environement de travail
    'de votre unité
    'End Summary
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            'verifie si l'application donnée est KOK.
            'Dans ce cas le fichier à l'écran est KO (axé sur le formatage)
            Dim funcResult As Client.Plugin.Base.AssignedUnit.ReadyState
            funcResult = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            ' An early return skips saving the user parameters and the base PreInit, so
            ' userParameters stays Nothing.
            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return funcResult
            End If

            'Affectations des variables globales
            Dim appProcessName As String = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            ' effectue les traitements communs aux AU de chacun des composants
            My.Component.PreInit.CommonTasks(appProcessName, au101)

            'Enregistre les paramètres actuels de l'utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            NewException.ErrorNumber = enuExceptionNumber.AU4x8213_PreInit_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw NewException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    'Summary
    'Cette fonction est appellée lors de l'initialisation de l'assigned unit.
    'Vous pouvez y réaliser toutes les actions de préparation de votre unité
    'End Summary
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim fileInf As FileInfos

        Try
            'à chaque AU, les fichiers doivent être copiés dans le répertoire créé pour les exercices de chaque
            'AU. Ces fichiers sont ensuite considérés comme des fichiers courants.

            'Copier et ouvrir les fichiers sources
            Dim copyFolders As FolderInfos = New FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, _
                .DestinationFolder = Me.Paths(Me.Resources)}

            ' File_DestinationName_1 also names the copy opened below and the workbook that
            ' PreTest looks for and checks, so these uses must stay in step.
            fileInf = New FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                Resources.GetStringValue("File_DestinationName_1"))

            copyFolders.FileInfosList.Add(fileInf)
            FileSystem.FileCopy(copyFolders)

            ' Opens the copy in the exercise folder rather than the source file, so the
            ' exercise works on the copy.
            Dim workbook1 As ExcelApp.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The cast to _Workbook selects the Activate method. On Workbook the same name
            ' also matches the Activate event of the interop interface.
            CType(workbook1, ExcelApp._Workbook).Activate()

            If Not workbook1 Is Nothing Then
                ' After the Activate above, ActiveWindow is the window of the copy.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelApp.XlWindowState.xlNormal
            End If

            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            NewException.ErrorNumber = enuExceptionNumber.AU4x8213_Init_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw NewException
        Finally
            fileInf = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    'Summary
    'Cette fonction est appellée lors de l'initialisation complète de l'assigned units.
    'Vous pouvez enregistrer ici l'état d'origine de tous les éléments que vous aller utiliser
    'pendant l'exercice de l'unité
    'End Summary
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workbook As ExcelApp.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' Relies on the workbook opened in Init still being the active one.
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' WorkbookManager est un composant contenant des informations sur les fichiers à partir desquels l'exercice est créé.
            ' Il met à disposition des listes de structure clé / valeur à utiliser pour vérifier un aspect donné du fichier.
            ' Ici, l'information concerne les cellules contenant un commentaire. Remplir la clé / valeur de la structure de la manière suivante:
            ' - la clé (clé = numéro): le numéro d'ordre pour la liste
            ' - la valeur (base = valeur): l'adresse de la cellule contenant le commentaire.
            Dim list As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells
            ' The key is the order number and the value the cell address. D11 appears three
            ' times, and CreateComment and IsCommentOK both receive the list as it stands.
            list.Add(New KeyValuePair(Of Integer, String)(1, "E12"))
            list.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            list.Add(New KeyValuePair(Of Integer, String)(3, "D11"))
            list.Add(New KeyValuePair(Of Integer, String)(4, "D11"))
            My.Component.InitComplete.CreateComment(Resources, workbook, workbookManager.CommentCells)

            ' WorkbookManager est un composant contenant des informations sur les fichiers à partir desquels l'exercice est créé.
            ' Il met à disposition des listes de structure clé / valeur à utiliser pour vérifier un aspect donné du fichier.
            ' Ici, l'information concerne les cellules utilisées pendant l'exercice.
            ' Remplir la clé / valeur de la structure de la manière suivante:
            ' - la clé (clé = numéro): le numéro d'ordre pour la liste
            ' - la valeur (base = cellule): l'adresse de la cellule sélectionnée pendant l'exercice
            list = workbookManager.ActiveCells
            ' Entries are added with keys from 4 down to 1. The key, not the position in the
            ' list, carries the order number.
            list.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
            list.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            list.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            list.Add(New KeyValuePair(Of Integer, String)(1, "K12"))
            ' Le composant InitComplete est activé. Il exploite l'information contenue dans WorkbookManager pour placer l'application (ici, cellule active) dans l'état attendu par l'unité
            My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)


            ' Sheet 1 is the sheet that PreTest and Test check.
            Dim sheet As ExcelApp.Worksheet = CType(workbook.Sheets(1), ExcelApp.Worksheet)

            ' Value is Nothing when L4 is empty, and ToString then throws; the exception is
            ' wrapped with InitComplete_Error. HasCorrectCopy reads this entry at index 0, so
            ' it must stay the first one added.
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("C4", sheet.Range("L4").Value.ToString))

            ' WorkbookManager est un composant contenant des informations sur les fichiers à partir desquels l'exercice est créé.
            ' Il met à disposition des listes de structure clé / valeur à utiliser pour vérifier un aspect donné du fichier.
            ' Ici, l'information concerne les cellules contenant des données numériques.
            ' La clé est l'adresse de la cellule à tester, la valeur est la valeur de référence lue dans le fichier ouvert.
            For i As Integer = 5 To 11
                ' Pairs each B cell with the K cell on the same row, e.g. i = 5 gives ("B5",
                ' value of K5). An empty K cell gives 0 through CDbl(Nothing). Non-numeric
                ' text throws and is wrapped with InitComplete_Error. HasCorrectCopy reads
                ' these entries by index 0 to 6, so this loop must add exactly seven, in row
                ' order.
                workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("B" & i, CDbl(sheet.Range("K" & i).Value)))
            Next

            ' WorkbookManager est un composant contenant des informations sur les fichiers à partir desquels l'exercice est créé.
            ' Il contient également des informations supplémentaires concernant la manière dont les fichiers sont accessibles.
            ' La propriété SheetsCount permet d'aider l'utilisteur à obtenir le nombre de feuilles contenues dans chaque classeur.
            workbookManager.SheetsCount = workbook.Sheets.Count

            ' WorkbookManager est un composant contenant des informations sur les fichiers à partir desquels l'exercice est créé.
            ' Il contient également des informations supplémentaires concernant la manière dont les fichiers sont accessibles.
            ' La propriété SheetsNames permet aider l'utilisateur à obtenir le nom de chaque feille contenue dans chaque classeur.
            For i As Integer = 1 To workbook.Sheets.Count
                ' Sheets also holds chart sheets, and CType to Worksheet throws
                ' InvalidCastException for one. The exception is wrapped with
                ' InitComplete_Error.
                workbookManager.SheetsNames.Add(CType(workbook.Sheets(i), ExcelApp.Worksheet).Name)
            Next i

            ' Sauvegarder les modifications du fichier
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            NewException.ErrorNumber = enuExceptionNumber.AU4x8213_InitComplete_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw NewException
        Finally
            workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    'Summary
    'Cette fonction est appellée après l'exercice pour vérifier le fichier à l'écran.
    'Vous pouvez y accéder au fichier et réaliser toutes les actions de préparation du test
    'End Summary
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim funcResult As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workbook As ExcelApp.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            'Déclanche les vérifications communes 
            funcResult = My.Component.PreTest.CommonTasks(Me.Resources)

            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return funcResult
            End If

            'force le fichier à l'écran
            My.Component.ApplicationManager.Activate()
            'Vérifie si on est en mode édition
            funcResult = My.Component.PreTest.IsInEditMode(MyBase.Resources)

            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return funcResult
            End If

            ' vérifie si le classeur est le bon pour appliquer le test.
            funcResult = My.Component.PreTest.GetWorkBook(MyBase.Resources, workbook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return funcResult
            End If

            ' vérifie si le classeur de la cible est ouvert en caché ou non. 
            funcResult = My.Component.PreTest.IsWorkBookHide(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))

            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return funcResult
            End If

            ' vérifie si le classeur de la cible est actif. 
            funcResult = My.Component.PreTest.IsWorkBookActive(MyBase.Resources, workbook)

            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return funcResult
            End If

            'vérifie si le nombre de feuille est bon
            funcResult = My.Component.PreTest.IsSheetNumberOK(MyBase.Resources, workbook, workbookManager.SheetsCount)

            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return funcResult
            End If

            'vérifie si le Nom des feuilles est juste
            funcResult = My.Component.PreTest.IsSheetsNameOK(MyBase.Resources, workbook, workbookManager.SheetsNames)

            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return funcResult
            End If

            'vérifie si la feuille est bien active
            funcResult = My.Component.PreTest.IsSheetActive(MyBase.Resources, workbook.Sheets(1))

            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return funcResult
            End If

            'vérifie le type de cellule 
            funcResult = My.Component.PreTest.IsValidCell(MyBase.Resources, workbook.Sheets(1), New String() {"L5:L11"})

            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return funcResult
            End If

            'verifie si le type est un Double 
            funcResult = My.Component.PreTest.TypeCellsOk(MyBase.Resources, workbook.Sheets(1), New String() {"L5:L11"}, "Double", False)

            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return funcResult
            End If

            'vérifie si une des cellules n'est pas sur zéro 
            funcResult = My.Component.PreTest.valueZeroInCells(MyBase.Resources, workbook.Sheets(1), New String() {"L5:L11"})

            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return funcResult
            End If

            ' Verifie si TOUS les commentaires sont bien présents dans le fichier
            funcResult = My.Component.PreTest.IsCommentOK(MyBase.Resources, workbook, workbookManager.CommentCells)
            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return funcResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            NewException.ErrorNumber = enuExceptionNumber.AU4x8213_PreTest_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw NewException
        Finally
            workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"
    'Summary
    'Cette fonction est appellée pour tester le fichier à l'écran.
    'Vous pouvez y vérifier si le fichier à l'écran est correctement formaté
    'End Summary
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workbook As ExcelApp.Workbook = Nothing
        Dim worksheet As ExcelApp.Worksheet = Nothing
        Dim range As ExcelApp.Range = Nothing

        ' Created before any check so that every early return hands back a result with a score
        ' and a message.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' This read sits before the Try, so an exception here reaches the caller without the
        ' Test_Error number.
        workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            worksheet = CType(workbook.Sheets(1), ExcelApp.Worksheet)
            range = worksheet.Range("C5:C11")

            ' Vérifie si la valeur de la cellule contient une erreur
            If HasErrorValue(range) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                ' A failed check still returns Ready. The grade travels through result, not
                ' through the ReadyState.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie si la cellule ne contient aucune formule.
            If HasFormula(range) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Compares C5 to C11 row by row with L5 to L11.
            If Not HasCorrectValues(worksheet) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when C5:C11 holds no error values and no formulas, and matches
            ' L5:L11.
            If Not HasCorrectCopy(worksheet) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            NewException.ErrorNumber = enuExceptionNumber.AU4x8213_Test_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw NewException
        Finally
            'On s'assure que toutes les varaible objet sont déchargées de la mémoire centrale
            workbook = Nothing
            worksheet = Nothing
            range = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    'Summary
    'Cette fonction est appellée pour réactiver tous les éléments qui ont pu être modifiés
    'pendant l'execution de l'AssignedUnits
    'End Summary
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            'déclanche les actions communes à tous les composant avant de lancer ce test
            Dim funcResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            'fin de l'execution de ce test si le common n'est pas OK
            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only NoReady closes the files in the application folders before returning.
                ' Any other non-Ready state returns with the files left as they are.
                If funcResult.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim newReturnValue As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If newReturnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return newReturnValue
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return funcResult
            End If

            funcResult = My.Component.PreTest.IsInEditMode(Me.Resources)
            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return funcResult
            End If

            'Fermeture fichier courant
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            funcResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return funcResult
            End If

            ' réaffecte les parametres utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' fermeture des fichiers se trouvant dans les répertoires de l'application
            funcResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If funcResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return funcResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            NewException.ErrorNumber = enuExceptionNumber.AU4x8213_TestComplete_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw NewException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Privés"
    Private Function HasErrorValue( _
        ByVal range As ExcelApp.Range) As Boolean

        Dim common As Tools.Common = New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString(), "HasErrorValue")

        Dim loopRange As Microsoft.Office.Interop.Excel.Range = Nothing

        Try
            ' For Each over a Range visits every cell. The first error cell ends the loop with
            ' True, and a range with no error cells gives False.
            For Each loopRange In range
                If common.IsErrorValue(loopRange) OrElse _
                    common.IsXLCVErr(loopRange) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "HasErrorValue", "True")
                    Return True
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasErrorValue")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasErrorValue de la classe : " & Me.GetType().ToString(), ex)
            NewException.ErrorNumber = enuExceptionNumber.AU4x8213_HasErrorValue_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasErrorValue")
            Throw NewException
        Finally
            common = Nothing
            loopRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "HasErrorValue", "False")
        Return False
    End Function

    Private Function HasFormula( _
        ByVal range As ExcelApp.Range) As Boolean

        Dim loopRange As ExcelApp.Range
        TraceHelp.DebutTrace(Me.GetType.ToString(), "HasFormula")
        Try
            For Each loopRange In range
                ' Each loopRange is a single cell, so HasFormula is a plain Boolean here. On a
                ' multi-cell range Excel returns Null when formulas and constants are mixed,
                ' and Convert.ToBoolean would reject that.
                If Convert.ToBoolean(loopRange.HasFormula) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "HasFormula", "True")
                    Return True
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasFormula")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasFormula de la classe : " & Me.GetType().ToString(), ex)
            NewException.ErrorNumber = enuExceptionNumber.AU4x8213_HasFormula_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasFormula")
            Throw NewException
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "HasFormula", "False")
        Return False
    End Function

    Private Function HasCorrectValues( _
        ByVal sheet As ExcelApp.Worksheet) As Boolean

        Dim range As ExcelApp.Range

        TraceHelp.DebutTrace(Me.GetType.ToString(), "HasCorrectValues")
        Try
            For i As Integer = 5 To 11
                range = sheet.Range("C" & i)

                If range.Value Is Nothing OrElse Not Double.TryParse(range.Value.ToString, 0) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectValues", "False")
                    Return False
                End If

                ' Exact equality with no tolerance: 12.5 against 12.5000001 fails. An empty L
                ' cell converts to 0, so it matches a C cell holding 0.
                If Convert.ToDouble(range.Value) <> _
                    Convert.ToDouble(sheet.Range("L" & i.ToString).Value) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectValues", "False")
                    Return False
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectValues")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasCorrectValues de la classe : " & Me.GetType().ToString(), ex)
            NewException.ErrorNumber = enuExceptionNumber.AU4x8213_HasCorrectValues_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectValues")
            Throw NewException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectValues", "True")
        Return True
    End Function

    Private Function HasCorrectCopy( _
        ByVal sheet As ExcelApp.Worksheet) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString(), "HasCorrectCopy")
        Try
            Dim valueFound As Integer = 0

            ' Index 0 is the single entry with key C4 added in InitComplete. An empty list
            ' throws, and the exception is wrapped with HasCorrectCopy_Error.
            Dim structureText As KeyValuePair(Of String, String) = workbookManager.CellsReferenceText(0)

            ' The copy fails when C4 still shows exactly the text read from L4 during
            ' InitComplete. This is string equality, so "12" and "12.0" differ. An empty C4
            ' never fails this step.
            If sheet.Range(structureText.Key, Reflection.Missing.Value).Value IsNot Nothing _
                AndAlso sheet.Range(structureText.Key, Reflection.Missing.Value).Value.ToString = structureText.Value Then

                TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectCopy", "False")
                Return False
            End If

            Dim structureValue As KeyValuePair(Of String, Double)

            ' Indices 0 to 6 assume exactly the seven entries added for B5 to B11 in
            ' InitComplete, in row order. A shorter list throws ArgumentOutOfRangeException,
            ' which is wrapped with HasCorrectCopy_Error.
            For i As Integer = 0 To 6
                structureValue = workbookManager.CellsReferenceValue(i)
                If sheet.Range(structureValue.Key, Reflection.Missing.Value).Value IsNot Nothing Then
                    Dim cellvalue As String = sheet.Range(structureValue.Key, Reflection.Missing.Value).Value.ToString
                    Dim test As Double = 0

                    If Double.TryParse(cellvalue, test) Then
                        If Convert.ToDouble(sheet.Range(structureValue.Key, Reflection.Missing.Value).Value) = structureValue.Value Then valueFound += 1
                    End If
                End If
            Next

            ' This step fails only when all seven cells still equal their reference. If six
            ' match and one differs, valueFound is 6 and the check moves on. Empty or
            ' non-numeric cells are never counted.
            If valueFound = 7 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectCopy", "False")
                Return False
            End If

            ' And, unlike AndAlso, reads all seven cells. The step fails only when every cell
            ' from D5 to D11 is empty, so one filled cell is enough to pass.
            If sheet.Range("D5", Reflection.Missing.Value).Value Is Nothing And _
                sheet.Range("D6", Reflection.Missing.Value).Value Is Nothing And _
                 sheet.Range("D7", Reflection.Missing.Value).Value Is Nothing And _
                  sheet.Range("D8", Reflection.Missing.Value).Value Is Nothing And _
                   sheet.Range("D9", Reflection.Missing.Value).Value Is Nothing And _
                    sheet.Range("D10", Reflection.Missing.Value).Value Is Nothing And _
                     sheet.Range("D11", Reflection.Missing.Value).Value Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectCopy", "False")
                Return False
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectCopy")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasCorrectCopy de la classe : " & Me.GetType().ToString(), ex)
            NewException.ErrorNumber = enuExceptionNumber.AU4x8213_HasCorrectCopy_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectCopy")
            Throw NewException
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectCopy", "True")
        Return True
    End Function
#End Region
End Class
