' Drives one Word exercise through a fixed pipeline of steps inherited from AssignedUnitModel:
' PreInit, Init, InitComplete, PreTest and TestComplete. PreInit checks the application, empties
' the working folder and saves the user's settings into userParameters. Init copies the exercise
' file into that folder and opens it in Word. TestComplete later restores those settings and
' closes files, so PreInit must run first or both get Nothing. Every step wraps unexpected errors
' in a WindowsApplicationException carrying its own enuExceptionNumber, and calls the base step
' only once all its own work has succeeded.
Imports System.Runtime.InteropServices
Imports System.Windows.Automation
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Interop.Word
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Friend Class AU3x8901 : Inherits AssignedUnitModel
#Region "Attributes"
    ''' <summary>
    ''' Filled by PreInit and read by Init and TestComplete; it stays Nothing if PreInit failed or
    ''' never ran.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the working copy and set back to Nothing by PreTest's Finally, which
    ''' drops only this reference and does not close the document in Word.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region
#Region "Constructor"
    Public Sub New()

    End Sub
#End Region
#Region "Properties"
    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Exposes pioPaths under the Paths name that every step uses to build source and working
    ''' locations.
    ''' </summary>
    Protected Property Paths As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property
#End Region
#Region "Methods"
#Region "Assigned Units Steps"
#Region "PreInit"
    ''' <summary>
    ''' Procédure appelée dans pipeline
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        ' Every exit path below calls FinTrace once, so each DebutTrace entry in the trace is
        ' always closed.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' A state other than Ok goes straight back to the caller, so the working folder is
            ' left untouched and MyBase.PreInit is skipped.
            Dim ensReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If ensReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ensReadyState
            End If

            ' Emptied before Init copies into it, so no file from an earlier run sits beside the
            ' fresh copy.
            PluginComponent.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            ' Captured only after the common tasks have run, and kept until TestComplete restores
            ' it.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped, logged and given this step's own error number.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8901_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region
#Region "Init"
    ''' <summary>
    ''' Procédure appelée dans pipeline
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fiiJalralorFile As PluginComponent.FileInfos
        Try
            Dim fdiJalralorFolder As New PluginComponent.FolderInfos
            ' The file is copied from the source path into the working folder, so the exercise
            ' works on a copy and the source file is not opened.
            fdiJalralorFolder.SourceFolder = Paths.SourceFilePath
            fdiJalralorFolder.DestinationFolder = Paths.WorkingFolder(Resources)

            ' The resource value File_SourceName_1 names the file to copy and
            ' File_DestinationName_1 the name it gets in the working folder; Documents.Open below
            ' reuses the second name to find the copy.
            fiiJalralorFile = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fdiJalralorFolder.FileInfosList.Add(fiiJalralorFile)

            PluginComponent.FileSystem.FileCopy(fdiJalralorFolder)

            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating brings the newly opened copy to the front before the initial view is set
            ' up.
            document.Activate()

            My.Component.Init.ManageInitialView(Paths)
            ' Relies on userParameters from PreInit; without that step Nothing is passed here.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8901_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Clears the local on every path, including after an exception.
            fiiJalralorFile = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region
#Region "InitComplete"
    ''' <summary>
    ''' Procédure appelée dans pipeline
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' The Try block is empty, so this step only traces and returns MyBase.InitComplete.
        Try

        Catch WAE As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            WAE.ErrorNumber = enuExceptionNumber.AU3x8901_InitComplete_Error
            Trace.TraceError("Error : " & WAE.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WAE
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region
#Region "PreTest"
    ''' <summary>
    ''' Procédure appelée dans pipeline
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' As in PreInit, a state other than Ok ends the step early and skips the base call.
            Dim ensReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If ensReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ensReadyState
            End If

            My.Component.ApplicationManager.Activate()
        Catch WAE As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)
            WAE.ErrorNumber = enuExceptionNumber.AU3x8901_PreTest_Error
            Trace.TraceError("Error : " & WAE.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WAE

        Finally
            ' Runs even when the step returns early or throws, so document is always Nothing after
            ' PreTest.
            document = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region
#Region "TestComplete"
    ''' <summary>
    ''' Procédure appelée dans pipeline
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' When CommonTasks does not return Ok, the step stops here; only for None does it
            ' first try to close all files in the working and source folders.
            Dim ensReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If ensReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If ensReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim ensReadyStateCloseAllFilesInJalralorFolders As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
                    If ensReadyStateCloseAllFilesInJalralorFolders.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        ' A cleanup failure takes priority over the None state; if cleanup
                        ' succeeds, the None state is still what is returned.
                        Return ensReadyStateCloseAllFilesInJalralorFolders
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ensReadyState
            End If

            ' Teardown order: restore document parameters, close the working file, close other
            ' files, restore user settings, close folder files and run the final tasks. The first
            ' check that is not Ok stops the sequence and returns that state.
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 3)

            ensReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ensReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ensReadyState
            End If

            ' Puts back the settings captured by PreInit, so it needs the same userParameters
            ' instance.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ensReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
            If ensReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ensReadyState
            End If

            ensReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If ensReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ensReadyState
            End If
        Catch WAE As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex)
            WAE.ErrorNumber = enuExceptionNumber.AU3x8901_TestComplete_Error
            Trace.TraceError("Error : " & WAE.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WAE
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#End Region
#Region "Test"
#Region "GetBlogDocument"
    ''' <summary>
    ''' Cette fonction recupere le document de travail ou le fichier de l'exemple
    ''' </summary>
    Private Function GetBlogDocument() As Microsoft.Office.Interop.Word.Document
        ' Opens one of two documents from the working folder in a hidden window and returns it to
        ' the caller.
        Dim doc As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "GetBlogDocument")
        Try
            ' Both paths are built by joining the working folder and the resource name with a
            ' backslash.
            Dim strTextFilename As String = Me.Paths.WorkingFolder(Me.Resources) & "\" & Me.Resources.GetStringValue("File_DestinationName_2")
            Dim strBlogFilename As String = Me.Paths.WorkingFolder(Me.Resources) & "\" & Me.Resources.GetStringValue("File_DestinationName_3")
            ' The File_DestinationName_2 file is preferred whenever it exists. Otherwise the
            ' File_DestinationName_3 file is opened without an existence check, so if it is absent
            ' the Open error is wrapped below.
            If System.IO.File.Exists(strTextFilename) Then
                doc = My.Component.ApplicationManager.Application.Documents.Open(strTextFilename.ToString, Visible:=False)
            Else
                doc = My.Component.ApplicationManager.Application.Documents.Open(strBlogFilename.ToString, Visible:=False)
            End If
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetBlogDocument", "Retour : Blog ouvert")
            Return doc
        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetBlogDocument")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue dans la fonction GetBlogDocument : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8901_GetBlogDocument_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetBlogDocument")
            Throw wae
        End Try
    End Function
#End Region
#End Region
#Region "Exception"
    ''' <summary>
    ''' Values follow on from the first one; for example Init_Error is 74522216, TestComplete_Error
    ''' is 74522220 and GetBlogDocument_Error is 74522221. Inserting or reordering members shifts
    ''' every number after it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8901_PreInit_Error = 74522215
        AU3x8901_Init_Error
        AU3x8901_InitComplete_Error
        AU3x8901_PreTest_Error
        AU3x8901_Test_Error
        AU3x8901_TestComplete_Error
        AU3x8901_GetBlogDocument_Error
    End Enum
#End Region
#End Region
End Class
