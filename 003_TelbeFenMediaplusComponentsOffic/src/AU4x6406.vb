' Runs one graded Excel exercise step through the plug-in lifecycle: it copies a workbook into a
' working folder, opens it, records baseline facts about it, checks the user's workbook before
' grading and then scores the formatting of a chart's category axis. PreInit saves the user's
' Excel parameters, and TestComplete restores them. InitComplete fills workbookManager, fontChart
' and fontSizeChart, which PreTest and Test compare against. PreTest passes the chart field to its
' chart checks and Test then reads it. Test clears that field, so each Test needs a PreTest before
' it.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Friend Class AU4x6406
    Inherits AssignedUnitModel

#Region "Variables"
    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreUserParameters in TestComplete, so Excel
    ''' settings changed during the step can be put back.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Collects the comment cell, active cell, sheet count and sheet names during InitComplete.
    ''' PreTest checks the user's workbook against them.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Baseline chart-area font size from the first chart on sheet 1, read in InitComplete. Test
    ''' gives score 0 if the chart's size no longer matches it.
    ''' </summary>
    Private fontSizeChart As Double
    ''' <summary>
    ''' Baseline chart-area font name, captured together with fontSizeChart and compared in the same
    ''' Test check.
    ''' </summary>
    Private fontChart As String
    ''' <summary>
    ''' Passed to IsChartOK and All4SeriesOK in PreTest, then read by LabelOK and Test. Test sets it
    ''' back to Nothing in its Finally block.
    ''' </summary>
    Private chart As Microsoft.Office.Interop.Excel.Chart = Nothing
#End Region

#Region "Property"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths. Init, PreTest and TestComplete read it to build the source, working and
    ''' template locations.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(value As Paths)
            pioPaths = value
        End Set
    End Property


#End Region

#Region "Methods"

    ''' <summary>
    ''' Intialize la class
    ''' </summary>
    ''' <returns>Retour l'etat "PreInit"</returns>    
    Public Overrides Function PreInit() As ReadyState

        ' Every exit from this method calls FinTrace first, so each DebutTrace has a matching end
        ' entry even on early returns and errors.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Vérifie que le process est bien celui de l'application attendue
            Dim ReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' If the running process is not the expected application, its non-Ok state goes
            ' straight back to the caller. The common tasks and the parameter save are then
            ' skipped.
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            Dim sApplicationProcessName As String = Resources.ApplicationProcessName
            ' Starts as Nothing and is handed to CommonTasks together with the process name.
            Dim AU101 As My.Component.PreInit.AU101 = Nothing

            '' /!\ Ici il est très important de mettre les seul éléments à ajouter dans la liste AU101 d'être fermé via (Tache Commune)
            'Ajoute les elements dans la liste AU101 avec les Taches communes
            My.Component.PreInit.CommonTasks(sApplicationProcessName, AU101)

            'Sauvegarde les paramètres d'Excel.
            userParameters = My.Component.PreInit.SaveUserParameters
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' WindowsApplicationException is rethrown unchanged so it keeps the error number it
            ' already has. Any other exception is wrapped below with this step's own number.
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6406_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit state is returned only after the application check, the common tasks
        ' and the parameter save have all succeeded.
        Return (MyBase.PreInit)

    End Function

    ''' <summary>
    ''' Copy récursivement les fichiers dans le dossier working
    ''' Ouvre le fichier copié
    ''' </summary>
    ''' <returns>Retour l'etat "Init"</returns>
    Public Overrides Function Init() As ReadyState

        Dim FileInfos1 As FileInfos
        Dim FolderInfos1 As FolderInfos
        Dim Workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try


            ' Describes a single copy job from Paths.SourceFilePath into the working folder. It
            ' has one file pair, named by the File_SourceName_1 and File_DestinationName_1
            ' resources.
            FolderInfos1 = New FolderInfos
            FolderInfos1.SourceFolder = Paths.SourceFilePath
            FolderInfos1.DestinationFolder = Paths.WorkingFolder(resources)

            FileInfos1 = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            FolderInfos1.FileInfosList.Add(FileInfos1)

            ' copy all specify files to the working folder
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos1)

            ' Opens the copy in the working folder, not the source file. The user edits the copy
            ' and the source stays as it was.
            Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")))

            ' The cast to _Workbook selects the Activate method. On the Workbook interop
            ' interface, Activate is also the name of an event.
            CType(Workbook, Microsoft.Office.Interop.Excel._Workbook).Activate()

            ' le fichier Excel ouvert est en plein écran
            If Not Workbook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            ' Ferme toutes les autres fenêtres
            My.Component.Init.FinalTasks(Paths.WorkingFolder(resources))

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6406_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Drops the local COM references whether the step succeeded or failed. The workbook
            ' itself stays open for the user.
            Workbook = Nothing
            FileInfos1 = Nothing
            FolderInfos1 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Dim Workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim Worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim ChartObjects As Microsoft.Office.Interop.Excel.ChartObjects = Nothing
        Dim firstChart As Microsoft.Office.Interop.Excel.Chart = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Relies on Init having activated the working copy, because the active workbook is the
            ' one whose baselines are recorded.
            Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Adds cell K9, paired with 1, to the comment list. CreateComment then uses it, and
            ' PreTest's IsCommentOK checks the same list later.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            My.Component.InitComplete.CreateComment(Resources, Workbook, workbookManager.CommentCells)

            ' Cell G2, paired with 1, goes into the active-cell list that ActiveCell applies to
            ' the workbook.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Resources, Workbook, workbookManager.ActiveCells)

            workbookManager.SheetsCount = Workbook.Sheets.Count

            ' Sheets is 1-based, so the loop runs from 1 to Count. A chart sheet in the workbook
            ' would make the cast to Worksheet throw, which ends in the wrapped InitComplete
            ' error.
            For i = 1 To Workbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(Workbook.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            Worksheet = Workbook.Sheets(1)
            ChartObjects = Worksheet.ChartObjects()
            ' Takes the first chart object on the first sheet. If that sheet has no chart, Item(1)
            ' throws and the step fails with the InitComplete error number.
            firstChart = ChartObjects.Item(1).Chart

            ' Records the chart-area font size and name before the user changes anything. Test
            ' then treats any change to them as an error, answered with Html_Response_C.
            fontSizeChart = firstChart.ChartArea.Font.Size
            fontChart = firstChart.ChartArea.Font.Name.ToString()
            ' Saves the working copy after the comment and active cell have been applied.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6406_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            Workbook = Nothing
            Worksheet = Nothing
            ChartObjects = Nothing
            firstChart = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Pré Test
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim Workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            ' Each check below returns at the first non-Ok state, so the order sets which problem
            ' the user is told about first. Later checks are not run.
            Dim ReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Attend que l'utilisateur sauvegarde le fichier pour changer l'état du bouton
            ' La sauvegarde n'est pas faite par le plug-in
            ' Donc il faut que l'utilisateur reste en edit mode

            ' Active l'application Office
            My.Component.ApplicationManager.Activate()

            ' Test si le fichier courant est en editmode, pour prédire le changement d'état du bouton
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Workbook is Nothing until this call, which is given the working file path. Every
            ' later check that takes a workbook receives it after this point.
            ReadyState = My.Component.PreTest.GetWorkBook(resources, Workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, Workbook)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Compares the workbook with the sheet count recorded in InitComplete.
            ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, Workbook, workbookManager.SheetsCount)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Compares the sheet names with the list recorded in InitComplete, in the order they
            ' were read.
            ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, Workbook, workbookManager.SheetsNames)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsCommentOK(resources, Workbook, workbookManager.CommentCells)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            ' Checks chart 1 using the chart field. Test later reads the chart-area and axis fonts
            ' from that same field.
            ReadyState = My.Component.PreTest.IsChartOK(Resources, Workbook, 1, chart)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.All4SeriesOK(Resources, Workbook, 1, chart)

            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' This custom check requires the primary category axis to have tick labels placed next
            ' to the axis.
            ReadyState = LabelOK(Resources, chart)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' The range H3:K3 on the active sheet is checked with IsEmptyCell as the last
            ' condition before grading.
            ReadyState = My.Component.PreTest.IsEmptyCell(Resources, CType(Workbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet), {"H3:K3"})
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If


        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6406_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            Workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return (MyBase.PreTest)

    End Function

    ''' <summary>
    ''' Every graded outcome returns an Ok state. Pass or fail is carried only by result.Score and
    ''' result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim Axis As Microsoft.Office.Interop.Excel.Axis = Nothing

        ' result is created before any check, so the caller gets a Result object even when a check
        ' returns early.
        result = New Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Example: if the baseline was Calibri at size 10 and the user changed the chart area
            ' to size 11, this branch gives score 0 with Html_Response_C. Because Or is used, both
            ' sides are always read.
            If (Not (CType(chart, Microsoft.Office.Interop.Excel._Chart).ChartArea.Font.Name.ToString() = fontChart)) _
          Or (Not (CDbl(CType(chart, Microsoft.Office.Interop.Excel._Chart).ChartArea.Font.Size) = fontSizeChart)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            ' The same primary category axis that LabelOK checked in PreTest.
            Axis = CType(chart, Microsoft.Office.Interop.Excel._Chart).Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlCategory, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary)
            ' The tick-label font name is matched against the exact string "Century Gothic". A
            ' match gives score 0 with Html_Response_A.
            If Axis.TickLabels.Font.Name.ToString() = "Century Gothic" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            ' The font size is converted with CDec before being compared to 9.0. A size of exactly
            ' 9 gives score 0 with Html_Response_B.
            If CDec(Axis.TickLabels.Font.Size) = 9.0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            ' Full score is given only when the chart-area font is unchanged and neither axis
            ' condition above matched.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6406_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            ' The chart reference is released here on every path, including the early returns. A
            ' later Test therefore depends on PreTest setting chart again.
            chart = Nothing
            Axis = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim ReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                ' When CommonTasks returns None, files in the working and template folders are
                ' closed first. A failed close state replaces the None state in what is returned.
                If ReadyState.ReadyState = EnuReadyState.None Then
                    ' Ferme les fichiers template s'ils sont ouverts
                    Dim CloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(resources), Paths.TemplateFolder(resources), resources)
                    If CloseReadyState.ReadyState <> EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Vérifie que le fichier n'est pas encore sauver (en Edit mode)
            ' Cela pourrait arriver, que l'utilisateur sauve manuellement le fichier, et ne valide pas le pas
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Si le fichier courant n'est pas encore sauvé (base dans TestComplete, pas dans pretest)
            ' alors le plug-in va fermer le fichier sans le sauvé
            ' Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Ferme tous les autres fichiers ouverts
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Obligatoire
            ' Restore les paramètres Utilisateurs d'Excel
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Ferme les fichiers template s'ils sont ouverts
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(resources), Paths.TemplateFolder(resources), resources)
            If ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6406_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region


#Region "Custom Function"


    ''' <summary>
    ''' Returns ShowDialogAndStartAgain with a warning message, instead of an error, when the axis
    ''' cannot be read or its labels are not next to the axis.
    ''' </summary>
    Private Function LabelOK(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal chart As Microsoft.Office.Interop.Excel.Chart) As ReadyState

        Dim Axis As Microsoft.Office.Interop.Excel.Axis = Nothing
        Dim messageBox As New MessageBoxContent
        Dim TickLabels As Microsoft.Office.Interop.Excel.TickLabels = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "LabelOK")

        Try

            Try
                Axis = CType(chart, Microsoft.Office.Interop.Excel._Chart).Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlCategory, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary)
                ' The message box is filled in before the axis is read. The dialog returns and the
                ' final Ok return then all carry the same content.
                With messageBox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Warning
                End With
                ' Reading TickLabels inside the inner Try makes an axis whose tick labels cannot
                ' be reached take the dialog path, not the error path.
                TickLabels = Axis.TickLabels
            Catch ex As System.Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "ShowDialogAndStartAgain")
                ' Any failure above, including a chart with no primary category axis, asks the
                ' user to fix the chart and start again. Nothing is thrown.
                Return New ReadyState(EnuReadyState.ShowDialogAndStartAgain, messageBox)
            End Try

            ' This read sits outside the inner Try, so a failure here becomes the wrapped LabelOK
            ' error. Any position other than next-to-axis shows the warning.
            If Axis.TickLabelPosition <> Microsoft.Office.Interop.Excel.XlTickLabelPosition.xlTickLabelPositionNextToAxis Then
                TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "ShowDialogAndStartAgain")
                Return New ReadyState(EnuReadyState.ShowDialogAndStartAgain, messageBox)
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction LabelOK du point : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6406_LabelOK_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK")
            Throw newEx
        Finally
            Axis = Nothing
            TickLabels = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "OK")

        ' The Ok state also carries messageBox. PreTest only tests whether the state is Ok.
        Return New ReadyState(EnuReadyState.Ok, messageBox)

    End Function

#End Region

#Region "Enum"

    ''' <summary>
    ''' Each lifecycle step and LabelOK has its own number. It is set on the
    ''' WindowsApplicationException that wraps an unexpected error from that step.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x6406_PreInit_Error = 12360510
        AU4x6406_Init_Error = 12360511
        AU4x6406_InitComplete_Error = 12360512
        AU4x6406_PreTest_Error = 12360513
        AU4x6406_Test_Error = 12360514
        AU4x6406_TestComplete_Error = 12360515
        AU4x6406_LabelOK_Error = 12370471
    End Enum

#End Region

End Class
