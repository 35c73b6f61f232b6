' Runs one Excel exercise through the AssignedUnitModel lifecycle on one instance, in phase order.
' PreInit validates the environment and saves the user's settings. Init copies the source workbook
' into the working folder and opens it maximized. InitComplete marks the workbook, records its
' sheet count and names in the shared workbookManager and saves it. PreTest confirms the same
' workbook is still usable and structurally unchanged, Test grades the formula in D91 of the first
' sheet's table, and TestComplete closes files and restores the saved settings. Each phase returns
' a ReadyState, stops at the first non-Ok state, and wraps unexpected exceptions with a
' phase-specific number.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component
Imports Microsoft.Office.Interop.Excel
''' <summary>
''' Classe de base pour une unité affectée.
''' </summary>
''' <remarks>
'''     <list type="table">
'''     <listheader>
'''         <term>Release</term>
'''         <description>V2011</description>
'''     </listheader>
'''     <item>
'''         <term>08/08/2011
'''         </term>
'''         <description>Création</description>
'''     </item>
''' </list>
''' </remarks>
Friend Class AU4x6604
    Inherits AssignedUnitModel

#Region "Membres privés"

    ''' <summary>
    ''' Filled by PreInit through SaveUserParameters and handed back to RestoreUserParameters in
    ''' TestComplete. It stays Nothing when PreInit returns early on a non-Ok state, because the
    ''' save comes after that check.
    ''' </summary>
    Dim userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' State shared between phases. InitComplete stores the comment cell, the active cell, the
    ''' sheet count and the sheet names of the freshly opened workbook, and PreTest checks the
    ''' workbook against those values. It is created with the instance and set to Nothing only at
    ''' the end of a TestComplete that gets through.
    ''' </summary>
    Dim workbookManager As New TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.WorkbookManager
#End Region

#Region "Propriétés"

    ''' <summary>
    ''' GUID de la classe
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    '''     <list type="table">
    '''     <listheader>
    '''         <term>Release</term>
    '''         <description>V2011</description>
    '''     </listheader>
    '''     <item>
    '''         <term>08/08/2011
    '''         </term>
    '''         <description>Création</description>
    '''     </item>
    ''' </list>
    ''' </remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Retourne ou modifie la classe de gestion des chemins
    ''' </summary>
    ''' <value>Classe de gestion des chemins</value>
    ''' <returns>Classe de gestion des chemins</returns>
    ''' <remarks>
    '''     <list type="table">
    '''     <listheader>
    '''         <term>Release</term>
    '''         <description>V2011</description>
    '''     </listheader>
    '''     <item>
    '''         <term>08/08/2011
    '''         </term>
    '''         <description>Création</description>
    '''     </item>
    ''' </list>
    ''' </remarks>
    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
        Get
            ' Reads and writes pioPaths. Init, PreTest and TestComplete reach the source, working
            ' and template folders through this property.
            Return pioPaths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Pré initialisation de la classe
    ''' </summary>
    ''' <remarks>
    '''     <list type="table">
    '''     <listheader>
    '''         <term>Release</term>
    '''         <description>V2011</description>
    '''     </listheader>
    '''     <item>
    '''         <term>08/08/2011
    '''         </term>
    '''         <description>Création</description>
    '''     </item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every phase brackets its work with DebutTrace and FinTrace. Each exit path, including
        ' early returns and both catches, calls FinTrace itself so the pair stays matched.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim objReadyState As AssignedUnit.ReadyState
        Try
            ' Validation de l'environnement d'execution
            objReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' An invalid application stops here, before the ribbon tasks run and before the user
            ' parameters are saved.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            Dim processName As String = Resources.ApplicationProcessName
            ' Classe de manipulation du ruban
            Dim objAU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, objAU101)

            '' Sauvegarde des parametres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch appEx As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the application type are rethrown with a bare Throw, which
            ' keeps their stack and error number; only the trace is closed here. Every phase below
            ' follows the same two-catch pattern.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped, tagged with this phase's value from
            ' enuExceptionNumber, logged through Trace.TraceError and rethrown. Callers therefore
            ' see only WindowsApplicationException from inside the Try block.
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6604_PreInit_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base implementation's ReadyState becomes the result; the early return
        ' above bypasses it.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <remarks>
    '''     <list type="table">
    '''     <listheader>
    '''         <term>Release</term>
    '''         <description>V2011</description>
    '''     </listheader>
    '''     <item>
    '''         <term>08/08/2011
    '''         </term>
    '''         <description>Création</description>
    '''     </item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Tableau de dossier - fichier
        Dim objSourceFolder As Client.Plugin.Base.Component.FolderInfos

        ' Fichier d'initialisation
        Dim objFileInfo As Client.Plugin.Base.Component.FileInfos

        ' Declared before the Try so that the Finally block can clear it whatever happens.
        Dim wkbWorkBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Instanciation d'un tableau de dossier - fichier
            objSourceFolder = New Client.Plugin.Base.Component.FolderInfos

            ' Remplissage du dossier avec les dossiers necessaires ajouter
            objSourceFolder.SourceFolder = Paths.SourceFilePath
            ' The destination folder from Paths(Resources) is the working folder. The same call
            ' later supplies FinalTasks once the workbook is open.
            objSourceFolder.DestinationFolder = Paths(Resources)

            ' Copie des fichiers vers le dossier de travail
            objFileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one source and destination pair is queued, so FileCopy copies that single file
            ' from SourceFilePath into the working folder. The destination name
            ' File_DestinationName_1 is also what Workbooks.Open and PreTest use to find the
            ' working file.
            objSourceFolder.FileInfosList.Add(objFileInfo)
            Client.Plugin.Base.Component.FileSystem.FileCopy(objSourceFolder)

            ' Ouverture du classeur
            wkbWorkBook = ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Verifier que le classeur est bien ouvert
            wkbWorkBook.Activate()
            If Not wkbWorkBook Is Nothing Then
                ' Maximizes the active window, which after Activate belongs to the workbook just
                ' opened.
                ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Taches de fin d initialisation
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch appEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6604_Init_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appEx

        Finally
            ' Only the local references are dropped. The workbook is not closed, so it stays open
            ' in Excel for the following phases.
            wkbWorkBook = Nothing
            objFileInfo = Nothing
            objSourceFolder = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete de la classe
    ''' </summary>
    ''' <remarks>
    '''     <list type="table">
    '''     <listheader>
    '''         <term>Release</term>
    '''         <description>V2011</description>
    '''     </listheader>
    '''     <item>
    '''         <term>08/08/2011
    '''         </term>
    '''         <description>Création</description>
    '''     </item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim wkbWorkBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Works on whatever workbook is active, which is normally the one Init has just opened
            ' and activated. If another workbook were active, its sheets would be recorded and it
            ' would be the one saved.
            wkbWorkBook = ApplicationManager.Application.ActiveWorkbook
            Dim intSheetIndex As Integer

            ' Each KeyValuePair pairs a sheet number with a cell address, here sheet 1 and D91.
            ' CreateComment works from this list, and PreTest later looks for a comment in D91 or
            ' D92.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D91"))
            My.Component.InitComplete.CreateComment(Resources, wkbWorkBook, workbookManager.CommentCells)

            ' Same sheet-and-address pairing for the cell handed to ActiveCell: A1 on sheet 1.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, wkbWorkBook, workbookManager.ActiveCells)

            ' SheetsCount and SheetsNames are the reference values PreTest compares against, so
            ' they are captured here from the freshly copied workbook. Names are added in sheet
            ' order starting at index 1, because Excel collections are 1-based. The list is not
            ' cleared first, so another call would add every name again.
            workbookManager.SheetsCount = wkbWorkBook.Sheets.Count

            For intSheetIndex = 1 To wkbWorkBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(wkbWorkBook.Sheets(intSheetIndex), Worksheet).Name)
            Next

            ' Saving writes the comment and selection into the working file on disk.
            ApplicationManager.Application.ActiveWorkbook.Save()


        Catch appEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6604_InitComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appEx

        Finally
            wkbWorkBook = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' PreTest de la classe
    ''' </summary>
    ''' <remarks>
    '''     <list type="table">
    '''     <listheader>
    '''         <term>Release</term>
    '''         <description>V2011</description>
    '''     </listheader>
    '''     <item>
    '''         <term>08/08/2011
    '''         </term>
    '''         <description>Création</description>
    '''     </item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' The two comment results are kept separate, one for D91 and one for D92, so they can be
        ' combined further down.
        Dim objReadyState, objRdyStCmnts, objRsCmntsWithoutTitle As AssignedUnit.ReadyState
        Dim wkbWorkBook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Checks run from general to specific: common tasks, focus, edit mode, workbook
            ' handle, visibility, activation, sheet count, sheet names, comments, table layout and
            ' table count. The first non-Ok ReadyState is returned unchanged.
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'S'assurer que l'application a le focus
            ApplicationManager.Activate()

            'S'assurer que l'application n'est pas en mode édition
            objReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'récupère le handle du classeur
            objReadyState = My.Component.PreTest.GetWorkBook(Resources, wkbWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            ' GetWorkBook fills wkbWorkBook from the working-file path built the same way as in
            ' Init; every later check uses that handle.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'S'assurer que le classeur n'est pas masqué
            objReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'S'assurer que le classeur est selectionné dans l'arborescence
            objReadyState = My.Component.PreTest.IsWorkBookActive(Resources, wkbWorkBook)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If


            'S'assurer que le classeur comporte suffisamment d'onglets
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, wkbWorkBook, workbookManager.SheetsCount)
            ' The count and names recorded by InitComplete are the expected values. A workbook
            ' whose sheets were added, removed or renamed since then is stopped here.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'S'assurer que le classeur comporte les onglets
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, wkbWorkBook, workbookManager.SheetsNames)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' CommentCells is cleared and refilled before each IsCommentOK call so that each check
            ' sees exactly one cell, first D91 and then D92.
            workbookManager.CommentCells.Clear()
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D91"))
            objRdyStCmnts = My.Component.PreTest.IsCommentOK(Resources, wkbWorkBook, workbookManager.CommentCells)
            workbookManager.CommentCells.Clear()
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D92"))
            objRsCmntsWithoutTitle = My.Component.PreTest.IsCommentOK(Resources, wkbWorkBook, workbookManager.CommentCells)
            ' The check fails only when both comment checks fail, so a comment in either D91 or
            ' D92 is accepted. In that case the D91 result is returned. And evaluates both sides,
            ' but both results were already computed above.
            If objRdyStCmnts.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok And objRsCmntsWithoutTitle.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objRdyStCmnts
            End If


            Dim ws As Worksheet = Nothing
            ' Sheet 1 is the sheet that both the table checks and the column D check below
            ' inspect.
            ws = wkbWorkBook.Sheets(1)

            ' ListObjects(1) is the first table on that sheet, and its header row must be visible;
            ' Test later reads the text of D1. If the sheet has no table, this indexer raises and
            ' the generic catch wraps the error as a PreTest error.
            If Not ws.ListObjects(1).ShowHeaders Then
                ' The warning is not shown here; it is returned inside the Ko ReadyState.
                Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Message = Resources.GetStringValue("General_Message_D")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, oMessageBoxContent)
            End If


            ' End(xlUp) from D500 moves up to the last filled cell in column D above it. Data
            ' ending at D91 gives 91 and passes, while a value left in D95 gives 95 and returns
            ' the same warning as the header check. Cells below row 500 are not looked at.
            If ws.Range("D500").End(XlDirection.xlUp).Row > 91 Then
                Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Message = Resources.GetStringValue("General_Message_D")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, oMessageBoxContent)
            End If

            ' This check runs after the ListObjects(1) accesses above, so it only ever sees a
            ' first sheet that has at least one table.
            objReadyState = My.Component.PreTest.IsListObjectsNumberOk(Resources, CType(wkbWorkBook.Sheets(1), Worksheet))
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch appEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6604_PreTest_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appEx

        Finally
            wkbWorkBook = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Only a run that passes every check reaches the base PreTest, whose ReadyState becomes
        ' the result.
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Test de la classe
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks>
    '''     <list type="table">
    '''     <listheader>
    '''         <term>Release</term>
    '''         <description>V2011</description>
    '''     </listheader>
    '''     <item>
    '''         <term>08/08/2011
    '''         </term>
    '''         <description>Création</description>
    '''     </item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Déclaration des objets qui seront utilisés dans le test de la classe
        Dim wkbWorkBook As Workbook = Nothing
        Dim wksWorkSheet As Worksheet = Nothing
        Dim listObject As ListObject = Nothing
        Dim rngCurrentCell As Range = Nothing
        ' Used only for ConvertListSeparator, and released in the Finally block.
        Dim commons As New TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.Common

        ' Initilisation du resultat.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Mise à jour des objects utilisés dans le test
        wkbWorkBook = ApplicationManager.Application.ActiveWorkbook
        ' The first table of sheet 1 and its cell D91 are what get graded. These lookups sit
        ' before the Try, so a failure here is not wrapped by the catches below.
        wksWorkSheet = wkbWorkBook.Sheets(1)
        listObject = wksWorkSheet.ListObjects(1)
        rngCurrentCell = wksWorkSheet.Range("D91")


        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            'Déclaration de la variable d'action utilisée dans cette classe
            Dim subFunctionString As String
            Dim rngStartCellText As String
            Dim expectedReferenceText As String
            Dim rngFormulaText As String

            ' The expected formula starts with "=", the name returned by GetSubtotalFunction for
            ' the thread language, "(109" and ";". The separator actually compared is whatever
            ' ConvertListSeparator returns for this text. The result is then lowercased.
            subFunctionString = "=" & ResourceManager.GetSubtotalFunction(ApplicationManager.GetThreadLanguage) & "(109;"

            subFunctionString = commons.ConvertListSeparator(subFunctionString).ToLower

            ' D1's text becomes the bracketed reference the formula must end with. If D1 is empty,
            ' Value is Nothing and ToString raises, which the generic catch turns into a Test
            ' error.
            rngStartCellText = wksWorkSheet.Range("D1").Value.ToString

            ' A leading or trailing space switches to the double-bracket form. After lowercasing,
            ' D1 = "Sales" gives "[sales])" and D1 = " Sales" gives "[[ sales]])".
            If rngStartCellText.StartsWith(" ") OrElse rngStartCellText.EndsWith(" ") Then
                expectedReferenceText = "[[" + rngStartCellText + "]])"

            Else
                expectedReferenceText = "[" + rngStartCellText + "])"

            End If
            expectedReferenceText = expectedReferenceText.ToLower

            ' Both the expected text and the cell formula are lowercased, so case differences in
            ' the function name or the reference are ignored.
            rngFormulaText = rngCurrentCell.Formula.ToString.ToLower

            ' The prefix is checked first, so a wrong function or function number is reported as
            ' response A even when the totals row is hidden too.
            If Not rngFormulaText.StartsWith(subFunctionString) Then
                ' A failed check still returns an Ok ReadyState. In this method the grade is
                ' carried only in result.Score and result.Message.
                result.Score = 0 'pourcentage de réussite
                'le contenu de la cellule n'est pas correct
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' With the right prefix, a hidden totals row gets response B before the whole formula
            ' is compared.
            If Not listObject.ShowTotals Then
                result.Score = 0 'pourcentage de réussite
                'la ligne des totaux n'est pas affichée
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Always true at this point, because the hidden-totals case has already returned; the
            ' exact comparison inside is the real check.
            If listObject.ShowTotals Then

                ' The whole lowercased formula must match exactly. If the name were SUBTOTAL and
                ' the separator stayed ";", the only accepted text would be
                ' "=subtotal(109;[sales])". Extra spaces, or a qualified reference such as
                ' Table1[Sales], fail with response A.
                If rngFormulaText <> (subFunctionString + expectedReferenceText) Then
                    result.Score = 0 'pourcentage de réussite
                    'le contenu de la cellule n'est pas correct
                    result.Message = Resources.GetStringValue("Html_Response_A")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Reached only when all three checks pass. Control then leaves the Try and returns Ok
            ' at the end of the method.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch appEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6604_Test_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appEx

        Finally
            ' Drops every local reference taken from Excel, on success and on failure alike.
            wkbWorkBook = Nothing
            wksWorkSheet = Nothing
            listObject = Nothing
            rngCurrentCell = Nothing
            commons = Nothing
        End Try
        ' The "Ok" tag marks the full-score path in the trace; failure paths end their trace with
        ' the response key instead.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' TestComplete de la classe
    ''' </summary>
    ''' <remarks>
    '''     <list type="table">
    '''     <listheader>
    '''         <term>Release</term>
    '''         <description>V2011</description>
    '''     </listheader>
    '''     <item>
    '''         <term>08/08/2011
    '''         </term>
    '''         <description>Création</description>
    '''     </item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' CommonTasks decides whether cleanup continues. A None state still closes every
            ' workbook in the working and template folders before returning None. Any other non-Ok
            ' state returns without that cleanup. If the closing itself fails, its state is
            ' returned instead of None.
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim cfieReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If cfieReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return cfieReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'S'assurer que l'application n'est pas en mode édition
            objReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Edit mode is checked again before any file is closed.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Closes the working file; this call's outcome is not checked before the next step.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' A failure here returns before RestoreUserParameters, so the user's settings are left
            ' as they are.
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Restauration des parametres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Fermer tous les classeurs ouverts dans les répertoires des unités affectées
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Final sweep over the working and template folders, after the user parameters are
            ' restored; this is the same call as in the None branch above.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch appEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim appEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6604_TestComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appEx

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Only a fully completed TestComplete reaches the base implementation, after
        ' workbookManager has been released.
        Return MyBase.TestComplete()

    End Function
#End Region

    ''' <summary>
    ''' Enumerateur énumérant les numéros des exceptions spécifiques à la
    ''' classe.
    ''' </summary>
    ''' <remarks>
    '''     <list type="table">
    '''     <listheader>
    '''         <term>Release</term>
    '''         <description>V2011</description>
    '''     </listheader>
    '''     <item>
    '''         <term>08/08/2011
    '''         </term>
    '''         <description>Création</description>
    '''     </item>
    ''' </list>
    ''' </remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's generic catch sets ErrorNumber from this enum. There is one consecutive
        ''' value per phase, so a logged number identifies which phase of this unit failed.
        ''' </summary>
        AU4x6604_PreInit_Error = 12360750
        AU4x6604_Init_Error = 12360751
        AU4x6604_InitComplete_Error = 12360752
        AU4x6604_PreTest_Error = 12360753
        AU4x6604_Test_Error = 12360754
        AU4x6604_TestComplete_Error = 12360755
    End Enum
End Class
