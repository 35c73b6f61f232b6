' Runs one Word exercise through its lifecycle phases, each of which traces its start and end.
' PreInit checks the application, empties a folder, runs common tasks and saves the user's
' parameters. Init copies the source file into the working folder, then opens and activates it in
' Word. PreTest runs a chain of checks on that document and stops at the first state that is not
' Ok. TestComplete restores settings, closes files and runs final tasks. The phases share the
' document and user-parameter fields, so PreInit and Init must run before the later phases can use
' them.
Imports System.Web
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Word

Friend Class AU3x8208
    Inherits AssignedUnitModel

#Region "Variables"

    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit, then read by Init and TestComplete; it stays
    ''' Nothing if PreInit failed or returned before that step.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and passed only to the paragraph-numbering check in PreTest.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Stays Nothing until Init opens the working copy; PreTest passes it to each document check.
    ''' </summary>
    Private document As Document = Nothing

#End Region

#Region "Enumérations, constantes et Types"

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the base pioPaths field, so this property and the base class always refer
    ''' to the same Paths object.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "Evènements"

#End Region

#Region "Méthodes"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim readyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state returns at once, so the folder is not emptied, parameters are not
            ' saved and the base PreInit never runs.
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyState
            End If

            ' This is the same folder that TestComplete later passes to
            ' CloseAllFilesInJalralorFolders.
            FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)
            ' Kept so that Init can store the parameters in the document and TestComplete can
            ' restore them.
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any other failure is wrapped with this phase's number from enuExceptionNumber,
            ' logged and thrown.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8208_PreInit_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base PreInit is reached only when every step above has succeeded.
        Return (MyBase.PreInit())
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it on success and on failure.
        Dim [structure] As FileInfos
        Try
            ' Copie du fichier source dans le dossier travaux
            Dim folderInfos As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Me.Resources)}
            ' The "File_DestinationName_1" key also builds the working file path here and in
            ' PreTest, so the copied name and the opened name must come from the same key.
            [structure] = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add([structure])
            FileSystem.FileCopy(folderInfos)

            'Ouvrir le document word
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Makes the opened copy the active document before the view and parameter calls run.
            document.Activate()

            My.Component.Init.ManageInitialView(Paths)

            ' Uses the parameters captured in PreInit, so PreInit must have run first on this
            ' instance.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8208_Init_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw wae
        Finally
            [structure] = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return (MyBase.Init())
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            ' Each check runs only if the ones before it returned Ok. The first non-Ok state is
            ' returned, and the base PreTest is skipped.
            Dim readyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            My.Component.ApplicationManager.Activate()

            'Récupérer le document
            readyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' These four bookmark names are the ones this exercise checks; changing which
            ' bookmarks it relies on means editing this array.
            readyState = My.Component.PreTest.BookmarkExists(Resources, document, {"e01", "s01", "s02", "t01"})
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' The only step that uses documentManager.
            readyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, document, Me.documentManager)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8208_PreTest_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim readyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the state is None, the working and Paths(Resources, False) folders are
                ' closed before returning. If that close fails, its state is returned instead of
                ' the None state.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If Not closeState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If
            ' Document parameters are restored before the working file is closed.
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' Only the close of other files is checked; the result of CloseWorkingFile above is
            ' not inspected.
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            ' Runs only after the other files closed with Ok. An early return above leaves the
            ' user parameters unrestored.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' The same folder pair is closed here as in the None branch above, now on the normal
            ' completion path.
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            readyState = My.Component.TestComplete.FinalTasks(Resources)
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8208_TestComplete_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' The base TestComplete runs only when every close and the final tasks returned Ok.
        Return MyBase.TestComplete()
    End Function


#End Region

#Region "ExceptionsNumbers"

    ''' <summary>
    ''' Numbers count up by one from the first value, so Init = 74521405, PreTest = 74521407 and
    ''' TestComplete = 74521409. Inserting a member shifts every value after it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8208_PreInit_Error = 74521404
        AU3x8208_Init_Error
        AU3x8208_InitComplete_Error
        AU3x8208_PreTest_Error
        AU3x8208_Test_Error
        AU3x8208_TestComplete_Error
        AU3x8208_CountTab_Error
        AU3x8208_HasBravoManip_Error
    End Enum

#End Region

End Class
