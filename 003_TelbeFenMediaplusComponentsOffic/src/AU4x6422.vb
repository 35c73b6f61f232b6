' Drives one graded Excel exercise through the plug-in lifecycle of the base AssignedUnitModel.
' PreInit checks the application and saves user settings. Init copies the exercise file into the
' working folder and opens it maximized. InitComplete adds a cell comment and an active cell, then
' records the sheet count, the sheet names and the first text box on sheet 1 as a baseline.
' PreTest compares the open workbook to that baseline and runs ShapeTextBoxOK; Test scores the
' recorded shape, and TestComplete closes files, restores the settings and clears the folders.
' userParameters and workbookManager carry state between phases, so the phases must run in this
' order on one instance.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports System.Windows.Forms

Class AU4x6422
    Inherits AssignedUnitModel

#Region " enumerations "

    ''' <summary>
    ''' Représente les différents types d'erreur possible s'il y en a.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each value is written to ErrorNumber of the WindowsApplicationException raised by the
        ''' matching phase, so a logged number identifies the method that failed; ShapeTextBoxOK
        ''' uses the last value.
        ''' </summary>
        AU4x6422_PreInit_Error = 12360681
        AU4x6422_Init_Error = 12360682
        AU4x6422_InitComplete_Error = 12360683
        AU4x6422_PreTest_Error = 12360684
        AU4x6422_Test_Error = 12360685
        AU4x6422_TestComplete_Error = 12360686
        AU4x6422_ShapeTextBoxOK_Error = 12360995
    End Enum

#End Region

#Region " attributs "

    ''' <summary>
    ''' paramètre utilisateur
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Informations du classeur à vérifier
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager


#End Region

#Region " Proprietés "

    ''' <summary>
    ''' Retourne le Guid de l'unité affectée.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gère les chemins dans l'application d'Excel.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows the base Paths and reads and writes the inherited pioPaths field;
            ' Paths(Resources) serves both as the destination folder of the copy in Init and as
            ' the folder cleared in TestComplete.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


#End Region

#Region " Méthodes "

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' DebutTrace opens a trace scope that every exit path closes with FinTrace, including the
        ' early return and both catch branches.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim currentState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' Vérifie si l'application est valide.
            currentState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state is handed back as is, so Excel is not started and the user settings
            ' are not saved when the application check fails.
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentState
            End If

            ' Démarre Excel s'il est fermé
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Sauvegarde les paramètres utilisateurs.
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any exception other than WindowsApplicationException is wrapped with the class name
            ' and the PreInit error number; a WindowsApplicationException is rethrown above
            ' unchanged, so it keeps its own number.
            Dim e As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
                ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6422_PreInit_Error
            Trace.TraceError("Error : " & e.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw e

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' userParameters saved above stays on the instance until TestComplete restores it; the
        ' state returned here is whatever the base PreInit gives.
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim xWorkbook As ExcelInterop.Workbook = Nothing
        Try

            'initialisation du dossier dans jalralor
            Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from the source file path to the destination folder, which is the same
            ' Paths(Resources) folder used by FinalTasks and by TestComplete.
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(Resources)


            'copie de l'éxcice dans jalralor
            Dim fileInfos As New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file is listed: File_SourceName_1 is copied under the name
            ' File_DestinationName_1, and FileCopy below works from this list.
            folderInfos.FileInfosList.Add(fileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)


            ' Opens the copy, not the source, by joining the working folder with
            ' File_DestinationName_1; Activate then makes it the ActiveWorkbook that InitComplete
            ' and Test read.
            xWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            xWorkbook.Activate()

            'on force le test excel en plein écran
            If (Not xWorkbook Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the same destination folder the file was copied into.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6422_Init_Error
            Trace.TraceError("Error : " & e.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Throw e

        Finally
            ' Only the local reference is dropped; the workbook stays open in Excel for the later
            ' phases.
            xWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim xrkWrkBk As ExcelInterop.Workbook = Nothing
        Dim xrkWrksht As ExcelInterop.Worksheet = Nothing
        Dim xrkShp As ExcelInterop.Shape = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Reads whatever workbook is active, which is the copy activated in Init; that
            ' workbook becomes the baseline for PreTest.
            xrkWrkBk = My.Component.ApplicationManager.Application.ActiveWorkbook

            'we fill the workbookmanager with our object which needs to be verified
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' Crée les commentaires
            My.Component.InitComplete.CreateComment(Resources, xrkWrkBk, workbookManager.CommentCells)
            ' The comment pair (integer key 1, cell K9) added just above is created in the
            ' workbook now and checked again by IsCommentOK in PreTest; the active cell pair (1,
            ' G2) is likewise applied here.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            ' Sélectionne la cellule active
            My.Component.InitComplete.ActiveCell(Resources, xrkWrkBk, workbookManager.ActiveCells)
            ' The sheet count and names captured here form the baseline for IsSheetNumberOK and
            ' IsSheetsNameOK in PreTest; a workbook with three sheets records 3 and three names in
            ' index order.
            workbookManager.SheetsCount = xrkWrkBk.Sheets.Count

            Dim index As Integer
            For index = 1 To xrkWrkBk.Sheets.Count
                ' DirectCast to Worksheet makes any sheet that is not a worksheet, such as a chart
                ' sheet, throw InvalidCastException, which the generic catch turns into the
                ' InitComplete error.
                workbookManager.SheetsNames.Add(DirectCast(xrkWrkBk.Sheets(index), ExcelInterop.Worksheet).Name)
            Next

            xrkWrksht = DirectCast(xrkWrkBk.Sheets(1), ExcelInterop.Worksheet)

            ' Scans sheet 1 in shape index order and records only the first text box, by name with
            ' type msoTextBox; if sheet 1 holds no text box, nothing is recorded.
            For indexShape As Integer = 1 To xrkWrksht.Shapes.Count
                xrkShp = xrkWrksht.Shapes.Item(indexShape)
                If xrkShp.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                    workbookManager.Shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(xrkShp.Name.ToString, Microsoft.Office.Core.MsoShapeType.msoTextBox))
                    Exit For
                End If
            Next
            ' Saves the active workbook, so the working file on disk holds the created comment and
            ' the selected cell.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6422_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Throw e

        Finally
            xrkWrkBk = Nothing
            xrkWrksht = Nothing
            xrkShp = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim currentState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim xrkWrkBk As ExcelInterop.Workbook = Nothing

        Try

            ' Exécute les tâches de pré test courrantes
            currentState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns its non-Ok state at once, so later checks run only when all
            ' earlier ones passed, and the first failing check decides what the caller receives.
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Met Excel à l'avant-plan
            My.Component.ApplicationManager.Activate()

            ' Vérifie si Excel est en mode Édition
            currentState = My.Component.PreTest.IsInEditMode(Resources)
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return currentState
            End If

            ' Récupère le classeur actif
            currentState = My.Component.PreTest.GetWorkBook(Resources, xrkWrkBk, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetWorkBook is given xrkWrkBk, which is Nothing before this call and is read by
            ' every later check, so this call must stay ahead of them.
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Vérifie si la fenêtre du classeur est masquée
            currentState = My.Component.PreTest.IsWorkBookHide(Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Vérifie que le classeur de destination est bien actif
            currentState = My.Component.PreTest.IsWorkBookActive(Resources, xrkWrkBk)
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Vérifie si le nombre de feuille du classeur est correct
            currentState = My.Component.PreTest.IsSheetNumberOK(Resources, xrkWrkBk, Me.workbookManager.SheetsCount)
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Vérifie les noms des feuilles
            currentState = My.Component.PreTest.IsSheetsNameOK(Resources, xrkWrkBk, Me.workbookManager.SheetsNames)
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Vérifie si les commentaires sont présents
            currentState = My.Component.PreTest.IsCommentOK(Resources, xrkWrkBk, Me.workbookManager.CommentCells)
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Vérifie les formes de la feuille
            currentState = My.Component.PreTest.IsShapeOK(Resources, xrkWrkBk, 1, Me.workbookManager.Shape)
            ' IsShapeOK is given sheet index 1, the sheet scanned in InitComplete, and the shape
            ' pairs recorded there.
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If


            ' verification que la zone de text est présente
            currentState = Me.ShapeTextBoxOK(Resources, DirectCast(xrkWrkBk.Sheets(1), ExcelInterop.Worksheet), Me.workbookManager.Shape(0).Key)
            ' The name is read at index 0 of workbookManager.Shape, so this step relies on
            ' InitComplete having recorded a text box; a ShowDialogAndStartAgain state from
            ' ShapeTextBoxOK is returned like any other non-Ok state.
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6422_PreTest_Error
            Trace.TraceError("Error : " & e.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Throw e

        Finally
            xrkWrkBk = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' When every check is Ok, the state comes from the base PreTest rather than from a fixed
        ' Ok.
        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim xrkWrkBk As ExcelInterop.Workbook = Nothing
        Dim xrkWrksht As ExcelInterop.Worksheet = Nothing
        Dim shape As ExcelInterop.Shape = Nothing


        ' result is replaced with a fresh Result before the Try, so no earlier score reaches the
        ' caller, even when the rest of Test throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'recupération du WorkBook de travail
            xrkWrkBk = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Uses the active workbook and its first sheet, the same sheet where InitComplete
            ' recorded the text box name.
            xrkWrksht = DirectCast(xrkWrkBk.Sheets(1), ExcelInterop.Worksheet)

            'We check that each shape has been applied the right style
            shape = xrkWrksht.Shapes.Item(workbookManager.Shape(0).Key.ToString)
            ' First rule: if the fore color of the shape's fill equals exactly 16777215, the score
            ' is 0 with message Html_Response_A, and the second rule is not evaluated.
            If shape.Fill.ForeColor.RGB = 16777215 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed rule still returns an Ok ready state, because the grade travels in
                ' result while the ready state only reports that the phase ran.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Second rule: any PresetCamera other than 25 gives score 0 with Html_Response_B; for
            ' example, a fill of any other color with camera 25 falls through to a score of 100.
            If shape.ThreeD.PresetCamera <> 25 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when both rules pass, so the score is all or nothing, 0 or 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6422_Test_Error
            Trace.TraceError("Error : " & e.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "Test") : Throw e

        Finally
            xrkWrkBk = Nothing
            xrkWrksht = Nothing
            shape = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Unlike the other phases, Test returns a new Ok state instead of the base class result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim currentState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' Ferme la session
            currentState = My.Component.TestComplete.CommonTasks(Resources)

            ' Gestion des retours
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then

                ' En cas de retour 'NoReady' on doit tout de même effacer les fichiers
                If (currentState.ReadyState = ReadyState.EnuReadyState.None) Then
                    ' When CommonTasks answers None, the working and template folders are still
                    ' cleared. The None state is then returned unless the cleanup itself reports a
                    ' non-Ok state, which takes precedence.
                    Dim foldersTestComplete As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (foldersTestComplete.ReadyState <> ReadyState.EnuReadyState.Ok) Then TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return foldersTestComplete
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any other non-Ok state, and None after a successful cleanup, ends the phase here
                ' without closing workbooks or restoring user settings.
                Return currentState
            End If

            ' Vérifie si Excel est en mode Édition
            currentState = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check is repeated here so that no workbook is closed while Excel
            ' reports a non-Ok edit state.
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            ' Ferme le classeur de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Ferme tous les autres classeurs/documents
            currentState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The working file has just been closed, with 1 and True passed to CloseWorkingFile,
            ' and that call's result is not checked; only after it are the other files closed.
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            ' Restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Supprime tous les fichiers de contôle JALRALOR et Utilisateur dans tous les dossiers
            currentState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The settings saved in PreInit are restored just before this cleanup, so they come
            ' back only when every earlier step returned Ok.
            If (currentState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6422_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString) : TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Throw e

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' After a successful cleanup, the final state is whatever the base TestComplete gives.
        Return MyBase.TestComplete

    End Function

#End Region

#Region "general method"

    ''' <summary>
    ''' verifie que la zone de texte est presente if not, ask again to the user without closing the exercice
    ''' </summary>
    ''' <param name="resources">les ressources</param>
    ''' <param name="sheet">la feuille</param>
    ''' <param name="nameTextBox">nom de la forme recherchée</param>
    ''' <returns>le state du workbook</returns>
    Friend Function ShapeTextBoxOK(ByVal resources As V1.ResourceManager, ByVal sheet As ExcelInterop.Worksheet, ByVal nameTextBox As String) As ReadyState
        ' The message box content stays empty on the Ok path and is filled only when the shape
        ' type does not match.
        Dim messageBoxContent As New V1.Forms.MessageBoxContent
        Dim shape As ExcelInterop.Shape = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "ShapeTextBoxOK")

        Try
            ' Looks up the shape by the name recorded in InitComplete. A name no longer present on
            ' the sheet makes Item throw, which the generic catch turns into the ShapeTextBoxOK
            ' error.
            shape = sheet.Shapes.Item(nameTextBox)

            ' The shape passes only when its AutoShapeType is msoShapeNotchedRightArrow. Any other
            ' type returns ShowDialogAndStartAgain carrying the General_Message_D warning, so the
            ' caller receives the dialog content together with that state.
            If shape.AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeNotchedRightArrow Then
                With messageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace(Me.GetType.ToString, "ShapeTextBoxOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "ShapeTextBoxOK", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch exWindows As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ShapeTextBoxOK")
            Throw
        Catch ex As Exception
            Dim vException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la présence de la zone de texte dans la feuille", ex)
            vException.ErrorNumber = enuExceptionNumber.AU4x6422_ShapeTextBoxOK_Error
            Trace.TraceError("Error : " & vException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ShapeTextBoxOK")
            Throw vException
        Finally
            shape = Nothing
        End Try
    End Function

#End Region

End Class
