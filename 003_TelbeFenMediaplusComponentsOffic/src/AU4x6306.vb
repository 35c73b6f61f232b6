Option Strict Off

Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms

''' <summary>
''' Grades one exercise on the first sheet. InitComplete records rows 4 to 18 and columns A to
''' K, PreTest checks that every column still holds the same values, and Test checks that column
''' A is in ascending order and that each row kept its values.
''' </summary>
Friend Class AU4x6306
    Inherits AssignedUnitModel

#Region " Enumerations"

    ''' <summary>
    ''' These numbers are set on the wrapped exceptions so that each phase's failure can be told
    ''' apart.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6306_PreInit_Error = 12360549
        AU4x6306_Init_Error = 12360550
        AU4x6306_InitComplete_Error = 12360551
        AU4x6306_PreTest_Error = 12360553
        AU4x6306_Test_Error = 12360554
        AU4x6306_TestComplete_Error = 12360555
        AU4x6306_HasAscendingSort_Error = 12360556
        AU4x6306_IsRow18Correct_Error = 1236055
    End Enum

#End Region
#Region "Properties"
    Private userParameters As Tools.UserParameters
    Private workbookManager As New WorkbookManager

    ''' <summary>
    ''' The key is the lowercased column A value of a row. The value is the 10 lowercased values
    ''' of columns B to K in that row, in column order, so index 0 is column B.
    ''' </summary>
    Private valuesByLine As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Eleven lists, one per column A to K, each holding the 15 lowercased values of rows 4 to
    ''' 18. PreTest sorts each list in place, so after PreTest list 0 is the expected ascending
    ''' order of column A, and Test depends on that.
    ''' </summary>
    Private valuesByColumn As New List(Of List(Of String))()

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            'Guid de l'unité attribuée
            Return New Guid("00000000-0000-0000-0000-000000000000")
        End Get
    End Property
#End Region

#Region "Paths"
    Protected Shadows Property Paths() As Excel.Component.Paths
        Get
            ' Returns the base pioPaths as Excel paths. Shadows hides the base Paths member.
            Return CType(Me.pioPaths, Excel.Component.Paths)
        End Get
        Set(ByVal value As Excel.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "PreInit"

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        'tracer le début de la méthode
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            'Vérifier l'application
            ReadyState = My.Component.Preinit.IsValidApplication(Me.Resources)
            ' An invalid application returns right away, skipping the common tasks and
            ' MyBase.PreInit().
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If


            'Actions communes à toutes les unités attribuées 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Initialisation des variables de classe
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As WindowsApplicationException

            'tracer la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            ' A WindowsApplicationException is rethrown unchanged so it keeps its own
            ' ErrorNumber. Other exceptions are wrapped with this phase's number.
            Throw

        Catch ex As Exception
            Dim generalException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            generalException.ErrorNumber = enuExceptionNumber.AU4x6306_PreInit_Error
            Trace.TraceError("Error : " & generalException.ToString)

            'tracer la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw generalException
        End Try

        'tracer la fin de la méthode
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every step succeeded.
        Return MyBase.PreInit()

    End Function


#End Region

#Region "Init"

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim fileInfo As Client.Plugin.Base.Component.FileInfos
        Dim fileInfosList As Client.Plugin.Base.Component.FolderInfos
        Dim objWorkbook As Workbook = Nothing

        'tracer le début de la méthode
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        'Actions propres à l'unité attribuée 
        Try

            'Copie du fichier template dans le dossier U servant au stagiaire
            fileInfosList = New Client.Plugin.Base.Component.FolderInfos
            fileInfosList.SourceFolder = Paths.SourceFilePath
            ' The indexed Paths property gives the destination folder of the working files.
            fileInfosList.DestinationFolder = Paths(Resources)
            fileInfo = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fileInfosList.FileInfosList.Add(fileInfo)
            ' The template must be copied before the working file is opened from the
            ' destination folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(fileInfosList)

            'Ouvrir le fichier de travail
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(CType(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), String))
            objWorkbook.Activate()

            If objWorkbook IsNot Nothing Then
                'Maximiser la fenêtre du fichier Excel
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            'Actions communes à toutes les unités attribuées 
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException

            'tracer la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw

        Catch ex As Exception
            Dim generalException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            generalException.ErrorNumber = enuExceptionNumber.AU4x6306_Init_Error
            Trace.TraceError("Error : " & generalException.ToString)

            'tracer la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw generalException

        Finally

            ' libération explicite des objets
            objWorkbook = Nothing
            fileInfo = Nothing
            fileInfosList = Nothing

        End Try

        'tracer la fin de la méthode
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objWorkbook As Workbook = Nothing

        'tracer le début de la méthode
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        'Actions propres à l'unité attribuée 
        Try

            'Récupérer le vrai classeur
            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Créer les commentaires
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            ' N22 is recorded in CommentCells so PreTest can check the same cell.
            My.Component.InitComplete.CreateComment(Resources, objWorkbook, workbookManager.CommentCells)

            'Cellules actives
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, objWorkbook, workbookManager.ActiveCells)

            'Création du dictionaire
            Dim oCurrentWorksheet As Worksheet
            Dim range As Range
            Dim currentLine As Integer
            Dim currentColumn As Integer
            Dim firstValue As String = String.Empty

            ' Sheets(1) is the first sheet by position, the same sheet PreTest and Test read.
            oCurrentWorksheet = CType(objWorkbook.Sheets(1), Worksheet)

            'Balayage des colonnes
            For currentColumn = 1 To 11 Step 1
                valuesByColumn.Add(New List(Of String))

                'Balayage des lignes
                For currentLine = 4 To 18 Step 1
                    range = CType(oCurrentWorksheet.Cells(currentLine, currentColumn), Microsoft.Office.Interop.Excel.Range)
                    ' An empty cell has a Value of Nothing, so ToString throws and
                    ' InitComplete fails.
                    valuesByColumn(currentColumn - 1).Add(range.Value.ToString.ToLower)

                    If currentColumn = 1 Then
                        'Nouvelle ligne avec la première valeur de la colonne comme clé
                        firstValue = range.Value.ToString.ToLower

                        Dim firstLine As New List(Of String)
                        ' A repeated column A value, including one that differs only in case,
                        ' makes Add throw, and that is reported as InitComplete_Error.
                        valuesByLine.Add(firstValue, firstLine)
                    Else
                        'Ajout des valeurs aux valeurs de la clé
                        valuesByLine.Item(valuesByColumn.Item(0)(currentLine - 4)).Add(range.Value.ToString.ToLower)
                    End If
                Next

            Next

            'Compte du nombre des feuilles et de leurs noms 
            workbookManager.SheetsCount = objWorkbook.Sheets.Count

            ' Records the sheet count and names for PreTest's sheet checks.
            For currentSheet As Integer = 1 To objWorkbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(objWorkbook.Sheets(currentSheet), Worksheet).Name)
            Next

            'Sauvegarder le document
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException

            'tracer la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw

        Catch ex As Exception
            Dim generalException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            generalException.ErrorNumber = enuExceptionNumber.AU4x6306_InitComplete_Error
            Trace.TraceError("Error : " & generalException.ToString)

            'tracer la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw generalException

        Finally

            ' libération explicite des objets
            objWorkbook = Nothing

        End Try

        'tracer la fin de la méthode
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function


#End Region

#Region "PreTest"

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As Workbook = Nothing

        'tracer le début de la méthode
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        'Actions propres à l'unité attribuée 
        Try

            'Actions communes à toutes les unités attribuées 
            readyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns the first non-Valid state it finds, and later checks and
            ' MyBase.PreTest() are skipped.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            'Vérifier si on est encore en mode édition ou évaluation
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Récupérer le classeur
            readyState = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            'Vérifier si le classeur est caché
            readyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            'Vérifier que le classeur est actif
            readyState = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            'Vérifier si le nombre des feuilles est correct
            readyState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook, workbookManager.SheetsCount)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            'Vérifier si les noms des feuilles existent et sont ceux qui sont prévus
            readyState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, workbookManager.SheetsNames)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Vérifier si les commentaires des cellules sont ceux qui sont prévus
            readyState = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, workbookManager.CommentCells)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            'Test du tri par colonne
            Dim currentColumn As Integer
            Dim currentLine As Integer
            Dim currentColumnValue As String
            Dim currentSheet As Worksheet
            Dim currentRange As Range
            Dim currentValue As Range
            Dim currentColumnValues As List(Of String)
            Dim incrementLoop As Integer
            Dim hasError As Boolean

            'Récupérer la feuille active
            currentSheet = CType(objWorkbook.Sheets(1), Worksheet)

            'Balayer toutes les colonnes
            For currentColumn = 1 To 11 Step 1
                ' 64 + column gives the letter: 1 becomes "A" (65) and 11 becomes "K" (75).
                ' This only works for columns A to Z.
                currentColumnValue = ChrW(64 + currentColumn).ToString

                'Lister tous les noms dans la colonne les stocker dans un tableau
                currentRange = currentSheet.Range(currentColumnValue + "4:" + currentColumnValue + "18")
                currentColumnValues = New List(Of String)
                For Each currentValue In currentRange
                    ' Any empty cell from row 4 to 18 in columns A to K counts as an error.
                    ' Exit For only leaves the cell loop, so the check after it is needed to
                    ' stop the column loop.
                    If currentValue.Value Is Nothing Then
                        hasError = True
                        Exit For
                    End If

                    currentColumnValues.Add(currentValue.Value.ToString)
                Next

                If hasError = True Then
                    Exit For
                End If

                'Trier
                currentColumnValues.Sort()
                ' This sorts the stored list itself, not a copy. Running PreTest again just
                ' sorts it again, but Test only sees a sorted column A after PreTest has run.
                valuesByColumn(currentColumn - 1).Sort()
                'Comparer le résultat à la liste correspondant à la colonne courante
                For incrementLoop = 0 To currentColumnValues.Count - 1 Step 1
                    ' Both lists hold 15 entries, rows 4 to 18. The comparison ignores case
                    ' because the stored values were lowercased.
                    If Not currentColumnValues(incrementLoop).ToLower = valuesByColumn(currentColumn - 1)(incrementLoop).ToLower Then
                        hasError = True
                        Exit For
                    End If
                Next
            Next

            If hasError = True Then
                Dim incorrectActionMsg As New MessageBoxContent()

                With incorrectActionMsg
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Message = Resources.GetStringValue("General_Message_D")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With

                ' A PreInvalid state carrying the warning is returned in place of
                ' MyBase.PreTest().
                readyState = New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, incorrectActionMsg)

                If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    'tracer la fin de la méthode
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return readyState
                End If
            End If

        Catch ex As WindowsApplicationException

            'tracer la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw

        Catch ex As Exception
            Dim generalException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            generalException.ErrorNumber = enuExceptionNumber.AU4x6306_PreTest_Error
            Trace.TraceError("Error : " & generalException.ToString)

            'tracer la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw generalException

        Finally

            ' libération explicite des objets
            objWorkbook = Nothing

        End Try

        'tracer la fin de la méthode
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"


    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As Workbook = Nothing
        Dim objCurrentSheet As Worksheet = Nothing
        ' The result is created before any check, so every return path hands the caller a
        ' filled-in result.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' This read runs before the trace starts and outside the Try, so a failure here is not
        ' wrapped as Test_Error.
        objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'tracer le début de la méthode
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        'Actions propres à l'unité attribuée 
        Try
            Dim actualFirstValue As String
            Dim currentcellName As String

            objCurrentSheet = CType(objWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            For currentRow = 4 To 18 Step 1
                ' Row r of column A must equal entry r - 4 of the sorted column A list. For
                ' example, A4 must be the smallest value. A mismatch scores 0 but still
                ' returns Valid, so the result is delivered and no error is raised.
                If Not objCurrentSheet.Range("A" & currentRow).Value.ToString.ToLower = valuesByColumn.Item(0).Item(currentRow - 4).ToLower Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    'tracer la fin de la méthode
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")

                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            For currentRow = 4 To 18 Step 1
                ' Column A already matched, so this lowercased value is a key in valuesByLine.
                ' It looks up the values the row held before sorting.
                actualFirstValue = objCurrentSheet.Range("A" & currentRow).Value.ToString.ToLower

                'Vérifier le tri par ligne
                For currentColumn = 0 To 9 Step 1
                    ' 66 + column gives "B" for 0 through "K" for 9. These match the 10 values
                    ' stored per key, in the same order.
                    currentcellName = ChrW(66 + currentColumn).ToString
                    ' For example, if the value now in A7 was in row 10 originally, B7 to K7
                    ' must equal the original B10 to K10. An empty cell throws and is reported
                    ' as Test_Error.
                    If Not objCurrentSheet.Range(currentcellName & currentRow).Value.ToString.ToLower = valuesByLine.Item(actualFirstValue).Item(currentColumn).ToLower Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_B")
                        'tracer la fin de la méthode
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")

                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next

            Next

            'Renvoyer le score de réussite
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            'tracer la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw

        Catch ex As Exception
            Dim generalException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            generalException.ErrorNumber = enuExceptionNumber.AU4x6306_Test_Error
            Trace.TraceError("Error : " & generalException.ToString)

            'tracer la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw generalException

        Finally

            ' libération explicite des objets
            objWorkbook = Nothing
            objCurrentSheet = Nothing

        End Try

        'tracer la fin de la méthode
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState

        'tracer le début de la méthode
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        'Actions propres à l'unité attribuée 
        Try

            'Actions communes à toutes les unités attribuées 
            readyState = My.Component.TestComplete.CommonTasks(Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On Cancel, the files in the working folders are closed before Cancel is
                ' returned. If that close fails, its state is returned instead.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    'Fermer les fichiers ouverts dans les dossiers de travail
                    Dim closeFilesState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeFilesState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'tracer la fin de la méthode
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeFilesState
                    End If

                End If
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            'Vérifier que le fichier soit en édition
            readyState = My.Component.PreTest.IsInEditMode(Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            'Fermer le classeur de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Fermeture des autres classeurs
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            'Restaurer les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermer les fichiers ouverts dans les dossiers de travail
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'tracer la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException

            'tracer la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw

        Catch ex As Exception
            Dim generalException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            generalException.ErrorNumber = enuExceptionNumber.AU4x6306_TestComplete_Error
            Trace.TraceError("Error : " & generalException.ToString)

            'tracer la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw generalException

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        ' libération explicite des objets
        workbookManager = Nothing

        'tracer la fin de la méthode
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function


#End Region
End Class
