' Runs one Excel exercise through the plugin lifecycle. PreInit checks the application and saves
' the user's settings. Init copies the source workbook into the working folder and opens it.
' InitComplete records the sheets and comment cells, annotates A2, saves, then runs Excel's
' ClearAll command. PreTest compares the open workbook against those recorded values and, through
' ModifiedWorkbook, reads the Quick Access Toolbar undo list with UI Automation; Test scores 100
' only when Undo is no longer enabled, and TestComplete closes the files and restores the saved
' settings. Each phase rethrows a WindowsApplicationException unchanged and wraps any other
' exception with its own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports System.Windows.Automation
Imports System.Windows.Forms

Friend Class AU4x8106
       Inherits AssignedUnitModel

       ''' <summary>
       ''' Error numbers set on the wrapping WindowsApplicationException. There is one per lifecycle
       ''' phase plus one for ModifiedWorkbook, so a logged failure shows which step raised it.
       ''' </summary>
       Private Enum enuExceptionNumber As Integer
           AU4x8106_PreInit_Error = 64509667
           AU4x8106_Init_Error = 64509668
           AU4x8106_InitComplete_Error = 64509669
           AU4x8106_PreTest_Error = 64509670
           AU4x8106_Test_Error = 64509671
           AU4x8106_TestComplete_Error = 64509672
           AU4x8106_CheckA2Content_Error = 64509673
           AU4x8106_ModifiedWorkbook_Error = 64509674
       End Enum

       ''' <summary>
       ''' Snapshot of user settings taken in PreInit and handed back in TestComplete, so
       ''' TestComplete depends on PreInit having run on this same instance.
       ''' </summary>
       Private userParameters As Tools.UserParameters
       ''' <summary>
       ''' Holds the expected workbook state: sheet count, sheet names, comment cells and active
       ''' cells. InitComplete fills it and PreTest compares the live workbook against it.
       ''' </summary>
       Private workbookManager As New Tools.WorkbookManager
       ''' <summary>
       ''' Text, style name and interior colour of A2 on the first sheet, captured as strings in
       ''' InitComplete before ClearAll runs.
       ''' </summary>
       Private textA2 As String
       Private styleA2 As String
       Private colorA2 As String
       ''' <summary>
       ''' Undo control found in the Quick Access Toolbar by ModifiedWorkbook. It is reset at the
       ''' start of each call so that an element from an earlier PreTest pass is not reused.
       ''' </summary>
       Private undoBtn As AutomationElement = Nothing

       Public Overrides ReadOnly Property Guid() As System.Guid
           Get
           End Get
       End Property

       ''' <summary>
       ''' Typed view over the base field pioPaths. The getter casts, so pioPaths must hold this
       ''' Excel Paths type or Nothing, or CType throws InvalidCastException.
       ''' </summary>
       Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
           Get
               Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
           End Get
           Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
               pioPaths = value
           End Set
       End Property

       ''' <summary>
	''' Entrée de la phase de pré-Initialisation de l'unité
	''' </summary>
	''' <returns>Objet ReadyState</returns>
	''' <remarks></remarks>
       Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           ' Each exit path below calls FinTrace before leaving so the begin and end trace records
           ' stay paired.
           TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

           Try
               'Verification que l'application est lancée
               Dim tmpRState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
               ' If the application check fails, its state goes straight back to the caller before
               ' the common tasks run or the settings are saved, so userParameters keeps its
               ' previous value.
               If tmpRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return tmpRState
               End If

               'Tâches communes
               Dim proName As String = Me.Resources.ApplicationProcessName
               Dim AU101 As My.Component.PreInit.AU101 = Nothing
               My.Component.PreInit.CommonTasks(proName, AU101)

               'Sauvegarde Registre Utilisateur
               userParameters = My.Component.PreInit.SaveUserParameters

           Catch WinAppEx As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               ' An exception already of the platform type passes through unchanged and keeps its
               ' own error number. Only other exceptions are wrapped below.
               Throw
           Catch ex As Exception
               ' The original exception is kept as the inner exception, and the wrapper is tagged
               ' with the PreInit number and logged before it is thrown.
               Dim BaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
               BaseEx.ErrorNumber = enuExceptionNumber.AU4x8106_PreInit_Error
               Trace.TraceError("Error : " & BaseEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw BaseEx
           End Try

           'Debut Fin de Trace
           TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
           ' The base implementation decides the final ReadyState only after the steps specific to
           ' this unit have succeeded.
           Return MyBase.PreInit
       End Function

       ''' <summary>
       ''' Entrée de la phase d'Initialisation de l'unité
       ''' </summary>
       ''' <returns>Objet ReadyState</returns>
       ''' <remarks></remarks>
       Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

           Try
               ' One file entry maps File_SourceName_1 in the source folder to
               ' File_DestinationName_1 in the working folder. Everything that follows opens and
               ' edits the copy, so the source file is left untouched.
               Dim FileManagement As New Base.Component.FolderInfos

               FileManagement.SourceFolder = Paths.SourceFilePath
               FileManagement.DestinationFolder = Paths.WorkingFolder(Me.Resources)

               Dim FileInfo As New Base.Component.FileInfos _
               (Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
               FileManagement.FileInfosList.Add(FileInfo)

               'Copy des fichiers
               Base.Component.FileSystem.FileCopy(FileManagement)

               'Ouverture des fichiers
               Dim monClasseurTest As Microsoft.Office.Interop.Excel.Workbook = _
                    My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
               ' Activating makes this the ActiveWorkbook that InitComplete reads without being
               ' passed the workbook, and maximizing the active window shows the sheet area in
               ' full.
               monClasseurTest.Activate()
               If monClasseurTest IsNot Nothing Then
                   My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
               End If

               'Tâches communes
               My.Component.Init.FinalTasks(Paths.WorkingFolder(Me.Resources))

           Catch WinAppEx As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "Init")
               Throw
           Catch ex As Exception
               Dim BaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
               BaseEx.ErrorNumber = enuExceptionNumber.AU4x8106_Init_Error
               Trace.TraceError("Error : " & BaseEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "Init")
               Throw BaseEx
           Finally

           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "Init")
           Return MyBase.Init
       End Function

       ''' <summary>
       ''' Entrée de la phase de post-Initialisation de l'unité
       ''' </summary>
       ''' <returns>Objet ReadyState</returns>
       ''' <remarks></remarks>
       Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           ' The locals are declared outside the Try so that the Finally block can clear them on
           ' every outcome.
           Dim monClasseurTest As Microsoft.Office.Interop.Excel.Workbook = Nothing
           Dim rngA2 As Microsoft.Office.Interop.Excel.Range = Nothing

           TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

           Try

               'Tâches communes
               monClasseurTest = My.Component.ApplicationManager.Application.ActiveWorkbook
               ' Expected comments are D11 under keys 1 and 2. CreateComment writes them now and
               ' PreTest's IsCommentOK checks the same list later, so a change here changes what
               ' PreTest accepts.
               Dim listCommentCell As List(Of Generic.KeyValuePair(Of Integer, String)) = workbookManager.CommentCells
               listCommentCell.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "D11"))
               listCommentCell.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(2, "D11"))
               My.Component.InitComplete.CreateComment(Resources, monClasseurTest, workbookManager.CommentCells)

               Dim listActiveCell As List(Of Generic.KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells
               ' Entries are added with key 2 before key 1. ClearAll further down takes no range
               ' and acts on whatever Excel has selected at that moment.
               listActiveCell.Add(New Generic.KeyValuePair(Of Integer, String)(2, "A1"))
               listActiveCell.Add(New Generic.KeyValuePair(Of Integer, String)(1, "A2"))
               My.Component.InitComplete.ActiveCell(Resources, monClasseurTest, workbookManager.ActiveCells)

               ' The sheet count and names are taken from the freshly opened copy and become the
               ' reference for IsSheetNumberOK and IsSheetsNameOK in PreTest. Adding, deleting or
               ' renaming a sheet therefore makes those checks return a non-Ok state.
               workbookManager.SheetsCount = monClasseurTest.Sheets.Count
               For i As Integer = 1 To monClasseurTest.Sheets.Count
                   ' Sheets is 1-based, so the loop runs from 1 to Count. The cast to Worksheet
                   ' throws for a chart sheet, and that surfaces as the InitComplete error.
                   workbookManager.SheetsNames.Add(CType(monClasseurTest.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
               Next

               'Sauvegarde du texte et des caractéristiques de la cellule A2
               rngA2 = CType(monClasseurTest.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet).Range("A2")
               ' Text is the displayed, formatted value, Style.Value is the style name, and
               ' Interior.Color is the numeric colour turned into a string; for example, a white
               ' fill gives "16777215".
               Me.textA2 = rngA2.Text.ToString
               Me.styleA2 = CType(rngA2.Style, Microsoft.Office.Interop.Excel.Style).Value.ToString
               Me.colorA2 = rngA2.Interior.Color.ToString
               rngA2.NoteText("JALRALOR") 'Nécessaire pour éviter la fenêtre de création de lien hypertexte
               ' Hiding the note keeps it from floating over the sheet. The save that follows
               ' stores A2 with its note, and only then does ClearAll empty the selection. The
               ' file on disk keeps the original state, and the clearing remains on Excel's undo
               ' stack as the change that Test looks at.
               rngA2.Comment.Visible = False

               'Sauvegarder la modification réalisée dans l'appplication
               My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
               'Execution de la commande ClearAll sur l'application Excel
               My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ClearAll")

           Catch WinAppEx As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw
           Catch ex As Exception
               Dim BaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
               BaseEx.ErrorNumber = enuExceptionNumber.AU4x8106_InitComplete_Error
               Trace.TraceError("Error : " & BaseEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw BaseEx
           Finally
               ' Drops the local references to the COM objects whether or not the Try succeeded.
               ' The workbook itself stays open for the learner.
               monClasseurTest = Nothing
               rngA2 = Nothing
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
           Return MyBase.InitComplete
       End Function

       ''' <summary>
       ''' Entrée de la phase de pré-test de l'unité
       ''' </summary>
       ''' <returns>Objet ReadyState</returns>
       ''' <remarks></remarks>
       Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           ' Filled by the GetWorkBook check below and passed on to the later checks.
           Dim monClasseurTest As Microsoft.Office.Interop.Excel.Workbook = Nothing
           Dim rState As ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

           Try
               'Tâches communes
               rState = My.Component.PreTest.CommonTasks(Me.Resources)
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return rState
               End If

               'Activation de l'application
               My.Component.ApplicationManager.Activate()

               'Verification que l'application est en mode Edition
               rState = My.Component.PreTest.IsInEditMode(Me.Resources)
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return rState
               End If

               'Verification que le classeur est ouvert
               rState = My.Component.PreTest.GetWorkBook(Me.Resources, monClasseurTest, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
               ' monClasseurTest has no other assignment before the following checks use it, so
               ' they depend on GetWorkBook having supplied it.
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return rState
               End If

               'Verification que le classeur n'est pas masqué
               rState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return rState
               End If

               'Verification que le classeur est actif 
               rState = My.Component.PreTest.IsWorkBookActive(Me.Resources, monClasseurTest)
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return rState
               End If

               'Verifier le nombre de feuilles du classeur
               rState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, monClasseurTest, Me.workbookManager.SheetsCount)
               ' The counts compared here are the ones recorded in InitComplete, not values read
               ' from resources.
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return rState
               End If

               'Verifier les noms des feuilles du classeur
               rState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, monClasseurTest, Me.workbookManager.SheetsNames)
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return rState
               End If

               'Verifier les commentaires du classeur
               rState = My.Component.PreTest.IsCommentOK(Me.Resources, monClasseurTest, Me.workbookManager.CommentCells)
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return rState
               End If

               ' Run last because it drives the Excel UI through UI Automation. ModifiedWorkbook's
               ' only non-Ok answer is ShowMessageAndStartPreTestAgain, which is passed back as
               ' is.
               rState = ModifiedWorkbook(Me.Resources)
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return rState
               End If

           Catch WinAppEx As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw
           Catch ex As Exception
               Dim BaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
               BaseEx.ErrorNumber = enuExceptionNumber.AU4x8106_PreTest_Error
               Trace.TraceError("Error : " & BaseEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw BaseEx
           Finally
               ' Releases the local workbook reference on every path, including the early returns
               ' inside the Try.
               monClasseurTest = Nothing
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
           Return MyBase.PreTest
       End Function

       ''' <summary>
       ''' Entrée de la phase de test de l'unité
       ''' </summary>
       ''' <param name="result"></param>
       ''' <returns>Objet ReadyState</returns>
       ''' <remarks></remarks>
       Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           ' A new Result is assigned before anything else, so the caller's variable holds a fresh
           ' object even when an exception escapes.
           result = New Interfaces.AssignedUnit.Result
           TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

           Try
               'verifier si l'action a été annulée
               If My.Component.ApplicationManager.Application.CommandBars.GetEnabledMso("Undo") Then
                   result.Score = 0
                   result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                   TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                   Return New ReadyState(ReadyState.EnuReadyState.Ok)
               End If


               result.Score = 100
               ' Only reached when Undo is disabled and no exception occurred.
               result.Message = Me.Resources.HtmlWellDone

           Catch WinAppEx As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "Test")
               Throw
           Catch ex As Exception
               Dim BaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
               BaseEx.ErrorNumber = enuExceptionNumber.AU4x8106_Test_Error
               Trace.TraceError("Error : " & BaseEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "Test")
               Throw BaseEx
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
           Return New ReadyState(ReadyState.EnuReadyState.Ok)

       End Function

       ''' <summary>
       ''' Entrée de la phase de post-test de l'unité
       ''' </summary>
       ''' <returns>Objet ReadyState</returns>
       ''' <remarks></remarks>
       Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

           Try
               Dim rState As ReadyState

               ' Vérifie le mode lecture dans un environnement autre que la Plateforme Web JALRALOR-Lab
               rState = My.Component.TestComplete.CommonTasks(Me.Resources)
               ' Any non-Ok answer ends the phase. None is handled separately: files in the
               ' working and template folders are closed first, and if that close fails its state
               ' is returned instead of None.
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   If rState.ReadyState = ReadyState.EnuReadyState.None Then
                       Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                       If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                           Return closeState
                       End If
                   End If
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return rState
               End If

               ' Reuses PreTest's edit-mode check. A non-Ok state stops the phase before any file
               ' is closed or any setting restored.
               rState = My.Component.PreTest.IsInEditMode(Me.Resources)
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return rState
               End If

               'Fermer le classeur 
               My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

               'Fermer les autres fichiers
               rState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return rState
               End If

               'Restauration de Registre Utilisateur
               My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

               'Fermer autres classeurs
               rState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
               ' The user settings have been restored from PreInit's snapshot before this last
               ' sweep of the working and template folders. A failure here is returned after the
               ' restore has already happened.
               If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return rState
               End If

           Catch WinAppEx As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw
           Catch ex As Exception
               Dim BaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
               BaseEx.ErrorNumber = enuExceptionNumber.AU4x8106_TestComplete_Error
               Trace.TraceError("Error : " & BaseEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw BaseEx
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
           Return MyBase.TestComplete
       End Function

       ''' <summary>
       ''' Verifier si le classeur est modifié
       ''' </summary>
       ''' <param name="unitResources"></param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Private Function ModifiedWorkbook(ByVal unitResources As Base.V1.ResourceManager) As ReadyState
           Dim xlExcelApp As AutomationElement = Nothing
           Dim xlRibbon As AutomationElement = Nothing
           Dim xlCollection As AutomationElementCollection = Nothing
           ' The same warning content is attached to every ShowMessageAndStartPreTestAgain
           ' returned by this method.
           Dim message As New MessageBoxContent
           Dim coll As AutomationElementCollection = Nothing
           Dim listItem As AutomationElement = Nothing
           ' Stays empty unless the expanded undo list holds exactly one entry.
           Dim current As String = String.Empty

           TraceHelp.DebutTrace(Me.GetType.ToString, "ModifiedWorkbook")

           Try

               message.Message = unitResources.GetStringValue("General_Message_I")
               message.Title = unitResources.GetStringValue("MessageBox_Title_Warning")
               message.Buttons = MessageBoxButtons.OK
               message.Icon = MessageBoxIcon.Exclamation

               ' Recherche de l'instance Excel.
               Dim xlCollectionPrimary As AutomationElementCollection = GetChildren(AutomationElement.RootElement, Nothing, "XLMAIN", ControlType.Window)
               For ildx As Integer = 0 To xlCollectionPrimary.Count - 1
                   ' A window is accepted if its title starts with the destination file name, or
                   ' with that name without ".xlsx". For example, with Report.xlsx a title "Report
                   ' - Excel" passes the second test. The first match in UI Automation order is
                   ' used.
                   If Not xlCollectionPrimary(ildx).Current.Name.StartsWith(Me.Resources.GetStringValue("File_DestinationName_1")) Then
                       If Not xlCollectionPrimary(ildx).Current.Name.StartsWith(Me.Resources.GetStringValue("File_DestinationName_1").Replace(".xlsx", "")) Then Continue For
                   End If

                   xlExcelApp = xlCollectionPrimary(ildx)
                   Exit For
               Next
               ' Without a matching window the workbook cannot be inspected, so the warning is
               ' returned and PreTest is to run again.
               If xlExcelApp Is Nothing Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "ModifiedWorkbook", "KO")
                   Return New ReadyState(ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, message)
               End If

               ' Recherche du ruban au sein de l'Explorer Excel.
               If xlExcelApp IsNot Nothing Then
                   ' Each step from here looks only at direct children. It walks EXCEL2 pane,
                   ' Ribbon toolbar, MsoWorkPane, NUIPane, NetUIHWNDElement and NetUInetpane down
                   ' to the Quick Access Toolbar. If any level is missing, xlRibbon becomes
                   ' Nothing and the remaining steps are skipped.
                   xlCollection = GetChildren(xlExcelApp, Nothing, "EXCEL2", ControlType.Pane)
               End If
               If xlCollection IsNot Nothing Then
                   ' The first EXCEL2 pane that holds the Ribbon toolbar is used.
                   For Each xlPane As AutomationElement In xlCollection
                       xlRibbon = GetChild(xlPane, "Ribbon", "MsoCommandBar", ControlType.ToolBar)
                       If xlRibbon IsNot Nothing Then
                           Exit For
                       End If
                   Next
               End If
               If xlRibbon IsNot Nothing Then
                   xlRibbon = GetChild(xlRibbon, "Ribbon", "MsoWorkPane", ControlType.Pane)
               End If
               If xlRibbon IsNot Nothing Then
                   xlRibbon = GetChild(xlRibbon, Nothing, "NUIPane", ControlType.Pane)
               End If
               If xlRibbon IsNot Nothing Then
                   xlRibbon = GetChild(xlRibbon, Nothing, "NetUIHWNDElement", ControlType.Pane)
               End If
               If xlRibbon IsNot Nothing Then
                   xlRibbon = GetChild(xlRibbon, "Ribbon", "NetUInetpane", ControlType.Pane)
               End If
               ' Toolbar and button names differ by Excel's UI language, so they are looked up for
               ' the language reported by ApplicationManager.
               Dim QATName As String = Tools.ResourceManager.GetQatName(My.Component.ApplicationManager.GetUILanguage)
               If xlRibbon IsNot Nothing Then
                   xlRibbon = GetChild(xlRibbon, QATName, "NetUIElement", ControlType.ToolBar)
               End If

               Dim qatUndo As String = Tools.ResourceManager.GetQatUndo(My.Component.ApplicationManager.GetUILanguage)
               undoBtn = Nothing
               If xlRibbon IsNot Nothing Then
                   ' A split button with the localized undo name is tried first, then a plain
                   ' button with the same name.
                   undoBtn = GetChild(xlRibbon, qatUndo, "NetUISplitButtonAnchor", ControlType.SplitButton)
                   If undoBtn Is Nothing Then
                       undoBtn = GetChild(xlRibbon, qatUndo, "NetUIRibbonButton", ControlType.Button)
                       ' A plain button has no list to open, so its help text decides. It must
                       ' contain either the localized cannot-undo text or the localized
                       ' last-action text; otherwise the warning is returned. Both Contains calls
                       ' run because And does not short-circuit.
                       If undoBtn IsNot Nothing AndAlso (Not undoBtn.Current.HelpText.Contains(Tools.ResourceManager.GetQatCantUndo(My.Component.ApplicationManager.GetUILanguage)) And _
                           Not undoBtn.Current.HelpText.Contains(Tools.ResourceManager.GetQatLastAction(My.Component.ApplicationManager.GetUILanguage))) Then
                           Return New ReadyState(ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, message)
                       End If
                   End If
               End If
               If undoBtn IsNot Nothing Then
                   ' The drop-down part of the split button is a menu-item child with the same
                   ' name. It is only found under the split button, so the plain-button path
                   ' leaves listItem Nothing.
                   listItem = GetChild(undoBtn, qatUndo, "NetUIRibbonButton", ControlType.MenuItem)
               End If

               If listItem IsNot Nothing Then
                   ' Expanding the drop-down makes the undo history entries appear in the
                   ' automation tree so they can be counted.
                   CType(listItem.GetCurrentPattern(ExpandCollapsePattern.Pattern), ExpandCollapsePattern).Expand()
                   ' List items are searched among all descendants of undoBtn, not just the menu
                   ' item. Exactly one entry has its name copied into current.
                   coll = undoBtn.FindAll(TreeScope.Descendants, New PropertyCondition(AutomationElement.ControlTypeProperty, ControlType.ListItem))
                   If coll IsNot Nothing AndAlso coll.Count = 1 Then
                       current = coll(0).Current.Name
                   End If
                   ' Collapsed again right after reading so the drop-down does not stay open over
                   ' the workbook.
                   CType(listItem.GetCurrentPattern(ExpandCollapsePattern.Pattern), ExpandCollapsePattern).Collapse()
               End If

               ' More than one pending action, or a single action whose name differs from the
               ' localized last-action label, returns the warning. Zero entries, or coll still
               ' Nothing because the toolbar or split button was not reached, falls through to Ok.
               If coll IsNot Nothing Then
                   If coll.Count > 1 Then
                       TraceHelp.FinTrace(Me.GetType.ToString, "ModifiedWorkbook", "ShowDialogAndStartAgain")
                       Return New ReadyState(ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, message)
                   ElseIf coll.Count = 1 AndAlso current <> Tools.ResourceManager.GetQatLastAction(My.Component.ApplicationManager.GetUILanguage) Then
                       TraceHelp.FinTrace(Me.GetType.ToString, "ModifiedWorkbook", "ShowDialogAndStartAgain")
                       Return New ReadyState(ReadyState.EnuReadyState.ShowMessageAndStartPreTestAgain, message)
                   End If
               End If
               TraceHelp.FinTrace(Me.GetType.ToString, "ModifiedWorkbook", "Ok")

               Return New ReadyState(ReadyState.EnuReadyState.Ok)

           Catch WinAppEx As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "ModifiedWorkbook")
               Throw
           Catch ex As Exception
               ' Wrapped with the ModifiedWorkbook number. PreTest then rethrows it unchanged
               ' because it is already a WindowsApplicationException.
               Dim basEx As _
                   New WindowsApplicationException("Une erreur est survenue durant la vérification de la modification du classeur", ex)
               basEx.ErrorNumber = enuExceptionNumber.AU4x8106_ModifiedWorkbook_Error
               Trace.TraceError("Error : " & basEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "ModifiedWorkbook")
               Throw basEx
           End Try
       End Function

       ''' <summary>
       ''' Get a window by name.
       ''' </summary>
       ''' <param name="root"></param>
       ''' <param name="type"></param>
       ''' <param name="name"></param>
       ''' <returns></returns>
       Private Function GetWindowByName(ByVal root As AutomationElement, ByVal type As System.Windows.Automation.ControlType, _
                                        ByVal name As String) As AutomationElement

           ' Searches all descendants of root, not only direct children, and returns the first
           ' element whose name and control type both match exactly, or Nothing.
           Dim propCondition As Condition = New PropertyCondition(AutomationElement.NameProperty, name)
           Dim typeCondition As Condition = New PropertyCondition(AutomationElement.ControlTypeProperty, type)

           Dim converterAndCondition As New AndCondition(typeCondition, propCondition)
           Return root.FindFirst(TreeScope.Descendants, converterAndCondition)

       End Function

       ''' <summary>
       ''' Get a child.
       ''' </summary>
       ''' <param name="root"></param>
       ''' <param name="name"></param>
       ''' <param name="className"></param>
       ''' <param name="type"></param>
       ''' <returns></returns>
       Private Function GetChild(ByVal root As AutomationElement, ByVal name As String, _
                                 ByVal className As String, ByVal type As ControlType) As AutomationElement
           Dim namecodition As Condition = Nothing
           Dim converterAndCondition As AndCondition = Nothing

           ' A Nothing name drops the name test so any name matches, while class name and control
           ' type are always required.
           If name IsNot Nothing Then
               namecodition = New PropertyCondition(AutomationElement.NameProperty, name)
           End If
           Dim classCondition As Condition = New PropertyCondition(AutomationElement.ClassNameProperty, className)
           Dim typeCondition As Condition = New PropertyCondition(AutomationElement.ControlTypeProperty, type)

           If name IsNot Nothing Then
               converterAndCondition = New AndCondition(namecodition, classCondition, typeCondition)
           Else
               converterAndCondition = New AndCondition(classCondition, typeCondition)

           End If
           ' Only direct children of root are searched; the first match is returned, or Nothing
           ' when none matches, which callers test before going deeper.
           Return root.FindFirst(TreeScope.Children, converterAndCondition)
       End Function

       ''' <summary>
       ''' Get children.
       ''' </summary>
       ''' <param name="root"></param>
       ''' <param name="name"></param>
       ''' <param name="className"></param>
       ''' <param name="type"></param>
       ''' <returns></returns>
       Private Function GetChildren(ByVal root As AutomationElement, ByVal name As String, _
                                    ByVal className As String, ByVal type As ControlType) As AutomationElementCollection
           Dim namecodition As Condition = Nothing
           Dim converterAndCondition As AndCondition = Nothing

           ' Same conditions as GetChild: the name test applies only when a name is given.
           If name IsNot Nothing Then
               namecodition = New PropertyCondition(AutomationElement.NameProperty, name)
           End If
           Dim classCondition As Condition = New PropertyCondition(AutomationElement.ClassNameProperty, className)
           Dim typeCondition As Condition = New PropertyCondition(AutomationElement.ControlTypeProperty, type)

           If name IsNot Nothing Then
               converterAndCondition = New AndCondition(namecodition, classCondition, typeCondition)
           Else
               converterAndCondition = New AndCondition(classCondition, typeCondition)

           End If
           ' Returns every matching direct child. FindAll gives an empty collection rather than
           ' Nothing when none match, so a loop over Count then runs zero times.
           Return root.FindAll(TreeScope.Children, converterAndCondition)
       End Function

End Class
