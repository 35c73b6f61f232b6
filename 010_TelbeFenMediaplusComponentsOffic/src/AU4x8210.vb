' Grades an Excel exercise in which the user must type text into cell A5 of the first sheet with a
' single in-cell line break at a set position. Each phase method returns a ready state, and any
' result other than Ok is returned at once so the later steps do not run. PreInit saves the user's
' parameters, and TestComplete restores them. Init copies and opens the working workbook, and
' InitComplete adds comments, sets the selected cells and records the sheet count and names in
' workbookManager. PreTest checks the workbook against that record before Test scores A5 through
' the two private helpers.
#Region " Imports "

Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports AU = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

#End Region

#Region " Assigned unit AU4x8210 "

Class AU4x8210
    Inherits AssignedUnitModel

#Region " Declaration "

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that wraps a non-application exception,
    ''' one per phase method and one per helper, so a logged error shows which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8210_PreInit_Error = 64509879
        AU4x8210_Init_Error = 64509880
        AU4x8210_InitComplete_Error = 64509881
        AU4x8210_PreTest_Error = 64509882
        AU4x8210_Test_Error = 64509883
        AU4x8210_TestComplete_Error = 64509884
        AU4x8210_oCellValueCorrect_Error = 64509886
        AU4x8210_newLinePositionCorrect_Error = 64509887
    End Enum

    ''' <summary>
    ''' Filled by PreInit from SaveUserParameters and handed back to RestoreUserParameters in
    ''' TestComplete; it stays Nothing if PreInit returned early or failed before that line.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ' Declaration du classe "workbookManager"
    Dim workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Holds the line feed character (code 10), which Excel stores for a line break typed inside a
    ''' cell; Test and both helpers search the A5 text for it.
    ''' </summary>
    Dim carriageReturn As Char = Convert.ToChar(10)

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member to expose the base field pioPaths as this namespace's Paths type;
    ''' the getter's DirectCast throws InvalidCastException if the field holds an object of another
    ''' type.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Set(ByVal value As Paths)
            MyBase.pioPaths = DirectCast(value, Paths)
        End Set
        Get
            Return DirectCast(MyBase.pioPaths, Paths)
        End Get
    End Property

    ''' <summary>
    ''' The same error pattern is used in every method below: a WindowsApplicationException is
    ''' rethrown untouched, while any other exception is wrapped with this class name and an
    ''' enuExceptionNumber value, logged with Trace.TraceError and thrown. FinTrace is called on
    ''' every exit path, so each DebutTrace entry has a matching end.
    ''' </summary>
    Public Overrides Function PreInit() As AU.ReadyState

        DebutTrace(MyBase.GetType().ToString, "PreInit")

        Try
            ' Validation que l'application est valide
            Dim ret As AU.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any ready state other than Ok is returned unchanged, which skips the remaining steps
            ' and MyBase.PreInit.
            If ret.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "PreInit")
                Return ret
            End If

            ' Appel a la procedure commune preinit

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Nothing)

            ' Sauvegarde des parametres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch exp As WindowsApplicationException

            FinTrace(MyBase.GetType().ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and avoids wrapping an application
            ' exception a second time.
            Throw

        Catch exp As Exception

            Dim exceptionItem As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", MyBase.GetType().ToString), exp)
            exceptionItem.ErrorNumber = enuExceptionNumber.AU4x8210_PreInit_Error

            Trace.TraceError(String.Concat("Error : ", exceptionItem.ToString))

            FinTrace(MyBase.GetType().ToString, "PreInit")
            Throw exceptionItem

        End Try

        ' Appel de la methode Preinit de la classe AssignedUnitModel
        FinTrace(MyBase.GetType().ToString, "PreInit")
        ' The base PreInit is reached only when validation, the common tasks and the saving of
        ' parameters all completed without an early return.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source file into the working folder, opens the copy, maximizes the window and
    ''' then runs the common final tasks; the graded workbook is the copy, so the source file is not
    ''' opened here.
    ''' </summary>
    Public Overrides Function Init() As AU.ReadyState

        DebutTrace(MyBase.GetType().ToString, "Init")

        Dim sourceFileInfos As Client.Plugin.Base.Component.FileInfos

        Try
            ' copie du fichier test de com_keyboard dans le dossier de travail
            Dim sourceDestinationFolderInfos As New Client.Plugin.Base.Component.FolderInfos()
            sourceDestinationFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) names the working folder; the same value is passed to FinalTasks
            ' and later to CloseAllFilesInJalralorFolders in TestComplete.
            sourceDestinationFolderInfos.DestinationFolder = Paths(Resources)

            ' The file is copied under the name File_DestinationName_1, and Init and PreTest both
            ' use that name with Paths.WorkingFile to find the working copy.
            sourceFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            sourceDestinationFolderInfos.FileInfosList.Add(sourceFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(sourceDestinationFolderInfos)

            'Ouverture du fichier test dans le dossier de travail
            Dim excelWorkbook As ExcelInterop.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            'Activation du classeur
            excelWorkbook.Activate()
            'Positionnement de l'application
            If (Not (excelWorkbook) Is Nothing) Then
                ' Maximizes the active Excel window, which is the window of the workbook just
                ' activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Traitement commun des phases d'initialisation
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch exp As WindowsApplicationException

            FinTrace(MyBase.GetType().ToString, "Init")
            Throw

        Catch exp As Exception

            Dim exceptionItem As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", MyBase.GetType().ToString), exp)
            exceptionItem.ErrorNumber = enuExceptionNumber.AU4x8210_Init_Error

            Trace.TraceError(String.Concat("Error : ", exceptionItem.ToString))

            FinTrace(MyBase.GetType().ToString, "Init")
            Throw (exceptionItem)

        Finally

            ' Liberation de toutes les references objets
            sourceFileInfos = Nothing

        End Try

        ' Appel de la methode Init de la classe AssignedUnitModel
        FinTrace(MyBase.GetType().ToString, "Init")
        Return (MyBase.Init())

    End Function

    ''' <summary>
    ''' Prepares the opened workbook and records the reference data that PreTest checks later; it
    ''' then saves the file so these changes persist in the working copy.
    ''' </summary>
    Public Overrides Function InitComplete() As AU.ReadyState

        Dim excellWorkBook As ExcelInterop.Workbook = Nothing

        DebutTrace(MyBase.GetType().ToString, "InitComplete")

        Try
            ' Recuperation du fichier actif (sans le nommer) (Select the activeWorkbook(without name it))
            excellWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Creation des commentaires de cellules 
            With workbookManager.CommentCells
                ' Each pair is a 1-based sheet index and a cell address. Sheet 1 gets two comments
                ' (E12 and L11), and sheets 2 to 4 get one each at D11. PreTest passes this same
                ' collection to IsCommentOK.
                .Add(New KeyValuePair(Of Integer, String)(1, "E12"))
                .Add(New KeyValuePair(Of Integer, String)(1, "L11"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(3, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(4, "D11"))
                My.Component.InitComplete.CreateComment(Resources, excellWorkBook, workbookManager.CommentCells)
            End With

            ' Selection de cellule a  l'ouverture du fichier 
            With workbookManager.ActiveCells
                ' Sheets 4, 3 and 2 select A1, and sheet 1 selects A5, the cell that PreTest
                ' checks with IsValidCell and that Test scores.
                .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A5"))
                My.Component.InitComplete.ActiveCell(Resources, excellWorkBook, workbookManager.ActiveCells)
            End With

            ' Excel sheet collections are 1-based, so the loop runs from 1 to Count. For example,
            ' a four-sheet workbook records SheetsCount 4 and four names in order. A sheet that is
            ' not a Worksheet makes the DirectCast throw, which is reported as InitComplete_Error.
            workbookManager.SheetsCount = excellWorkBook.Sheets.Count
            For i As Integer = 1 To excellWorkBook.Sheets.Count
                workbookManager.SheetsNames.Add(DirectCast(excellWorkBook.Sheets(i), ExcelInterop.Worksheet).Name)
            Next

            ' Saves the working copy so the comments and selections added above are stored in the
            ' file.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exp As WindowsApplicationException

            FinTrace(MyBase.GetType().ToString, "InitComplete")
            Throw

        Catch exp As Exception

            Dim exceptionItem As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", MyBase.GetType().ToString), exp)
            exceptionItem.ErrorNumber = enuExceptionNumber.AU4x8210_InitComplete_Error

            Trace.TraceError(String.Concat("Error : ", exceptionItem.ToString))

            FinTrace(MyBase.GetType().ToString, "InitComplete")
            Throw exceptionItem

        Finally

            excellWorkBook = Nothing

        End Try

        ' Appel de la methode InitComplete de la classe AssignedUnit
        FinTrace(MyBase.GetType().ToString, "InitComplete")
        Return (MyBase.InitComplete())

    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first result that is not Ok. GetWorkBook
    ''' receives excelWorkBook, which is still Nothing at that point, and every later check uses
    ''' that variable, so the checks after it depend on that call.
    ''' </summary>
    Public Overrides Function PreTest() As AU.ReadyState

        Dim excelWorkBook As ExcelInterop.Workbook = Nothing

        DebutTrace(MyBase.GetType().ToString, "PreTest")

        Try
            ' Appel de la fonction de validation du pre test
            Dim Result As AU.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "PreTest")
                Return (Result)
            End If

            ' activation de l'application
            My.Component.ApplicationManager.Activate()

            ' Si l'application est en mode edition
            Result = My.Component.PreTest.IsInEditMode(Resources)
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "PreTest")
                Return (Result)
            End If

            ' Test si il y a un Workbook
            Result = My.Component.PreTest.GetWorkBook(Resources, excelWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "PreTest")
                Return (Result)
            End If

            ' Test si un Workbook est visible
            Result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "PreTest")
                Return (Result)
            End If

            ' Test si le Workbook est Active
            Result = My.Component.PreTest.IsWorkBookActive(Resources, excelWorkBook)
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "PreTest")
                Return (Result)
            End If

            ' Test si le nombre de Sheets dans le workBook bon
            Result = My.Component.PreTest.IsSheetNumberOK(Resources, excelWorkBook, workbookManager.SheetsCount)
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "PreTest")
                Return (Result)
            End If

            ' Test si les noms des Sheets sont bon 
            Result = My.Component.PreTest.IsSheetsNameOK(Resources, excelWorkBook, workbookManager.SheetsNames)
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "PreTest")
                Return (Result)
            End If

            ' Test si la sheet1 est Active 
            Result = My.Component.PreTest.IsSheetActive(Resources, DirectCast(excelWorkBook.Sheets(1), ExcelInterop.Worksheet))
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "PreTest")
                Return (Result)
            End If

            ' Teste si la cellule est correcte [A5]
            Result = My.Component.PreTest.IsValidCell(Resources, DirectCast(excelWorkBook.Sheets(1), ExcelInterop.Worksheet), "A5")
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "PreTest")
                Return (Result)
            End If

            ' Test si le commentaire de cellule sont conformes
            Result = My.Component.PreTest.IsCommentOK(Resources, excelWorkBook, workbookManager.CommentCells)
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "PreTest")
                Return (Result)
            End If

        Catch exp As WindowsApplicationException

            FinTrace(MyBase.GetType().ToString, "PreTest")
            Throw

        Catch exp As Exception

            Dim exceptionItem As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", MyBase.GetType().ToString), exp)
            exceptionItem.ErrorNumber = enuExceptionNumber.AU4x8210_PreTest_Error

            Trace.TraceError(String.Concat("Error : ", exceptionItem.ToString))

            FinTrace(MyBase.GetType().ToString, "PreTest")
            Throw exceptionItem

        Finally

            ' Liberation de toutes les references objets
            excelWorkBook = Nothing

        End Try

        ' Appel de la methode PreTest de la classe AssignedUnitModel
        FinTrace(MyBase.GetType().ToString, "PreTest")
        Return (MyBase.PreTest())

    End Function

    ''' <summary>
    ''' Scores A5 on the first sheet. Each failed rule sets Score 0 and an Html_Response message,
    ''' then returns Ok at once, so only the first failing rule is reported. The rules run in order:
    ''' empty cell, no line break (split by WrapText), more than one break, wrong text and wrong
    ''' break position. Score is set to 100 only when all of them pass.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AU.ReadyState

        Dim excelWorkBook As ExcelInterop.Workbook = Nothing
        Dim excelRange As ExcelInterop.Range = Nothing

        ' result is replaced on every call, so nothing from an earlier attempt carries over.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Recuperation du classeur actif
        excelWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        DebutTrace(MyBase.GetType().ToString, "Test")

        Try

            ' Affectation de la cellule A5
            excelRange = DirectCast(excelWorkBook.Sheets(1), ExcelInterop.Worksheet).Range("A5")


            ' Test si la cellule est vide
            If excelRange.Value Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(MyBase.GetType().ToString, "Test", "Html_Response_B")
                Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
            End If

            ' Test si le texte est sur une seul ligne
            Dim lineCount As Integer = excelRange.Value.ToString.IndexOf(carriageReturn)
            ' With no line break, the message depends on WrapText: Html_Response_SRF when wrapping
            ' is off, and Html_Response_F when it is on.
            If lineCount = -1 Then
                If Not Convert.ToBoolean(excelRange.WrapText) Then
                    ' Test si le retour a la ligne automatique est coché
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_SRF")
                    FinTrace(MyBase.GetType().ToString, "Test", "Html_Response_SRF")
                    Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_F")
                    FinTrace(MyBase.GetType().ToString, "Test", "Html_Response_F")
                    Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
                End If
            End If


            ' Test si le texte est saisie correctement 
            If lineCount <> excelRange.Value.ToString.LastIndexOf(carriageReturn) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                FinTrace(MyBase.GetType().ToString, "Test", "Html_Response_D")
                Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
            End If

            ' Test si la valeur de la cellule est conforme
            If Not cellValueCorrect(excelRange) Then
                ' Spaces become &nbsp; so the HTML message shows leading, trailing and repeated
                ' spaces of the entered text in place of #1.
                Dim valueCell As String = excelRange.Value.ToString.Replace(Convert.ToChar(32), "&nbsp;")

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C").Replace("#1", valueCell)
                FinTrace(MyBase.GetType().ToString, "Test", "Html_Response_C")
                Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
            End If

            ' Test si le texte du retour a la ligne est correctement placé
            If Not newLinePositionCorrect(excelRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                FinTrace(MyBase.GetType().ToString, "Test", "Html_Response_E")
                Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone

        Catch exp As WindowsApplicationException

            FinTrace(MyBase.GetType().ToString, "Test")
            Throw

        Catch exp As Exception

            Dim exceptionItem As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de test de la classe : ", MyBase.GetType().ToString), exp)
            exceptionItem.ErrorNumber = enuExceptionNumber.AU4x8210_Test_Error

            Trace.TraceError(String.Concat("Error : ", exceptionItem.ToString))

            FinTrace(MyBase.GetType().ToString, "Test")
            Throw (exceptionItem)

        Finally

            excelWorkBook = Nothing
            excelRange = Nothing

        End Try

        ' Only the path where every rule passed, with Score 100, reaches this line.
        FinTrace(MyBase.GetType().ToString, "Test", "Ok")
        Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Runs the closing steps in order: common tasks, edit mode check, closing the working file,
    ''' closing other files, restoring user parameters and closing files in the folders. Any result
    ''' that is not Ok is returned at once, and the base TestComplete runs only when every step
    ''' passes.
    ''' </summary>
    Public Overrides Function TestComplete() As AU.ReadyState

        DebutTrace(MyBase.GetType().ToString, "TestComplete")

        Try
            ' Appel de la procedure commune que cloture
            Dim Result As AU.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then

                ' Only a ready state of None closes the open files in the folders before returning. A
                ' failure while closing replaces the original result.
                If Result.ReadyState = AU.ReadyState.EnuReadyState.None Then
                    ' Fermeture des fichiers ouverts
                    Dim GlobalResult As AU.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If GlobalResult.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                        FinTrace(MyBase.GetType().ToString, "TestComplete")
                        Return GlobalResult
                    End If
                End If

                FinTrace(MyBase.GetType().ToString, "TestComplete")
                Return Result
            End If


            ' Si l'application est en mode edition
            Result = My.Component.PreTest.IsInEditMode(Resources)
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "TestComplete")
                Return (Result)
            End If

            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Fermeture des fichiers additionnels
            Result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "TestComplete")
                Return Result
            End If

            ' Remise en etat du poste client
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Fermeture des fichiers ouverts
            Result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Result.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                FinTrace(MyBase.GetType().ToString, "TestComplete")
                Return Result
            End If

        Catch exp As WindowsApplicationException

            FinTrace(MyBase.GetType().ToString, "TestComplete")
            Throw

        Catch exp As Exception

            Dim exceptionItem As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", MyBase.GetType().ToString), exp)
            exceptionItem.ErrorNumber = enuExceptionNumber.AU4x8210_TestComplete_Error

            Trace.TraceError(String.Concat("Error : ", exceptionItem.ToString))

            FinTrace(MyBase.GetType().ToString, "TestComplete")
            Throw exceptionItem

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        ' Appel de la methode TestComplete de la classe AssignedUnit
        FinTrace(MyBase.GetType().ToString, "TestComplete")
        Return (MyBase.TestComplete())

    End Function

    ''' <summary>
    ''' Removes every line feed, trims trailing whitespace and compares the result, lowercased, with
    ''' the four accepted resource values. For example, "Abc" + LF + "Def " becomes "abcdef". The
    ''' break is therefore ignored here, and the accepted values must be written without it. Leading
    ''' spaces are kept and make the text differ.
    ''' </summary>
    Private Function cellValueCorrect(ByVal cell As ExcelInterop.Range) As Boolean

        DebutTrace(MyBase.GetType().ToString, "cellValueCorrect")

        Try

            Dim cellValue As String = cell.Value.ToString.Replace(carriageReturn, String.Empty).TrimEnd()

            ' And (not AndAlso) evaluates all four comparisons. The function returns False only
            ' when the text matches none of the values, and it falls through to True when any one
            ' matches.
            If cellValue.ToLower <> Resources.GetStringValue("Var_CellA5Value1").ToLower _
                    And cellValue.ToLower <> Resources.GetStringValue("Var_CellA5Value2").ToLower _
                    And cellValue.ToLower <> Resources.GetStringValue("Var_CellA5Value3").ToLower _
                    And cellValue.ToLower <> Resources.GetStringValue("Var_CellA5Value4").ToLower Then
                FinTrace(MyBase.GetType().ToString, "cellValueCorrect", "False")
                Return False
            End If


        Catch exp As WindowsApplicationException

            FinTrace(MyBase.GetType().ToString, "cellValueCorrect")
            Throw

        Catch exp As Exception

            Dim exceptionItem As New WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la fonction cellValueCorrect de la classe : ", MyBase.GetType().ToString), exp)
            exceptionItem.ErrorNumber = enuExceptionNumber.AU4x8210_oCellValueCorrect_Error

            Trace.TraceError(String.Concat("Error : ", exceptionItem.ToString))

            FinTrace(MyBase.GetType().ToString, "cellValueCorrect")
            Throw exceptionItem

        End Try

        FinTrace(MyBase.GetType().ToString, "cellValueCorrect", "True")
        Return True

    End Function

    ''' <summary>
    ''' Reads Var_PosString as an integer and accepts the first line feed at that index or at the
    ''' next one. For example, with 10 it accepts an index of 10 or 11, which allows one extra
    ''' character before the break.
    ''' </summary>
    Private Function newLinePositionCorrect(ByVal cell As ExcelInterop.Range) As Boolean

        DebutTrace(MyBase.GetType().ToString, "newLinePositionCorrect")

        Try
            ' TrimEnd also removes a trailing line feed, so text whose only break is at the end
            ' gives IndexOf -1 and fails here.
            Dim content As String = cell.Value.ToString.TrimEnd()
            ' A Var_PosString value that is not numeric makes Convert.ToInt32 throw, and that is
            ' reported as newLinePositionCorrect_Error.
            Dim posString As Integer = Convert.ToInt32(Resources.GetStringValue("Var_PosString"))

            If content.IndexOf(carriageReturn) <> posString And content.IndexOf(carriageReturn) <> posString + 1 Then
                FinTrace(MyBase.GetType().ToString, "newLinePositionCorrect", "False")
                Return False
            End If

        Catch exp As WindowsApplicationException

            FinTrace(MyBase.GetType().ToString, "newLinePositionCorrect")
            Throw

        Catch exp As Exception

            Dim exceptionItem As New WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la fonction newLinePositionCorrect de la classe : ", MyBase.GetType().ToString), exp)
            exceptionItem.ErrorNumber = enuExceptionNumber.AU4x8210_newLinePositionCorrect_Error

            Trace.TraceError(String.Concat("Error : ", exceptionItem.ToString))

            FinTrace(MyBase.GetType().ToString, "newLinePositionCorrect")
            Throw exceptionItem

        End Try

        FinTrace(MyBase.GetType().ToString, "newLinePositionCorrect", "True")
        Return True

    End Function

End Class
#End Region
