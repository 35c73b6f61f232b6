' Runs one Excel exercise from start to finish: it sets up a workbook for the learner, checks the
' workbook has not been disturbed, grades four cells on the first sheet, and then cleans up.
' PreInit checks the installation and saves the user's application settings. Init copies the
' source workbook and opens the copy. InitComplete places comments and selected cells, then
' records the sheet count and names. PreTest compares the workbook with what InitComplete
' recorded, Test fills a Result with a score and an HTML message, and TestComplete closes files
' and restores the settings that PreInit saved, so the phases depend on being called in that
' order.
#Region "Imports"

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports O = Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit


#End Region

''' <summary>
''' Each lifecycle override follows the same pattern. It opens and closes a trace, passes a
''' WindowsApplicationException on unchanged, and wraps any other exception in a new
''' WindowsApplicationException that carries the phase's number from enuExceptionNumber.
''' </summary>
Friend Class AU4x6104
    Inherits AssignedUnitModel

#Region "Attributes & Constantes"

    ''' <summary>
    ''' Filled by PreInit and handed back in TestComplete; it stays Nothing if PreInit returns early
    ''' or throws before SaveUserParameters.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Shared between phases: InitComplete appends the comment cells, active cells, sheet count and
    ''' sheet names, and PreTest compares the live workbook against them. The lists are never
    ''' cleared, so each InitComplete call on the same instance adds another copy of the entries.
    ''' </summary>
    Private workbookManager As TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.WorkbookManager

    ''' <summary>
    ''' Error numbers put on the wrapping exception, one per lifecycle phase and one per cell-check
    ''' helper, so a logged error shows which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        'Erreurs de classe
        AU4x6104_PreInit_Error = 12360216
        AU4x6104_Init_Error = 12360217
        AU4x6104_InitComplete_Error = 12360218
        AU4x6104_PreTest_Error = 12360219
        AU4x6104_Test_Error = 12360220
        AU4x6104_TestComplete_Error = 12360221

        'Erreurs de la méthode Test
        AU4x6104_CheckCellContent_Error = 12360222
        AU4x6104_CheckC3Content_Error = 12360223

    End Enum

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.new()
        ' Created here so the manager's collections exist before InitComplete adds to them.
        Me.workbookManager = New Tools.WorkbookManager
    End Sub

#End Region

#Region "Properties"

    '''********************************************************************'''
    ''' <summary>
    ''' Propriété GUID (format standard) de l'unité assignée.
    ''' </summary>
    ''' <value>GUID de l'unité assignée</value>
    '''********************************************************************'''
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    '''********************************************************************'''
    ''' <summary>
    ''' Propriété permettant d'avoir accès à l'objet Paths depuis la classe mère.
    ''' </summary>
    '''********************************************************************'''
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Hides the base property and casts the inherited pioPaths field to Component.Paths;
            ' the cast throws if the field holds another type. Calls written Paths(resources)
            ' index this object with the resource manager, and Init uses that as the destination
            ' folder.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


#End Region

#Region "Methods"

#Region "PreInit"

    '''********************************************************************'''
    ''' <summary>
    ''' Tâches à effectuer avant le lancement de l'application (tâches ne nécessitants pas que l'application soit ouverte).
    ''' </summary>
    ''' <returns>ReadyState</returns>
    '''********************************************************************'''
    Public Overrides Function PreInit() As ReadyState

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Contrôle que l'application a été correctement installée
            Dim PreInitResult As ReadyState
            ' A non-Ok installation check is returned as is, which skips the saving of user
            ' parameters and the base PreInit.
            PreInitResult = My.Component.PreInit.IsValidApplication(resources)
            If PreInitResult.ReadyState() <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInitResult
            End If

            'Enregistrement des paramètres utilisateurs
            Dim executableName As String = resources.ApplicationProcessName
            ' au101 is passed as Nothing to CommonTasks together with the executable name taken
            ' from the resources.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(executableName, au101)

            ' The saved parameters must survive until TestComplete, which passes them to
            ' RestoreUserParameters.
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6104_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base ready state is reached only when no step above returned early or threw.
        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"

    '''********************************************************************'''
    ''' <summary>
    ''' Tâches à effectuer à l'initialisation de l'unité assignée.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    '''********************************************************************'''
    Public Overrides Function Init() As ReadyState

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        'Objet
        Dim wb As O.Excel.Workbook = Nothing
        Dim copyFolderInfos As FolderInfos
        Dim copyFileInfos As FileInfos

        Try

            ' Builds a one-file copy request: from the source path, into the folder given by
            ' Paths(Resources), renaming the resource File_SourceName_1 to File_DestinationName_1.
            copyFolderInfos = New FolderInfos
            copyFolderInfos.SourceFolder = Paths.SourceFilePath
            copyFolderInfos.DestinationFolder = Paths(Resources)

            copyFileInfos = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            copyFolderInfos.FileInfosList.Add(copyFileInfos)
            FileSystem.FileCopy(copyFolderInfos)

            ' Opens the copied file under its destination name, not the source, so the learner's
            ' edits land in the working copy that PreTest later looks up under the same name.
            wb = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, resources.GetStringValue("File_DestinationName_1")))
            wb.Activate()

            ' Maximizes whichever window is active once the workbook reference is set.
            If wb IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = O.Excel.XlWindowState.xlMaximized

            ' FinalTasks receives the same destination folder the file was copied into.
            My.Component.Init.FinalTasks(Paths(Resources))


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6104_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' The Finally block drops the local references on every path, including when the catch
            ' blocks rethrow.
            wb = Nothing
            copyFileInfos = Nothing
            copyFolderInfos = Nothing
        End Try

        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"

    '''********************************************************************'''
    ''' <summary>
    ''' Tâches à effectuer une fois l'unité assignée initialisée.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    '''********************************************************************'''
    Public Overrides Function InitComplete() As ReadyState

        'Objets
        Dim workbook As O.Excel.Workbook = Nothing

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Relies on Init having activated the working file, since this takes whatever workbook
            ' is active.
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Je récupère les cellules avec commentaire
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            My.Component.InitComplete.CreateComment(resources, workbook, Me.workbookManager.CommentCells)

            'Je récupère les cellules sélectionnées
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(resources, workbook, Me.workbookManager.ActiveCells)

            'Je récupère le nombre de feuil, ainsi que ses noms
            'Pour traitement ultérieur
            Me.workbookManager.SheetsCount = workbook.Sheets.Count
            Dim nb_sheets As Integer
            For nb_sheets = 1 To workbook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(workbook.Sheets(nb_sheets), O.Excel.Worksheet).Name)
            Next

            ' Saves the prepared comments and selections into the working file before the learner
            ' begins.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6104_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            workbook = Nothing
        End Try

        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"

    '''********************************************************************'''
    ''' <summary>
    ''' Tâches à effectuer une fois l'unité assignée initialisée et avant de passer en phase de test.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    '''********************************************************************'''
    Public Overrides Function PreTest() As ReadyState

        Dim pret As ReadyState

        'Objets
        Dim workbook As O.Excel.Workbook = Nothing

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Each check returns its non-Ok state at once and skips the checks after it. The order
            ' matters because the sheet, name, active-sheet and comment checks use the workbook
            ' that GetWorkBook fills in below.
            pret = My.Component.PreTest.CommonTasks(resources)
            If pret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pret
            End If

            'On remet l'application au premier plan
            My.Component.ApplicationManager.Activate()

            'L'application est-elle en mode edition ?
            pret = My.Component.PreTest.IsInEditMode(resources)
            If pret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pret
            End If

            'Recupère l'objet workbook avec WorkingFile physique, nom dans le resx
            pret = My.Component.PreTest.GetWorkBook(resources, workbook, Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")), Paths)
            If pret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pret
            End If


            'Le WorkingFile est-il ouvert et visible ?
            pret = My.Component.PreTest.IsWorkBookHide(resources, resources.GetStringValue("File_DestinationName_1"))
            If pret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pret
            End If

            'Le worksheet est dans le workbook ?
            pret = My.Component.PreTest.IsWorkBookActive(resources, workbook)
            If pret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pret
            End If

            'Test nbre feuilles
            pret = My.Component.PreTest.IsSheetNumberOK(resources, workbook, Me.workbookManager.SheetsCount)
            If pret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pret
            End If

            'Test nom des feuilles
            pret = My.Component.PreTest.IsSheetsNameOK(resources, workbook, Me.workbookManager.SheetsNames)
            If pret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pret
            End If

            'La feuille active a pour index => premier dans la collection
            pret = My.Component.PreTest.IsSheetActive(resources, CType(workbook.Sheets(1), O.Excel.Worksheet))
            If pret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pret
            End If

            'Les différents commentaires sont corrects (contenu et emplacement)
            pret = My.Component.PreTest.IsCommentOK(CType(resources, Client.Plugin.Base.V1.ResourceManager), workbook, Me.workbookManager.CommentCells)
            If pret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pret
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6104_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            workbook = Nothing
        End Try

        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    '''********************************************************************'''
    ''' <summary>
    ''' Tests à réaliser sur l'unité assignée.
    ''' </summary>
    ''' <param name="result">Résultats des tests à communiquer au hub</param>
    ''' <returns>ReadyState</returns>
    '''********************************************************************'''
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        'Objets workbook et worksheet
        Dim workbook As O.Excel.Workbook = Nothing
        Dim worksheet As O.Excel.Worksheet = Nothing
        Dim response As String = String.Empty

        'Objet result
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' All four graded cells are read from the first sheet of the active workbook.
            worksheet = CType(workbook.Sheets(1), O.Excel.Worksheet)

            'Contrôle du contenu de la cellule C3 
            If Not CheckC3Content(result, worksheet) Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "CheckC3Content")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Contrôle du contenu de la cellule A11 
            If Not CheckCellContent(result, worksheet, "A11", resources.GetStringValue("Var_ValueA11"), response) Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "CheckCellContent A11")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Contrôle du contenu de la cellule E4
            If Not CheckCellContent(result, worksheet, "E4", "%", response) Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "CheckCellContent E4")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Contrôle du contenu de la cellule B10
            If Not CheckCellContent(result, worksheet, "B10", "1326", response) Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "CheckCellContent B10")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Bonne réponse
            result.Score = 100
            result.Message = resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6104_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            workbook = Nothing
            worksheet = Nothing
        End Try

        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "Functions"

    '''********************************************************************'''
    ''' <summary>
    ''' Contrôle du contenu de la cellule C3
    ''' </summary>
    ''' <param name="result">Objet typé</param>
    ''' <param name="sheet">Worksheet à tester</param>
    '''********************************************************************'''
    Private Function CheckC3Content(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result, ByVal sheet As O.Excel.Worksheet) As Boolean

        'Objet Common
        Dim common As Tools.Common = New Tools.Common

        'Objets range
        Dim c3Cell As O.Excel.Range = Nothing
        Dim testCell As O.Excel.Range = Nothing

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckC3Content")

        Try

            c3Cell = sheet.Range("C3")
            ' Z10000 is a scratch cell that holds a reference entry whose value and format C3 must
            ' match.
            testCell = sheet.Range("Z10000")

            'Contrôle que la cellule ne contient pas une erreur
            If common.IsXLCVErr(c3Cell) Then

                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_H").Replace("#1", "C3")

                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content", "False - Html_Response_H")
                Return False

            End If

            'Contrôle que la cellule a bien une valeur Date
            If c3Cell.Value Is Nothing OrElse c3Cell.Value.GetType.Name <> "DateTime" Then

                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_A")

                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content", "False - Html_Response_A")
                Return False

            End If

            ' Writing the text entry lets Excel turn it into a date with its own default number
            ' format, using the running instance's locale, instead of the date being built in
            ' code.
            testCell.Value = "03/03"

            ' C3 passes only if its value as a string and its local number format both equal those
            ' of the scratch cell; a matching date in another format gets Html_Response_B.
            If c3Cell.Value.ToString <> testCell.Value.ToString Or Not c3Cell.NumberFormatLocal.Equals(testCell.NumberFormatLocal) Then

                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_B")

                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content", "False - Html_Response_B")
                Return False

            End If

            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content", "True")

            Return True


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification du contenu de la cellule C3" & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6104_CheckC3Content_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content")
            Throw newEx
        Finally
            c3Cell = Nothing
            ' The scratch cell is cleared on every exit, including the early returns and the
            ' throws, so the reference entry does not stay in the learner's sheet.
            If testCell IsNot Nothing Then testCell.Clear()
            testCell = Nothing
            common = Nothing
        End Try

    End Function

    '''********************************************************************'''
    ''' <summary>
    ''' Contrôle du contenu d'une cellule
    ''' </summary>
    ''' <param name="result">Objet typé</param>
    ''' <param name="sheet">Worksheet à tester</param>
    ''' <param name="cellRef">Référence de la cellule à tester</param>
    ''' <param name="cellValue">Valeur à controler</param>
    '''********************************************************************'''
    Private Function CheckCellContent(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result, ByVal sheet As O.Excel.Worksheet, ByVal cellRef As String, ByVal cellValue As String, ByRef response As String) As Boolean

        'Objet Common
        Dim common As Tools.Common = New Tools.Common

        'Objets range
        Dim cell As O.Excel.Range = Nothing

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckCellContent")

        Try

            cell = sheet.Range(cellRef)

            'Contrôle que la cellule contient bien une valeur
            Select Case cellRef

                Case "A11"
                    response = resources.GetStringValue("Html_Response_C")

                Case "E4"
                    response = resources.GetStringValue("Html_Response_D")

                Case "B10"
                    response = resources.GetStringValue("Html_Response_E")

            End Select

            ' An empty cell fails with the cell's default message.
            If cell.Value Is Nothing Then

                result.Score = 0
                result.Message = response

                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "False")

                Return False

            End If

            'Contrôle que la cellule ne contient pas une erreur
            If common.IsXLCVErr(cell) Then

                response = resources.GetStringValue("Html_Response_H").Replace("#1", cellRef)

                result.Score = 0
                result.Message = response

                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "False")

                Return False

            End If

            'Contrôle du contenu de la cellule
            If cell.Value.ToString.Trim.ToLower = cellValue.ToLower And cell.Value.ToString.ToLower <> cellValue.ToLower Then

                response = resources.GetStringValue("Html_Response_F").Replace("#1", cellRef)

                result.Score = 0
                result.Message = response


                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "False")

                Return False

            End If


            'Contrôle du contenu de la cellule (si formatage de nombre, mais la cellule contient du texte)
            If cell.Value.GetType.Name = "String" OrElse _
                cell.Value.GetType.Name = "Double" Then

                ' For B10, 1326.4 shown with no decimals reads "1326" and also falls here, because
                ' its value string differs from "1326".
                If cell.Text.ToString.ToLower.Contains(cellValue.ToLower) And cell.Value.ToString.ToLower <> cellValue.ToLower Then

                    response = resources.GetStringValue("Html_Response_G").Replace("#1", cellRef)

                    result.Score = 0
                    result.Message = response

                    'Trace
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "False")

                    Return False

                End If

            End If

            'Contrôle du contenu exact de la cellule
            If Not cell.Value.ToString.ToLower = cellValue.ToLower Then

                result.Score = 0
                result.Message = response

                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "False")

                Return False

            End If

            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "True")

            Return True

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification du contenu de la cellule : " & cellRef & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6104_CheckCellContent_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent")
            Throw newEx
        Finally
            cell = Nothing
            common = Nothing
        End Try

    End Function

#End Region

#Region "TestComplete"

    '''********************************************************************'''
    ''' <summary>
    ''' Tâches à effectuer une fois le test terminé.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    '''********************************************************************'''
    Public Overrides Function TestComplete() As ReadyState

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim outputVariable As ReadyState

            'Réalise les tâches communes à la majorité des unités
            outputVariable = My.Component.TestComplete.CommonTasks(resources)
            If outputVariable.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If outputVariable.ReadyState = ReadyState.EnuReadyState.None Then
                    'En cas d'échec, ferme tous les fichiers dans JALRALOR_Fichiers
                    Dim closeResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
                    If closeResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        'Trace
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If

                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return outputVariable

            End If

            'L'application est-elle en mode edition ?
            outputVariable = My.Component.PreTest.IsInEditMode(resources)
            If outputVariable.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return outputVariable
            End If

            'Ferme le WorkingFile
            My.Component.TestComplete.CloseWorkingFile(resources, 1, True)

            'Ferme les fichiers autres que le WorkingFile dans JALRALOR_Sources
            outputVariable = My.Component.TestComplete.CloseOtherFiles(resources)
            If outputVariable.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return outputVariable
            End If

            'Rétablit les réglages utilisateur pour l'application
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Ferme tous les fichiers dans JALRALOR_Fichiers
            outputVariable = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
            If outputVariable.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return outputVariable
            End If


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6104_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base result is returned only after every cleanup step returned Ok.
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

End Class
