' Drives one Excel exercise through the host's stages: PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. PreInit checks the application and saves the user's settings. Init copies a
' source workbook and opens the copy. InitComplete adds a comment, sets the active cell and
' records the sheet count and names in workbookManager. PreTest reads those records back to check
' the workbook before Test grades the legend position of the chart on sheet 1. TestComplete closes
' the files and restores the settings saved in PreInit. Each stage wraps unexpected exceptions in
' a WindowsApplicationException with its own error number and rethrows those that are already of
' that type.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Enumerations
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports System.Collections.Generic
Imports System.Linq
Imports Microsoft.Office.Interop
Imports System.Text.RegularExpressions

Friend Class AU4x6407
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set in PreInit and read only by TestComplete. If PreInit returned early because the
    ''' application was not valid, this field is still Nothing when RestoreUserParameters receives
    ''' it.
    ''' </summary>
    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Shared state between stages: InitComplete fills CommentCells, ActiveCells, SheetsCount and
    ''' SheetsNames, and PreTest compares the open workbook against these same collections.
    ''' </summary>
    Private workbookManager As New AssignedUnits.Tools.WorkbookManager
    ''' <summary>
    ''' The chart of sheet 1 that PreTest passes to IsChartOK, All4SeriesOK and hasLegend, and that
    ''' Test reads. Test's Finally sets it back to Nothing, so a second Test needs another PreTest
    ''' first.
    ''' </summary>
    Private chart As Microsoft.Office.Interop.Excel.Chart = Nothing

#Region "Members descriptors"
    ''' <summary>
    ''' Unit identifier.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Class constants declarations"
    ''' <summary>
    ''' Each value is copied into ErrorNumber of the wrapping exception by the method of the same
    ''' stage, so a logged error shows which stage failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6407_PreInit_Error = 12360516
        AU4x6407_Init_Error = 12360517
        AU4x6407_InitComplete_Error = 12360518
        AU4x6407_PreTest_Error = 12360519
        AU4x6407_Test_Error = 12360520
        AU4x6407_TestComplete_Error = 12360521
        AU4x6407_hasLegend_Error = 12360522

    End Enum

#End Region

#Region "Class properties declarations"

    ''' <summary>
    ''' Paths objects
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overloads Property Paths() As Excel.Component.Paths
        Get
            ' Narrows the base-class pioPaths to the Excel Paths type. DirectCast throws
            ' InvalidCastException if the base field holds any other type.
            Return DirectCast(pioPaths, Excel.Component.Paths)
        End Get
        Set(ByVal value As Excel.Component.Paths)
            pioPaths = DirectCast(value, Excel.Component.Paths)
        End Set
    End Property

#End Region

#Region "Methods410 overriding"

    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Dim odrResultat As AssignedUnit.ReadyState

        Try

            Dim strMessageKey As String

            ' Returns at once if the application is not valid. In that case CommonTasks and
            ' SaveUserParameters do not run, and userParameters stays unset.
            odrResultat = My.Component.PreInit.IsValidApplication(Resources)
            If odrResultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return odrResultat
            End If

            strMessageKey = Resources.ApplicationProcessName

            Dim mdlPreInit As My.Component.PreInit.AU101 = Nothing 'Chargement des variables
            My.Component.PreInit.CommonTasks(strMessageKey, mdlPreInit)

            ' The saved state must be kept until TestComplete restores it at the end of the
            ' exercise.
            userParameters = My.Component.PreInit.SaveUserParameters() 'Capture du statut de l'application

        Catch ex As WindowsApplicationException
            ' An exception already of the host's type passes through unchanged, so its original
            ' error number is kept. Only other exception types are wrapped below.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6407_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only when every step above finished without returning early
        ' or throwing.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState


        ' - Gestion des fichiers sources 
        Dim mfiSourceDestination As FileInfos
        Dim mfldSourceDestination As FolderInfos

        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            ' Builds one copy job: the source folder is the exercise's source path and the
            ' destination is the working folder given by Paths(Resources).
            mfldSourceDestination = New FolderInfos
            mfldSourceDestination.SourceFolder = Me.Paths.SourceFilePath
            mfldSourceDestination.DestinationFolder = Me.Paths(Resources)

            mfiSourceDestination = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            mfldSourceDestination.FileInfosList.Add(mfiSourceDestination)
            ' The copy must come before Open, because the workbook is opened from the destination
            ' folder under File_DestinationName_1.
            FileSystem.FileCopy(mfldSourceDestination)

            ' The working file path is built from the same destination name used for the copy, so
            ' both resource keys must agree for Open to find the file.
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            objWorkbook.Activate()

            If Not objWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Insertion du code
            My.Component.Init.FinalTasks(Me.Paths(Resources))


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6407_Init_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx

        Finally

            ' Only the local references are dropped. The workbook itself is not closed and stays
            ' open in Excel for the later stages.
            objWorkbook = Nothing
            mfiSourceDestination = Nothing
            mfldSourceDestination = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        'FIN CODE
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            Dim intIndex As Integer

            Try
                ' Works on whatever workbook Excel has active, which is the copy opened and
                ' activated in Init if nothing changed it in between.
                objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

                'Creating comment before saving animation :
                workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
                ' The pair (1, "K9") stays in CommentCells after this call, so PreTest's
                ' IsCommentOK later checks the same entry that was used to create the comment.
                My.Component.InitComplete.CreateComment(Resources, objWorkbook, workbookManager.CommentCells)

                'Activate cell G2
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
                ' ActiveCells receives the pair (1, "G2") in the same way before ActiveCell
                ' applies it.
                My.Component.InitComplete.ActiveCell(Resources, objWorkbook, workbookManager.ActiveCells)


                'Create a list for all sheetscount and sheetsnames 
                workbookManager.SheetsCount = objWorkbook.Sheets.Count
                ' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count
                ' inclusive. Every sheet is cast to Worksheet, so a chart sheet in the workbook
                ' would make DirectCast throw, and that surfaces as the InitComplete error. With
                ' three sheets, SheetsCount becomes 3 and SheetsNames receives three names in tab
                ' order.
                For intIndex = 1 To objWorkbook.Sheets.Count
                    workbookManager.SheetsNames.Add(DirectCast(objWorkbook.Sheets(intIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
                Next

                'End Save of AU
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Throw

            Catch ex As Exception
                ' The message text is the same as Init's, but the error number identifies this
                ' stage.
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                newEx.ErrorNumber = enuExceptionNumber.AU4x6407_InitComplete_Error
                Trace.TraceError("Error : " & newEx.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Throw newEx

            End Try


        Finally

            ' The outer Try exists only so this reference is released whether or not the inner
            ' block threw.
            objWorkbook = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        'FIN CODE
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

        'Vérifie si les conditions de passage sont remplies
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Dim odrResult As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' Each check below returns its non-Ok state to the caller at once, so later checks run
            ' only after every earlier one passed. For example, if SheetsCount was recorded as 3
            ' and the workbook now has 4 sheets, the sheet-count result is returned and the sheet
            ' names are never compared.
            odrResult = My.Component.PreTest.CommonTasks(Resources)
            If (odrResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return odrResult
            End If

            My.Component.ApplicationManager.Activate()

            'Check if mouse is down or up
            odrResult = My.Component.PreTest.IsInEditMode(Resources)
            If (odrResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return odrResult
            End If

            'Vérifie si l'objet Workbook a été crée
            odrResult = My.Component.PreTest.GetWorkBook(Resources, objWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If (odrResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return odrResult
            End If

            odrResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If (Not odrResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return odrResult
            End If


            'Vérifie si le fichier est actif
            odrResult = My.Component.PreTest.IsWorkBookActive(Resources, objWorkBook)
            If (odrResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return odrResult
            End If

            'Checking sheetcount
            odrResult = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkBook, workbookManager.SheetsCount)
            If (odrResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return odrResult
            End If

            'check sheetname
            odrResult = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkBook, workbookManager.SheetsNames)
            If (odrResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return odrResult
            End If

            'control comment
            odrResult = My.Component.PreTest.IsCommentOK(Resources, objWorkBook, workbookManager.CommentCells)
            If (odrResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return odrResult
            End If


            'Check if the chart exist
            odrResult = My.Component.PreTest.IsChartOK(Resources, objWorkBook, 1, chart)
            If (Not odrResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return odrResult
            End If

            'Check if All4Series exist
            odrResult = My.Component.PreTest.All4SeriesOK(Resources, objWorkBook, 1, chart)
            If (odrResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return odrResult
            End If

            ' Runs last because it reads chart.HasLegend and so depends on the two chart checks
            ' having passed.
            odrResult = hasLegend(Resources, chart)
            If (odrResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return odrResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6407_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx

        Finally

            objWorkBook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        ' A new Result is assigned before anything else, so the caller gets a fresh object even
        ' when an exception follows.
        result = New AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            ' Grading: a custom position gives Score 0 with Html_Response_B. Any other position
            ' except right, such as bottom, gives Score 0 with Html_Response_A. Only right reaches
            ' Score 100 with HtmlWellDone. Both early returns still report Ok, so a wrong answer
            ' shows up in result and not in the ready state.
            If chart.Legend.Position = Microsoft.Office.Interop.Excel.XlLegendPosition.xlLegendPositionCustom Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                ' The third argument records which response key was given, for the trace.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf chart.Legend.Position <> Microsoft.Office.Interop.Excel.XlLegendPosition.xlLegendPositionRight Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6407_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx

        Finally
            ' Runs on every path, early returns included, so the chart reference is always cleared
            ' after a grading attempt.
            chart = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            Dim odrResultat As Plugin.Base.AssignedUnit.ReadyState
            ' A None state from CommonTasks gets one extra step: the folder-wide close is tried,
            ' and its state is returned instead if it is not Ok. Any other non-Ok state is
            ' returned directly without closing anything.
            odrResultat = My.Component.TestComplete.CommonTasks(Resources)
            If odrResultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If odrResultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim odrResultat2 As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If odrResultat2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return odrResultat2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return odrResultat


            End If

            ' Reuses the PreTest edit-mode check so that nothing is closed or restored while this
            ' check is not Ok.
            odrResultat = My.Component.PreTest.IsInEditMode(Resources)
            If odrResultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return odrResultat
            End If


            ' The state returned by this close, if any, is not checked. The sequence continues
            ' with the other files regardless.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'CLOSING OTHER FILE'S
            odrResultat = My.Component.TestComplete.CloseOtherFiles(Resources)
            If odrResultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return odrResultat
            End If

            'REMISE EN ETAT DU POSTE UTILISATEUR
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Ferme tous les fichiers qui seraient à leur tour ouvert.
            odrResultat = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            If odrResultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return odrResultat
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6407_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        'Fin Code

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Methods Private"

    ''' <summary>
    ''' The chart parameter hides the field of the same name, so this method checks only the chart
    ''' passed in, which PreTest gives it from the field.
    ''' </summary>
    Private Function hasLegend(ByVal objResources As Client.Plugin.Base.V1.ResourceManager, ByVal chart As Microsoft.Office.Interop.Excel.Chart) As Plugin.Base.AssignedUnit.ReadyState

        Dim objMessageResources As New MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType().ToString(), "hasLegend")

        Try
            ' A chart without a legend cannot be graded on legend position, so the state asks the
            ' host to show a warning and start again rather than proceed to Test.
            If chart.HasLegend = False Then

                With objMessageResources
                    .Message = objResources.GetStringValue("General_Message_D")
                    .Title = objResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace(Me.GetType().ToString(), "hasLegend", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, objMessageResources)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "hasLegend")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction LabelOK du point : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6407_hasLegend_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "hasLegend")
            Throw newEx
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "hasLegend", "OK")

        ' On success the MessageBoxContent is returned with none of its properties set.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, objMessageResources)
        'fin code
    End Function


#End Region

End Class
