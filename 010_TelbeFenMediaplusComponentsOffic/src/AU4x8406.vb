' Runs one graded Excel exercise through the phases it overrides. PreInit checks the application
' and saves user settings. Init copies the source workbook into the working folder and opens it.
' InitComplete adds a comment, sets the active cell and records the sheets and the first chart's
' font as a baseline. PreTest checks the user's workbook against that baseline, Test scores the
' chart and TestComplete closes files and restores the settings. State passes between phases only
' through the instance fields, so the phases must run in that order on one instance. Each phase
' traces its start and end, lets WindowsApplicationException pass unchanged and wraps any other
' exception with its own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.type
Imports Word = Microsoft.Office.Interop.Word
Imports ExcelInterop = Microsoft.Office.Interop.Excel


''' <summary>
''' Classe "TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.AU4x8406".
''' </summary>
''' <remarks>
''' Modifications : 
'''     11/04/2011 :    AJOUT de la fonction "LabelOK".
''' </remarks>
Friend Class AU4x8406
    Inherits AssignedUnitModel

#Region "Declarations memebres de class"
    ''' <summary>
    ''' Filled by PreInit and handed to RestoreUserParameters in TestComplete, so both phases must
    ''' run on the same instance for the user's settings to be put back.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the reference snapshot taken in InitComplete (comment cells, active cells, sheet count
    ''' and sheet names) that PreTest later compares the workbook against. The lists are only
    ''' appended to, so running InitComplete twice on one instance would duplicate their entries.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Font size of the first chart's chart area as read in InitComplete. Test gives a score of 0
    ''' when the chart no longer has this size.
    ''' </summary>
    Private fontSizeChart As Double
    ''' <summary>
    ''' Font name captured alongside the size. Test compares it as a string with the current
    ''' chart-area font name.
    ''' </summary>
    Private fontChart As String
    ''' <summary>
    ''' Chart under test. PreTest passes it to IsChartOK, All4SeriesOK and LabelOK. Test reads it
    ''' directly and clears it in its Finally, so each Test needs a PreTest beforehand on the same
    ''' instance.
    ''' </summary>
    Private chart As ExcelInterop.Chart = Nothing
#End Region


#Region " Properties "


    ''' <summary>
    ''' Guid de l'unité d'affectation
    ''' </summary>
    ''' <remarks>Création</remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Retourne un objet contenant les informations sur les chemins des dossiers à utiliser.
    ''' </summary>
    ''' <remarks>Création</remarks>
    Protected Overloads Property Paths() As Component.Paths
        Get
            ' Casts the base class field to this component's own Paths type. A value of another
            ' reference type stored there would make this cast throw.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property


#End Region

#Region "Enum"

    ''' <summary>
    ''' Enumération des numéros d'erreur spécifiques à la classe "TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.AU4x8406"
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase wraps unexpected exceptions with its own number from this consecutive range,
        ''' so a logged error number identifies the phase that failed.
        ''' </summary>
        AU4x8406_PreInit_Error = 64510106
        AU4x8406_Init_Error = 64510107
        AU4x8406_InitComplete_Error = 64510108
        AU4x8406_PreTest_Error = 64510109
        AU4x8406_Test_Error = 64510110
        AU4x8406_TestComplete_Error = 64510111
        AU4x8406_LabelOK_Error = 64510112
    End Enum


#End Region


#Region "Phase de PREINITIALISATION : fonction Proprietes de la class qui override la class AssignedUnitModel."

    ''' <summary>
    ''' Méthode d'initialisation de la classe appelée lors de la pré-initialisation de la manipulation.
    ''' </summary>
    ''' <returns>Un objet ReadyState.</returns>
    ''' <remarks>
    ''' Modifications : Création + Modifications du PreInit
    ''' </remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace before leaving, so start and end traces stay paired
        ' whether the phase returns early, throws or completes.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim RS As Base.AssignedUnit.ReadyState
            ' The application check comes first. When it is not Ok, its ReadyState is returned
            ' unchanged and the common tasks and the saving of user parameters are skipped.
            RS = My.Component.PreInit.IsValidApplication(Me.Resources)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return RS
            End If

            '===> Nom de l'application sous UAC
            Dim strApplicationProcessName As String = Me.Resources.ApplicationProcessName

            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strApplicationProcessName, au101)

            ' Snapshot of the user's settings taken before the exercise starts; TestComplete
            ' restores it through this field.
            Me.userParameters = My.Component.PreInit.SaveUserParameters()


        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of the component's type pass through untouched, so their original
            ' error number survives; only other exceptions are wrapped below.
            Throw
        Catch exp As Exception
            Dim ErrorMessage As String = "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString
            Dim incapsuleException As New WindowsApplicationException(ErrorMessage, exp)
            ' The wrapper keeps the original exception as its inner exception and carries the
            ' PreInit number before it is logged and rethrown.
            incapsuleException.ErrorNumber = enuExceptionNumber.AU4x8406_PreInit_Error
            Trace.TraceError("Error : " & incapsuleException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw incapsuleException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The override's own checks passed, so the final ReadyState is whatever the base class
        ' returns.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Phase d'INITIALISATION : fonction Proprietes de la class qui override la class AssignedUnitModel."

    ''' <summary>
    ''' Méthode d'initialisation de la classe appelée lors de l'initialisation de la manipulation.
    ''' </summary>
    ''' <returns>Un objet ReadyState.</returns>
    ''' <remarks>
    ''' Modifications : Création + Modifications du PreInit + Ajout du FileCopy
    ''' </remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fileInfos As Base.Component.FileInfos

        Try
            '===> Déclaration des sources et destinations de copie de fichiers
            Dim fileInfo As New Base.Component.FolderInfos
            ' The file named by File_SourceName_1 in the source folder is copied, under the name
            ' File_DestinationName_1, into the folder computed from the resources. That copy is
            ' the working file opened next.
            fileInfo.SourceFolder = Me.Paths.SourceFilePath
            fileInfo.DestinationFolder = Me.Paths(Me.Resources)
            fileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fileInfo.FileInfosList.Add(fileInfos)

            Base.Component.FileSystem.FileCopy(fileInfo)

            '===> Ouverture du fichier
            Dim objWorkBook As ExcelInterop.Workbook
            ' Opens the copy by the same destination name, so the copy must have succeeded first.
            ' All optional Open arguments are left at Excel's defaults.
            objWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")), , , , , , , , , , , , , , )
            objWorkBook.Activate()

            If (objWorkBook IsNot Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' FinalTasks runs once the workbook is open and receives the same folder used as the
            ' copy destination.
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim ErrorMessage As String = "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString
            Dim incapsuleException As New WindowsApplicationException(ErrorMessage, exp)
            incapsuleException.ErrorNumber = enuExceptionNumber.AU4x8406_Init_Error
            Trace.TraceError("Error : " & incapsuleException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw incapsuleException
        Finally
            ' fileInfos is cleared on every path, including the path that wraps an exception.
            fileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "Phase d'INIT COMPLETE : fonction Proprietes de la class qui override la class AssignedUnitModel."

    ''' <summary>
    ''' Méthode d'initIalisation de la classe appelée lors de l'InitComplete de la manipulation.
    ''' </summary>
    ''' <returns>Un objet ReadyState.</returns>
    ''' <remarks>
    ''' Modifications :
    ''' 22/02/2014: Création + Sauvegarde du fichier
    ''' </remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Dim ObjWb As ExcelInterop.Workbook = Nothing
        Dim objChart As ExcelInterop.Chart = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Works on the active workbook, which Init has just opened and activated, so
            ' InitComplete must follow Init.
            ObjWb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Registers K9 under key 1 and has CreateComment act on the workbook with that list.
            ' PreTest later passes the same list to IsCommentOK.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            My.Component.InitComplete.CreateComment(Resources, ObjWb, workbookManager.CommentCells)
            ' G2 under key 1 is handed to ActiveCell for this workbook.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Resources, ObjWb, workbookManager.ActiveCells)
            ' The sheet count and each sheet's name, taken in order from index 1 because Excel
            ' collections are 1-based, become the reference for IsSheetNumberOK and
            ' IsSheetsNameOK. For example, a workbook of three sheets gives a count of 3 and three
            ' names.
            workbookManager.SheetsCount = ObjWb.Sheets.Count

            For i As Integer = 1 To ObjWb.Sheets.Count
                workbookManager.SheetsNames.Add(CType(ObjWb.Sheets.Item(i), ExcelInterop.Worksheet).Name)
            Next

            ' Takes the first chart object on the first sheet. A workbook with no chart object
            ' there makes this line throw, which ends with the InitComplete error number.
            objChart = CType(CType(CType(ObjWb.Sheets.Item(1), ExcelInterop.Worksheet).ChartObjects, ExcelInterop.ChartObjects).Item(1), ExcelInterop.ChartObject).Chart
            ' The chart-area font size and name are read here, before the user changes anything,
            ' so they form the baseline Test compares against.
            fontSizeChart = CDbl(objChart.ChartArea.Font.Size)
            fontChart = objChart.ChartArea.Font.Name.ToString

            ' Saves the workbook after the comment and active-cell changes, so the working file on
            ' disk holds them.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()


        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim ErrorMessage As String = "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString
            Dim incapsuleException As New WindowsApplicationException(ErrorMessage, exp)
            incapsuleException.ErrorNumber = enuExceptionNumber.AU4x8406_InitComplete_Error
            Trace.TraceError("Error : " & incapsuleException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw incapsuleException
        Finally
            ObjWb = Nothing
            objChart = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Phase de PRETEST : fonction Proprietes de la class qui override la class AssignedUnitModel."

    ''' <summary>
    ''' Méthode de pré test de la classe appelée lors de la vérification de la manipulation.
    ''' </summary>
    ''' <returns>Un objet ReadyState.</returns>
    ''' <remarks>
    ''' Modifications : 04/02/2014 - Création
    ''' </remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Dim ObjWb As ExcelInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            '===> On test les manipulations communes
            Dim RS As Base.AssignedUnit.ReadyState
            ' Checks run in a fixed order and the first one that is not Ok is returned as it is.
            ' Later checks therefore assume the earlier ones passed; for example, the workbook
            ' checks rely on GetWorkBook having filled ObjWb.
            RS = My.Component.PreTest.CommonTasks(Me.Resources)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            My.Component.ApplicationManager.Activate()

            '===> On test si on est en mode édition
            RS = My.Component.PreTest.IsInEditMode(Me.Resources)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            '===> On test l'ouverture du fichier de travail
            RS = My.Component.PreTest.GetWorkBook(Me.Resources, ObjWb, Me.Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            '===> On test si on utilise le bon classeur
            RS = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            '===> On test si le classeur est actif
            RS = My.Component.PreTest.IsWorkBookActive(Me.Resources, ObjWb)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            ' Passes the sheet count that InitComplete recorded, to be compared with the workbook
            ' as it is now.
            RS = My.Component.PreTest.IsSheetNumberOK(Me.Resources, ObjWb, workbookManager.SheetsCount)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            ' Passes the sheet names captured in InitComplete, in their original order.
            RS = My.Component.PreTest.IsSheetsNameOK(Me.Resources, ObjWb, workbookManager.SheetsNames)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            ' Passes the comment-cell list built in InitComplete, which holds K9 under key 1.
            RS = My.Component.PreTest.IsCommentOK(Me.Resources, ObjWb, workbookManager.CommentCells)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            ' Chart 1 of the workbook is checked together with the chart field. This check and the
            ' next two share that field, which Test later reads.
            RS = My.Component.PreTest.IsChartOK(Me.Resources, ObjWb, 1, chart)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            RS = My.Component.PreTest.All4SeriesOK(Me.Resources, ObjWb, 1, chart)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            ' This class's own check on the category-axis tick labels runs after the chart checks,
            ' because it dereferences the chart.
            RS = Me.LabelOK(Me.Resources, chart)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If

            ' The range H3:K3 on the active sheet is passed to IsEmptyCell as the last gate before
            ' scoring.
            RS = My.Component.PreTest.IsEmptyCell(Me.Resources, ObjWb.ActiveSheet, New String() {"H3:K3"})

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If


        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim ErrorMessage As String = "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString
            Dim incapsuleException As New WindowsApplicationException(ErrorMessage, exp)
            incapsuleException.ErrorNumber = enuExceptionNumber.AU4x8406_PreTest_Error
            Trace.TraceError("Error : " & incapsuleException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw incapsuleException
        Finally
            ObjWb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' All checks returned Ok, so the base class decides the final state.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Phase de TEST : fonction Proprietes de la class qui override la class AssignedUnitModel."

    ''' <summary>
    ''' Méthode de test de la classe appelée lors de la vérification de la manipulation.
    ''' </summary>
    ''' <returns>Un objet ReadyState.</returns>
    ''' <remarks>
    ''' Modifications : 30/01/2014 - Création
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim axis As ExcelInterop.Axis = Nothing

        ' result is replaced on entry, so the caller gets a fresh object even when an exception
        ' follows.
        result = New Interfaces.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' First rule: if the chart-area font name or size differs from the InitComplete
            ' baseline, the score is 0 with Html_Response_C. For example, a baseline of 10 and a
            ' current size of 9 gives response C even when the axis is correct. Or evaluates both
            ' sides, so both properties are read every time.
            If (chart.chartArea.font.name.ToString <> fontChart Or ((Not CDbl(chart.chartArea.font.Size) = fontSizeChart))) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                ' Each early exit still returns an Ok ReadyState; the verdict is carried by
                ' result, not by the state.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Primary category axis. The axis rules below run only when the chart-area font
            ' matches the baseline.
            axis = chart.Axes(ExcelInterop.XlAxisType.xlCategory, ExcelInterop.XlAxisGroup.xlPrimary)
            ' Tick labels in Century Gothic score 0 with Html_Response_SRF. This rule is checked
            ' before the size rule, so an axis in that font at size 9 gets SRF, not B.
            If axis.TickLabels.Font.Name.ToString = "Century Gothic" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If
            ' A tick-label size equal to 9 scores 0 with Html_Response_B. CDec compares exactly,
            ' so a size of 9.5 or 10 goes on to full marks.
            If (CDec(axis.TickLabels.Font.Size) = 9.0) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' The score reaches 100 only when all three rules above pass.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp As Exception
            Dim ErrorMessage As String = "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString
            Dim incapsuleException As New WindowsApplicationException(ErrorMessage, exp)
            incapsuleException.ErrorNumber = enuExceptionNumber.AU4x8406_Test_Error
            Trace.TraceError("Error : " & incapsuleException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw incapsuleException
        Finally
            ' Clearing chart here leaves the field Nothing after every Test, whatever its outcome.
            chart = Nothing
            axis = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "Phase de TESTCOMPLETE : fonction Proprietes de la class qui override la class AssignedUnitModel."

    ''' <summary>
    ''' Méthode de test complet de la classe appelée lors de la vérification de la manipulation.
    ''' </summary>
    ''' <returns>Un objet ReadyState.</returns>
    ''' <remarks>
    ''' Modifications : 04/02/2014 - Création
    ''' </remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '===> On test les manipulations communes
            Dim RS As Base.AssignedUnit.ReadyState
            ' CommonTasks decides whether cleanup goes ahead. A state of None is treated as
            ' cancellation: files in the working and template folders are still closed, and a
            ' failure of that close is returned in place of the None state.
            RS = My.Component.TestComplete.CommonTasks(Me.Resources)

            '===> On test si RS <> OK
            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                '===> On test si RS = Annulation
                If (RS.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim RS2 As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If (RS2.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return RS2
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                ' Any other state that is not Ok is returned without closing anything.
                Return RS

            End If

            '===> On test si on est en mode édition
            RS = My.Component.PreTest.IsInEditMode(Me.Resources)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RS
            End If

            ' Working file 1 is closed with True as the third argument. Unlike the steps around
            ' it, its result is not checked.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            RS = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RS
            End If

            ' The settings saved in PreInit are restored only after the working file is closed and
            ' CloseOtherFiles returned Ok.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Final sweep that closes files in the working and template folders.
            RS = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If (RS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RS
            End If

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim ErrorMessage As String = "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString
            Dim incapsuleException As New WindowsApplicationException(ErrorMessage, exp)
            incapsuleException.ErrorNumber = enuExceptionNumber.AU4x8406_TestComplete_Error
            Trace.TraceError("Error : " & incapsuleException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw incapsuleException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region


    ''' <remarks>
    ''' Modifications :
    '''     11/04/2011 : AJOUT du code d'erreur
    ''' </remarks>
    Private Function LabelOK(ByVal resources As Base.V1.ResourceManager, ByVal chart As ExcelInterop.Chart) As Base.AssignedUnit.ReadyState
        ' The same message object is attached to every ReadyState this function returns, including
        ' Ok.
        Dim message As New Base.V1.Forms.MessageBoxContent
        Dim axis As ExcelInterop.Axis = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "LabelOK")

        Try

            ' The inner Try turns any failure in reaching the primary category axis or its tick
            ' labels, for example on a chart without such an axis, into ShowDialogAndStartAgain
            ' rather than an error.
            Try

                axis = chart.Axes(ExcelInterop.XlAxisType.xlCategory, ExcelInterop.XlAxisGroup.xlPrimary)

                message.Message = resources.GetStringValue("General_Message_D")
                message.Title = resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = Windows.Forms.MessageBoxButtons.OK
                message.Icon = Windows.Forms.MessageBoxIcon.Warning

                ' Reading TickLabels inside the inner Try sends a failing access down that path;
                ' the value itself is not used.
                Dim label As ExcelInterop.TickLabels = axis.TickLabels
            Catch exp As Exception
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "ShowDialogAndStartAgain")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End Try

            ' Labels not placed next to the axis, such as low, high or none, also give
            ' ShowDialogAndStartAgain with the same warning message.
            If (axis.TickLabelPosition <> ExcelInterop.XlTickLabelPosition.xlTickLabelPositionNextToAxis) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "ShowDialogAndStartAgain")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK")
            ' Failures inside the inner Try are already converted, so only errors from the
            ' position check can reach these handlers.
            Throw
        Catch exp As Exception
            Dim ErrorMessage As String = "Une erreur est survenue durant la vérification de la fonction LabelOK du point : " & Me.GetType.ToString
            Dim incapsuleException As New WindowsApplicationException(ErrorMessage, exp)
            incapsuleException.ErrorNumber = enuExceptionNumber.AU4x8406_LabelOK_Error
            Trace.TraceError("Error : " & incapsuleException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK")
            Throw incapsuleException
        Finally
            axis = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "OK")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok, message)

    End Function

End Class
