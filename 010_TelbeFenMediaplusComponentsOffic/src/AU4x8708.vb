' Runs one graded Excel exercise as a sequence of phase overrides on AssignedUnitModel: preparing
' the session, copying and opening a working workbook, recording its baseline layout, checking
' that the learner's workbook is still usable, scoring three result cells, and closing everything
' afterwards. PreInit saves the user parameters that TestComplete restores. InitComplete fills the
' shared WorkbookManager with comment cells, active cells, sheet count, sheet names and reference
' values, and PreTest checks the open workbook against each of them. The class therefore depends
' on PreInit running before TestComplete, and InitComplete before PreTest, because the later
' phases read fields only the earlier ones set. Every phase ends its trace on each exit path and
' rethrows WindowsApplicationException unchanged; any other exception is wrapped with that phase's
' own error number.
Imports System.Collections.Generic
Imports TelbeFen.Common.ExceptionsCore
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Linq
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8708
    Inherits AssignedUnitModel

#Region " Constantes "

    ''' <summary>
    ''' Each phase's generic Catch puts exactly one of these values in ErrorNumber, so the number in
    ''' a wrapped exception identifies which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8708_PreInit_Error = 64510518
        AU4x8708_Init_Error = 64510520
        AU4x8708_InitComplete_Error = 64510523
        AU4x8708_PreTest_Error = 64510526
        AU4x8708_Test_Error = 64510527
        AU4x8708_TestComplete_Error = 64510528
    End Enum

#End Region

#Region " Champs "

    ''' <summary>
    ''' Set at the end of a successful PreInit and passed back in TestComplete. It stays Nothing if
    ''' PreInit returned early or threw before reaching that point.
    ''' </summary>
    Private savedUserParameters As UserParameters
    ''' <summary>
    ''' Created once per instance. InitComplete appends the workbook baseline to its lists, and
    ''' PreTest reads those lists back.
    ''' </summary>
    Private wbManager As New WorkbookManager

#End Region

#Region " PreInit "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Reinterprets the base field pioPaths as the Excel-specific Paths type. The CType throws
    ''' InvalidCastException if the field holds an incompatible object.
    ''' </summary>
    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' If the application check is not Ok, its ReadyState is returned as is and nothing else runs.
    ''' Otherwise the common setup runs, the user parameters are saved, and the base PreInit
    ''' supplies the final state.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim lor_readyState As ReadyState

            ' Vérification de l'application active ( fichier ouvert )
            lor_readyState = My.Component.PreInit.IsValidApplication(Resources)

            ' Returning here skips SaveUserParameters, so savedUserParameters keeps its previous
            ' value.
            If lor_readyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lor_readyState
            End If

            'Ajout du nom de processus de l'application
            Dim processName As String = Resources.ApplicationProcessName

            ' Déclaration du PlugIn AU représentant le message et l'évaluation
            Dim lu_AU As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, lu_AU)

            ' The snapshot is held in the field until TestComplete passes it to
            ' RestoreUserParameters.
            savedUserParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim we_WindowsException As WindowsApplicationException
            we_WindowsException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            we_WindowsException.ErrorNumber = enuExceptionNumber.AU4x8708_PreInit_Error
            Trace.TraceError("Error : " & we_WindowsException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw we_WindowsException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded. The override's result is whatever the base
        ' class decides.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the exercise file from the source folder into the destination folder under its
    ''' destination name. It then opens that copy in Excel, maximizes the window and runs the final
    ''' init tasks.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim sfi_file As FileInfos

        Try
            Dim sfi_folderInfos As New FolderInfos

            sfi_folderInfos.SourceFolder = Paths.SourceFilePath
            ' The default property Paths(Resources) gives the destination folder. FinalTasks below
            ' receives the same value.
            sfi_folderInfos.DestinationFolder = Paths(Resources)

            ' A single source/destination name pair is copied. PreTest and TestComplete later find
            ' the opened workbook by the same File_DestinationName_1 resource.
            sfi_file = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            sfi_folderInfos.FileInfosList.Add(sfi_file)

            FileSystem.FileCopy(sfi_folderInfos)

            ' The copy is opened, not the source file, so the learner's edits never touch the
            ' original in SourceFilePath.
            Dim lo_wkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            'activation du classeur
            lo_wkbook.Activate()
            If Not lo_wkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Paths(Resources))


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim we_WindowsException As WindowsApplicationException
            we_WindowsException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            we_WindowsException.ErrorNumber = enuExceptionNumber.AU4x8708_Init_Error
            Trace.TraceError("Error : " & we_WindowsException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw we_WindowsException
        Finally
            ' Releases the local FileInfos reference on every path, including the exception paths.
            sfi_file = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Records the baseline that PreTest later checks against. It also sets cell comments and
    ''' default active cells, then saves the active workbook so the file on disk matches this state.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim lo_Workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim lo_WorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim lo_SelectedVariantRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim loICell As Microsoft.Office.Interop.Excel.Range = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try


            lo_Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook


            '  Définition des commentaires

            Dim ki_Comment As System.Collections.Generic.List(Of KeyValuePair(Of Integer, String)) = wbManager.CommentCells
            ' Each key is a 1-based sheet index and each value a cell address on that sheet. The
            ' same list object is passed to CreateComment here and to IsCommentOK in PreTest.
            ki_Comment.Add(New KeyValuePair(Of Integer, String)(1, "D8"))
            ki_Comment.Add(New KeyValuePair(Of Integer, String)(2, "K84"))
            ki_Comment.Add(New KeyValuePair(Of Integer, String)(3, "G21"))
            ki_Comment.Add(New KeyValuePair(Of Integer, String)(4, "D7"))


            ' Entries are appended, and this method does not clear the lists, so running
            ' InitComplete again on the same instance would add duplicate entries.
            My.Component.InitComplete.CreateComment(Resources, lo_Workbook, wbManager.CommentCells)

            '   Définition de la cellule active par défaut pour chaque feuille
            Dim ki_ActiveCell As System.Collections.Generic.List(Of KeyValuePair(Of Integer, String)) = wbManager.ActiveCells


            ' Same key scheme as the comments: sheet 1 gets B3, sheet 2 gets B83, and sheets 3 and
            ' 4 get A1.
            ki_ActiveCell.Add(New KeyValuePair(Of Integer, String)(1, "B3"))
            ki_ActiveCell.Add(New KeyValuePair(Of Integer, String)(2, "B83"))
            ki_ActiveCell.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            ki_ActiveCell.Add(New KeyValuePair(Of Integer, String)(4, "A1"))

            My.Component.InitComplete.ActiveCell(Resources, lo_Workbook, wbManager.ActiveCells)

            'nombre de feuilles dans le classeur
            wbManager.SheetsCount = lo_Workbook.Sheets.Count


            ' noms des feuilles
            For i As Integer = 1 To lo_Workbook.Sheets.Count
                ' Names are stored in Sheets order. The cast to Worksheet throws if the workbook
                ' has a sheet that is not a worksheet, and that error is reported under the
                ' InitComplete error number.
                wbManager.SheetsNames.Add(CType(lo_Workbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next


            ' The third sheet by position is assumed to hold the reference cells. Reordering the
            ' sheets changes which sheet is read here and in PreTest.
            lo_WorkSheet = CType(lo_Workbook.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet)

            lo_SelectedVariantRange = CType(lo_Workbook.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet).Range("E4:E6")

            ' Address() returns absolute addresses, so the keys are "$E$4", "$E$5" and "$E$6". An
            ' empty cell converts to 0. Text that cannot be read as a number throws and is wrapped
            ' as an InitComplete error.
            For Each loICell In lo_SelectedVariantRange
                wbManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)(loICell.Address(),
                                                                                       CType(lo_WorkSheet.Range(CType(loICell.Address(), String)).Value(), Double)))
            Next

            'enregistrement du classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim we_WindowsException As WindowsApplicationException
            we_WindowsException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            we_WindowsException.ErrorNumber = enuExceptionNumber.AU4x8708_InitComplete_Error
            Trace.TraceError("Error : " & we_WindowsException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw we_WindowsException
        Finally
            lo_Workbook = Nothing
            lo_WorkSheet = Nothing
            lo_SelectedVariantRange = Nothing
            loICell = Nothing
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Runs a chain of checks and returns the first one that is not Ok, so a later check is reached
    ''' only when all earlier ones passed. The base PreTest is consulted only when every check
    ''' passed.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim lo_ReadyState As ReadyState
        Dim lo_Workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'vérification que l'évaluation soit activée pour l'AU
            lo_ReadyState = My.Component.PreTest.CommonTasks(Resources)

            If lo_ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lo_ReadyState
            End If

            '   Focus sur l'application Excel.
            My.Component.ApplicationManager.Activate()

            'Vérification  que l'on est bien n mode édition - PreTest 7
            lo_ReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If lo_ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lo_ReadyState
            End If

            'Si la variable lo_ReadyState contient une erreur, donc le classeur n'est pas ouvert. Aussi le  Workbook object reste vide
            lo_ReadyState = My.Component.PreTest.GetWorkBook(Resources, lo_Workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            ' lo_Workbook is filled through the ByRef argument only on success. Every later check
            ' uses it, so none may run before this returns Ok.
            If lo_ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lo_ReadyState
            End If

            ''''''''''''Vérification que le classeur  n'est pas caché - PT_AU02
            lo_ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If lo_ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lo_ReadyState
            End If


            'Vérifier que ce classeur est actif
            lo_ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, lo_Workbook)
            If lo_ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lo_ReadyState
            End If

            'nombre de feuilles dans le classeur
            lo_ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, lo_Workbook, wbManager.SheetsCount)
            If lo_ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lo_ReadyState
            End If

            'la presence des noms des feuilles dans le classeur
            lo_ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, lo_Workbook, wbManager.SheetsNames)

            If lo_ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lo_ReadyState
            End If

            '' Verifier la présence des commentaires dans les cellules
            lo_ReadyState = My.Component.PreTest.IsCommentOK(Resources, lo_Workbook, wbManager.CommentCells)

            If lo_ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lo_ReadyState
            End If

            'Verification par nom de feuille
            '   - Valider les cellules

            lo_ReadyState = My.Component.PreTest.IsValidCell(Resources, lo_Workbook.Sheets(3), {"E4:E6"})

            If lo_ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lo_ReadyState
            End If

            ' Passes the address-to-value pairs captured in InitComplete, compared as numbers.
            lo_ReadyState = My.Component.PreTest.HasModifiedCells(Of String, Double)(Resources, lo_Workbook.Sheets(3), wbManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)

            If lo_ReadyState.ReadyState <> EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lo_ReadyState

            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim we_WindowsException As WindowsApplicationException
            we_WindowsException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            we_WindowsException.ErrorNumber = enuExceptionNumber.AU4x8708_PreTest_Error
            Trace.TraceError("Error : " & we_WindowsException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw we_WindowsException
        Finally
            lo_Workbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Scores cells B3:B5 on the fourth sheet. Scoring failures still return ReadyState Ok, so the
    ''' outcome travels in result.Score and result.Message; only unexpected exceptions escape.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim carre As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cel As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim lo_Common As New Tools.Common
        ' The Result is created before the Try, so the caller gets a fresh object even if an
        ' exception is thrown later.
        result = New Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Dim SRF As System.Collections.Generic.List(Of Double)
        Dim correctValue As System.Collections.Generic.List(Of Double)
        Try
            'Verifier les résultats

            carre = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(4), Microsoft.Office.Interop.Excel.Worksheet).Range("B3:B5")


            ' All three cells are checked for Excel errors before any value is compared, so an
            ' error anywhere yields Html_Response_A even if an earlier cell holds a listed value.
            For i As Integer = 1 To 3 Step 1

                cel = carre.Cells(i)

                ' Detect error value or flag XLCVErr which has not been detected by IsError for AYG-4893
                If lo_Common.IsErrorValue(cel) OrElse lo_Common.IsXLCVErr(cel) Then
                    result.Score = ResultScore.Fail
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(EnuReadyState.Ok)
                End If


            Next


            ' For each cell in turn, a non-numeric value gives Html_Response_B, and a value equal
            ' to the matching entry here gives Html_Response_SRF. For example, B3 = 243 gives the
            ' SRF message, but if B3 holds text, B4 is never examined.
            SRF = New System.Collections.Generic.List(Of Double) From
           {243, 375, 342}

            For i As Integer = 1 To 3 Step 1

                cel = carre.Cells(i)


                ' Excel returns numbers as Double, so text, booleans and empty cells fail here.
                ' This pass also guarantees that the CDbl calls in the final loop cannot throw.
                If cel.Value Is Nothing OrElse TypeOf cel.Value IsNot Double Then
                    result.Score = ResultScore.Fail
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(EnuReadyState.Ok)
                End If


                If CDbl(cel.Value) = SRF(i - 1) Then
                    result.Score = ResultScore.Fail
                    result.Message = Resources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New ReadyState(EnuReadyState.Ok)
                End If

            Next

            ' Each cell must equal its entry exactly. B3 = 597, B4 = 718, B5 = 711 reaches
            ' GreatSuccess, while B4 = 719 gives Html_Response_B.
            correctValue = New System.Collections.Generic.List(Of Double) From
            {597, 718, 711}

            For i As Integer = 1 To 3 Step 1

                cel = carre.Cells(i)
                If CDbl(cel.Value) <> correctValue(i - 1) Then
                    result.Score = ResultScore.Fail
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(EnuReadyState.Ok)
                End If

            Next


            ' Reached only when no check above returned early.
            result.Score = ResultScore.GreatSuccess

            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim we_WindowsException As WindowsApplicationException
            we_WindowsException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            we_WindowsException.ErrorNumber = enuExceptionNumber.AU4x8708_Test_Error
            Trace.TraceError("Error : " & we_WindowsException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw we_WindowsException
        Finally
            carre = Nothing
            cel = Nothing
            lo_Common = Nothing
            SRF = Nothing
            correctValue = Nothing
        End Try


        ' The base Test is not called, so success is decided entirely by this method.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Closes the workbooks and restores the session. When the common checks do not return Ok, the
    ''' files in both folders are closed first, but only if the state is None. The result of that
    ''' close replaces the common-check state only when the close itself fails.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim lor_ReadyState As ReadyState

        Try

            ''''''''''''Vérification que l'évaluation soit bien sélectionnée et que l'activité soit en mode évaluation
            lor_ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If lor_ReadyState.ReadyState <> EnuReadyState.Ok Then

                'Fermer le classeur EninfoEvaluation.xlsx si existant ou autre classeur ouvert sans sauvegarder de JalralorInfoEvaluation.xlsx

                If lor_ReadyState.ReadyState = EnuReadyState.None Then
                    Dim lor_ReadyStateCloseFile = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If lor_ReadyStateCloseFile.ReadyState <> EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lor_ReadyStateCloseFile
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lor_ReadyState

            End If

            ''''''''Vérification  que l'on est bien n mode édition
            lor_ReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If lor_ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lor_ReadyState
            End If

            '' fermer classeur JalralorInfoEvaluation.xls
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Fermer les fichiers ouverts autres que ceux ouverts par l'Jalralor Player


            lor_ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here leaves the saved user parameters unrestored and the folder files
            ' open, because those steps come later.
            If lor_ReadyState.ReadyState <> EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lor_ReadyState

            End If


            ''''''''''''' Restoration des parametres utilisateurs par defaut - AU101TC04
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            ' fermer fichier EninfoEvaluation.xls
            lor_ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If lor_ReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lor_ReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim we_WindowsException As WindowsApplicationException
            we_WindowsException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            we_WindowsException.ErrorNumber = enuExceptionNumber.AU4x8708_TestComplete_Error
            Trace.TraceError("Error : " & we_WindowsException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw we_WindowsException
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every closing step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
