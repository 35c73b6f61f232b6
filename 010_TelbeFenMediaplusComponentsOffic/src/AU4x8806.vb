' Runs one graded Excel exercise through the plugin phases PreInit, Init, InitComplete, PreTest,
' Test and TestComplete; every phase except Test ends by returning the base implementation's
' result. Init copies the first source file into the working folder and opens it. InitComplete
' comments two cells, records the sheet layout, saves the workbook and keeps its last-write time.
' Test then checks a second file: it must have two sheets with the same comments, use the Excel
' 97-2003 format, and have been written after that recorded time. Every phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
Option Explicit On
Option Strict On

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Imports ExcelInterop = Microsoft.Office.Interop.Excel

''' <summary>
''' Holds the state shared between phases: the user parameters saved in PreInit, and the workbook
''' layout and save time recorded in InitComplete that Test and TestComplete rely on.
''' </summary>
Friend Class AU4x8806
    Inherits AssignedUnitModel

    'Déclaration des variables
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Collects the comment cells, active cells, sheet count and sheet names while InitComplete
    ''' runs; TestComplete sets it to Nothing.
    ''' </summary>
    Private workbookManager As WorkbookManager = New WorkbookManager
    ''' <summary>
    ''' Last-write time of the working workbook, taken right after InitComplete saves it; Test
    ''' requires the second file to be strictly newer than this.
    ''' </summary>
    Private fileProgramSaveDate As Date

    ''' <summary>
    ''' Error numbers put on wrapped exceptions so the failing phase can be told apart; each phase
    ''' and IsCorrectConvertResult uses its own entry.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8806_PreInit_Error = 64510717
        AU4x8806_Init_Error = 64510719
        AU4x8806_InitComplete_Error = 64510722
        AU4x8806_PreTest_Error = 64510725
        AU4x8806_Test_Error = 64510726
        AU4x8806_TestComplete_Error = 64510727
        AU4x8806_IsCorrectConvertResult_Error = 64510728
    End Enum
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            '1EDCA147-03DD-4EDA-A9FE-319DFC1873DD
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths field, cast to the Excel paths type on each read.
    ''' </summary>
    Protected Property Paths As Excel.Component.Paths
        Get
            Return CType(pioPaths, Excel.Component.Paths)
        End Get
        Set(value As Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim state As Base.AssignedUnit.ReadyState
            ' If the application check is not Ok, its state is returned at once, so common tasks
            ' and the saving of user parameters are skipped.
            state = My.Component.PreInit.IsValidApplication(Me.Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

            'Common tasks to parameterize
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            ' Enregistre les paramètres utilisateurs
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Exceptions already of the application type are passed on unchanged, keeping their
            ' original error number.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's error number, logged, and thrown
            ' after the trace is closed.
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = CType(enuExceptionNumber.AU4x8806_PreInit_Error, Integer)
            Trace.TraceError("Error : " & appException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw appException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fileToCopy As FileInfos
        Try

            '******************************************************************************************************************************
            '*** copie des fichiers Source dans Eleves et dans le skydrive
            ' Une liste des fichiers à copier Eleves et Skydrive
            Dim folderFiles As New FolderInfos
            folderFiles.SourceFolder = Me.Paths.SourceFilePath
            ' The destination is the working folder produced by the indexed Paths property; later
            ' phases look for both exercise files there.
            folderFiles.DestinationFolder = Me.Paths(Me.Resources)


            ' Premier fichier à copier vers le répertoire des élèves
            fileToCopy = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderFiles.FileInfosList.Add(fileToCopy)
            ' Copies each entry of FileInfosList from the source folder to the working folder,
            ' renaming it from the source name to the destination name.
            Base.Component.FileSystem.FileCopy(folderFiles)

            'Open the File
            Dim workbook As ExcelInterop.Workbook
            ' Opens the copy just made by building its working path from the same destination name
            ' used for the copy.
            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            workbook.Activate()

            If workbook IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized

            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = CType(enuExceptionNumber.AU4x8806_Init_Error, Integer)
            Trace.TraceError("Error : " & appException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw appException
        Finally
            ' Runs on success and on failure, so the local reference is released on every path.
            fileToCopy = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workingWorkbook As ExcelInterop.Workbook = Nothing


        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try


            workingWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Add cells and labels to be checked
            Dim CommentArray As List(Of KeyValuePair(Of Integer, String)) = Me.workbookManager.CommentCells
            ' Each pair is a 1-based sheet index and a cell address: L13 on sheet 1 and E4 on
            ' sheet 2. IsCorrectConvertResult later looks for these same two cells.
            CommentArray.Add(New KeyValuePair(Of Integer, String)(1, "L13"))
            CommentArray.Add(New KeyValuePair(Of Integer, String)(2, "E4"))
            My.Component.InitComplete.CreateComment(Resources, workingWorkbook, Me.workbookManager.CommentCells)

            'Check activecell
            Dim ActiveArray As List(Of KeyValuePair(Of Integer, String)) = Me.workbookManager.ActiveCells
            ' Sets A1 as the active cell on both sheets.
            ActiveArray.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            ActiveArray.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, workingWorkbook, Me.workbookManager.ActiveCells)


            Me.workbookManager.SheetsCount = workingWorkbook.Sheets.Count
            ' Excel sheet collections are 1-based, so the loop runs from 1 through Count
            ' inclusive.
            For index = 1 To workingWorkbook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(workingWorkbook.Sheets(index), ExcelInterop.Worksheet).Name)
            Next
            ' Saving before reading the last-write time makes the baseline match this save and not
            ' the copy made in Init.
            workingWorkbook.Save()

            'Enregistrement de la date du programme à sauvegarder si le fichier à était correctement converti si passage par testComplete
            Me.fileProgramSaveDate = IO.File.GetLastWriteTime(workingWorkbook.FullName)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = CType(enuExceptionNumber.AU4x8806_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & appException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw appException

        Finally
            ' Releases the COM reference on every exit path; the workbook itself stays open in
            ' Excel.
            workingWorkbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim state As Base.AssignedUnit.ReadyState

            ' Each check returns its non-Ok state straight to the caller without calling the base
            ' PreTest.
            state = My.Component.PreTest.CommonTasks(Me.Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Excel is activated before the edit-mode check.
            My.Component.ApplicationManager.Activate()

            state = My.Component.PreTest.IsInEditMode(Me.Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = CType(enuExceptionNumber.AU4x8806_PreTest_Error, Integer)
            Trace.TraceError("Error : " & appException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw appException

        Finally
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim notOpened As Boolean = True
        Dim wb As ExcelInterop.Workbook = Nothing
        ' A fresh Result is created first, so the caller always gets an object even if an
        ' exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try


            ' A missing second file scores 0 with the SRF message. No workbook is open at this
            ' point, so the Finally block has nothing to close.
            If (Not IO.File.Exists(IO.Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_2")))) Then
                result.Score = 0S
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Contrôle si le fichier est ouvert
            For index = 1 To My.Component.ApplicationManager.Application.Workbooks.Count
                ' first try with opened applications
                If (Me.Paths.encodePath(Me.Paths.formatLocalSkyDrivePath(CType(My.Component.ApplicationManager.Application.Workbooks.Item(index), ExcelInterop.Workbook).FullName, Me.Resources, "")).ToLower() = Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_2")).ToLower()) Then
                    ' Reuses an already open workbook when its full name, after the local-drive
                    ' formatting and path encoding, matches the working file path without regard
                    ' to case.
                    wb = My.Component.ApplicationManager.Application.Workbooks.Item(index)
                    Exit For
                End If
            Next


            ' The write time is read before the workbook may be opened here, so it reflects the
            ' user's own last save.
            Dim StockDateCreation1 As Date = IO.File.GetLastWriteTime(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_2")))
            If wb Is Nothing Then
                ' notOpened becomes False only when this method opens the file itself. In that
                ' case the Finally block closes the workbook without saving, leaving any workbook
                ' the user already had open untouched.
                notOpened = False
                wb = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_2")))
            End If

            wb.Activate()

            'Contrôle si le fichier a été converti
            If Not Me.IsCorrectConvertResult(wb) Then
                result.Score = 0S
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Contrôle que le fichier a été sauvegardé depuis son ouverture
            If StockDateCreation1 <= Me.fileProgramSaveDate Then
                result.Score = 0S
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The final check requires the workbook's current format to be xlExcel8, the Excel
            ' 97-2003 workbook format.
            If (wb.FileFormat <> ExcelInterop.XlFileFormat.xlExcel8) Then
                result.Score = 0S
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check passes; any failed check returns earlier with score 0.
            result.Score = 100
            result.Message = resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = CType(enuExceptionNumber.AU4x8806_Test_Error, Integer)
            Trace.TraceError("Error : " & appException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw appException

        Finally
            ' Runs on early returns as well, so a workbook opened by this method is closed without
            ' saving on every path.
            If (notOpened = False) AndAlso wb IsNot Nothing Then
                wb.Close(False)
            End If

            wb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim state As Base.AssignedUnit.ReadyState

            ' When the common tasks report None, CloseAllFilesInJalralorFolders is also tried. Its
            ' state is returned if it is not Ok; otherwise the original state is returned.
            state = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (state.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim tmpState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If (tmpState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return tmpState
                    End If
                End If
                tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            state = My.Component.PreTest.IsInEditMode(Me.Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            ' The second working file and every workbook named after the first file are closed
            ' before the other files, because the later check closes the remaining workbooks.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2, False)
            My.Component.TestComplete.CloseAllFilesWithName(Me.Resources.GetStringValue("File_DestinationName_1"))

            'all workingfiles closed, close other files
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            ' Restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'check is Eleves, Template or Solutions folder opened, close and delete them/it
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = CType(enuExceptionNumber.AU4x8806_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & appException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw appException

        Finally
            ' Runs on every path, including early returns, so the workbook data from InitComplete
            ' is released whatever the outcome.
            Me.workbookManager = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function


    ''' <summary>
    ''' Returns True only when the workbook has exactly two sheets and the notes on sheet 1 L13 and
    ''' sheet 2 E4 both equal Comment_General, the cells InitComplete commented.
    ''' </summary>
    Private Function IsCorrectConvertResult(ByVal workbook As ExcelInterop.Workbook) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "IsCorrectConvertResult")

        Try
            ' Contrôle que le fichier présente deux onglets
            If workbook.Sheets.Count <> 2 Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsCorrectConvertResult", "False")
                Return False
            End If

            ' Contrôle si les commentaires ont été conservés lors de la conversion
            If (CType(workbook.Sheets(1), ExcelInterop.Worksheet).Range("L13").NoteText() <> Resources.GetStringValue("Comment_General")) Or (CType(workbook.Sheets(2), ExcelInterop.Worksheet).Range("E4").NoteText() <> Resources.GetStringValue("Comment_General")) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsCorrectConvertResult", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsCorrectConvertResult")
            Throw

        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCorrectConvertResult du point : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = CType(enuExceptionNumber.AU4x8806_IsCorrectConvertResult_Error, Integer)
            Trace.TraceError("Error : " & appException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsCorrectConvertResult")
            Throw appException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsCorrectConvertResult", "True")
        Return True
    End Function
End Class
