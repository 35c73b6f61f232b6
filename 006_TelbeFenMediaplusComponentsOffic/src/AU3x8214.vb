' Runs one Word-based unit through its lifecycle phases, each override finishing with the matching
' base-class call. PreInit checks the application, empties a folder and keeps the value from
' SaveUserParameters. Init copies a source file into the working folder, opens and activates that
' copy, and applies the view and parameter steps. InitComplete moves to bookmark t01 and records
' the paragraph count, which PreTest hands to its paragraph check. TestComplete restores the saved
' parameters and closes files, so userParameters, document and documentManager must survive from
' the earlier phases.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports word = Microsoft.Office.Interop.Word
Imports wps = TelbeFen.Mediaplus.Client.Plugin.Base

Friend Class AU3x8214
    Inherits AssignedUnitModel


#Region "class variables"
    ''' <summary>
    ''' Set only by PreInit; Init and TestComplete read it, so it stays Nothing if PreInit failed or
    ''' was skipped.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance; its ParagraphsCount is written in InitComplete and read through
    ''' IsNumberparagraphOK in PreTest.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Stays Nothing until Init opens the working copy; InitComplete reads Paragraphs from it and
    ''' would fail before that.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region "region properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the component-specific type; both accessors go through
    ''' MyBase.pioPaths, so the base class and this class share one object. The CType in the getter
    ''' throws InvalidCastException if the base field holds another Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

#Region "methodes"
    Public Overrides Function PreInit() As wps.AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace with the same method name, so each DebutTrace is
        ' paired with a FinTrace.
        TraceHelp.DebutTrace([GetType].ToString(), "PreInit")

        Try
            Dim state As wps.AssignedUnit.ReadyState

            state = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' An early return on a non-Ok state skips the folder emptying, the parameter save and
            ' MyBase.PreInit.
            If state.ReadyState <> wps.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString(), "PreInit")
                Return state
            End If

            ' Calls the default indexer of Paths with Resources and False; TestComplete passes the
            ' same folder to CloseAllFilesInJalralorFolders.
            wps.Component.FileSystem.EmptyTheFolder(Me.Paths(Resources, False))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException raised by a helper is rethrown unchanged, so its own
            ' ErrorNumber is kept.
            TraceHelp.FinTrace([GetType].ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and an error number for this
            ' phase, keeping the original as the inner exception.
            Dim BaseEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & [GetType].ToString() & "", ex)
            BaseEx.ErrorNumber = enuExceptionNumber.AU3x8214_PreInit_Error
            Trace.TraceError("Error : " & BaseEx.ToString)
            TraceHelp.FinTrace([GetType].ToString(), "PreInit")
            Throw BaseEx
        End Try

        TraceHelp.FinTrace([GetType].ToString(), "PreInit")
        ' Reached only when every step above succeeded.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As wps.AssignedUnit.ReadyState

        TraceHelp.DebutTrace([GetType].ToString(), "Init")

        Dim fileSearch As FileInfos

        Try
            Dim fileCopy As FolderInfos = _
                New FolderInfos With _
                { _
                    .SourceFolder = Me.Paths.SourceFilePath, _
                    .DestinationFolder = Me.Paths.WorkingFolder(Resources) _
                }

            ' The destination name from File_DestinationName_1 is also used to locate the working
            ' file in this method and in PreTest, so the copy name and the opened name always
            ' match.
            fileSearch = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            fileCopy.FileInfosList.Add(fileSearch)

            wps.Component.FileSystem.FileCopy(fileCopy)

            ' Opens the copy in the working folder, not the file in SourceFilePath.
            Me.document = ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            Me.document.Activate()

            My.Component.Init.ManageInitialView(Me.Paths)

            My.Component.Init.SaveParamDocument(Me.userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim BaseEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType].ToString() & "", ex)
            BaseEx.ErrorNumber = enuExceptionNumber.AU3x8214_Init_Error
            Trace.TraceError("Error : " & BaseEx.ToString)
            TraceHelp.FinTrace([GetType].ToString(), "Init")
            Throw BaseEx
        Finally
            ' Runs on success and on failure alike.
            fileSearch = Nothing
        End Try

        TraceHelp.FinTrace([GetType].ToString(), "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As wps.AssignedUnit.ReadyState

        Dim common As New Tools.Common

        TraceHelp.DebutTrace([GetType].ToString(), "InitComplete")

        Try
            ' Scrolls before the bookmark jump, so the selection move on the next line happens
            ' last.
            common.PageScroll(3)

            ' Selection acts on the active document, which Init activated; t01 is also one of the
            ' bookmarks PreTest requires.
            ApplicationManager.Application.Selection.GoTo(Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, , , "t01")
            ' This count is the value IsNumberparagraphOK later receives through documentManager.
            Me.documentManager.ParagraphsCount = Me.document.Paragraphs.Count

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim BaseEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType].ToString() & "", ex)
            BaseEx.ErrorNumber = enuExceptionNumber.AU3x8214_InitComplete_Error
            Trace.TraceError("Error : " & BaseEx.ToString)
            TraceHelp.FinTrace([GetType].ToString(), "InitComplete")
            Throw BaseEx
        End Try

        TraceHelp.FinTrace([GetType].ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As wps.AssignedUnit.ReadyState

        TraceHelp.DebutTrace([GetType].ToString(), "PreTest")

        Try
            Dim state As wps.AssignedUnit.ReadyState

            ' Checks run in a fixed order and the first non-Ok state is returned. For example, a
            ' failing GetDocument means IsDocumentActive, ViewIncorrect, BookmarkExists and
            ' IsNumberparagraphOK are not run.
            state = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If state.ReadyState <> wps.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString(), "PreTest")
                Return state
            End If

            ' Word is activated before the document and view checks.
            ApplicationManager.Activate()

            state = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If state.ReadyState <> wps.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsDocumentActive(Resources, document)
            If state.ReadyState <> wps.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If state.ReadyState <> wps.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString(), "PreTest")
                Return state
            End If

            ' All three bookmark names are passed together.
            state = My.Component.PreTest.BookmarkExists(Me.Resources, document, New String() {"e01", "s01", "t01"})
            If state.ReadyState <> wps.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, document, documentManager)
            If state.ReadyState <> wps.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString(), "PreTest")
                Return state
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim BaseEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & [GetType].ToString() & "", ex)
            BaseEx.ErrorNumber = enuExceptionNumber.AU3x8214_PreTest_Error
            Trace.TraceError("Error : " & BaseEx.ToString)
            TraceHelp.FinTrace([GetType].ToString(), "PreTest")
            Throw BaseEx
        End Try

        TraceHelp.FinTrace([GetType].ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function TestComplete() As wps.AssignedUnit.ReadyState

        TraceHelp.DebutTrace([GetType].ToString(), "TestComplete")

        Try
            Dim state As wps.AssignedUnit.ReadyState

            state = My.Component.TestComplete.CommonTasks(Resources, False)
            If state.ReadyState <> wps.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state still triggers CloseAllFilesInJalralorFolders. If that call is
                ' not Ok, its state replaces the original one; if it is Ok, None is returned. Any
                ' other non-Ok state returns at once without closing anything.
                If state.ReadyState = wps.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As wps.AssignedUnit.ReadyState
                    closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If closeState.ReadyState <> wps.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
                Return state
            End If

            ' Runs while the working file is still open, before CloseWorkingFile.
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            ' Its result is not checked, so the sequence continues whatever happens here.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> wps.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
                Return state
            End If

            ' Restores the value kept in PreInit after the other files are closed and before the
            ' folder-wide close.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If state.ReadyState <> wps.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
                Return state
            End If

            state = My.Component.TestComplete.FinalTasks(Resources)
            If state.ReadyState <> wps.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
                Return state
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim BaseEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & [GetType].ToString() & "", ex)
            BaseEx.ErrorNumber = enuExceptionNumber.AU3x8214_TestComplete_Error
            Trace.TraceError("Error : " & BaseEx.ToString)
            TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
            Throw BaseEx
        End Try

        TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "enumerations"

    ''' <summary>
    ''' Each value is set on the wrapping exception of the phase whose catch block uses it. The
    ''' numbers are consecutive, one per phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8214_PreInit_Error = 74521450
        AU3x8214_Init_Error = 74521451
        AU3x8214_InitComplete_Error = 74521452
        AU3x8214_PreTest_Error = 74521453
        AU3x8214_Test_Error = 74521454
        AU3x8214_TestComplete_Error = 74521455
    End Enum

#End Region

End Class
