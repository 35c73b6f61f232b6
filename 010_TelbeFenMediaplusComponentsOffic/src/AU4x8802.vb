' Runs one graded Excel exercise through the lifecycle phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Each phase calls shared helpers under My.Component and then
' returns the base class result. Init copies the source workbook into the working folder and opens
' it. InitComplete stamps a comment and an active cell, records the sheet count and names in
' workbookManager, saves, and deletes any theme file already at the expected path; PreTest then
' checks the workbook against those recorded values. Test checks that the theme file now exists,
' applies it to a scratch workbook and compares its colours and fonts with fixed expected values,
' and TestComplete closes files and restores the user parameters saved in PreInit.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' Each phase method pairs DebutTrace with FinTrace on its exit paths, including early returns and
''' rethrows. Each one rethrows a WindowsApplicationException unchanged with Throw, and wraps any
''' other exception in a new WindowsApplicationException that carries that phase's error number.
''' </summary>
Friend Class AU4x8802
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The error numbers are distinct per phase, so the ErrorNumber on a wrapped exception shows
    ''' which phase or helper failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8802_PreInit_Error = 64510659
        AU4x8802_Init_Error = 64510662
        AU4x8802_InitComplete_Error = 64510664
        AU4x8802_PreTest_Error = 64510665
        AU4x8802_Test_Error = 64510666
        AU4x8802_TestComplete_Error = 64510668
        AU4x8802_IsCorrectTheme_Error = 64510672
    End Enum

#Region "Fields"

    ''' <summary>
    ''' Filled in PreInit by SaveUserParameters and handed back to RestoreUserParameters in
    ''' TestComplete; it stays Nothing when PreInit returns early on a non-Ok application state.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared across phases: InitComplete fills its comment cells, active cells, sheet count and
    ''' sheet names, and PreTest reads them back for its comparisons.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager

#End Region

#Region "Constructor"

    Sub New()
        MyBase.New()
        ' Created here because InitComplete and PreTest use workbookManager without a null check,
        ' so it must exist before either phase runs.
        workbookManager = New Tools.WorkbookManager
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member so pioPaths can be used as Component.Paths, giving access to
    ''' ThemePath, WorkingFile, TemplateFolder and the default indexed property; DirectCast throws
    ''' InvalidCastException if pioPaths holds any other type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get

        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Initialise la phase de pretraitement de la mb 
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Appel la méthode PreInit du composant

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' The application check comes first: any non-Ok state is returned as it stands, and
            ' CommonTasks and the saving of user parameters are skipped.
            Dim objAppState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objAppState
            End If

            ' Récupération du nom du process
            Dim ApplicationProcessName As String = Me.Resources.ApplicationProcessName

            Dim au101 As My.Component.PreInit.AU101 = Nothing

            'PreInit
            My.Component.PreInit.CommonTasks(ApplicationProcessName, au101)

            ' Sauvegarde des paramétres utilisateurs du classeur à utiliser
            Me.userParameters = My.Component.PreInit.SaveUserParameters()


        Catch objException As WindowsApplicationException
            ' Rethrowing with Throw keeps the stack trace and the ErrorNumber set by the inner
            ' code, instead of wrapping it again under this phase's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch objException As System.Exception
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8802_PreInit_Error
            Trace.TraceError("Error : " + objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit runs only after the local steps succeed, and its ready state becomes
        ' the final answer of this phase.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialise la phase d'initialisation de la mb
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so that the Finally block can clear it.
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos

        ' The order matters: the file is copied first, then the copy is opened through WorkingFile
        ' with the same File_DestinationName_1 key, and only then do the final folder tasks run.
        Try
            ' Initialisation du tableau des fichiers à utiliser
            Dim objFolderInfos As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, _
                                                .DestinationFolder = Me.Paths(Me.Resources)}

            ' Initialisation du fichier à utiliser
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Ajoute de et fichier dans le tableau des fichier à utiliser
            objFolderInfos.FileInfosList.Add(objFileInfos)

            ' Appel la méthode FileCopy du composant
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            ' The workbook opened here is the one InitComplete later reads through ActiveWorkbook,
            ' so nothing else should be activated between the two phases.
            Dim activeWorkbook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            activeWorkbook.Activate()
            If Not activeWorkbook Is Nothing Then
                ' Maximizing goes through the application's ActiveWindow, which is the window of
                ' the workbook just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Init
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch objException As System.Exception
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8802_Init_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objWindowsApplicationException
        Finally
            'On libère les variables objet utilisées
            objFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only when every step in the Try succeeded; otherwise the exception has already
        ' left the method.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Initialise la phase de post init de la mb 
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Kept outside the Try so that the Finally block can drop the COM reference whatever the
        ' outcome.
        Dim activeWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim themeFileName As String = String.Empty

        'Ajout trace de début de la fonction 
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' Takes whatever workbook is active, so this relies on Init having opened and
            ' activated the working file.
            activeWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook


            ' The entry pairing 1 with K50 goes into CommentCells; CreateComment uses it now and
            ' IsCommentOK checks the same list in PreTest.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K50"))
            My.Component.InitComplete.CreateComment(Me.Resources, activeWorkbook, workbookManager.CommentCells)
            ' The entry pairing 1 with A1 goes into ActiveCells, which ActiveCell then applies to
            ' the workbook.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Me.Resources, activeWorkbook, workbookManager.ActiveCells)

            ' This snapshot of the sheet count is the reference that IsSheetNumberOK compares
            ' against in PreTest.
            workbookManager.SheetsCount = activeWorkbook.Sheets.Count
            ' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count; the CType to
            ' Worksheet throws on a sheet that is not a worksheet, and that exception surfaces as
            ' an InitComplete error.
            For index As Integer = 1 To activeWorkbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(activeWorkbook.Sheets(index), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next
            ' Saving writes the new comment and active cell to the working file on disk.
            activeWorkbook.Save()

            'Reset Excel theme
            themeFileName = Tools.ResourceManager.GetOfficeThemeName(My.Component.ApplicationManager.GetUILanguage) & ".thmx"
            ' The file name is built the same way as in Test (the theme name for the UI language
            ' plus .thmx), so any file at that path before this point is removed and Test can pass
            ' only on a file created afterwards.
            If IO.File.Exists(IO.Path.Combine(Me.Paths.ThemePath, themeFileName)) Then
                IO.File.Delete(IO.Path.Combine(Me.Paths.ThemePath, themeFileName))
            End If

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch objException As System.Exception
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8802_InitComplete_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objWindowsApplicationException
        Finally
            'On libère les variables objet utilisées
            activeWorkbook = Nothing
        End Try

        'Ajout trace de fin de la fonction 
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'Appel la méthode MyBase.InitComplete 
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Initialise la phase de pretest de la mb
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Appel la méthode PreTest du composant

        Dim objAppState As AssignedUnit.ReadyState
        ' Starts as Nothing and goes to GetWorkBook; IsWorkBookActive and the sheet and comment
        ' checks then receive this same variable.
        Dim activeWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks run in a fixed order: common conditions, edit mode, workbook lookup, hidden,
        ' active, sheet count, sheet names, then comment. The first non-Ok state is returned at
        ' once and the later checks are skipped.
        Try

            'On vérifie des conditions communes à toutes les mb 
            objAppState = My.Component.PreTest.CommonTasks(Me.Resources)

            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objAppState
            End If

            ' The application is activated after the common checks and before the edit-mode check.
            My.Component.ApplicationManager.Activate()

            'On vérifie qu'aucun fichier traité ne soit en cours d'édition  
            objAppState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objAppState
            End If

            'On retourne le classeur à traiter  
            objAppState = My.Component.PreTest.GetWorkBook(Me.Resources, activeWorkbook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objAppState
            End If

            'On vérifie que le classeur à traiter n'est pas caché  
            objAppState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objAppState
            End If

            'On vérifie que le classeur à traiter est bien active 
            objAppState = My.Component.PreTest.IsWorkBookActive(Me.Resources, activeWorkbook)

            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objAppState
            End If

            ' Compares against the count recorded in InitComplete, so adding or removing a sheet
            ' after that phase gives a non-Ok state here.
            objAppState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, activeWorkbook, workbookManager.SheetsCount)
            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objAppState
            End If

            ' Uses the sheet names recorded in InitComplete, in the workbook's index order.
            objAppState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, activeWorkbook, workbookManager.SheetsNames)
            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objAppState
            End If


            ' Checks the comment cells listed in InitComplete, which holds the single pair of 1
            ' and K50.
            objAppState = My.Component.PreTest.IsCommentOK(Me.Resources, activeWorkbook, workbookManager.CommentCells)
            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objAppState
            End If

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch objException As System.Exception
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8802_PreTest_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objWindowsApplicationException
        Finally
            activeWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Only when every check returned Ok does the base PreTest decide the final state.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Initialise la phase de test de la mb
    ''' </summary>        
    ''' <returns>AssignedUnit.ReadyState</returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' All four are declared outside the Try so that the Finally block can clear the COM
        ' references.
        Dim workingWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim workingTheme As Microsoft.Office.Core.OfficeTheme = Nothing
        Dim ThemeFileName As String = String.Empty
        Dim OfficeThemePath As String = String.Empty

        ' result is assigned before anything can fail, so the caller's ByRef variable holds a
        ' fresh Result even when an exception escapes.
        result = New AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'Instanciation du thème
            ThemeFileName = Tools.ResourceManager.GetOfficeThemeName(My.Component.ApplicationManager.GetUILanguage) & ".thmx"
            ' Path.Combine joins ThemePath with the file name; if the theme name were N and
            ' ThemePath were T, the path would be T\N.thmx.
            OfficeThemePath = IO.Path.Combine(Me.Paths.ThemePath, ThemeFileName)

            'Trace information
            Trace.TraceInformation(OfficeThemePath)

            ' A missing file is a wrong answer, not an error: the score is 0 with
            ' Html_Response_SRF, and the ready state is still Ok because the test itself ran.
            If Not IO.File.Exists(OfficeThemePath) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Ajoute un classeur
            workingWorkbook = My.Component.ApplicationManager.Application.Workbooks.Add()

            'Applique une nouvelle palette de couleurs
            ' Dés que le theme n'est pas conforme on obtient un message d'erreur.
            Try
                ' A theme that Excel refuses to apply is graded as the Html_Response_B answer with
                ' score 0, not raised as an error; the scratch workbook is closed without saving
                ' first.
                workingWorkbook.ApplyTheme(OfficeThemePath)
            Catch ex As Exception
                workingWorkbook.Close(False)

                result.Score = 0
                Trace.TraceError("Error : " & ex.ToString)
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            'Récupère le thème utilisé par le document
            workingTheme = workingWorkbook.Theme

            'Vérification des propriétés du thème
            If Not IsCorrectTheme(workingTheme) Then
                ' Each return path closes the scratch workbook with False, so no save prompt
                ' appears and no file is written.
                workingWorkbook.Close(False)

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Fermeture du document
            workingWorkbook.Close(False)

            ' Indique le score obtenu et le message à afficher
            result.Score = 100
            ' Reached only when the file exists, applies without error and passes every colour and
            ' font comparison.
            result.Message = Me.Resources.HtmlWellDone

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch objException As System.Exception
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8802_Test_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objWindowsApplicationException
        Finally
            'On libère les variables objet utilisées
            workingWorkbook = Nothing
            ' Only the local references are dropped here; each successful or graded path has
            ' already closed the scratch workbook.
            workingTheme = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")


        ' Ok means the test ran to the end; the verdict is carried by result.Score and
        ' result.Message.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Initialise la phase de testcomplete de la mb
    ''' </summary>        
    ''' <returns>AssignedUnit.ReadyState</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim objAppState As AssignedUnit.ReadyState

        'Ajout trace de début de la fonction 
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' The cleanup runs in this order: common checks, edit mode, close the working file, close
        ' other files, restore user parameters, then close the files in the Jalralor folders.
        Try
            'On vérifie des conditions communes à toutes les mb 
            objAppState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A Ko state still closes the files in the Jalralor folders before returning.
                ' A failure while closing takes priority over the original state.
                If objAppState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' This close runs only when the common state is None; any other non-Ok state
                    ' is returned at once without closing anything.
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objAppState
            End If


            'On vérifie qu'aucun fichier traité ne soit en cours d'édition 
            objAppState = My.Component.PreTest.IsInEditMode(Me.Resources)

            ' This reuses the PreTest edit-mode check, because files cannot be closed while a cell
            ' is being edited.
            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objAppState
            End If


            ' Fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)


            'Fermeture de tout document ouvert excepté les documents JALRALOR
            objAppState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' The working file was closed just before this with the arguments 1 and True; a non-Ok
            ' state from CloseOtherFiles stops the sequence before the user parameters are
            ' restored.
            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objAppState
            End If

            'Restitution des paramétres utilisateurs du classeur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Fermeture des fichiers ouverts dans les dossiers JALRALOR
            objAppState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' The user parameters are restored before this last close, so they remain restored
            ' even if closing the Jalralor folders fails.
            If objAppState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objAppState
            End If

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch objException As System.Exception
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8802_TestComplete_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objWindowsApplicationException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        'On libère les variables objet utilisées
        workbookManager = Nothing

        'Ajout trace de fin de la fonction 
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete is reached only after every close and restore step returned Ok.
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Returns True only when all 12 scheme colours and the three major and three minor font names
    ''' equal the fixed expected values; the first mismatch returns False.
    ''' </summary>
    Private Function IsCorrectTheme(ByVal theme As Microsoft.Office.Core.OfficeTheme) As Boolean
        ' The expected RGB values as Integers, in order: element n is compared with
        ' MsoThemeColorSchemeIndex n + 1.
        Dim themeColor() As Integer = {0, 16777215, 5332805, 13754083, 3776084, 3389578, 3854272, 7771650, 12891466, 11634953, 2465643, 420282}
        ' Element n is compared with the major font for MsoFontLanguageIndex n + 1; only the first
        ' entry names a font, and the other two are String.Empty.
        Dim majorFont() As String = {"Georgia", String.Empty, String.Empty}
        Dim minorFont() As String = {"Georgia", String.Empty, String.Empty}

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectTheme")

        Try

            ' colorIndex 0 maps to scheme index 1 and is checked against themeColor(0), up to
            ' colorIndex 11 against themeColor(11).
            For colorIndex As Integer = 0 To 11
                Dim themeColorSchemeIndex As MsoThemeColorSchemeIndex = CType(colorIndex + 1, MsoThemeColorSchemeIndex)
                ' The RGB property is compared exactly as an Integer, so a difference in any
                ' colour channel fails.
                If theme.ThemeColorScheme.Colors(themeColorSchemeIndex).RGB <> themeColor(colorIndex) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectTheme", "False")
                    Return False
                End If
            Next colorIndex

            ' Major fonts are checked only after all colours matched, using the same n to n + 1
            ' index mapping.
            For fontIndex As Integer = 0 To 2
                Dim fontLanguageIndex As MsoFontLanguageIndex = CType(fontIndex + 1, MsoFontLanguageIndex)
                If theme.ThemeFontScheme.MajorFont.Item(fontLanguageIndex).Name <> majorFont(fontIndex) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectTheme", "False")
                    Return False
                End If
            Next fontIndex

            ' Minor fonts are checked last, against minorFont, with the same index mapping.
            For fontIndex As Integer = 0 To 2
                Dim fontLanguageIndex As MsoFontLanguageIndex = CType(fontIndex + 1, MsoFontLanguageIndex)
                If theme.ThemeFontScheme.MinorFont.Item(fontLanguageIndex).Name <> minorFont(fontIndex) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectTheme", "False")
                    Return False
                End If
            Next fontIndex

            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectTheme", "True")
            Return True

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectTheme")
            Throw
        Catch objException As System.Exception
            ' Test's catch rethrows WindowsApplicationException unchanged, so an error raised here
            ' leaves Test with the IsCorrectTheme error number rather than the Test one.
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsCorrectTheme du point : " + Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8802_IsCorrectTheme_Error
            Trace.TraceError("Error : " + objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectTheme")
            Throw objWindowsApplicationException
        End Try

    End Function

#End Region

End Class
