' Runs one graded Excel exercise step through the lifecycle PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, where the student must keep a picture and a text box in place on the
' first sheet. Init copies a source workbook into the working folder and opens it, and
' InitComplete records reference data from that workbook: the K9 comment, the G2 active cell, the
' sheet count and names, and the name and position of the picture and text box. PreTest checks the
' workbook against that data and Test scores the shapes, so InitComplete must run on this same
' instance before either of them. TestComplete closes the files and restores the user settings
' saved in PreInit. Each phase rethrows a WindowsApplicationException unchanged and wraps any
' other exception with a phase-specific error number.
Option Explicit On 
Option Strict On

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Core
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Base = TelbeFen.Mediaplus.Client.Plugin.Base
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports XL = Microsoft.Office.Interop.Excel

''' <OnlineName>G4x Importer une image</OnlineName>
''' <Description>Importer une image sur une feuille de calcul</Description>
Friend Class AU4x8426
    Inherits AssignedUnitModel

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Dim g As System.Guid
            Return g
        End Get
    End Property

#Region " Enum - Les Enums de Web1 "
    ''' <summary>
    ''' Error numbers set on the wrapping WindowsApplicationException, one per lifecycle phase, so a
    ''' logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8426_PreInit_Error = 64510331
        AU4x8426_Init_Error = 64510332
        AU4x8426_InitComplete_Error = 64510333
        AU4x8426_PreTest_Error = 64510334
        AU4x8426_Test_Error = 64510335
        AU4x8426_TestComplete_Error = 64510336
    End Enum

#End Region

#Region " Properties - Les properties de Web1 "
    ''' <summary>
    ''' Shadows the base Paths to expose the base field pioPaths as Component.Paths; the CType cast
    ''' throws InvalidCastException if pioPaths holds an incompatible type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Declaration des variables pour la configuration"
    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit and handed back to RestoreUserParameters in
    ''' TestComplete; it stays Nothing if PreInit failed before that assignment.
    ''' </summary>
    Private userParameters As Tools.UserParameters
#End Region
#Region " Veriables "
    ''' <summary>
    ''' Reference data captured in InitComplete and read by PreTest and Test; entries are only added
    ''' with Add and nothing here clears them, so running InitComplete twice on one instance would
    ''' add them again.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Picture and text box positions recorded in InitComplete and compared for exact equality in
    ''' Test; a shape type not found on the first sheet leaves its pair at 0.
    ''' </summary>
    Private leftPositionPicture, topPositionPicture As Single
    Private leftPositionTextBox, topPositionTextBox As Single
#End Region
#Region " Méthodes "


    ''' <summary>
    ''' Validates the host application first and returns its non-Ok state at once, so CommonTasks
    ''' and the saving of user settings are skipped when validation fails.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim abc As AssignedUnit.ReadyState
            ' verification que c'est la bonne application
            abc = My.Component.PreInit.IsValidApplication(Me.Resources)
            If abc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return abc
            End If
            ' The process name comes from the resources and is what the shared pre-init tasks
            ' receive.
            Dim strProcessName As String = Me.Resources.ApplicationProcessName


            ''''''''''''''''' Communs à tous les preinit ''''''''''''''
            Call My.Component.PreInit.CommonTasks(strProcessName, Nothing)
            'Sauvegarde le paramétrage de l'utilisateur


            userParameters = My.Component.PreInit.SaveUserParameters
        Catch objWindowsApplicationException As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown with Throw, keeping its stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception and given the
            ' PreInit error number before being logged and thrown.
            Dim objMappingException As New WindowsApplicationException( _
                              "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            objMappingException.ErrorNumber = CInt(enuExceptionNumber.AU4x8426_PreInit_Error)
            Trace.TraceError("Error : " & objMappingException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw objMappingException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when every step succeeded; the final ready state comes from the base class.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens the copy in Excel, maximizes its
    ''' window and then runs the shared final init tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim objFileInfos As Base.Component.FileInfos
        Try

            Dim objTempFolderInfos As Base.Component.FolderInfos
            ' Copy goes from the component's source folder to the per-resource working folder.
            objTempFolderInfos = New Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, _
                                                                      .DestinationFolder = Paths.WorkingFolder(Me.Resources)}

            ' One file pair from the resources; the same File_DestinationName_1 value is used
            ' below to open the copy and in PreTest to find it, so the names must agree.
            objFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                             Resources.GetStringValue("File_DestinationName_1"))
            objTempFolderInfos.FileInfosList.Add(objFileInfos)


            'Ajout du fichier de travial pour l'apprenant

            'COPIE DU FICHIER
            Base.Component.FileSystem.FileCopy(objTempFolderInfos)

            ' Ouverture du fichier de travil
            Dim objWorkbook As XL.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            objWorkbook.Activate()
            If Not objWorkbook Is Nothing Then
                'Affichage du classeur en cours.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If

            ' Runs after the workbook is open, on the same working folder the file was copied to.
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Me.Resources))
        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim objMappingException As New WindowsApplicationException( _
                              "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            objMappingException.ErrorNumber = CInt(enuExceptionNumber.AU4x8426_Init_Error)
            Trace.TraceError("Error : " & objMappingException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw objMappingException
        Finally
            ' Runs on success and on failure, dropping the local reference either way.
            objFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Captures the reference state of the workbook opened in Init, then saves it so the file on
    ''' disk matches what PreTest and Test compare against.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim objWorkBook As XL.Workbook = Nothing
        Dim objWorkSheet As XL.Worksheet = Nothing
        Dim objShape As XL.Shape = Nothing
        Dim strPictureName As String = String.Empty
        Dim strTextBoxName As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' Relies on the workbook opened in Init still being the active one.
            objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook


            ''creation du commentaire de la cellule K9

            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))

            ' The same CommentCells list is used here to create the comment and later by
            ' IsCommentOK in PreTest, so both see the entry with key 1 and address K9.
            My.Component.InitComplete.CreateComment(Resources, objWorkBook, workbookManager.CommentCells)

            ''Description:  The following examples activate    		
            ''                    the cell(G2) . Must be selected the "G2" 
            ''                    The Worksheet must be activated before selecting a cell.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            ' The G2 entry is passed with the same key 1 form as the comment entry.
            My.Component.InitComplete.ActiveCell(Resources, objWorkBook, workbookManager.ActiveCells)

            'Ajout du nombre de feuilles du classeur et de leurs nom pour NE PAS modifier 
            workbookManager.SheetsCount = objWorkBook.Sheets.Count
            ' Sheets are 1-based COM collections; the CType to Worksheet throws if a sheet is not
            ' a worksheet, which ends up as the InitComplete error.
            For count As Integer = 1 To objWorkBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(objWorkBook.Sheets(count), XL.Worksheet).Name)
            Next
            'Ajout de la position du shape 
            objWorkSheet = CType(objWorkBook.Sheets.Item(1), XL.Worksheet)
            ' Scans every shape on the first sheet; when several pictures exist the last one in
            ' collection order wins, e.g. pictures at indexes 1 and 3 leave the name and position
            ' of index 3, and text boxes work the same way.
            For count As Integer = 1 To objWorkSheet.Shapes.Count
                objShape = objWorkSheet.Shapes.Item(count)
                If objShape.Type = MsoShapeType.msoPicture Then
                    strPictureName = objShape.Name.ToString
                    leftPositionPicture = objShape.Left
                    topPositionPicture = objShape.Top
                End If
                If objShape.Type = MsoShapeType.msoTextBox Then
                    strTextBoxName = objShape.Name.ToString
                    leftPositionTextBox = objShape.Left
                    topPositionTextBox = objShape.Top
                End If
            Next
            ' Order matters: Test reads Shape(0) as the picture and Shape(1) as the text box by
            ' position.
            workbookManager.Shape.Add(New KeyValuePair(Of String, MsoShapeType)(strPictureName, MsoShapeType.msoPicture))
            workbookManager.Shape.Add(New KeyValuePair(Of String, MsoShapeType)(strTextBoxName, MsoShapeType.msoTextBox))

            ' Saving after recording keeps the saved file consistent with the captured reference
            ' data.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim objMappingException As New WindowsApplicationException( _
                            "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            objMappingException.ErrorNumber = CInt(enuExceptionNumber.AU4x8426_InitComplete_Error)
            Trace.TraceError("Error : " & objMappingException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw objMappingException
        Finally
            ' Released in Finally so every exit path drops the COM references held here.
            objWorkBook = Nothing
            objWorkSheet = Nothing
            objShape = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of checks in a fixed order and returns the first non-Ok state, so later checks
    ''' only run once earlier ones pass; Test runs only after a fully Ok PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim objReadyState As AssignedUnit.ReadyState
        Dim objWorkBook As XL.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            ' Common tasks
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Shared checks come first; the application is activated only when they pass.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            'Activer les application en cours
            My.Component.ApplicationManager.Activate()

            ' Les test 

            objReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Edit-mode check happens before any workbook lookup.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            ' Finds the working workbook by the same destination file name that Init opened.
            objReadyState = My.Component.PreTest.GetWorkBook(Resources, objWorkBook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If
            objReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If
            objReadyState = My.Component.PreTest.IsWorkBookActive(Resources, objWorkBook)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If
            ' Compared with the sheet count recorded in InitComplete.
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkBook, workbookManager.SheetsCount)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If
            ' Compared with the sheet names recorded in InitComplete.
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkBook, workbookManager.SheetsNames)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            ' Checks the K9 comment created in InitComplete through the shared CommentCells list.
            objReadyState = My.Component.PreTest.IsCommentOK(Resources, objWorkBook, workbookManager.CommentCells)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            ' Checks sheet 1 for the picture and text box names and types recorded in
            ' InitComplete.
            objReadyState = My.Component.PreTest.IsShapeOK(Resources, objWorkBook, 1, workbookManager.Shape)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim objMappingException As New WindowsApplicationException( _
                              "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            objMappingException.ErrorNumber = CInt(enuExceptionNumber.AU4x8426_PreTest_Error)
            Trace.TraceError("Error : " & objMappingException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw objMappingException
        Finally
            objWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' All checks passed, so the base class decides the final state.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores the exercise: 0 with a specific message if either shape moved or the text box is
    ''' behind the picture, otherwise 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim objShapePicture, Textbox As XL.Shape
        objShapePicture = Nothing
        Textbox = Nothing
        ' A new Result is assigned before the Try, so the caller's variable is replaced even if
        ' the test then throws.
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            ' Uses sheet 1 of the active workbook, the same sheet InitComplete scanned.
            Dim objWorkSheet As XL.Worksheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets.Item(1), XL.Worksheet)

            ' Shapes are looked up by the names recorded in InitComplete; a renamed or deleted
            ' shape makes Item throw, which becomes the Test error.
            objShapePicture = objWorkSheet.Shapes.Item(workbookManager.Shape(0).Key)
            Textbox = objWorkSheet.Shapes.Item(workbookManager.Shape(1).Key)

            ' Exact Single comparison: any move fails, e.g. a recorded Left of 120 against a
            ' current 120.5 gives score 0 and Html_Response_B.
            If objShapePicture.Left <> leftPositionPicture Or objShapePicture.Top <> topPositionPicture _
                  Or Textbox.Left <> leftPositionTextBox Or Textbox.Top <> topPositionTextBox Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                ' A failed answer still returns an Ok ready state; the failure is carried by Score
                ' and Message.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A higher ZOrderPosition is nearer the front, so the text box must be in front of the
            ' picture; picture 2 and text box 1 gives Html_Response_SRF.
            If Textbox.ZOrderPosition < objShapePicture.ZOrderPosition Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when both shapes kept their positions and the text box is above the
            ' picture.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim objMappingException As New WindowsApplicationException( _
                              "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            objMappingException.ErrorNumber = CInt(enuExceptionNumber.AU4x8426_Test_Error)
            Trace.TraceError("Error : " & objMappingException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw objMappingException
        Finally
            objShapePicture = Nothing
            Textbox = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' A passing test also returns Ok, with the result in Score and Message.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Lets the shared tasks decide whether cleanup goes ahead, then closes the working and other
    ''' files, restores user settings and closes files in the working and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim abc As AssignedUnit.ReadyState

            ' Cette fonction vérifie si c'est la dernière UT
            ' Common tasks
            ' 1 - Check last UT and verify that it has to do last UT or not
            ' 2 - If last UT 
            '	a - Ask user to save current file
            '	c - Restore a clean work sheet
            '	d - Close all opened files

            abc = My.Component.TestComplete.CommonTasks(Resources)
            ' A None state from CommonTasks still closes files in the working and template
            ' folders; that call's state is returned only if it is not Ok, otherwise the None
            ' state is returned.
            If abc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If abc.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim noCopy As AssignedUnit.ReadyState
                    noCopy = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If noCopy.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return noCopy
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return abc
            End If


            'vérifie le parametrage de l'utilisateur
            abc = My.Component.PreTest.IsInEditMode(Resources)
            ' An edit-mode check again, so no file is closed while a cell is being edited.
            If abc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return abc
            End If

            'Les autres méthodes.

            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Fermeture des autres fichier ouverts dans l'application
            abc = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The CloseWorkingFile result is not checked, but this one is; returning here skips
            ' RestoreUserParameters and the final folder cleanup.
            If abc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return abc
            End If
            'Restaure le paramétrage de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            ' Save all work sheets
            ' Close all other work sheets
            abc = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Runs after user settings are restored, as the last cleanup step.
            If abc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return abc
            End If
        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim objMappingException As New WindowsApplicationException( _
                              "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            objMappingException.ErrorNumber = CInt(enuExceptionNumber.AU4x8426_TestComplete_Error)
            Trace.TraceError("Error : " & objMappingException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw objMappingException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' All cleanup steps returned Ok, so the base class gives the final state.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
