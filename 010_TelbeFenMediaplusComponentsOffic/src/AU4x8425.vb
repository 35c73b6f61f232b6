' Runs one Excel exercise through the plugin's lifecycle. PreInit checks the application and saves
' the user's settings. Init copies the template into the working folder and opens that copy
' maximized. InitComplete records the workbook's state in workbookManager: the comment and active
' cells, the sheet count and names, and the first picture on the first sheet. PreTest compares the
' open workbook with that record and stops at the first check that is not Ok, then Test scores 100
' if the recorded picture is rotated 270 degrees and 0 otherwise. TestComplete closes the files
' and restores the saved settings.
Option Explicit On
Option Strict On

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Core
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports ExcelInterop = Microsoft.Office.Interop.Excel


''' <summary>
''' The phases share two fields. userParameters is set in PreInit and read in TestComplete, and
''' workbookManager is filled in InitComplete and read in PreTest and Test. The phases must
''' therefore run in that order on the same instance.
''' </summary>
Friend Class AU4x8425
    Inherits AssignedUnitModel


#Region "Enumeration"

    ''' <summary>
    ''' Each phase has its own number, which it sets as ErrorNumber on the exception it wraps, so a
    ''' logged number shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8425_PreInit_Error = 64510325
        AU4x8425_Init_Error = 64510326
        AU4x8425_InitComplete_Error = 64510327
        AU4x8425_PreTest_Error = 64510328
        AU4x8425_Test_Error = 64510329
        AU4x8425_TestComplete_Error = 64510330
    End Enum

#End Region

#Region "Attribut"

    ''' <summary>
    ''' Stays Nothing until PreInit gets past its application check. TestComplete hands it back to
    ''' RestoreUserParameters.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance. Its lists only grow, since nothing in this class clears them, so
    ''' the recorded values assume InitComplete runs once per instance.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region "Proprietes"


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim ocGuid As System.Guid
            Return ocGuid
        End Get
    End Property


    ''' <summary>
    ''' Exposes the inherited pioPaths field typed as Paths. The getter's CType fails at run time if
    ''' pioPaths holds an object of another type.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get

        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methodes"


    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'DO NOT MODIFY BEGIN
            Dim ocReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state from the application check returns at once. That skips CommonTasks,
            ' the settings save and MyBase.PreInit, so userParameters stays unset.
            If ocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ocReadyState
            End If


            ' A mettre pour chaque AU car c'est à la racine du projet 
            Dim sousAU As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, sousAU)

            ' A mettre pour chaque AU car en fin de package on en a besoin pour sauvegarder le package
            Me.userParameters = My.Component.PreInit.SaveUserParameters

            'DO NOT MODIFY END

        Catch ex1 As WindowsApplicationException
            ' Exceptions already of the plugin's type are rethrown with a bare Throw. This keeps
            ' their stack trace and error number instead of wrapping them a second time, and every
            ' phase below follows the same pattern.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex2 As Exception
            ' DO NOT MODIFY BEGIN
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex2)
            ' Any other exception is wrapped with this phase's number and logged before it is
            ' thrown, so callers only ever see WindowsApplicationException from this method.
            oException.ErrorNumber = CInt(enuExceptionNumber.AU4x8425_PreInit_Error)
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException
            ' DO NOT MODIFY END
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded. The base class supplies the final ready state.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim ofiInfo As PluginComponent.FileInfos

        Try

            'Copy Template to Source Folder
            Dim ofiFolder As New PluginComponent.FolderInfos
            ' The template in SourceFilePath is copied into the working folder under the
            ' File_DestinationName_1 resource name. That same name is used below to open the copy
            ' and again in PreTest to locate it, so all three uses must agree.
            ofiFolder.SourceFolder = Paths.SourceFilePath
            ofiFolder.DestinationFolder = Paths.WorkingFolder(Resources)

            ofiInfo = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                         Resources.GetStringValue("File_DestinationName_1"))

            ofiFolder.FileInfosList.Add(ofiInfo)

            PluginComponent.FileSystem.FileCopy(ofiFolder)

            'Open Working File 
            Dim oWB As ExcelInterop.Workbook

            ' Opens the copied file rather than the template, so the learner's edits land on the
            ' copy in the working folder.
            oWB = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")))
            oWB.Activate()

            If Not oWB Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If


            ' Finalisation recuperations des chemins 
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))
        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex2 As Exception
            ' DO NOT MODIFY BEGIN
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex2)
            oException.ErrorNumber = CInt(enuExceptionNumber.AU4x8425_Init_Error)
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oException
            ' DO NOT MODIFY END
        Finally
            ' The Finally runs on success and on failure, dropping the file-info reference either
            ' way.
            ofiInfo = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim oWB As ExcelInterop.Workbook = Nothing
        Dim oWS As ExcelInterop.Worksheet = Nothing
        Dim oShape As ExcelInterop.Shape = Nothing

        Try
            ' Reads ActiveWorkbook rather than opening a file, so it relies on Init having opened
            ' and activated the working copy.
            oWB = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Get comments
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' Each entry pairs an integer with a cell address. The same CommentCells list is later
            ' passed to IsCommentOK in PreTest, so changing the address here changes which cell
            ' that check inspects.
            My.Component.InitComplete.CreateComment(Resources, oWB, (workbookManager.CommentCells))

            ' Get ActiveCell
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            ' Within this class, ActiveCells is used only by this call. PreTest has no matching
            ' check for it.
            My.Component.InitComplete.ActiveCell(Resources, oWB, (workbookManager.ActiveCells))

            ' Get Sheets count
            workbookManager.SheetsCount = oWB.Sheets.Count

            ' Get Sheet names
            For i As Integer = 1 To oWB.Sheets.Count
                ' Names are stored in sheet index order, for example {"Sheet1", "Sheet2"}, and
                ' PreTest compares them through IsSheetsNameOK. Because each sheet is cast to
                ' Worksheet, a chart sheet in the workbook would fail the cast and surface as the
                ' InitComplete error.
                With CType(CType(oWB.Sheets.Item(CObj(i)), ExcelInterop.Worksheet), ExcelInterop._Worksheet)
                    workbookManager.SheetsNames.Add(.Name)
                End With
            Next
            ' Only the first sheet is scanned for pictures, which matches the sheet that Test
            ' reads through Item(1).
            oWS = CType(oWB.Sheets.Item(1), ExcelInterop.Worksheet)

            'Get Shape
            For i As Integer = 1 To oWS.Shapes.Count
                oShape = oWS.Shapes.Item(i)
                ' Stops at the first picture. With shapes text box, picture A and picture B, only
                ' picture A's name is stored. With no picture nothing is stored, and Test's
                ' Item(0) lookup then has no entry to read.
                If oShape.Type = MsoShapeType.msoPicture Then
                    workbookManager.Shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(oShape.Name.ToString, Microsoft.Office.Core.MsoShapeType.msoPicture))
                    Exit For
                End If
            Next

            ' Saves the working copy after the snapshot, so the file on disk matches the state
            ' just recorded.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()


        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex2 As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex2)
            oException.ErrorNumber = CInt(enuExceptionNumber.AU4x8425_InitComplete_Error)
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oException
        Finally
            ' References are released in Finally whether or not the snapshot succeeded.
            oShape = Nothing
            oWB = Nothing
            oWS = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim ocReadyState As AssignedUnit.ReadyState
        Dim oWB As ExcelInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' DO NOT MODIFY BEGIN
            ocReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns a ReadyState. The first one that is not Ok is returned as is
            ' after the trace closes, and the remaining checks are skipped, so their order decides
            ' which problem gets reported.
            If ocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ocReadyState
            End If
            ' DO NOT MODIFY END
            My.Component.ApplicationManager.Activate()

            ' Verify Edit Mode
            ocReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ocReadyState
            End If

            ' Get Workbook Instance
            ocReadyState = My.Component.PreTest.GetWorkBook(Resources, oWB, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The oWB passed to GetWorkBook is the same variable handed to every later check, so
            ' this call must stay ahead of them.
            If ocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ocReadyState
            End If

            ' Verify Hide Window
            ocReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ocReadyState
            End If

            ' Active Workbook
            ocReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWB)
            If ocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ocReadyState
            End If

            ' Verify Sheets count
            ocReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWB, workbookManager.SheetsCount)
            ' Compares against the count recorded in InitComplete. For example, if 3 sheets were
            ' recorded and the learner added a fourth, this check returns its state before any
            ' names are compared.
            If ocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ocReadyState
            End If

            ' Verify Sheet names
            ocReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWB, workbookManager.SheetsNames)
            If ocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ocReadyState
            End If

            ' Verify Comments
            ocReadyState = My.Component.PreTest.IsCommentOK(Resources, oWB, workbookManager.CommentCells)
            If ocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ocReadyState
            End If

            ' Verify Shape
            ocReadyState = My.Component.PreTest.IsShapeOK(Me.Resources, oWB, 1, workbookManager.Shape)
            ' Receives the picture list recorded from the first sheet in InitComplete, together
            ' with the value 1.
            If ocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ocReadyState
            End If

        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex2 As Exception
            ' DO NOT MODIFY BEGIN
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex2)
            oException.ErrorNumber = CInt(enuExceptionNumber.AU4x8425_PreTest_Error)
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oException
            ' DO NOT MODIFY END
        Finally
            oWB = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only if every check returned Ok.
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' result is replaced before the Try, so the caller's variable already points to the new
        ' object even if an exception follows.
        result = New AssignedUnit.Result()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Finds the picture on the first sheet of the active workbook by the name stored in
            ' InitComplete. A Rotation of exactly 270 jumps to Ok, while any other value, such as
            ' 90 or 269.5, falls through to a score of 0.
            If (CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets.Item(1), ExcelInterop._Worksheet).Shapes.Item(workbookManager.Shape.Item(0).Key)).Rotation = 270 Then
                GoTo Ok
            End If

            ' A miss still returns an Ok ready state. The outcome travels only in result.Score and
            ' result.Message.
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_SRF")

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

Ok:
            ' After the Ok label, execution leaves the Try and reaches the final trace and return
            ' below.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex2 As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex2)
            oException.ErrorNumber = CInt(enuExceptionNumber.AU4x8425_Test_Error)
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oException
        Finally

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' DO NOT MODIFY BEGIN
            Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks is not Ok, a None state still triggers closing the files in the
            ' working and template folders before that state is returned. If the closing itself
            ' fails, its state is returned instead. Any other non-Ok state from CommonTasks is
            ' returned directly.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ocReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ocReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Verify Edit Mode
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' The working file is closed first and then the other files. Both happen before the
            ' user's settings are restored and before the final sweep of the folders.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Ferme les autres fichiers
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Réstaure les preferences utilisateurs
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' A mettre obligatoirement pour chaque AU car sinon cela pose des problemes pour sauvegarder le package
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Me.Resources)
            ' This last sweep covers the working and template folders. A non-Ok state here is
            ' returned before MyBase.TestComplete is called.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result

            End If
            ' DO NOT MODIFY END
        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex2 As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex2)
            oException.ErrorNumber = CInt(enuExceptionNumber.AU4x8425_TestComplete_Error)
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every closing step and the settings restore succeeded.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
