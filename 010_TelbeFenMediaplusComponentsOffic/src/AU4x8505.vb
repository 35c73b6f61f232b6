' Grades one spreadsheet exercise in Excel by running a fixed sequence of phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Init copies the exercise file into the working
' folder and opens it. InitComplete records a snapshot of the opened workbook in workbookManager:
' the comment cell, the active cell, the sheet count and the sheet names. PreTest compares the
' student's workbook against that snapshot before grading. Test scores the outline settings and
' the custom view named by viewName. TestComplete closes the files and restores the user
' parameters that PreInit saved.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.V1
Imports System.IO.File
Imports System.Convert
Imports System.Web.HttpUtility
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop.Excel

Friend Class AU4x8505
    Inherits AssignedUnitModel

#Region "enum"
    ''' <summary>
    ''' Only the first member has an explicit value; each following member is one more than the
    ''' previous one, so every phase reports its own distinct ErrorNumber.
    ''' </summary>
    Private Enum enuExceptionNumber
        '1 WindowsApplicationException par méthode
        AU4x8505_PreInit_Error = 64510379
        AU4x8505_Init_Error
        AU4x8505_InitComplete_Error
        AU4x8505_PreTest_Error
        AU4x8505_Test_Error
        AU4x8505_TestComplete_Error
        AU4x8505_HasCustomView_Error
    End Enum
#End Region

    ''' <summary>
    ''' Assigned only at the end of a PreInit that passed both of its checks, and read back only by
    ''' TestComplete's RestoreUserParameters call.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Created with the instance and shared across phases: InitComplete fills it, PreTest reads it
    ''' back, and TestComplete sets it to Nothing.
    ''' </summary>
    Dim workbookManager As New WorkbookManager()

    ''' <summary>
    ''' Name of the custom view that HasCustomView looks for and that Test shows; the same constant
    ''' serves both calls, so they always agree.
    ''' </summary>
    Const viewName As String = "123"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the pioPaths field. The class also calls Paths(Resources), which passes
    ''' Resources to the Paths object's default member.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region "PreInitialisation"
    ''' <summary>
    ''' Runs the application check, then the common tasks, then the printer check, and returns the
    ''' first state that is not Ok. Only when all pass are the user parameters saved and the base
    ''' class state returned.
    ''' </summary>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try


            'Test si EXCEL avec en cours d'execution avec la ligne d'appel
            Dim result As Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok goes straight back to the caller, and the later steps in
            ' this phase are skipped.
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Runs only once the application check has passed, and before the default printer is
            ' tested.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            'Test si imprimante par defaut
            result = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Saved after both checks, so an early return leaves userParameters as Nothing when
            ' TestComplete later passes it to RestoreUserParameters.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch wae As WindowsApplicationException

            ' On ajoute des informations ici

            ' On propage
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows the WindowsApplicationException unchanged, with its own error
            ' number, instead of wrapping it again like the general catch below does.
            Throw

        Catch ex As Exception

            'On cree notre exception
            Dim wae As New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase de pré - " & _
                        "initialisation de la classe : " & _
                        Me.GetType.ToString, ex)
            ' Tags the wrapper with this phase's number so that traced errors can be told apart by
            ' phase.
            wae.ErrorNumber = enuExceptionNumber.AU4x8505_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae

        End Try
        ' The trace is closed here on the normal path; every early return and rethrow above closes
        ' it itself, so each DebutTrace is matched by exactly one FinTrace.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'Ajout de la valeur de retour par defaut de 
        'la fonction preinit de la classe mère AssignedUnitModel
        Return MyBase.PreInit
    End Function
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Copies the exercise file from the source folder into the working folder, opens the copy in
    ''' Excel and maximizes its window. Any failure is wrapped with the Init error number.
    ''' </summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim destFilesInfos As FileInfos
        Try
            Dim srcFolder As New Plugin.Base.Component.FolderInfos
            srcFolder.SourceFolder = Paths.SourceFilePath
            ' The destination is the folder given by Paths(Resources), and it is the same folder
            ' that FinalTasks and TestComplete's close call receive later.
            srcFolder.DestinationFolder = Paths(Resources)

            ' The resource key File_DestinationName_1 names the copied file here, and PreTest uses
            ' the same key to locate the workbook again, so the two must stay in step.
            destFilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            srcFolder.FileInfosList.Add(destFilesInfos)
            ' The copy has to finish before Workbooks.Open below, which opens the working copy
            ' rather than the source file.
            Plugin.Base.Component.FileSystem.FileCopy(srcFolder)

            ' Opens the file at Paths.WorkingFile for the destination name, which is the file just
            ' copied; that file is the one the student edits.
            Dim objRefClasseur As Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            objRefClasseur.Activate()
            If Not objRefClasseur Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If
            ' Called only after the workbook is open and maximized, with the same working folder
            ' used for the copy.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch wae As WindowsApplicationException

            ' On ajoute des informations ici

            ' On propage
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            'On cree notre exception
            Dim wae As New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase d'initialisation" & _
                        " de la classe : " & _
                        Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8505_Init_Error


            Trace.TraceError("Error : " & wae.ToString)



            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae

        Finally
            ' Clears the local on every exit path, including the rethrows above.
            destFilesInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        'Ajout de la valeur de retour par defaut de 
        'la fonction init de la classe mère AssignedUnitModel
        Return MyBase.Init

    End Function


#End Region

#Region "InitCompletion"
    ''' <summary>
    ''' Records what the untouched exercise workbook looks like, so that PreTest can later detect
    ''' structural changes, and then saves the workbook. The snapshot lives in workbookManager and
    ''' is appended to on each call.
    ''' </summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim excelWorkbook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            excelWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook


            'Sauvegarde du Commentaire pour l'ensemble des onglets
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H24"))
            My.Component.InitComplete.CreateComment(Resources, excelWorkbook, workbookManager.CommentCells)

            'Sauvegarde des cellules actives pour chaque onglets
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A4"))
            My.Component.InitComplete.ActiveCell(Resources, excelWorkbook, workbookManager.ActiveCells)

            'saauvegarde du nombre de feuilles
            workbookManager.SheetsCount = excelWorkbook.Sheets.Count()

            'La saugvegarde du Nom de chaque onglets dans une liste 
            For sheetIndex As Integer = 1 To excelWorkbook.Sheets.Count()
                ' Each sheet is cast to Worksheet to read its Name; a chart sheet in the workbook
                ' would make this cast throw, which the general catch then wraps.
                workbookManager.SheetsNames.Add(CType(excelWorkbook.Sheets(sheetIndex), Worksheet).Name)
            Next

            'sauvegarde du classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException


            ' On propage
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            'On cree notre exception
            Dim wae As New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase d'initialisation" & _
                        " de la classe : " & _
                        Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8505_InitComplete_Error


            Trace.TraceError("Error : " & wae.ToString)



            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae

        Finally
            excelWorkbook = Nothing


        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'Ajout de la valeur de retour par defaut de 
        'la fonction InitComplete de la classe mère AssignedUnitModel
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' A chain of checks that each return their state as soon as it is not Ok. If every check
    ''' passes, the base class state is returned.
    ''' </summary>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        Dim excelWorkbook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim rst As Plugin.Base.AssignedUnit.ReadyState

        Try
            ' The common tasks run before the workbook is activated, and their failure skips all
            ' the checks that follow.
            rst = My.Component.PreTest.CommonTasks(Resources)
            If rst.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rst
            End If

            'activation du classeur
            My.Component.ApplicationManager.Activate()

            'Tests en mode edition et imprimante par defaut.
            rst = My.Component.PreTest.IsInEditMode(Resources)
            If rst.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rst
            End If

            'Test si imprimante par defaut
            rst = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If rst.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rst
            End If

            'recupere le classeur , le chemin et le workbook
            rst = My.Component.PreTest.GetWorkBook(Resources, excelWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If rst.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rst
            End If

            'test si le workbook est masque
            rst = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If rst.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rst
            End If


            'test si le workbook est actif
            rst = My.Component.PreTest.IsWorkBookActive(Resources, excelWorkbook)
            If rst.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rst
            End If

            'Verification du nombre de feuilles
            rst = My.Component.PreTest.IsSheetNumberOK(Resources, excelWorkbook, workbookManager.SheetsCount)
            If rst.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rst
            End If

            'Verification du nom des feuilles
            rst = My.Component.PreTest.IsSheetsNameOK(Resources, excelWorkbook, workbookManager.SheetsNames)
            If rst.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rst
            End If

            'Verification du commentaire sur H24 pour chaque onglet
            rst = My.Component.PreTest.IsCommentOK(Resources, excelWorkbook, workbookManager.CommentCells)
            If rst.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rst
            End If

        Catch wae As WindowsApplicationException


            ' On propage
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            'On cree notre exception
            Dim wae As New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase de pré-test" & _
                        " de la classe : " & _
                        Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8505_PreTest_Error


            Trace.TraceError("Error : " & wae.ToString)


            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae

        Finally
            excelWorkbook = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'Ajout de la valeur de retour par defaut de 
        'la fonction PreTest de la classe mère AssignedUnitModel
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Grades the first sheet of the active workbook. Each failed criterion sets Score 0 with its
    ''' own message and still returns ReadyState Ok, because the grade goes in result and the ready
    ''' state only reports that the phase ran. Full marks need all of the checks below to pass.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        Dim excelWorkbook As Workbook = Nothing
        Dim excelSheet As Worksheet = Nothing
        Dim outline As OutlineLevel = Nothing
        result = New Plugin.Interfaces.AssignedUnit.Result()

        ' These lookups run before the Try, so a failure here is not wrapped with the Test error
        ' number.
        excelWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        excelSheet = CType(excelWorkbook.Sheets(1), Worksheet)

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Built on the first sheet; its isModifiedOutline flag feeds the first grading check.
            outline = New OutlineLevel(excelSheet)

            'Verif que le plan n'a pas été modifié
            If excelSheet.Outline.SummaryRow <> XlSummaryRow.xlSummaryBelow Or outline.isModifiedOutline = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return (New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            Else
                ' This check is reached only when the outline passed, so a missing view gives the
                ' SRF response rather than F.
                If HasCustomView(excelWorkbook) = False Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return (New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
                End If
            End If

            'Utilisation du CustomView 
            My.Component.ApplicationManager.Application.ActiveWindow.Zoom = 100
            excelSheet.Outline.ShowLevels(1)
            excelSheet.PageSetup.Orientation = XlPageOrientation.xlLandscape
            excelSheet.PageSetup.CenterHorizontally = False
            excelWorkbook.CustomViews(viewName).Show()

            ' Example: if the view did not store a zoom, the zoom stays at the 100 set above,
            ' which is not 110, and the B response is returned.
            If Convert.ToInt32(My.Component.ApplicationManager.Application.ActiveWindow.Zoom) <> 110 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return (New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            Dim boolLines As Boolean = True
            ' Rows 4 through 22 are checked one by one. Rows 9, 15, 21 and 22 must be visible and
            ' every other row must be hidden. Example: if row 5 is visible, boolLines becomes
            ' False on that pass and the C response is returned at once.
            For LinesIndex As Integer = 4 To 22
                If LinesIndex = 9 Or LinesIndex = 15 Or LinesIndex = 21 Or LinesIndex = 22 Then 'masquage automatique des lignes 
                    If Convert.ToBoolean(CType(excelSheet.Rows(LinesIndex), Microsoft.Office.Interop.Excel.Range).Hidden) = True Then boolLines = False
                Else
                    If Convert.ToBoolean(CType(excelSheet.Rows(LinesIndex), Microsoft.Office.Interop.Excel.Range).Hidden) = False Then boolLines = False
                End If
                If boolLines = False Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return (New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
                End If
            Next
            ' The orientation was set to landscape before Show, so a portrait result can only come
            ' from the view.
            If CType(excelSheet, Worksheet).PageSetup.Orientation <> XlPageOrientation.xlPortrait Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return (New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Centering was turned off before Show, so only a view that stores horizontal
            ' centering passes this check.
            If CType(excelSheet, Worksheet).PageSetup.CenterHorizontally <> True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return (New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Reached only when every check above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException


            ' On propage
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            'On cree notre exception
            Dim wae As New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase" & _
                        " du test de la classe : " & _
                        Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8505_Test_Error


            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae

        Finally
            excelWorkbook = Nothing
            excelSheet = Nothing
            outline = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return (New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Closes the exercise in a fixed order: common tasks, edit mode check, the working file, other
    ''' open files, restoring user parameters, and the remaining files in the working and template
    ''' folders. Any state that is not Ok stops the sequence and is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim rtsValues As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            'test de l'etat du fichier
            If rtsValues.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only state None closes the files in the working and template folders before
                ' returning. Any other non-ready state is returned with the files left open.
                If rtsValues.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rst As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    'le reste du fichier
                    If rst.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rst
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rtsValues

            End If

            'test si le testcomplete est en mode edition
            rtsValues = My.Component.PreTest.IsInEditMode(Resources)
            If rtsValues.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rtsValues
            End If


            ' The working file is closed before the other files, and its return value is not
            ' checked.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Fermeture des fichiers ouverts hors jalralor
            rtsValues = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rtsValues.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rtsValues
            End If

            'Restauration parametres utilisateur
            Call My.Component.TestComplete.RestoreUserParameters(userParameters)

            'le reste du fichier
            rtsValues = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If rtsValues.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rtsValues
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            'On cree notre exception
            Dim wae As New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase du testcomplete " & _
                        "de la classe : " & _
                        Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8505_TestComplete_Error


            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#Region "private"

    ''' <summary>
    ''' Verifie l'existance de la vue personnalisee
    ''' </summary>
    ''' <param name="workbook"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HasCustomView(ByVal workbook As Workbook) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasCustomView")
        Try
            For Each customV As CustomView In workbook.CustomViews
                If customV.Name = viewName Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasCustomView", "False")
                    Return True
                End If
            Next
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCustomView")
            Throw

        Catch ex As Exception

            'On cree notre exception
            Dim wae As New WindowsApplicationException( _
                        "Une erreur est survenue durant la vérification " & _
                        "de la fonction HasCustomView du point : " & _
                        Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8505_HasCustomView_Error

            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "HasCustomView")
            Throw wae
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasCustomView", "True")
        ' Reached only when no view matched, including when the workbook has no custom views.
        Return False
    End Function
#End Region

#End Region

End Class
