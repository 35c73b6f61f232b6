' Grades an Excel exercise in which the user inserts one image of a required size on the first
' sheet of a copied workbook, by overriding the phases of the AssignedUnitModel lifecycle. PreInit
' checks the Office application and saves the user's settings, Init copies two resource files into
' the working folder and opens the first, and InitComplete adds a comment and an active cell and
' records the sheet count and names in the workbookManager. PreTest compares the live workbook
' against that recorded state, Test scores the pictures on the first sheet, and TestComplete
' removes the picture, closes files and restores the saved settings. The phases must run in that
' order because later ones read the userParameters and workbookManager state that earlier ones
' fill. Each phase wraps unexpected exceptions in a WindowsApplicationException carrying its own
' error number and rethrows a WindowsApplicationException unchanged.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU4x6423
    Inherits AssignedUnitModel

    '****************************************************************************************************************************
    '*
    '*                                     AU 4.6.4 : Insertion d'une image
    '*
    '****************************************************************************************************************************

#Region "Declaration of variable"
    ' Variables 

    Private userParameters As Tools.UserParameters

    ' Classes
    Private workbookManager As New Tools.WorkbookManager()


#End Region

#Region "Properties"

    'Exceptions number
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each lifecycle phase and helper has its own value, set as ErrorNumber on the wrapped
        ''' exception, so a logged failure shows where it arose even when the message texts match.
        ''' </summary>
        AU4x6423_PreInit_Error = &HBC9BEF
        AU4x6423_Init_Error = &HBC9BF0
        AU4x6423_InitComplete_Error = &HBC9BF1
        AU4x6423_PreTest_Error = &HBC9BF2
        AU4x6423_Test_Error = &HBC9BF3
        AU4x6423_TestComplete_Error = &HBC9BF4
        AU4x6423_countPicture_Error = &HBC9D24
        AU4x6423_isJALRALORPicture_Error = &HBC9D25
        AU4x6423_DeletePicture_Error = &HBC9E4E
    End Enum


    ' GUID
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim cstrGuid As System.Guid
            Return cstrGuid
        End Get

    End Property

    'Paths of components
    Protected Property Paths() As Component.Paths
        Get
            ' Returns the pioPaths field, whose SourceFilePath, WorkingFolder, WorkingFile and
            ' TemplateFolder drive the copying, opening, locating and closing of files in the
            ' other phases.
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Process"

#Region "Interface Members"

    Public Overrides Function PreInit() As ReadyState
        ' Every DebutTrace is matched by a FinTrace on each exit path, including early returns and
        ' both catch blocks, so traces stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim oReady As ReadyState
        Try
            ' Presence du programme Office
            oReady = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state is returned as is, so the common tasks and the saving of user
            ' parameters are skipped and the base PreInit is not called.
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReady
            End If

            ' processus communs avant la phase d'initialisation 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)
            ' Saved here and restored only near the end of TestComplete, after the working
            ' workbook and other files have been closed.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch oExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException passes through unchanged so its original error number
            ' is kept; any other exception is wrapped below with this phase's number.
            Throw
        Catch ex As Exception
            Dim oErr As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            oErr.ErrorNumber = enuExceptionNumber.AU4x6423_PreInit_Error
            Trace.TraceError("Error : " + oErr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oErr
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the application check passed; the final ready state then comes from
        ' the base class.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oWorkBook1 As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            oFolderInfos = New FolderInfos
            '   Processus de copie des fichiers
            '   alimentation des paramètres
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath

            ' Both files are copied from the source folder into the working folder; each FileInfos
            ' pairs a source name with the name the copy takes.
            oFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            '   Processus de copie des fichiers
            FileSystem.FileCopy(oFolderInfos)

            '   ouverture des fichiers
            oWorkBook1 = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Only the first copied file is opened. Activating it makes it the ActiveWorkbook,
            ' which InitComplete and Test read instead of keeping a reference.
            oWorkBook1.Activate()
            ' On agrandit la fenêtre
            If Not oWorkBook1 Is Nothing Then
                ' The active window, now the opened workbook's, is maximized for the user.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If


            ' The final tasks run on the working folder only after the copy and the open have
            ' succeeded.
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))
        Catch oExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oErr As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            oErr.ErrorNumber = enuExceptionNumber.AU4x6423_Init_Error
            Trace.TraceError("Error : " + oErr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oErr
        Finally
            ' Runs on success and failure alike and only drops the local references; the workbook
            ' stays open in Excel.
            oWorkBook1 = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Dim oWorkBook1 As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim iSheetIndex As Integer

            ' Relies on Init having left the working workbook active.
            oWorkBook1 = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Ajout des cellules à commenter
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))

            ' CommentCells now holds the pair 1 and K9; the same list is passed to IsCommentOK in
            ' PreTest, so it must keep its content between the phases.
            My.Component.InitComplete.CreateComment(Resources, oWorkBook1, Me.workbookManager.CommentCells)


            ' Ajout des cellule à activer
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            ' ActiveCells holds the pair 1 and G2, handled by ActiveCell the same way the comment
            ' list is handled above.
            My.Component.InitComplete.ActiveCell(Resources, oWorkBook1, Me.workbookManager.ActiveCells)

            ' The sheet count and each sheet name, in index order, are captured after the edits so
            ' PreTest can detect sheets the user added, removed or renamed; a three-sheet workbook
            ' stores 3 and three names.
            Me.workbookManager.SheetsCount = oWorkBook1.Sheets.Count
            For iSheetIndex = 1 To oWorkBook1.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(oWorkBook1.Sheets(iSheetIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saving writes the comment and active cell into the working file before the user
            ' starts working on it.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()


        Catch oExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oErr As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            oErr.ErrorNumber = enuExceptionNumber.AU4x6423_InitComplete_Error
            Trace.TraceError("Error : " + oErr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oErr
        Finally
            oWorkBook1 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Dim oReady As ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'processus communs avant la phase du test
            oReady = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns on the first non-Ok state, so later checks, and the base PreTest,
            ' run only when all earlier ones pass.
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If
            '  Excel application activate 
            My.Component.ApplicationManager.Activate()
            'test of presence of the document in edit mode
            oReady = My.Component.PreTest.IsInEditMode(Resources)
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            'recherche du classeur à controler
            oReady = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            'controle si le fichier n'est actives dans Excel
            oReady = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            'test if the workbook is active
            oReady = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            'test du nombre de feuilles
            oReady = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook, workbookManager.SheetsCount)
            ' The count is compared with the value SheetsCount got in InitComplete, and the names
            ' below with SheetsNames in the same way.
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            'test des noms des feuilles
            oReady = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, workbookManager.SheetsNames)
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            'test if comment present
            oReady = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, Me.workbookManager.CommentCells)
            ' Checks the workbook against the CommentCells list filled in InitComplete.
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

        Catch oExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oErr As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            oErr.ErrorNumber = enuExceptionNumber.AU4x6423_PreTest_Error
            Trace.TraceError("Error : " + oErr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oErr
        Finally
            ' Only the local reference is dropped; the workbook is not closed here.
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim oWorkBook As Workbook = Nothing
        Dim oSheet As Worksheet = Nothing
        Dim oPicture As Shape = Nothing
        Dim iNumberOfPicture As Integer = 0
        ' A fresh Result is assigned first, so the caller gets a new object on every return path.
        result = New Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        'Insertion d’une image JALRALOR sur une feuille Excel
        'La feuille du classeur Excel contient une image
        '    bonne   ( 148,5 x 204 )
        '    mauvaise
        '        Aucune image
        '        Une autre image

        Try

            oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Only the first sheet is examined; pictures on other sheets are not counted.
            oSheet = oWorkBook.Sheets(1)
            ' Returns the number of pictures and, through the ByRef argument, sets oPicture to the
            ' last picture found.
            iNumberOfPicture = Me.countPicture(oSheet, oPicture)

            'test if there is at least one picture and if there is less than two pictures
            If iNumberOfPicture = 0 Then ' test if there is at least one picture
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            ElseIf iNumberOfPicture > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Activate the method only if there is one picture
            'test if there are pictures with JALRALOR dimension
            If Not Me.isJALRALORPicture(oPicture) Then  ' On vérifie la taille de l'image insérée
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' All three checks passed, so the full score and the success message are set.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oErr As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            oErr.ErrorNumber = enuExceptionNumber.AU4x6423_Test_Error
            Trace.TraceError("Error : " + oErr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oErr
        Finally
            oWorkBook = Nothing
            oSheet = Nothing
            oPicture = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The ready state is Ok whatever the score; scoring results never show up as a non-Ok
        ' state.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim oReady As ReadyState
        Try
            oReady = My.Component.TestComplete.CommonTasks(Resources)
            ' A None state from the common tasks still triggers the closing of files in the
            ' working and template folders before returning, and a failure of that closing
            ' replaces oReady as the returned state; any other non-Ok state returns at once.
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                If oReady.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oCloseReady As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If Not oCloseReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReady
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If


            '  dans le cas ou le document est en mode lecture seule (NodeEdit =false)
            oReady = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check comes before any change, so the picture is not deleted and no
            ' file is closed while it fails.
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

            'paramètres spécifiques à l'AU
            DeletePicture()
            'Fermeture du classeur courant
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' fermeture de tous les classeurs ouvert non traités
            oReady = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Only when the other files close successfully are the saved user parameters restored
            ' and the folders swept.
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If


            '   restauration des parametres
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Processus commun de l'Appli
            oReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            ' The sweep of the working and template folders is the last step; its failure is
            ' returned as the phase's state.
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If
        Catch oExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oErr As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            oErr.ErrorNumber = enuExceptionNumber.AU4x6423_TestComplete_Error
            Trace.TraceError("Error : " + oErr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oErr
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every closing step succeeded; the final state comes from the base
        ' class.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Local Members"
    ''' <summary>
    ''' Counts the shapes on the sheet whose type is an embedded or a linked picture, walking Shapes
    ''' by 1-based index. The ByRef picture is overwritten at each match, so it ends as the last
    ''' picture found and is left untouched when there is none; with two pictures the count is 2 and
    ''' picture is the second.
    ''' </summary>
    Private Function countPicture(ByVal sheet As Worksheet, ByRef picture As Shape) As Integer
        Dim iNumberOfPicture As Integer = 0
        Dim oPicture As Microsoft.Office.Interop.Excel.Shape = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "countPicture")
        Try
            Dim iIndex As Integer

            For iIndex = 1 To sheet.Shapes.Count
                oPicture = sheet.Shapes.Item(iIndex)
                If oPicture.Type = Microsoft.Office.Core.MsoShapeType.msoPicture Or oPicture.Type = Microsoft.Office.Core.MsoShapeType.msoLinkedPicture Then
                    picture = sheet.Shapes.Item(iIndex)
                    iNumberOfPicture += 1
                End If
            Next
        Catch oExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "countPicture")
            Throw
        Catch ex As Exception
            ' The message text is shared with isJALRALORPicture. The error number is what tells
            ' the two apart.
            Dim oErr As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " + Me.GetType.ToString, ex)
            oErr.ErrorNumber = enuExceptionNumber.AU4x6423_countPicture_Error
            Trace.TraceError("Error : " + oErr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "countPicture")
            Throw oErr
        Finally
            ' Only the loop variable is released; the picture argument keeps its reference for the
            ' caller.
            oPicture = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "countPicture", iNumberOfPicture.ToString)
        Return iNumberOfPicture
    End Function
    ''' <summary>
    ''' Decides whether the picture's native size is 148.5 by 204 points, ignoring any resizing done
    ''' by the user. It keeps the current size, rescales to 100% of the original size, reads the
    ''' dimensions from the crop data and then writes the kept size back.
    ''' </summary>
    Private Function isJALRALORPicture(ByVal picture As Shape) As Boolean
        Dim oCommon As New Tools.Common()
        TraceHelp.DebutTrace(Me.GetType.ToString, "isJALRALORPicture")
        Dim bValue As Boolean
        Try
            bValue = False

            Dim fStockImageHeigth As Single = picture.Height
            Dim fStockImageWidth As Single = picture.Width
            ' msoTrue makes each factor relative to the picture's original size, so 1.0 restores
            ' the native dimensions whatever the user did to it.
            picture.ScaleWidth(1.0F, Microsoft.Office.Core.MsoTriState.msoTrue)
            picture.ScaleHeight(1.0F, Microsoft.Office.Core.MsoTriState.msoTrue)

            'Methode pour éviter une erreur non maitrisée
            Try

                ' Rounding to one decimal absorbs small floating-point differences: a width of
                ' 148.46 rounds to 148.5 and passes, while 148.44 rounds to 148.4 and fails. Both
                ' dimensions must match.
                If Math.Round(picture.PictureFormat.Crop.PictureWidth, 1) = 148.5 And Math.Round(picture.PictureFormat.Crop.PictureHeight, 1) = 204 Then
                    bValue = True
                End If
            Catch ex As ArgumentException
                ' An ArgumentException while reading the crop data counts as a non-matching
                ' picture; any other exception reaches the outer handler and becomes an error.
                bValue = False

            End Try

            ' The stored width and height are written back, so the size check leaves the picture
            ' at the size the user gave it.
            picture.Width = fStockImageWidth
            picture.Height = fStockImageHeigth

        Catch oExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture")
            Throw
        Catch ex As Exception
            Dim oErr As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " + Me.GetType.ToString, ex)
            oErr.ErrorNumber = enuExceptionNumber.AU4x6423_isJALRALORPicture_Error
            Trace.TraceError("Error : " + oErr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture")
            Throw oErr
        Finally
            oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture", bValue.ToString)
        Return bValue
    End Function

    ''' <summary>
    ''' Removes one picture from the first sheet of each open workbook whose name matches the first
    ''' destination file name, compared case-insensitively.
    ''' </summary>
    Private Sub DeletePicture()
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oShape As Microsoft.Office.Interop.Excel.Shape = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "DeletePicture")
        Try
            Dim iObject As Integer

            For Each oWorkBook In My.Component.ApplicationManager.Application.Workbooks
                If oWorkBook.Name.ToLower = Resources.GetStringValue("File_DestinationName_1").ToLower Then
                    oSheet = oWorkBook.Sheets(1)
                    For iObject = 1 To oSheet.Shapes.Count
                        oShape = oSheet.Shapes.Item(iObject)
                        If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoPicture Or oShape.Type = Microsoft.Office.Core.MsoShapeType.msoLinkedPicture Then
                            oShape.Delete()
                            ' Stopping after the first deletion matters because deleting shrinks
                            ' the Shapes collection, so the index bound taken at loop start would
                            ' overrun; with two pictures only the lower-indexed one is removed.
                            Exit For
                        End If
                    Next
                End If
            Next
        Catch oExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "DeletePicture")
            Throw
        Catch ex As Exception
            Dim oErr As New WindowsApplicationException("Une erreur est survenue dans la fonction DeletePicture du point : " + Me.GetType.ToString, ex)
            oErr.ErrorNumber = enuExceptionNumber.AU4x6423_DeletePicture_Error
            Trace.TraceError("Error : " + oErr.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "DeletePicture")
            Throw oErr
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "DeletePicture")
    End Sub

#End Region

#End Region

End Class
