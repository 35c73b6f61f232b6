' Grades one Excel exercise by preparing a working copy of a source workbook, then checking that
' cell I33 of its first sheet holds a single lookup call with set arguments. The overrides depend
' on running in order: PreInit, Init, InitComplete, PreTest, Test, TestComplete. All of them
' except Test end by returning the base version's result. Two fields carry state between phases.
' User parameters saved in PreInit are restored in TestComplete. The workbookManager filled in
' InitComplete holds the comment cells and the sheet count and names, and PreTest checks the open
' workbook against it. Every method wraps unexpected exceptions in a WindowsApplicationException
' with its own error number, and passes WindowsApplicationException instances through unchanged.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports sysTrace = System.Diagnostics.Trace


''' <summary>
''' Built on AssignedUnitModel, whose Resources and pioPaths members supply the string resources and
''' folder paths used by every phase.
''' </summary>
Friend Class AU4x8617
    Inherits AssignedUnitModel


#Region "Fields"


    ''' <summary>
    ''' Holds one error number per method. Each method's generic catch sets its number on the
    ''' wrapping WindowsApplicationException, so a logged failure can be traced to the phase that
    ''' raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8617_PreInit_Error = 64510606
        AU4x8617_Init_Error = 64510607
        AU4x8617_InitComplete_Error = 64510608
        AU4x8617_PreTest_Error = 64510609
        AU4x8617_Test_Error = 64510610
        AU4x8617_TestComplete_Error = 64510611
        AU4x8617_RowSorted_Error = 64510612
    End Enum

    ''' <summary>
    ''' Set only in PreInit and read only in TestComplete. TestComplete therefore relies on PreInit
    ''' having run on the same instance.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Records what InitComplete set up in the workbook: comment cells, active cells, sheet count
    ''' and sheet names. PreTest reads the comment cells, count and names to check the open
    ''' workbook. It is created with the instance and set to Nothing at the end of a successful
    ''' TestComplete.
    ''' </summary>
    Private workbookManager As New WorkbookManager

#End Region

#Region "Properties"


    ''' <summary>
    ''' Assigning Nothing to the property name returns the default System.Guid value, not an
    ''' identifier of its own.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Guid = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with one typed as the Excel component's Paths, backed by the base
    ''' pioPaths field. The getter's CType throws if pioPaths holds a value that cannot convert to
    ''' that type.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return CType(MyBase.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Public functions"


    ''' <summary>
    ''' Checks the application first and returns its non-Ok state without doing any setup. Otherwise
    ''' it runs the common pre-init tasks for the configured process name and keeps the saved user
    ''' parameters for TestComplete.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oResult As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            oResult = My.Component.PreInit.IsValidApplication(Resources)

            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oResult
            End If

            Dim applicationProcessName = Resources.ApplicationProcessName
            ' Passed as Nothing, so CommonTasks receives no parent unit.
            Dim parentAssignedUnit As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(applicationProcessName, parentAssignedUnit)
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim eApplicationError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            eApplicationError.ErrorNumber = enuExceptionNumber.AU4x8617_PreInit_Error
            sysTrace.TraceError("Error : " & eApplicationError.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw eApplicationError
        End Try
        ' Reached only when the application check passed and the common tasks did not throw.
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source workbook into the working folder under the destination name, then opens
    ''' that copy in the shared Excel application. It then maximizes the window and runs the final
    ''' init tasks on the working folder.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            Dim foldersInfos As Client.Plugin.Base.Component.FolderInfos
            Dim Workbook As Microsoft.Office.Interop.Excel.Workbook

            'Copy des Fichiers EXCEL 
            foldersInfos = New Client.Plugin.Base.Component.FolderInfos
            With foldersInfos
                ' The destination is Paths(Resources). That same folder is passed to FinalTasks
                ' below and to the closing step in TestComplete.
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths(Resources)
            End With
            ' The resource key File_DestinationName_1 names the copy. PreTest later uses the same
            ' key to build the path of the workbook it checks.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foldersInfos.FileInfosList.Add(fileInfos)
            ' The copy must complete before the open below, which reads the file from the working
            ' path built from the same destination name.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos)

            'Ouvrir Document
            Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            'affectation de la propriete activate a true
            Workbook.Activate()

            ' Maximizes whichever window is active, which after Activate belongs to the workbook
            ' just opened.
            If Not Workbook Is Nothing Then
                'activation de la fenetre active 
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Runs only after the copy, open and window steps succeed; any failure before it skips
            ' the final tasks.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim eApplicationError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            eApplicationError.ErrorNumber = enuExceptionNumber.AU4x8617_Init_Error
            sysTrace.TraceError("Error : " & eApplicationError.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw eApplicationError
        Finally
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the workbook and records its layout: it adds comments, sets active cells and
    ''' scrolls, stores the sheet count and names in workbookManager, then saves. It works on
    ''' ActiveWorkbook, so it relies on Init having left the working copy active.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            With workbookManager.CommentCells
                ' Each pair is an integer and a cell address. The same list goes to CreateComment
                ' here and to IsCommentOK in PreTest, so editing it changes both the comments
                ' placed and the comments checked.
                .Add(New KeyValuePair(Of Integer, String)(1, "K79"))
                .Add(New KeyValuePair(Of Integer, String)(2, "K13"))
            End With

            ' TEST COMMENT EXCEL API 
            My.Component.InitComplete.CreateComment(Resources, oWorkbook, workbookManager.CommentCells)

            With workbookManager.ActiveCells
                ' Pairs in the same integer-and-address form, handed to ActiveCell; they are not
                ' read again later in this class.
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A29"))
            End With

            ' PROPERTY DE SELECTION DE CELLULE SUR SHEET (SELECT)
            My.Component.InitComplete.ActiveCell(Resources, oWorkbook, workbookManager.ActiveCells)

            ' Sets row 29 as the top visible row of the active window, in line with the A29 pair
            ' above.
            My.Component.ApplicationManager.Application.ActiveWindow.ScrollRow = 29

            With workbookManager
                ' Taken after the comment and selection steps, so the recorded layout is the
                ' prepared one. The interop Sheets collection is 1-based, so the loop runs from 1
                ' to Count.
                .SheetsCount = oWorkbook.Sheets.Count
                For iLoop As Integer = 1 To oWorkbook.Sheets.Count
                    .SheetsNames.Add(CType(oWorkbook.Sheets.Item(iLoop), Microsoft.Office.Interop.Excel.Worksheet).Name)
                Next
            End With

            ' Saves the prepared working copy so the comments and selection are in the file on
            ' disk.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim eApplicationError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            eApplicationError.ErrorNumber = enuExceptionNumber.AU4x8617_InitComplete_Error
            sysTrace.TraceError("Error : " & eApplicationError.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw eApplicationError
        Finally
            oWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first non-Ok state unchanged, so no later check
    ''' runs after one fails. Order matters: the workbook lookup sets oWorkBook, and every later
    ''' check reads it.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oResult As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            oResult = My.Component.PreTest.CommonTasks(Resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If
            My.Component.ApplicationManager.Activate()
            oResult = My.Component.PreTest.IsInEditMode(Resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If
            ' oWorkBook starts as Nothing and the checks below use it after this call. The path
            ' comes from File_DestinationName_1, the same name Init copied to.
            oResult = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If
            oResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If
            oResult = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If
            ' Compared against the count recorded in InitComplete, and the next check compares
            ' against the names recorded there. Adding, removing or renaming a sheet after setup
            ' makes the check fail.
            oResult = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook, workbookManager.SheetsCount)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If
            oResult = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, workbookManager.SheetsNames)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If
            ' Sheet 1 is the sheet that Test grades.
            oResult = My.Component.PreTest.IsSheetActive(Resources, CType(oWorkBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet))
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If
            oResult = My.Component.PreTest.IsSheetActive(Resources, CType(oWorkBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet))
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If
            ' Uses the same CommentCells list that InitComplete passed to CreateComment.
            oResult = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, workbookManager.CommentCells)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim eApplicationError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            eApplicationError.ErrorNumber = enuExceptionNumber.AU4x8617_PreTest_Error
            sysTrace.TraceError("Error : " & eApplicationError.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw eApplicationError
        Finally
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the formula in I33 of the first sheet of the active workbook. Each failed rule sets
    ''' Score 0 and a message from its own resource key, then returns Ok, so a wrong answer is a
    ''' normal result and not an error. Only when every rule passes is the score 100. result is
    ''' replaced with a new instance before any check.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim sFunctionName As String = String.Empty
        Dim sFunctionArguments As String = String.Empty
        Dim sValue As String = String.Empty
        Dim commonApiManager As New Tools.Common
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Taken before the Try, so a failure on this line is not wrapped with the Test error
        ' number.
        oSheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            'Verification de la formule de la cellule I33
            If Convert.ToBoolean(oSheet.Range("I33").HasFormula) = False Then
                ' A constant, text or empty cell has no formula and gets the SRF message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Of the error values, #N/A alone goes on to the formula checks, and any other error,
            ' such as #REF! or #VALUE!, gets message B.
            If commonApiManager.IsXLCVErr(oSheet.Range("I33")) Then
                If Not commonApiManager.IsXLCVErr(oSheet.Range("I33"), Tools.Common.XLCVErr.ErrNA) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' The formula is normalized by SimplifiedSigns, and then every $ is removed. This
            ' makes absolute and relative references compare alike, for example $A$32:$E$77
            ' becomes A32:E77.
            sValue = commonApiManager.SimplifiedSigns(oSheet.Range("I33").Formula.ToString)
            sValue = sValue.Replace("$", String.Empty)

            'FONCTIONALITES AJOUTEE RECHERCHE DE FONCTION 
            Dim sVLookupValue As String = Tools.ResourceManager.GetVLookupFunction(My.Component.ApplicationManager.GetThreadLanguage)
            ' A position of -1 means there is no lookup call, which gets message C. A first
            ' position that differs from LastIndexOf means the name appears at least twice, which
            ' gets message H.
            Dim iIndexOf As Integer = sValue.IndexOf(sVLookupValue)
            'PREMIER APPEL DE RECHERCHE DEPUIS LA PROPRIETE NUMERIQUE 
            If iIndexOf = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'RECHERCHE VLOOKUP() SECOND APPEL
            If iIndexOf <> sValue.LastIndexOf(sVLookupValue) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_H")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'REGLE CHAINE COMMENCANT PAR VLOOKUP
            Dim iIndexOfBacketClose As Integer = sValue.IndexOf(")", iIndexOf) + 1
            ' The call runs from the lookup name up to the first ")" after it. For
            ' "=VLOOKUP(H33,A32:E77,4,FALSE)" the name starts at 1 and ")" is at 28, so the
            ' length is 29 - 1 = 28 and the call is "VLOOKUP(H33,A32:E77,4,FALSE)".
            Dim sVLookupFunctionInfos As String = sValue.Substring(iIndexOf, iIndexOfBacketClose - iIndexOf)
            'ALIMENTATION DU ARRAY DES ARGUMENTS DE LA FONCTION VLOOKUP
            Dim arrFunctionArguments As String() = commonApiManager.getArgsFunction(sVLookupFunctionInfos, "")

            'Premier argument de la fonction 
            If arrFunctionArguments(0).Substring(sVLookupValue.Length + 1) <> "H33" Then
                ' The first element still starts with the function name and the character after
                ' it. Substring(name length + 1) removes both, so VLOOKUP(H33 becomes H33, and
                ' that must match exactly.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'SECOND ARGUMENT
            If Not (arrFunctionArguments(1) = "A32:E77" Or arrFunctionArguments(1) = "A33:E77") Then
                ' The table may start at row 32 or row 33, and both ranges end at E77; any other
                ' range, such as A32:E78, gets message E.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' With four arguments, the third must be exactly 4. With three arguments, the last one
            ' keeps the closing parenthesis, so 4) is accepted here. VLOOKUP(H33,A32:E77,4) passes
            ' this rule but fails the next one.
            If Not Convert.ToBoolean(If(arrFunctionArguments.Length = 4, arrFunctionArguments(2) = "4", arrFunctionArguments(2) = "4)")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'QUATRIEME ARGUMENT  FALSE) SOUCI DEPENDANCE DE LANGUAGE
            Dim sBooleanFalseInThreadLangage As String = Tools.ResourceManager.GetBooleanFalse(My.Component.ApplicationManager.GetThreadLanguage)
            ' The fourth argument carries the closing parenthesis and must be the thread
            ' language's word for false, or 0, followed by it. OrElse stops before element 3 is
            ' indexed when there are only three arguments.
            If arrFunctionArguments.Length = 3 OrElse Not (arrFunctionArguments(3) = sBooleanFalseInThreadLangage & ")" Or arrFunctionArguments(3) = "0)") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Rejects anything around the call. For =VLOOKUP(H33,A32:E77,4,FALSE)*2 or
            ' =IFERROR(VLOOKUP(...),0), the extracted call is valid, but the normalized formula is
            ' not = followed by that call, so it gets message H.
            If sValue <> "=" & sVLookupFunctionInfos Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_H")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after every rule above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim eApplicationError As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            eApplicationError.ErrorNumber = enuExceptionNumber.AU4x8617_Test_Error
            sysTrace.TraceError("Error : " & eApplicationError.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw eApplicationError
        Finally
            oSheet = Nothing
        End Try
        ' Every fail path returned earlier with this same Ok state; only Score and Message tell
        ' pass from fail.
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the exercise's files and restores the user parameters. When the common tasks report
    ''' None, all files in the working and template folders are closed before None is returned. Any
    ''' other non-Ok state is returned with no closing at all.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oResult As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            oResult = My.Component.TestComplete.CommonTasks(Resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' A failed close takes precedence, and its state is returned instead of None.
                    Dim oCloseResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oCloseResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oCloseResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oResult
            End If
            ' If this check is not Ok, the method returns before any file is closed or parameter
            ' restored.
            oResult = My.Component.PreTest.IsInEditMode(Resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oResult
            End If

            'Fermeture du fichier d'historique
            '---------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Fermeture des autres fichiers
            '-----------------------------
            oResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' From here on, an early return leaves the user parameters unrestored and
            ' workbookManager still set.
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oResult
            End If

            'Restauration des parametres nom d'utilisateur et répertoire par défaut 
            '----------------------------------------------------------------------
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Runs after the parameters are restored, on the same working folder Init copied into
            ' and on the template folder.
            oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oResult
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim eApplicationError As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            eApplicationError.ErrorNumber = enuExceptionNumber.AU4x8617_TestComplete_Error
            sysTrace.TraceError("Error : " & eApplicationError.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw eApplicationError
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region


#Region "Private functions"
    ''' <summary>
    ''' Joins the values of columns 1 to 5, A to E, of row 33, or of row 76 when bFirstRow is False,
    ''' with hyphens. Values 1, x, empty, 4 and 5 give 1-x--4-5.
    ''' </summary>
    <Obsolete("Fonction qui ne sert plus dans ce point car on ne fait plus de tri. Elle est gardée si un jour on veut trouver une valeur proche, le tri sera nécessaire")> _
    Private Function RowSorted(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal bFirstRow As Boolean) As String
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim sValue As String = String.Empty
        Dim sResult As String = String.Empty

        TraceHelp.DebutTrace(Me.GetType().ToString, "RowSorted")
        Try
            For iCol As Integer = 1 To 5
                If bFirstRow Then
                    oRange = CType(oSheet.Cells(33, iCol), Microsoft.Office.Interop.Excel.Range)
                Else
                    oRange = CType(oSheet.Cells(76, iCol), Microsoft.Office.Interop.Excel.Range)
                End If
                ' An empty cell returns Nothing, which becomes an empty segment instead of failing
                ' on ToString; Type.Missing fills the optional parameter of Value.
                If oRange.Value(System.Type.Missing) Is Nothing Then
                    sValue = String.Empty
                Else
                    sValue = oRange.Value(System.Type.Missing).ToString()
                End If
                ' The first column adds no separator, so five columns always give four hyphens,
                ' even when every cell is empty.
                If iCol = 1 Then
                    sResult &= sValue
                Else
                    sResult = sResult & "-" & sValue
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "RowSorted")
            Throw
        Catch ex As Exception
            Dim eApplicationError As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction RowSorted de la classe : " & Me.GetType().ToString(), ex)
            eApplicationError.ErrorNumber = enuExceptionNumber.AU4x8617_RowSorted_Error
            sysTrace.TraceError("Error : " & eApplicationError.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "RowSorted")
            Throw eApplicationError
        Finally
            oRange = Nothing
        End Try
        ' The joined string is also written with the trace end marker.
        TraceHelp.FinTrace(Me.GetType().ToString, "RowSorted", sResult)
        Return sResult
    End Function

#End Region

End Class
