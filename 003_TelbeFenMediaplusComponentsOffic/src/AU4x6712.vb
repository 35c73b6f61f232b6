Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports System.ComponentModel

Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports ModelRoot = TelbeFen.Mediaplus.Client.Plugin.Base
Imports System.Runtime.InteropServices
Imports TelbeFen.Common.Web.Html
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Common.Exceptions


''' <summary>
''' Grading unit for one exercise workbook. The run order is PreInit, Init, InitComplete, PreTest,
''' Test, TestComplete. Each later phase reads state that an earlier phase stored on this instance.
''' Every exit path calls TraceHelp.FinTrace so that each DebutTrace has a matching end.
''' </summary>
Friend Class AU4x6712
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set only in PreInit and handed back in TestComplete. If PreInit returns early or throws
    ''' before it is set, it stays Nothing.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ' Manager pour ce workbook
    Dim workbookManager As New WorkbookManager

    ''' <summary>
    ''' Guid de la classe
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    Protected Property Paths() As Paths
        Get
            Return PioPaths
        End Get
        Set(ByVal value As Paths)
            PioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' Enumeration des codes erreur
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase. A non-WindowsApplicationException raised in a phase is wrapped and
        ''' tagged with that phase's number. A WindowsApplicationException is rethrown unchanged and
        ''' keeps the number it already carries.
        ''' </summary>
        AU4x6712_PreInit_Error = 12360811
        AU4x6712_Init_Error = 12360812
        AU4x6712_InitComplete_Error = 12360813
        AU4x6712_PreTest_Error = 12360814
        AU4x6712_Test_Error = 12360815
        AU4x6712_TestComplete_Error = 12360816
    End Enum

#Region "Subroutine"
    ''' <summary>
    ''' Pré initialisation de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ModelRoot.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' A non-Ready result returns before CommonTasks, so no user settings are saved in that
            ' case.
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If


            Dim ApplicationProcessName As String = Resources.ApplicationProcessName
            Dim AU101_EnvironmentConfiguration As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(ApplicationProcessName, AU101_EnvironmentConfiguration)
            ' These saved settings are restored in TestComplete only if every earlier step there
            ' returns Ready.
            userParameters = My.Component.PreInit.SaveUserParameters


        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already carries its own error number, so it is rethrown rather than wrapped again.
            Throw
        Catch wae As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, wae)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6712_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx

        End Try
        ' MyBase.PreInit is reached only when every check above has passed.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState

        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim folderinfos As FolderInfos
        Dim fileinfos As FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try


            folderinfos = New FolderInfos

            folderinfos.SourceFolder = Paths.SourceFilePath
            folderinfos.DestinationFolder = Paths(Resources)

            ' Copie de l'unité gérée ou du pack de tests dans le dossier Files
            fileinfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderinfos.FileInfosList.Add(fileinfos)


            ' The copy must exist before Open below. The workbook opened is the destination copy,
            ' so the learner never edits the source file. The key File_DestinationName_1 must name
            ' the same file in Init and PreTest.
            FileSystem.FileCopy(folderinfos)

            'Ouverture du workbook
            workBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))


            ' Activation du workbook pour l'avoir sur le premier plan
            workBook.Activate()

            ' Met la fenêtre en position maximum
            If workBook IsNot Nothing Then
                ' Met la fenêtre en état maximum
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Execution des tâches communes à l'initialisation
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch wae As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, wae)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6712_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' This only drops the local references. The workbook stays open in Excel for the later
            ' phases.
            workBook = Nothing
            fileinfos = Nothing
            folderinfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Initialisation de la classe massive
    ''' </summary> 
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState

        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim workSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Relies on Init having left the copied workbook as the active one. Every value
            ' recorded below comes from that fresh copy and becomes the reference PreTest and Test
            ' compare against.
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Dans ce cas présent, dans le fichier 1, le commentaire se trouve dans la cellule H12
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H12"))

            ' Création des commentaires dans le workbook
            My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)

            ' Dans ce cas présent, dans le fichier 1, les cellules actives doivent être en A1
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))

            ' Selection des cellules actives
            My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)


            ' Nombre de feuilles dans le workbook
            workbookManager.SheetsCount = workBook.Sheets.Count

            ' Recuperation du nom de chaque feuille du workbook
            For index As Integer = 1 To workBook.Sheets.Count
                ' Stocke chaque nom de feuille dans la liste de feuilles
                workbookManager.SheetsNames.Add(CType(workBook.Sheets(index), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next


            ' Selection de la feuille
            workSheet = workBook.Sheets(1)

            ' Dans cette cas présent, nous devons contrôler que les cellules suivantes sont  de type valeur et doivent contenir :
            ' - Cellule D5 => valeur 122030.24
            ' - Cellule D6 => valeur 1113.87
            workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("D5", CType(workSheet.Range("D5").Value(), Double)))
            ' An empty cell gives Nothing, which CType turns into 0. Text that does not convert to
            ' a number throws and is reported as AU4x6712_InitComplete_Error. With the values
            ' named above, D5 + D6 = 122030.24 + 1113.87 = 123144.11, the total Test expects in
            ' D4.
            workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("D6", CType(workSheet.Range("D6").Value(), Double)))

            ' Dans cette cas présent, nous devons contrôler que les cellules suivantes  sont  de type formule et doivent contenir :
            ' - Cellule D8 => formule = SOMME(D4+D5+D6)
            workbookManager.CellsReferenceFormula.Add(New KeyValuePair(Of String, String)("D8", workSheet.Range("D8").Formula.ToString))

            ' Sauvegarde des traitements d'initialisation
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()


        Catch exception As WindowsApplicationException
            ' Excel collections here are 1-based, and each sheet is cast to Worksheet. A chart
            ' sheet in the workbook would make that cast throw.
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch wae As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, wae)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6712_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            workBook = Nothing
            workSheet = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pré evaluation de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Checks run in a fixed order and the first non-Ready result is returned. The order
            ' therefore decides which message the learner sees when several checks would fail.
            Dim result As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Activation de l'application
            My.Component.ApplicationManager.Activate()

            ' Checked after Activate so the edit-mode test applies to the application just brought
            ' forward.
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Charge le workbook en cours et le retourne
            result = My.Component.PreTest.GetWorkBook(Resources, workBook,
                                                      Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The file name here must match the one copied and opened in Init.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If


            ' Permet de savoir si le workbook est masqué
            result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Test si la fenêtre est bien active
            result = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Contrôle du nombre de feuilles
            result = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Contrôle des noms des feuilles du workBook
            result = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Contrôle des commentaires
            result = My.Component.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Contrôle de la pré - modification des cellules actives
            result = My.Component.PreTest.IsValidCell(Resources, workBook.Sheets(1), New String() {"D5:D6"})
            ' Fails if the protected value cells D5:D6 have been changed, before any scoring
            ' happens.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Contrôle de la pré - modification formule des cellules actives
            result = My.Component.PreTest.HasModifiedCells(Resources, workBook.Sheets(1), workbookManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)
            ' NUMERIC compares D5 and D6 with the values captured in InitComplete, not with
            ' constants written in this class.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If


        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch wae As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, wae)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6712_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            workBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test de la classe
    ''' </summary>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim workSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim rangeLevelData As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim rangeLevelTitle As Microsoft.Office.Interop.Excel.Range = Nothing

        ' Variable pour la gestion des types XLCVErr pour les contrôles de résultats dans les cellules
        Dim common As New Tools.Common

        ' A new Result is always created, so a caller's earlier score never survives into this
        ' run.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Selectionne le workbook en cours avec la Description
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook()

            ' Selectionne la feuille active
            workSheet = workBook.Sheets(1)

            ' Cellule à vérifier
            rangeLevelData = workSheet.Range("D4")
            ' D8 must still hold a formula, and its text must match the formula captured in
            ' InitComplete exactly. The comparison is a plain string test, so any change to the
            ' formula text scores 0. CellsReferenceFormula(0) relies on D8 being the first entry
            ' InitComplete added.
            rangeLevelTitle = workSheet.Range("D8")


            ' Dans le cas où le formule de la cellule répond ->  le resultat sera supérieur à 10 000,00


            If Not CBool(rangeLevelTitle.HasFormula) OrElse rangeLevelTitle.Formula.ToString <> workbookManager.CellsReferenceFormula(0).Value Then
                ' Erreur
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' This runs before the Double test below. An Excel error value in D4 then gets
            ' Html_Response_C rather than falling through to Html_Response_B.
            If common.IsXLCVErr(rangeLevelData) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' Rounding to 2 decimals absorbs floating-point noise: 123144.1100000001 rounds to
            ' 123144.11 and passes. Math.Round rounds a midpoint to the even digit. A text or
            ' empty D4 fails the TypeOf test and scores 0.
            If (TypeOf (rangeLevelData.Value()) IsNot Double) OrElse (Math.Round(CType(rangeLevelData.Value(), Double), 2) <> 123144.11) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when D8, the error check and the D4 total have all passed. Every
            ' failing branch returns Ready with a score of 0, so a wrong answer is never reported
            ' as a failure of the phase.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch wae As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, wae)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6712_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            workBook = Nothing
            workSheet = Nothing
            rangeLevelData = Nothing
            rangeLevelTitle = Nothing
            common = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' TestComplete Après tests de la classe et avant le destructeur de celle-ci
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        Dim result As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            result = My.Component.TestComplete.CommonTasks(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On Cancel, the files in the working and template folders are closed before
                ' returning. A non-Ready close result is returned in place of the Cancel.
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim resultEvent As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources),
                                                                                   Paths.TemplateFolder(Resources), Resources)
                    If resultEvent.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return resultEvent
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If


            ' Controle que le fichier en cours ne soit pas en mode Edition
            result = My.Component.PreTest.IsInEditMode(Resources)
            ' Excel rejects closing workbooks while a cell is being edited, so this check must
            ' come before any close call.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Ferme le fichier en cours, s'il n'est pas le premier fichier de la liste de test
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Ferme bien tous les autres fichiers ouverts, en évitant que la procédure ne bloque
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here, or at the edit-mode check above, skips RestoreUserParameters. The
            ' user's settings are then left as the exercise set them.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If


            ' Restauration des parametres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            ' Ferme tous classeurs du dossier JALRALOR
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources),
                                                                           Paths.TemplateFolder(Resources), Resources)
            ' This runs after the settings are restored, so a failure here still leaves the user's
            ' parameters put back.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

        Catch exception As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch wae As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, wae)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6712_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
