' Runs one assessed Excel exercise through the AssignedUnitModel lifecycle. PreInit checks the
' application and saves the user's settings. Init copies a workbook into the working folder and
' opens it, and InitComplete adds comments and active cells, records the sheet layout, snapshots
' the theme and saves. PreTest checks the open workbook against that recorded layout, Test scores
' the current theme against the snapshot, and TestComplete closes the files and restores the saved
' settings. Phases share state only through the instance fields, so InitComplete must run before
' PreTest and Test, and PreInit before TestComplete.
#Region "Options"

Option Explicit On
Option Strict On
#End Region

#Region "NameSpace"
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports OfficeCore = Microsoft.Office.Core
#End Region

#Region "Internal classes"
''' <summary>
''' Each override keeps the same shape. A DebutTrace call is paired with a FinTrace call on every
''' exit path. A WindowsApplicationException is rethrown unchanged so that its error number
''' survives, and any other exception is wrapped with the error number for that phase.
''' </summary>
Friend Class AU4x8115
    Inherits AssignedUnitModel
#Region "Declarations"

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers written into WindowsApplicationException.ErrorNumber when a phase wraps an
    ''' unexpected exception. There is one consecutive value per phase, plus one for PropertyTheme,
    ''' so the phase that failed can be told apart from the number alone.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8115_PreInit_Error = 64509729
        AU4x8115_Init_Error = 64509730
        AU4x8115_InitComplete_Error = 64509731
        AU4x8115_PreTest_Error = 64509732
        AU4x8115_Test_Error = 64509733
        AU4x8115_TestComplete_Error = 64509734
        AU4x8115_PropertyTheme_Error = 64509735
    End Enum
#End Region
#Region "Variables"
    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreUserParameters near the end of TestComplete. If
    ''' TestComplete returns early, the restore is never reached.
    ''' </summary>
    Private savedUserParameters As UserParameters

    'Variables pour le PreTest
    Private officeThemeHelper As New OfficeTheme
    ''' <summary>
    ''' Theme baseline captured in InitComplete, after the workbook has been prepared. Test compares
    ''' against it, and it stays Nothing until InitComplete has run.
    ''' </summary>
    Private propertyThemeOffice As Array = Nothing

    ''' <summary>
    ''' Shared record of the prepared workbook. InitComplete fills its comment cells, active cells,
    ''' sheet count and sheet names, and PreTest reads the same data back to validate the workbook.
    ''' </summary>
    Private workbookInfo As New WorkbookManager
#End Region

#End Region

#Region "Properties"
#Region "Override"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region
#Region "Protected"

    ''' <summary>
    ''' Typed view over the base field pioPaths. The code calls it both as an object, through
    ''' SourceFilePath, WorkingFile and TemplateFolder, and indexed by Resources, which gives the
    ''' working destination folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region
#End Region

#Region "Methods"

#Region "Overrides"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' A non-Ok application check is returned as is, so the shared preparation and the
            ' saving of user settings are skipped.
            Dim IsValidApplication As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If IsValidApplication.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return IsValidApplication
            End If

            Dim processName As String = Resources.ApplicationProcessName

            'Appel des traitements communs
            Dim assignedUnit101 As My.Component.PreInit.AU101 = Nothing
            ' assignedUnit101 is passed in as Nothing and is not used again in this method.
            My.Component.PreInit.CommonTasks(processName, assignedUnit101)

            'sauvegarde des parametres utilisateur
            savedUserParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim currentException As Exception = ex
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), currentException)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x8115_PreInit_Error, Integer)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wae
        End Try

        ' Reached only when all the preparation succeeded; the base implementation then supplies
        ' the returned state.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Stages the exercise file. It copies the source file under the destination name into the
    ''' working folder, then opens that same destination name through Paths.WorkingFile, so Excel
    ''' opens the copy and not the source.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim workingFile As FileInfos

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            'Phase 1: préparation du dossier de travail

            Dim workFolders As New FolderInfos
            workFolders.SourceFolder = Paths.SourceFilePath
            workFolders.DestinationFolder = Paths(Resources)
            ' Both file names come from resources under the suffix _1. The destination name given
            ' here must match the one passed to WorkingFile below and in PreTest, otherwise a
            ' different file is opened.
            workingFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            workFolders.FileInfosList.Add(workingFile)
            'Copie du fichier depuis le dossier source vers le dossier de travail
            FileSystem.FileCopy(workFolders)

            'Phase 2: ouverture du fichier de travail
            Dim workbook As ExcelInterop.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Filename:=Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workbook.Activate()
            ' After Activate, the application's active window belongs to the workbook just opened,
            ' so maximizing ActiveWindow maximizes that workbook.
            If workbook IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            'Phase 3: exécution des dernières tâches d'initialisation
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim currentException As Exception = ex
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), currentException)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x8115_Init_Error, Integer)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wae
        Finally
            ' Clears the local in both the success and the failure case.
            workingFile = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened workbook and records what later phases check. It works on whatever
    ''' workbook is active, which after Init is the working copy.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim currentWorkBook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            currentWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            Dim commentCell As List(Of KeyValuePair(Of Integer, String))
            commentCell = workbookInfo.CommentCells
            ' Two entries with keys 1 and 2 are added, both for address D11. The list that
            ' CreateComment receives is then read back from workbookInfo, which is also what
            ' PreTest.IsCommentOK checks later.
            commentCell.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            commentCell.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            My.Component.InitComplete.CreateComment(Resources, currentWorkBook, workbookInfo.CommentCells)

            Dim activeCell As List(Of KeyValuePair(Of Integer, String))
            activeCell = workbookInfo.ActiveCells
            ' The entries are (2, A1) and (1, B12). As with the comments, ActiveCell receives the
            ' list as exposed by workbookInfo.
            activeCell.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            activeCell.Add(New KeyValuePair(Of Integer, String)(1, "B12"))
            My.Component.InitComplete.ActiveCell(Resources, currentWorkBook, workbookInfo.ActiveCells)
            'Enregistre le nomb de feuille du classeur
            workbookInfo.SheetsCount = currentWorkBook.Sheets.Count
            'Enregistre le nom de chaque feuille du classeur
            For i As Integer = 1 To currentWorkBook.Sheets.Count
                ' The Excel Sheets collection is 1-based, hence 1 To Count. Each sheet is cast to
                ' Worksheet before its name is read, so a sheet of any other kind makes the cast
                ' throw, and the failure is reported under InitComplete_Error.
                workbookInfo.SheetsNames.Add(CType(CType(currentWorkBook.Sheets(i), ExcelInterop.Worksheet).Name, String))
            Next
            ' Snapshots the theme after the comments and active cells have been set, so the
            ' baseline reflects the workbook as handed to the user.
            propertyThemeOffice = officeThemeHelper(My.Component.ApplicationManager.Application.ActiveWorkbook.Theme)

            ' Saves the workbook after it has been prepared, so that the file on disk at the
            ' working path contains the comments and active cells PreTest later validates.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim currentException As Exception = ex
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), currentException)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x8115_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wae
        Finally
            currentWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Gate run before scoring. The checks run in a fixed order, and the first one that does not
    ''' report Ok is returned at once and the later checks are skipped. The base PreTest result is
    ''' returned only if every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim currentWorkBookExcel As ExcelInterop.Workbook = Nothing
        Dim validationResult As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            'Execute les taches communes a chaque unité
            validationResult = My.Component.PreTest.CommonTasks(Resources)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return validationResult
            End If

            'Active l'application 
            My.Component.ApplicationManager.Activate()

            'Vérifie s'il y a un classeur en cours de modification
            validationResult = My.Component.PreTest.IsInEditMode(Resources)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return validationResult
            End If

            'Ouvre le fichier de travail 
            validationResult = My.Component.PreTest.GetWorkBook(Resources, currentWorkBookExcel, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return validationResult
            End If

            'Vérifie que le classeur à éditer est masqué et recupère l'objet classeur
            validationResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return validationResult
            End If

            'Vérifie que le classeur apparu est Activer
            validationResult = My.Component.PreTest.IsWorkBookActive(Resources, currentWorkBookExcel)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return validationResult
            End If

            'Vérifie le nombre de feuilles du classeur
            validationResult = My.Component.PreTest.IsSheetNumberOK(Resources, currentWorkBookExcel, workbookInfo.SheetsCount)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return validationResult
            End If

            'Vérifie le nom des feuilles du classeur
            validationResult = My.Component.PreTest.IsSheetsNameOK(Resources, currentWorkBookExcel, workbookInfo.SheetsNames)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return validationResult
            End If

            'Vérifie les commentaires du classeur
            validationResult = My.Component.PreTest.IsCommentOK(Resources, currentWorkBookExcel, workbookInfo.CommentCells)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return validationResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim currentException As Exception = ex
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), currentException)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x8115_PreTest_Error, Integer)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wae
        Finally
            currentWorkBookExcel = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the active workbook's theme. An unchanged theme scores 0 with the Html_Response_SRF
    ''' message, a changed theme that fails isThemeOK scores 0 with Html_Response_B, and any other
    ''' theme scores 100 with HtmlWellDone. Every outcome returns Ok; the verdict is carried only in
    ''' result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim currentWorkbook As ExcelInterop.Workbook = Nothing
        Dim propertiesTheme As Array = Nothing

        ' result is replaced before the try block, so the caller gets a fresh Result even if an
        ' exception is thrown later.
        result = New AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            currentWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            propertiesTheme = officeThemeHelper(currentWorkbook.Theme)
            ' The equality check comes first, so a workbook whose theme was left as prepared
            ' scores 0 even if isThemeOK would accept that theme.
            If officeThemeHelper.isEqualArrayPropertiesTheme(propertyThemeOffice, propertiesTheme) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            If Not officeThemeHelper.isThemeOK(currentWorkbook.Theme) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when the theme differs from the baseline and isThemeOK accepts it.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim currentException As Exception = ex
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType().ToString(), currentException)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x8115_Test_Error, Integer)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wae
        Finally
            currentWorkbook = Nothing
        End Try
        ' Unlike the early returns, this exit passes Ok as the trace detail and builds its own Ok
        ' state instead of calling MyBase.Test.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup after testing. It closes the working file and the other workbooks, restores the
    ''' user's settings, and then closes files in the working and template folders. It stops at the
    ''' first step that does not report Ok and returns that step's state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim testCompleteValidation As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            testCompleteValidation = My.Component.TestComplete.CommonTasks(Resources)
            If testCompleteValidation.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For a None state, files in the working and template folders are still closed. If
                ' that closing fails, its state is returned instead of the CommonTasks state.
                If testCompleteValidation.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim validationResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return validationResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return testCompleteValidation
            End If
            'Vérifie s'il y a un classeur en cours de modification
            testCompleteValidation = My.Component.PreTest.IsInEditMode(Resources)
            If testCompleteValidation.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return testCompleteValidation
            End If
            'ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'ferme les autres classeurs
            testCompleteValidation = My.Component.TestComplete.CloseOtherFiles(Resources)
            If testCompleteValidation.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return testCompleteValidation
            End If

            'restaure les parametres utilisateur
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            testCompleteValidation = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If testCompleteValidation.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return testCompleteValidation
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim currentException As Exception = ex
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), currentException)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x8115_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every cleanup step reported Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

    ''' <summary>
    ''' Builds a three-slot Object array from a theme. Slot 0 holds the theme colours as RGB
    ''' strings, slot 1 the major font names and slot 2 the minor font names.
    ''' </summary>
    Private Function PropertyTheme(ByVal oTheme As OfficeCore.OfficeTheme) As Array

        Dim propertiesTheme As Array
        Dim colorProperties(12) As String
        Dim majorFontProperties(3) As String
        Dim minorFontProperties(3) As String
        TraceHelp.DebutTrace(Me.GetType().ToString, "PropertyTheme")
        Try
            ' The loop counter is typed as the enum, so the bounds are cast. Zero-based array slot
            ' i reads the 1-based colour at i + 1; for example i = 0 stores Colors(1) and i = 11
            ' stores Colors(12).
            For i As OfficeCore.MsoThemeColorSchemeIndex = CType(0, OfficeCore.MsoThemeColorSchemeIndex) To CType(11, OfficeCore.MsoThemeColorSchemeIndex)
                colorProperties(i) = oTheme.ThemeColorScheme.Colors(CType(i + 1, OfficeCore.MsoThemeColorSchemeIndex)).RGB.ToString
            Next

            ' Three language indexes are read for each font scheme, again offset by one: slot 0
            ' holds Item(1), up to slot 2 holding Item(3).
            For i As OfficeCore.MsoFontLanguageIndex = CType(0, OfficeCore.MsoFontLanguageIndex) To CType(2, OfficeCore.MsoFontLanguageIndex)
                majorFontProperties(i) = oTheme.ThemeFontScheme.MajorFont.Item(CType(i + 1, OfficeCore.MsoFontLanguageIndex)).Name
            Next
            For i As OfficeCore.MsoFontLanguageIndex = CType(0, OfficeCore.MsoFontLanguageIndex) To CType(2, OfficeCore.MsoFontLanguageIndex)
                minorFontProperties(i) = oTheme.ThemeFontScheme.MinorFont.Item(CType(i + 1, OfficeCore.MsoFontLanguageIndex)).Name
            Next

            ' The slots are created as Object so that each can hold a whole String array rather
            ' than one value.
            propertiesTheme = Array.CreateInstance(GetType(System.Object), 3)
            propertiesTheme.SetValue(colorProperties, 0)
            propertiesTheme.SetValue(majorFontProperties, 1)
            propertiesTheme.SetValue(minorFontProperties, 2)
            TraceHelp.FinTrace(Me.GetType().ToString, "PropertyTheme", "Tableau des propriétés")
            Return propertiesTheme
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PropertyTheme")
            Throw
        Catch ex As Exception
            Dim currentException As Exception = ex
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction PropertyTheme de la classe : " & Me.GetType().ToString(), currentException)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x8115_PropertyTheme_Error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PropertyTheme")
            Throw wae
        End Try
    End Function

#End Region

End Class
#End Region
