' Grades one Excel exercise by fonts, using overrides that pass state forward and so must run in
' the order PreInit, Init, InitComplete, PreTest, Test, TestComplete. PreInit prepares the Excel
' application and stores the user's settings in userParameters. Init copies the exercise workbook
' into the working folder and opens the copy, which InitComplete then reads as the active
' workbook. InitComplete places comments and active cells, records sheet count and names in
' workbookManager, and saves. PreTest checks the workbook against that recorded state before Test
' scores the fonts of A1, B1 and A2, and TestComplete closes workbooks and restores the saved
' settings.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Friend Class AU4x6117 : Inherits AssignedUnitModel

#Region "Declarations"

' DECLARATION DE VARIABLE GLOBALES TRACE
Private Enum enuExceptionNumber As Integer
    ''' <summary>
    ''' Each value is assigned to ErrorNumber on the WindowsApplicationException wrapped in the
    ''' method of the same name, so a logged number identifies the phase that failed.
    ''' </summary>
    AU4x6117_PreInit_Error = 12360429
    AU4x6117_Init_Error = 12360430
    AU4x6117_InitComplete_Error = 12360431
    AU4x6117_PreTest_Error = 12360432
    AU4x6117_Test_Error = 12360433
    AU4x6117_TestComplete_Error = 12360434
    AU4x6117_ModifyFontSize_Error = 12360443
End Enum


' DECLARATION DES VARIABLES SPECIFIQUES A L'UNITE
Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.UserParameters
''' <summary>
''' Created with the instance and shared across phases: InitComplete adds comment cells, active
''' cells, the sheet count and sheet names, and PreTest hands those same values to its checks.
''' </summary>
Private workbookManager As TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.WorkbookManager = New TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.WorkbookManager()

#End Region

#Region "Public Override Properties"

Public Overrides ReadOnly Property Guid() As System.Guid
    Get

    End Get
End Property

''' <summary>
'''  Propriété permettant de cacher Paths hérité de AssignedUnitModel pour utiliser la propriété du composant
''' </summary>
Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
    Get
        ' Because the property is Shadows rather than Overrides, code in this class sees the
        ' component's Paths type, while a caller holding an AssignedUnitModel reference reaches
        ' the base member instead; both accessors here go through pioPaths.
        Return pioPaths
    End Get
    Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
        pioPaths = value
    End Set
End Property

#End Region

#Region "Public Override Method"

Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

    ' Every exit path, including early returns and both catch blocks, calls FinTrace, so each
    ' DebutTrace is paired with exactly one end trace.
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
    Try
        ' A failed application check is returned unchanged and no Excel setup runs, so
        ' userParameters stays unset for this instance.
        Dim oReadyState1 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
        If oReadyState1.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return oReadyState1
        End If

        ' The settings captured after the common tasks are kept in userParameters and handed to
        ' RestoreUserParameters in TestComplete, so PreInit must complete before TestComplete on
        ' the same instance.
        Dim strAppname As String = Resources.ApplicationProcessName
        Dim oAU101 As My.Component.PreInit.AU101 = Nothing

        'Mise sous silence des fenêtres modales, création de l'objet application, réglage des paramètres sur plusieurs composants, réglage des time out
        My.Component.PreInit.CommonTasks(strAppname, oAU101)

        'Récupération des paramétrages standard de l'utilisateur
        userParameters = My.Component.PreInit.SaveUserParameters()

    Catch ex1 As WindowsApplicationException
        ' A WindowsApplicationException raised by a helper is rethrown with Throw, keeping its own
        ' error number and stack trace; only other exception types are wrapped below.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Throw

    Catch ex As Exception
        ' Wrapping tags the failure with the PreInit number and logs the whole exception chain
        ' through Trace.TraceError before it is thrown.
        Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
        ex2.ErrorNumber = AU4x6117.enuExceptionNumber.AU4x6117_PreInit_Error
        Trace.TraceError("Error : " & ex2.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Throw ex2
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    ' On success the base class result is returned, so the base decides the final ready state.
    Return MyBase.PreInit
End Function

Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
    Dim objFiles As Client.Plugin.Base.Component.FileInfos
    Dim objFolders As Client.Plugin.Base.Component.FolderInfos
    Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
    Try
        'pré-remplissage du dossier DOCUSER
        objFolders = New Client.Plugin.Base.Component.FolderInfos()
        ' The workbook opened below is the copy written into the working folder, not the file in
        ' SourceFilePath.
        objFolders.SourceFolder = Paths.SourceFilePath
        objFolders.DestinationFolder = Paths.WorkingFolder(Resources)

        ' Only one source and destination pair is copied; the File_DestinationName_1 key is read
        ' again when opening the copy and in PreTest to find it, so all these uses must name the
        ' same file.
        objFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
        objFolders.FileInfosList.Add(objFiles)
        Client.Plugin.Base.Component.FileSystem.FileCopy(objFolders)

        ' The path passed to Open is built from the working folder and the destination name,
        ' matching where FileCopy placed the copy.
        oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

        ' The cast to _Workbook is the usual way to call Activate through Excel interop, since
        ' Workbook exposes Activate both as a method and as an event.
        CType(oWorkbook, Microsoft.Office.Interop.Excel._Workbook).Activate()

        If oWorkbook IsNot Nothing Then
            ' After Activate, ActiveWindow is this workbook's window, so the copy is shown
            ' maximized.
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
        End If

        'Appel des tâches finales du composant Init : Mise en attente, sélection de cellule, remise des paramétres standard 
        My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Resources))

    Catch ex1 As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Throw
    Catch ex As Exception
        Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
        ex2.ErrorNumber = AU4x6117.enuExceptionNumber.AU4x6117_Init_Error
        Trace.TraceError("Error : " & ex2.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Throw ex2
    Finally
        ' Clearing the locals only drops .NET references; no Marshal.ReleaseComObject call is
        ' made, so the COM objects are released when the runtime collects their wrappers.
        oWorkbook = Nothing
        objFiles = Nothing
        objFolders = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    Return MyBase.Init
End Function

Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
    Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
    Try

        'Récupération de l'objet workbook correspondant au fichier source
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Affecte les données des cellules en commentaire
        With workbookManager.CommentCells
            ' Both pairs use D11, with keys 1 and 2; the same CommentCells list is later given to
            ' PreTest.IsCommentOK, so any pair added here is both created now and checked later.
            .Add(New KeyValuePair(Of System.Int32, String)(1, "D11"))
            .Add(New KeyValuePair(Of System.Int32, String)(2, "D11"))
        End With
        My.Component.InitComplete.CreateComment(Resources, oWorkbook, workbookManager.CommentCells)

        With workbookManager.ActiveCells
            ' ActiveCells receives A1 under key 2 first and key 1 second, and the list is passed
            ' to ActiveCell in that order.
            .Add(New KeyValuePair(Of System.Int32, String)(2, "A1"))
            .Add(New KeyValuePair(Of System.Int32, String)(1, "A1"))
        End With
        My.Component.InitComplete.ActiveCell(Resources, oWorkbook, workbookManager.ActiveCells)

        'Récupère le nombre de feuilles du classeur
        workbookManager.SheetsCount = oWorkbook.Sheets.Count

        'Récupère le nom de chaque feuille et alimente une ListArray
        Dim rank As Int32
        ' Sheets in Excel interop are indexed from 1, so the loop runs from 1 to Count; with three
        ' sheets, SheetsCount becomes 3 and SheetsNames gets three names in tab order, the
        ' baseline later passed to IsSheetNumberOK and IsSheetsNameOK.
        For rank = 1 To oWorkbook.Sheets.Count
            ' Sheets returns Object, so it is cast to Worksheet and then to _Worksheet to read
            ' Name; a chart sheet fails the cast and the error surfaces as the InitComplete error.
            workbookManager.SheetsNames.Add(CType(CType(oWorkbook.Sheets(rank), Microsoft.Office.Interop.Excel.Worksheet), Microsoft.Office.Interop.Excel._Worksheet).Name)
        Next rank

        'Sauvegarde le worbook 
        My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

    Catch ex1 As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Throw
    Catch ex As Exception
        Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
        ex2.ErrorNumber = AU4x6117.enuExceptionNumber.AU4x6117_InitComplete_Error
        Trace.TraceError("Error : " & ex2.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Throw ex2
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete
End Function


Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
    Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
    Try
        ' The checks run in a fixed order and the first state other than Ok is returned unchanged,
        ' so each later check can assume the earlier ones passed.
        Dim oReadyState1 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
        If oReadyState1.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return oReadyState1
        End If

        ' Excel is brought forward before the edit-mode check and before any workbook is read.
        My.Component.ApplicationManager.Activate()

        'Vérifie qu'on est pas en mode modif sur une cellule si c'est le cas on stop
        Dim objReadystatetmp As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.IsInEditMode(Resources)
        If objReadystatetmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return objReadystatetmp
        End If

        'Récupère le classeur actuel
        Dim objReadyst As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
        ' oWorkbook is still Nothing before GetWorkBook and the checks below use it, so it has to
        ' come from that call, which is given the working file path and Paths.
        If objReadyst.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return objReadyst
        End If

        ' This check works from the destination file name rather than the oWorkbook reference.
        Dim oReadyState2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
        If oReadyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return oReadyState2
        End If

        'Vérifie que le classeur est actif
        Dim oReadyState3 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
        If oReadyState3.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return oReadyState3
        End If

        'Vérifie la quantité de feuilles
        Dim oReadyState4 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook, workbookManager.SheetsCount)
        ' IsSheetNumberOK receives the SheetsCount recorded by InitComplete as its reference
        ' value, and IsSheetsNameOK the recorded names.
        If oReadyState4.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return oReadyState4
        End If

        'Vérifie les noms de feuilles
        Dim oReadyState5 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook, workbookManager.SheetsNames)
        If oReadyState5.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return oReadyState5
        End If

        'Vérifie que l'onglet sur lequel on se trouve est actif
        Dim oReadyState6 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.IsSheetActive(Resources, CType(oWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
        If oReadyState6.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return oReadyState6
        End If

        'Vérifie que les commentaires sont renseignés
        Dim oReadyState7 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, workbookManager.CommentCells)
        If oReadyState7.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return oReadyState7
        End If

        'Vérifie que la cellule ou se trouve le curseur est vide
        Dim oReadyState8 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.IsEmptyCell(Resources, CType(oWorkbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet), New String() {"A1"})
        ' Unlike the previous check, this one receives the active sheet, along with the single
        ' address A1.
        If oReadyState8.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return oReadyState8
        End If

    Catch ex1 As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Throw
    Catch ex As Exception
        Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
        ex2.ErrorNumber = AU4x6117.enuExceptionNumber.AU4x6117_PreTest_Error
        Trace.TraceError("Error : " & ex2.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Throw ex2
    Finally
        oWorkbook = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
    ' When all eight checks return Ok, the base PreTest result is returned.
    Return MyBase.PreTest

End Function


Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
    Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
    Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

    ' result is replaced on entry, so the caller receives a fresh Result even when an exception is
    ' thrown further down.
    result = New Client.Plugin.Interfaces.AssignedUnit.Result

    TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

    Try
        ' The workbook and sheet graded are the active workbook and its first worksheet, not a
        ' workbook looked up again by path.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        worksheet = CType(oWorkbook.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)
        range = worksheet.Range("A1")


        'Vérification de la police de la cellule A1
        If (range.Font.Name Is System.DBNull.Value OrElse range.Font.Name.ToString = "Century Gothic") Then
            ' The three checks are ordered and the first match sets score 0 with its message; A1
            ' fails here while its font is still Century Gothic or is DBNull, which Excel returns
            ' for a range with mixed fonts.
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
            ' Every graded outcome, pass or fail, returns an Ok ready state; only exceptions leave
            ' the method without one.
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        End If

        'erreur dans la teille de la police de la cellule A1
        If (range.Font.Size Is System.DBNull.Value OrElse range.Font.Size.ToString = "11") Then
            ' Font.Size is compared as text, so only exactly "11" matches here; a size of 11.5
            ' gives "11.5" and passes this step.
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_B")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        End If

        'Erreur dans la police ou la taille de la police des cellules B1 et A2
        If (ModifyFontSize(worksheet, New String() {"B1", "A2"}) = True) Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_C")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        End If

        ' Example: A1 in Arial 14 with B1 and A2 in Century Gothic 11 clears all three checks and
        ' scores 100.
        result.Score = 100
        result.Message = Resources.HtmlWellDone

    Catch ex1 As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Throw
    Catch ex As Exception
        Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex)
        ex2.ErrorNumber = AU4x6117.enuExceptionNumber.AU4x6117_Test_Error
        Trace.TraceError("Error : " & ex2.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Throw ex2
    Finally
        oWorkbook = Nothing
        worksheet = Nothing
        range = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

End Function

Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
    Try
        ' A state other than Ok from CommonTasks ends the phase before the edit-mode check and
        ' before any of the closing steps below.
        Dim oReadyState1 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

        If oReadyState1.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            ' Only the None state also closes the files in the Jalralor
            ' folders before returning. If that close fails, its state replaces the original
            ' one.
            If oReadyState1.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                Dim oReadyState2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

                If oReadyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return oReadyState2
                End If
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return oReadyState1
        End If

        'Vérifie qu'on est pas en mode modif sur une cellule si c'est le cas on stop
        Dim objReadystatetmp As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.IsInEditMode(Resources)
        ' While a cell is being edited, the phase stops before closing anything, so the workbooks
        ' stay open and user settings are not restored.
        If objReadystatetmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return objReadystatetmp
        End If

        'Avant de fermer Excel on ferme le classeur chargé 
        My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
        'Ferme les fichiers ouvert par l'utilisateur
        Dim objReadyState3 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

        ' The working file is closed before CloseOtherFiles; if CloseOtherFiles fails, neither
        ' RestoreUserParameters nor the Jalralor close runs.
        If objReadyState3.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return objReadyState3
        End If

        'Restauration des paramétrages standard de l'utilisateur
        My.Component.TestComplete.RestoreUserParameters(userParameters)

        'Ferme tous les fichiers ouvert dans les dossiers Jalralor
        Dim oReadyState4 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

        ' User settings are restored from the values PreInit stored on this instance before the
        ' Jalralor folders are closed, and a failed close is returned as the phase state.
        If oReadyState4.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return oReadyState4
        End If

    Catch ex1 As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Throw
    Catch ex As Exception
        Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
        ex2.ErrorNumber = AU4x6117.enuExceptionNumber.AU4x6117_TestComplete_Error
        Trace.TraceError("Error : " & ex2.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Throw ex2
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
    ' When every step succeeds, the base TestComplete result is returned.
    Return MyBase.TestComplete
End Function

#End Region

#Region "Private Method"

''' <summary>
''' Scans each address in refRange and each cell inside it, returning True at the first cell whose
''' font name or size is DBNull or differs from Century Gothic and "11"; it returns False when every
''' cell matches, and also for an empty array.
''' </summary>
Private Function ModifyFontSize(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal refRange() As String) As Boolean
    Dim mycells As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing
    TraceHelp.DebutTrace(Me.GetType.ToString, "ModifyFontSize")

    Try
        Dim strRanges As String
        For Each strRanges In refRange
            mycells = CType(sheet, Microsoft.Office.Interop.Excel.Worksheet).Range(strRanges)
            For Each cell In mycells
                ' A DBNull name or size means mixed formatting within the cell and counts as a
                ' mismatch; Or evaluates both sides, which is harmless here.
                If (cell.Font.Name Is System.DBNull.Value Or cell.Font.Size Is System.DBNull.Value) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ModifyFontSize", "True")
                    Return True
                End If
                ' Example: B1 in Century Gothic 12 gives "12" <> "11", so the method returns True
                ' and Test reports Html_Response_C.
                If (cell.Font.Name.ToString <> "Century Gothic" Or cell.Font.Size.ToString <> "11") Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ModifyFontSize", "True")
                    Return True
                End If
            Next
        Next

    Catch ex1 As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType.ToString, "ModifyFontSize")
        Throw
    Catch ex As Exception
        ' Wrapped with the ModifyFontSize number; Test's first catch then rethrows it unchanged,
        ' so the logged number points to this method rather than to Test.
        Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la vérification de la police et taille de la plage de cellules" & Me.GetType.ToString, ex)
        ex2.ErrorNumber = AU4x6117.enuExceptionNumber.AU4x6117_ModifyFontSize_Error
        Trace.TraceError("Error : " & ex2.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "ModifyFontSize")
        Throw ex2
    Finally
        mycells = Nothing
        cell = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "ModifyFontSize", "False")
    Return False
End Function


#End Region


End Class
