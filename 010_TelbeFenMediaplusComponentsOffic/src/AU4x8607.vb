' Grades an Excel exercise on a table in a copy of a source workbook, through lifecycle overrides
' that trace their entry and exit. Init copies and opens the workbook. InitComplete records the
' sheet count and sheet names in workbookTracker, and PreTest checks the open workbook against
' those records before grading. Test scores the first table on sheet 1 only through result.
' TestComplete closes files and restores the user parameters that PreInit saved, so PreInit must
' have run for that restore to have values. Any exception that is not already a
' WindowsApplicationException is wrapped in one that carries the error number of its phase.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp


Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each override runs its own steps first and calls the base implementation only when none of them
''' returned early or threw. Test is the exception and never calls the base.
''' </summary>
Friend Class AU4x8607
    Inherits AssignedUnitModel


#Region " Enumerations "
    ' Constantes JALRALOR
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' A phase assigns its value to ErrorNumber only when it wraps a foreign exception. A
        ''' WindowsApplicationException raised inside a phase is rethrown with its own number.
        ''' </summary>
        AU4x8607_PreInit_Error = 64510471
        AU4x8607_Init_Error = 64510473
        AU4x8607_InitComplete_Error = 64510474
        AU4x8607_PreTest_Error = 64510476
        AU4x8607_Test_Error = 64510478
        AU4x8607_TestComplete_Error = 64510479
    End Enum
#End Region
#Region " Variables "
    ''' <summary>
    ''' Filled by PreInit and read back in TestComplete when the user parameters are restored.
    ''' </summary>
    Private savedUserParameters As Tools.UserParameters
    ''' <summary>
    ''' TestComplete sets this to Nothing once it has got through, so this instance cannot run
    ''' InitComplete or PreTest again afterwards.
    ''' </summary>
    Private workbookTracker As New Tools.WorkbookManager
#End Region
#Region " Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the base field pioPaths as this component's Paths type. DirectCast throws
    ''' InvalidCastException if that field holds another type.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return DirectCast(Me.pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region " Pre-Init "
    Public Overrides Function PreInit() As AssignedUnit.ReadyState


        DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim currentState As AssignedUnit.ReadyState

            ' When the application is not valid, its state is returned at once, so CommonTasks,
            ' the parameter save and the base PreInit do not run.
            currentState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return currentState
            End If

            ' Catch the name of the Process
            Dim strProcessName As String = Resources.ApplicationProcessName

            ' Perform the common tasks
            ' (say No = send nothing to this AU)

            Dim targetUnit As My.Component.PreInit.AU101 = Nothing
            ' targetUnit is passed as Nothing, so no other unit is given to the common tasks.
            My.Component.PreInit.CommonTasks(strProcessName, targetUnit)

            ' Save the UserParameters  (shadowing standard PreInit)
            savedUserParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "PreInit")

            ' A bare Throw keeps the original stack trace and error number of an exception that is
            ' already in the component's format.
            Throw

        Catch ex As Exception

            ' The original exception is kept as the inner exception, so its details survive the
            ' wrapping.
            Dim wapEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation " & _
                "de la classe : " & Me.GetType.ToString, ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU4x8607_PreInit_Error

            Trace.TraceError("Error : " & wapEx.ToString)

            FinTrace(Me.GetType.ToString, "PreInit")

            Throw wapEx

        End Try

        FinTrace(Me.GetType.ToString, "PreInit")

        ' The base result is reached only when the validity check returned Ok and nothing threw.
        Return MyBase.PreInit()


    End Function
#End Region
#Region " Init "
    Public Overrides Function Init() As AssignedUnit.ReadyState


        DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear it on every path.
        Dim fileInfo As FileInfos

        Try

            Dim folderInfo As New FolderInfos
            folderInfo.SourceFolder = Me.Paths.SourceFilePath
            folderInfo.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            ' The destination name from File_DestinationName_1 is also used by PreTest to find the
            ' working file, so both phases locate the same copy.
            fileInfo = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)

            ' The copy has to exist before Workbooks.Open below, which opens the copy in the
            ' working folder and not the source file.
            FileSystem.FileCopy(folderInfo)

            Dim classeurManager As Workbook

            classeurManager = CType(My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))), Workbook)

            classeurManager.Activate()

            If Not classeurManager Is Nothing Then
                ' ActiveWindow is the window of the workbook that was just activated, so it is
                ' that window that gets maximized.
                CType(My.Component.ApplicationManager.Application.ActiveWindow, 
                Microsoft.Office.Interop.Excel.Window).WindowState =
                Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' Receives the same working folder that the copy was written to.
            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            Dim wapEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation " &
                "de la classe : " + Me.GetType.ToString, ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU4x8607_Init_Error

            Trace.TraceError("Error : " & wapEx.ToString)

            FinTrace(Me.GetType.ToString, "Init")

            Throw wapEx
        Finally

            fileInfo = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region
#Region " Init-complete "
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim wbWorkbook As Workbook = Nothing
        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Relies on Init having left the working copy as the active workbook.
            wbWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' The pair is the sheet index and cell address, here sheet 1 and A1. ActiveCell
            ' applies it to the workbook.
            workbookTracker.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))

            My.Component.InitComplete.ActiveCell(Me.Resources, wbWorkbook, workbookTracker.ActiveCells)
            ' The count and names recorded here are what IsSheetNumberOK and IsSheetsNameOK
            ' compare against in PreTest. Names are appended, so each call adds to the list.
            workbookTracker.SheetsCount = wbWorkbook.Sheets.Count
            ' Excel's Sheets collection is 1-based, hence 1 To Count. DirectCast fails on a sheet
            ' that is not a Worksheet, and that failure is wrapped with the InitComplete error
            ' number.
            For i As Integer = 1 To wbWorkbook.Sheets.Count
                workbookTracker.SheetsNames.Add(DirectCast(wbWorkbook.Sheets(i), Worksheet).Name)
            Next
            ' Saves the workbook with the active cell that was set above.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim wapEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la " &
                "classe : " + Me.GetType.ToString, ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU4x8607_InitComplete_Error

            Trace.TraceError("Error : " & wapEx.ToString)

            FinTrace(Me.GetType.ToString, "InitComplete")

            Throw wapEx
        Finally

            wbWorkbook = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region " Pre-Test "
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Each check below returns its state as soon as it is not Ok, so the order sets which
        ' failure the caller sees first.
        Dim currentState As AssignedUnit.ReadyState
        Dim wbWorkbook As Workbook = Nothing
        DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Perform common PreTests
            currentState = My.Component.PreTest.CommonTasks(Me.Resources)

            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If


            ' Brings the application forward before the edit-mode check and the workbook checks.
            My.Component.ApplicationManager.Activate()

            currentState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Until this call wbWorkbook is Nothing. It is the only call that receives wbWorkbook
            ' before the later checks read it, so it must stay ahead of them.
            currentState = My.Component.PreTest.GetWorkBook(Me.Resources, wbWorkbook,
                Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            currentState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            currentState = My.Component.PreTest.IsWorkBookActive(Me.Resources, wbWorkbook)
            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Compares against the count that InitComplete recorded. If PreTest runs before
            ' InitComplete, the tracker holds no recorded values.
            currentState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wbWorkbook, workbookTracker.SheetsCount)
            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            currentState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wbWorkbook, workbookTracker.SheetsNames)
            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Test reads ListObjects(1) on sheet 1, so this check guards that lookup.
            currentState = My.Component.PreTest.IsListObjectsNumberOk(Me.Resources, DirectCast(wbWorkbook.Sheets(1), Worksheet))
            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' The 4 matches the four filters, Filters(1) to Filters(4), that Test inspects.
            currentState = My.Component.PreTest.CountFilterOk(Me.Resources, DirectCast(
                wbWorkbook.Sheets(1), Worksheet), 4)
            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim wapEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la " & _
                "classe : " & Me.GetType.ToString, ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU4x8607_PreTest_Error

            Trace.TraceError("Error : " & wapEx.ToString)

            FinTrace(Me.GetType.ToString, "PreTest")

            Throw wapEx

        Finally

            ' Finally also runs on each early Return inside the Try, so the reference is cleared
            ' on every path.
            wbWorkbook = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region
#Region " Test "
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim shWorksheet As Worksheet = Nothing
        Dim shWorksheet2 As Worksheet = Nothing
        Dim strCurrentCell As String = String.Empty
        ' The ByRef result is replaced at once, so the caller never reads a score left over from
        ' an earlier call.
        result = New AssignedUnit.Result()
        Dim extend As ListObject = Nothing
        ' These lookups run before DebutTrace and outside the Try. An exception here, such as no
        ' table on sheet 1, is neither traced nor wrapped by this method.
        shWorksheet = DirectCast(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Worksheet)
        shWorksheet2 = DirectCast(My.Component.ApplicationManager.Application.ActiveSheet, Worksheet)
        ' The user's active cell is saved so that later failure branches can select it again
        ' before returning.
        strCurrentCell = My.Component.ApplicationManager.Application.ActiveCell.Address()
        Dim firstCell As Range = shWorksheet.Range("A1")
        firstCell.Select()
        extend = shWorksheet.ListObjects(1)
        DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' A table with no AutoFilter object fails at once with response A.
            If extend.AutoFilter Is Nothing Then
                ' si le filtre automatique n'est pas activé
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState
            End If

            ' FilterMode is True only while filter criteria hide rows. Any of the four column
            ' filters being On then gives response A.
            If shWorksheet2.FilterMode Then
                If shWorksheet2.AutoFilter.Filters(1).On _
                    Or shWorksheet2.AutoFilter.Filters(2).On _
                    Or shWorksheet2.AutoFilter.Filters(3).On _
                    Or shWorksheet2.AutoFilter.Filters(4).On Then

                    ' Vérifie si le filtre automatique est activé 
                    ' en vérifiant qu'il y ait au moins un filter qui est ON

                    shWorksheet.Range(strCurrentCell).Select()

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")

                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState
                End If
            End If
            ' A nonzero count converts to True in VB, so any remaining sort field gives response
            ' A.
            If extend.Sort.SortFields.Count Then
                shWorksheet.Range(strCurrentCell).Select()

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState
            End If
            ' The total row must be displayed, otherwise response B.
            If Not extend.ShowTotals Then
                ' Vérifie que la ligne de total existe
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState
            End If
            ' Selecting the data body makes Application.Selection report its address, which the
            ' checks below read.
            extend.DataBodyRange.Select()
            ' Substring(8) drops the eight characters of a prefix such as "$A$2:$D$", leaving the
            ' last row number. For example, "$A$2:$D$95" gives 95, which is above 90, so the
            ' answer gets response SRF. Or does not short-circuit, so CInt runs even when the
            ' first comparison already matched.
            If CType(My.Component.ApplicationManager.Application.Selection, Range).Address = "$A$2:$D$90" Or
                CInt(CType(My.Component.ApplicationManager.Application.Selection, Range).Address.Substring(8)) > 90 Then
                shWorksheet.Range(strCurrentCell).Select()

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState
            End If
            'Vérifie si la plage va vers la ligne précedente avant la ligne total
            If Not (CType(My.Component.ApplicationManager.Application.Selection, Range).Address = "$A$2:$D$87") Then
                shWorksheet.Range(strCurrentCell).Select()

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState
            End If
            ' Range.Text is the displayed text of the cell. Each of A83 to A87 is compared without
            ' regard to case against its resource value, and any mismatch gives response B.
            If shWorksheet.Range("A87").Text.ToString().ToLower() <>
                Resources.GetStringValue("Var_CellA87Value").ToLower() Or
                shWorksheet.Range("A86").Text.ToString().ToLower() <>
                Resources.GetStringValue("Var_CellA86Value").ToLower() Or
                shWorksheet.Range("A85").Text.ToString().ToLower() <>
                Resources.GetStringValue("Var_CellA85Value").ToLower() Or
                shWorksheet.Range("A84").Text.ToString().ToLower() <>
                Resources.GetStringValue("Var_CellA84Value").ToLower() Or
                shWorksheet.Range("A83").Text.ToString().ToLower() <>
                Resources.GetStringValue("Var_CellA83Value").ToLower() Then

                shWorksheet.Range(strCurrentCell).Select()

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState
            End If

            ' Reached only when every check above passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception

            Dim wapEx As WindowsApplicationException =
                New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU4x8607_Test_Error

            Trace.TraceError("Error : " & wapEx.ToString)

            FinTrace(Me.GetType.ToString, "Test")

            Throw wapEx
        Finally

            ' Runs after the early returns as well, releasing the sheet and table references.
            shWorksheet = Nothing
            shWorksheet2 = Nothing
            extend = Nothing

        End Try

        ' Successful runs trace "Ok", while each early return traces the key of the response it
        ' sent.
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState()
    End Function
#End Region
#Region " TestComplete "
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim currentState As AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' The common tasks decide whether the closing steps below may run.
            currentState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Si, bien que l'application ne soit pas prête, la suite du traitement prévoit
                ' de la fermer, la suite du processus devient autorisée
                If currentState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Si la fermeture échoue, renvoyer le readyState d'erreur
                    Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' A failed close takes priority over the common-task state.
                    If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return result 'Closing the file has failed
                    End If
                End If

                FinTrace(Me.GetType.ToString, "TestComplete")
                ' The state from the common tasks is returned even when the files were closed
                ' successfully.
                Return currentState

            End If

            ' Reuses the edit-mode check from PreTest, so files are not closed while a cell is
            ' being edited.
            currentState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState

            End If

            ' Fermeture du classeur utilisé.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            ' Close all other file
            currentState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState

            End If


            ' Restore UserParameters
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            ' Runs after the parameters are restored and is the last check, so a failure here
            ' still returns before the tracker is released and before the base TestComplete runs.
            currentState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If currentState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState 'Closing the file has failed
            End If


        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            ' Cette exception (nommée ApplicationException) est lancée par un composant 
            ' au programme appelant lorsque celui-ci peut s'en sortir
            Throw

        Catch ex As Exception
            Dim wapEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU4x8607_TestComplete_Error
            Trace.TraceError("Error : " & wapEx.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            ' Cette exception (nommée WindowsApplicationException) est lancée par un composant 
            ' au programme appelant lorsque celui-ci ne peut absolument rien faire
            Throw wapEx

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookTracker = Nothing

        FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every close step returned Ok.
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
