' Drives an Excel exercise through the plugin's assigned-unit lifecycle. PreInit checks the host
' application and saves the user's settings, Init copies a source workbook into the destination
' folder and opens it maximized, and InitComplete records a baseline of that workbook into
' workbookManager. PreTest then re-checks the open workbook against that baseline and checks the
' chart and its second series' data labels, returning the first non-Ok state it meets; Test scores
' the number format of those labels, and TestComplete closes files and restores the saved
' settings. userParameters carries state from PreInit to TestComplete, workbookManager from
' InitComplete to PreTest, and the chart field from PreTest to Test, which clears it. Every phase
' wraps unexpected exceptions in a WindowsApplicationException carrying that phase's error number,
' while one that is already a WindowsApplicationException is rethrown unchanged.
Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports Result = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

Imports Microsoft.Office.Interop.Excel
Imports System.Diagnostics
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
Imports TelbeFen.Mediaplus.Components.Office.V2016

Friend Class AU4x8408
    Inherits AssignedUnitModel

#Region "Constantes"
    ''' <summary>
    ''' Error numbers set on the wrapper exception that each phase raises, one per public phase plus
    ''' the private label check, so a logged number tells which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8408_PreInit_Error = 64510128
        AU4x8408_Init_Error = 64510129
        AU4x8408_InitComplete_Error = 64510131
        AU4x8408_PreTest_Error = 64510132
        AU4x8408_Test_Error = 64510133
        AU4x8408_TestComplete_Error = 64510135
        AU4x8408_DataLabel2OK_Error = 64510136
    End Enum
#End Region
#Region "Variables Propriétés Champs"

    ''' <summary>
    ''' Settings captured by PreInit and handed back in TestComplete; it stays Nothing if PreInit
    ''' returns before saving them.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Baseline recorded in InitComplete (comment cell, active cell, sheet count and names, text of
    ''' G5) that PreTest compares the open workbook against; entries are only appended, and nothing
    ''' in this class clears them.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Passed to the chart checks in PreTest and read by DataLabel2OK and Test; Test's Finally sets
    ''' it to Nothing, so a later Test that reaches chart.SeriesCollection without a new PreTest
    ''' throws, which surfaces as AU4x8408_Test_Error.
    ''' </summary>
    Private chart As Chart

#End Region
#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
    ''' <summary>
    ''' Hides the base member of the same name and reads and writes pioPaths directly; callers use
    ''' it both as an object (SourceFilePath, WorkingFile, TemplateFolder) and indexed by Resources
    ''' to get the destination folder.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region
#Region "Méthodes"
    ''' <summary>
    ''' Returns the application check's state unchanged when it is not Ok, skipping the common tasks
    ''' and the settings save; otherwise it saves the user's settings and lets the base PreInit
    ''' supply the final state.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim currentReadyState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérifie si la bonne application est lancée
            currentReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentReadyState
            End If
            'Affecte le nom du processus excel.exe
            Dim sApplicationProcessName As String
            sApplicationProcessName = Me.Resources.ApplicationProcessName
            Dim cuPreInit As My.Component.PreInit.AU101
            cuPreInit = Nothing
            My.Component.PreInit.CommonTasks(sApplicationProcessName, cuPreInit)
            ' Kept in the field so TestComplete can restore these settings once the exercise ends.
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the phase message and error number, logged
            ' through Trace, then thrown; FinTrace is written on every exit path so each
            ' DebutTrace has its matching end.
            Dim exception As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
                ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8408_PreInit_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Only reached when every step succeeded; the base class supplies the returned state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file from the source folder to the destination folder, opens the copy as
    ''' the working file and maximizes its window, then runs the shared final tasks on the
    ''' destination folder before returning the base Init state.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim fiFileInfos As FileInfos
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'affectation du dossier de travail et du dossier destination
            Dim cuFoldeInfos As New FolderInfos With _
                                                    {.SourceFolder = Paths.SourceFilePath, _
                                                     .DestinationFolder = Paths(Me.Resources)}
            'affectation du fichier destination
            fiFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' One source/destination name pair, both read from resources, is the only file in the
            ' copy list.
            cuFoldeInfos.FileInfosList.Add(fiFileInfos)
            'copie du fichier
            FileSystem.FileCopy(cuFoldeInfos)

            'Ouverture du fichier (Workbook)
            Dim Workbook As Workbook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                                      Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            'Rendement du classeur actif
            Workbook.Activate()


            If Workbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            'appel de la methode finale pour determiner si le premier lancement ou pas
            My.Component.Init.FinalTasks(Paths(Me.Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exception As New WindowsApplicationException(
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString,
                    ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8408_Init_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exception
        Finally
            fiFileInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

     ''' <summary>
     ''' Reads the workbook opened in Init through ActiveWorkbook, so it relies on Init having left
     ''' that copy active; it adds the K9 comment, selects G2, records the baseline PreTest checks,
     ''' then saves.
     ''' </summary>
     Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim workbook As Workbook = Nothing
        Dim worksheet As Worksheet = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'Fichier Activé
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Cellule avec commentairess
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' CreateComment receives the whole CommentCells list, here the single pair of 1 and
            ' K9, which PreTest later hands to IsCommentOK.
            My.Component.InitComplete.CreateComment(Me.Resources, workbook, workbookManager.CommentCells)

            ' Activation de la cellule 
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            ' Same list pattern for the cell to activate, the pair of 1 and G2.
            My.Component.InitComplete.ActiveCell(Me.Resources, workbook, workbookManager.ActiveCells)

            ''Nombre de feuille
            workbookManager.SheetsCount = workbook.Sheets.Count

            ''Nom de feuille 
            For index As Integer = 1 To workbook.Sheets.Count
                ' Each sheet is cast to Worksheet, so a chart sheet in the workbook makes the cast
                ' throw and InitComplete ends with AU4x8408_InitComplete_Error; names are stored
                ' in sheet order for IsSheetsNameOK.
                workbookManager.SheetsNames.Add(CType(workbook.Sheets(index),  Worksheet).Name)
            Next
            ' G5 on the first sheet is recorded through Range.Text, the displayed text, so the
            ' PreTest comparison is against the formatted text rather than the underlying value.
            worksheet = workbook.Sheets(1)
            ' Paramétrage des cellules et textes
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("G5", worksheet.Range("G5").Text.ToString))

            ' Saving writes the comment and the activated cell into the working file on disk
            ' before the user starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim exception As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString,
                ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8408_InitComplete_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exception
        Finally
            workbook = Nothing
            worksheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok, so each later
    ''' check, DataLabel2OK included, only runs once every earlier one has passed; when all pass,
    ''' the base PreTest state is returned.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim currentReadyState As AssignedUnit.ReadyState
        Dim wbWorkBook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Traitement commun
            currentReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            ' Brings the application forward before the edit-mode check and the workbook lookups.
            My.Component.ApplicationManager.Activate()

            'On est mode édition
            currentReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            'récupération du fichier déjà ouvert
            currentReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, wbWorkBook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            'Fichier activé
            currentReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, wbWorkBook)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            'Test nombre de feuille
            currentReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wbWorkBook, workbookManager.SheetsCount)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            'Test nom des feuille
            currentReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wbWorkBook, workbookManager.SheetsNames)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            'Test Modification sur les celule K9
            currentReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, wbWorkBook, workbookManager.CommentCells)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            'Test graphique
            currentReadyState = My.Component.PreTest.IsChartOK(Me.Resources, wbWorkBook, 1, chart)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreTest.All4SeriesOK(Me.Resources, wbWorkBook, 1, chart)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            'Cellule vide
            currentReadyState = My.Component.PreTest.IsEmptyCell(Me.Resources, wbWorkBook.Sheets(1), New String() {"G5:K5"})
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            'test des cellules renseigner
            currentReadyState = My.Component.PreTest.HasModifiedCells( _
                                Of String, String)(Me.Resources, wbWorkBook.Sheets(1), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If


            ' Runs last, so its warning dialog is only reached when the workbook and chart checks
            ' above all returned Ok.
            currentReadyState = DataLabel2OK(Me.Resources, chart)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exception As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString,
                ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8408_PreTest_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exception
        Finally
            wbWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Returns an Ok state whenever it ends normally; the grade travels in result, either 0 with
    ''' the first matching response message or 100 with the well-done message, while exceptions
    ''' propagate instead of producing a score.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        ''Test Series =  2
        Dim series As Series = Nothing
        Dim DataLabel As DataLabels = Nothing
        Dim DataLabels As Points = Nothing
        ' Group separator of the culture the application manager recorded, used to build the
        ' accepted label format; with a comma separator the two accepted formats are #,##0 and 0.
        Dim NumberGroupSeparator As String = My.Component.ApplicationManager.InitialCultureInfo.NumberFormat.NumberGroupSeparator
        Dim comonCompos As New Tools.Common()

        result = New Result()
        'test
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ''Detection du Signe décimale
            If CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1),  Worksheet).Range("H5:" & "K5").NumberFormat.ToString <> comonCompos.ConvertDecimalWithCurrentCulture("0.00") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            series = chart.SeriesCollection(2)
            ' Series-level label settings of series 2 of the chart field that PreTest left set.
            DataLabel = series.DataLabels()
            ' When the series-level format is not an accepted one, points 1 to 4 are searched for
            ' a label that individually carries an accepted format, and finding one gives response
            ' B; the loop expects at least four points, fewer makes Item throw.
            If DataLabel.NumberFormat <> "#" & NumberGroupSeparator & "##0" And DataLabel.NumberFormat <> "0" Then
                DataLabels = series.Points
                For i As Integer = 1 To 4
                    ' AndAlso skips reading DataLabel on a point without a label, while Or
                    ' evaluates both format comparisons.
                    If DataLabels.Item(i).HasDataLabel AndAlso (DataLabels.Item(i).DataLabel.NumberFormat = "#" & NumberGroupSeparator & "##0" Or DataLabels.Item(i).DataLabel.NumberFormat = "0") Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next
            End If
            ''Verifier DataLabel
            If DataLabel.NumberFormat.Contains(My.Component.ApplicationManager.InitialCultureInfo.NumberFormat.NumberDecimalSeparator) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Any format still not accepted, for example General, gives response D; only #<group
            ' separator>##0 or 0 at series level reaches the score of 100.
            If DataLabel.NumberFormat <> "#" & NumberGroupSeparator & "##0" And DataLabel.NumberFormat <> "0" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim exception As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString,
                ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8408_Test_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exception
        Finally

            'libération des objets excel
            series = Nothing
            DataLabel = Nothing
            DataLabels = Nothing
            chart = Nothing
            comonCompos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' When the common tasks return a non-Ok state that state is returned, but for None the
    ''' leftover files in the exercise folders are closed first and a failing close returns its own
    ''' state instead; otherwise it closes the working file and other files, restores settings and
    ''' closes leftovers, stopping at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim currentReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' traitement commun 
            currentReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'fermeture des fichiers non fermes
                    Dim closeReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Not closeReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

            'On est mode Edition (Les userforms ne sont  plus le focus)
            currentReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If
            ' fermeture du fichier travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)


            'fermeture des autres fichiers
            currentReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

            'restoration des parametres utilisateurs sauvegarde dans le Pre-Init
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'fermeture des fichiers non fermes
            currentReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources),Me.Resources)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exception As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString,
                ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8408_TestComplete_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region
#Region "Méthodes Privées "
    ''' <summary>
    ''' Builds one warning content and returns it with ShowDialogAndStartAgain when series 2 has no
    ''' data labels or any of points 1 to 4 lacks one, otherwise Ok with the same content attached;
    ''' its chart parameter hides the field, which PreTest passes in, and a series with fewer than
    ''' four points makes Item throw, wrapped as AU4x8408_DataLabel2OK_Error.
    ''' </summary>
    Private Function DataLabel2OK(ByVal resources As V1.ResourceManager, ByVal chart As Chart) As AssignedUnit.ReadyState
        Dim warningMsgBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim series As Series = Nothing
        Dim objapoint As Points = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "DataLabel2OK")
        Try
            warningMsgBoxContent.Message = resources.GetStringValue("General_Message_D")
            warningMsgBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
            warningMsgBoxContent.Buttons = MessageBoxButtons.OK
            warningMsgBoxContent.Icon = MessageBoxIcon.Exclamation
            series = chart.SeriesCollection(2)
            ' Checked before the points so a series without any labels returns without looping.
            If series.HasDataLabels = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "DataLabel2OK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, warningMsgBoxContent)
            End If
            objapoint = series.Points
            For i As Integer = 1 To 4
                If objapoint.Item(i).HasDataLabel = False Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "DataLabel2OK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, warningMsgBoxContent)
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "DataLabel2OK")
            Throw

        Catch ex As Exception
            Dim exception As New WindowsApplicationException( _
                "Une erreur est survenue durant la vérification de la fonction LabelOK du point : " & Me.GetType.ToString, _
                ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8408_DataLabel2OK_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "DataLabel2OK")
            Throw exception
        Finally
            series = Nothing
            objapoint = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "DataLabel2OK", "OK")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, warningMsgBoxContent)
    End Function
#End Region

End Class
