' Runs one HTML-based assigned unit through the AssignedUnitModel lifecycle. PreInit checks that
' the unit's HTML page exists and opens the HTML container. Init copies the unit's files and
' points the container at that page. Test reads variables from the container's "flash" element to
' set a score of 100 or 0 and a message. TestComplete closes an explorer window, empties the
' unit's folder and closes the container, or asks for manual action if that cleanup fails. Each
' phase brackets its work with DebutTrace/FinTrace, rethrows WindowsApplicationException as it is,
' and wraps any other exception with a phase-specific error number.
Imports System.IO

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports System.Diagnostics

Friend Class AU2x699007
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' One error number per lifecycle phase, consecutive from PreInit to TestComplete. Each phase's
    ''' catch-all handler stores its value in ErrorNumber of the WindowsApplicationException it
    ''' throws, so a logged number shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x699007_PreInit_Error = 22493254
        AU2x699007_Init_Error = 22493255
        AU2x699007_InitComplete_Error = 22493256
        AU2x699007_PreTest_Error = 22493257
        AU2x699007_Test_Error = 22493258
        AU2x699007_TestComplete_Error = 22493259
    End Enum

#End Region

#Region "Variables"

    ''' <summary>
    ''' Used by PreInit and Init to build the same page URL with CombineUrl from BaseAnimatedAusUri,
    ''' the Var_MES_Reference value and the HtmlContainer_FileName_MES base resource.
    ''' </summary>
    Private Common As New Tools.Common
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    'La néceessité de cette propriété vient d'avoir récupérer une instance concrete et non une instance de l'interface ;
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Every Paths use in this class goes through this cast. CType throws
            ' InvalidCastException when pioPaths holds an incompatible object, and yields Nothing
            ' when pioPaths is Nothing.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region
#Region "Methodes"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Dim HtmlFilePath As String
        Dim State As AssignedUnit.ReadyState

        Try
            HtmlFilePath = Me.Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES"))
            ' A non-Ok state returns at once, so neither InitHtmlContainer nor MyBase.PreInit runs
            ' and the container stays unopened. The trace is closed first, as on every exit path
            ' of each phase.
            State = My.Component.PreInit.IsHtmlFileExist(HtmlFilePath, Me.Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return State
            End If
            ' Opens the container titled with the unit's resource title. Init later sets its
            ' content path, Test reads from it and TestComplete closes it, so those phases rely on
            ' this call.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
        Catch ExceptionWAE As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch Exception As System.Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), Exception)
            NewException.ErrorNumber = enuExceptionNumber.AU2x699007_PreInit_Error
            Trace.TraceError("Error : " & NewException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw NewException
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim newFile As FileInfos
        Dim newFolder As FolderInfos

        Try
            newFolder = New FolderInfos
            ' Files are read from the Anims subfolder of the source path. They are written to a
            ' folder named by Var_MES_Reference under the path the Paths indexer returns for these
            ' resources.
            newFolder.SourceFolder = IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            newFolder.DestinationFolder = IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))
            'copie des fichiers si ils n'existent pas
            newFile = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            newFolder.FileInfosList.Add(newFile)
            ' Both FileCopy and ExtractFile take File_SourceName_1 from the source folder. The
            ' copy stores it as File_DestinationName_1, and the extraction then writes into the
            ' same destination folder.
            FileSystem.FileCopy(newFolder, False)
            FileSystem.ExtractFile(Path.Combine(newFolder.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), newFolder.DestinationFolder, True)

#Region "Code pour le rapprochement de script"

            ' This is the same URL PreInit checked, so the container is pointed at the page whose
            ' existence was confirmed there.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(Me.Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))
#End Region
        Catch ExceptionWAE As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch Exception As System.Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), Exception)
            NewException.ErrorNumber = enuExceptionNumber.AU2x699007_Init_Error
            Trace.TraceError("Error : " & NewException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw NewException
        Finally
            ' Runs on success and on failure, clearing the locals before the method returns or
            ' rethrows.
            newFolder = Nothing
            newFile = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Clears testSave on the shared InitComplete component before MyBase.InitComplete
            ' runs.
            My.Component.InitComplete.testSave = False

        Catch ExceptionWAE As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch Exception As System.Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), Exception)
            NewException.ErrorNumber = enuExceptionNumber.AU2x699007_InitComplete_Error
            Trace.TraceError("Error : " & NewException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw NewException
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' The Try block is empty, so neither handler can run and this phase only adds tracing
        ' around MyBase.PreTest.
        Try

        Catch ExceptionWAE As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch Exception As System.Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), Exception)
            NewException.ErrorNumber = enuExceptionNumber.AU2x699007_PreTest_Error
            Trace.TraceError("Error : " & NewException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw NewException
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    'test du AU


    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try


            ' Because result is ByRef, the caller's object is replaced here. If a later read
            ' throws, the caller keeps this new Result holding only the parts already set.
            result = New AssignedUnit.Result
            ' CBool converts whatever GetVariable returns for Bravo. A value converting to True,
            ' such as "true", gives 100, and False gives 0. A value that can't be converted throws
            ' and is wrapped with the Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' NoCheck is read only on failure, where it matters. It selects message A
            ' when True and message B when False.
            Dim NoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

            Dim sChecked As String
            ' On success, the ItemsChecked text goes into Html_WellDone_MES as returned. On
            ' failure, ItemsNotChecked passes through HtmlEncode first. For example, Bravo false
            ' and NoCheck true give Html_Response_A_MES with the encoded unchecked items. ToString
            ' on a Nothing variable throws and is wrapped.
            If result.Score = 100 Then
                sChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), sChecked)
            Else
                Dim sNotChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()
                If NoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(sNotChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(sNotChecked))
                End If
            End If

        Catch ExceptionWAE As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch Exception As System.Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), Exception)
            NewException.ErrorNumber = enuExceptionNumber.AU2x699007_Test_Error
            Trace.TraceError("Error : " & NewException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw NewException
        End Try
        ' Unlike the other phases, Test returns its own Ok state rather than MyBase.Test's result,
        ' and it closes the trace with an Ok tag.
        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim mbcManualAction As New MessageBoxContent
        Dim toolsCommon As New Tools.Common

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' The inner handler catches every exception, WindowsApplicationException included, so
            ' a failed window close or folder emptying never reaches the outer handlers. It
            ' returns ShowDialogAndWaitForManualAction with a warning box built from
            ' General_Message_AP, and it skips CloseHtmlContainer and MyBase.TestComplete.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)
                ' Empties the folder the Paths indexer returns for these resources, which is the
                ' parent of Init's destination folder. This runs only after the explorer window
                ' has been closed.
                FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))
            Catch ExceptionAP As System.Exception
                With mbcManualAction
                    .Message = Me.Resources.GetStringValue("General_Message_AP")
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, mbcManualAction)
            End Try
            ' Reached only when cleanup succeeded. A failure here goes to the outer handlers and
            ' is wrapped with the TestComplete number unless it is already a
            ' WindowsApplicationException.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ExceptionWAE As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch Exception As System.Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), Exception)
            NewException.ErrorNumber = enuExceptionNumber.AU2x699007_TestComplete_Error
            Trace.TraceError("Error : " & NewException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw NewException
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

End Class
