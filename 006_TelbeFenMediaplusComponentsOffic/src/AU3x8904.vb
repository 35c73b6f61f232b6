' Grades a Word exercise by checking that revision tracking is on in the learner's copy of the
' document, inside a fixed lifecycle of PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. The host calls these phases in that order. PreInit saves the user parameters that
' Init and TestComplete later use, and Init opens the document that PreTest and Test read. Every
' phase follows the same pattern. A WindowsApplicationException is rethrown unchanged, while any
' other exception is wrapped with a phase-specific error number, and each exit path closes its
' trace.
Option Explicit On
Option Strict On

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports auTools = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Imports core = TelbeFen.Common.Exceptions
Imports cTools = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports pTools = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreInit
Imports iTools = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.Init
Imports tTools = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreTest
Imports tcTools = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete

''' <summary>
''' Assigned unit for one Word exercise, built on AssignedUnitModel's phase methods and its
''' Resources.
''' </summary>
<Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")> _
Friend Class AU3x8904
    Inherits AssignedUnits.AssignedUnitModel

    ''' <summary>
    ''' Set in PreInit and read in Init and TestComplete, so PreInit must run before those phases.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init and read in PreTest and Test, and Test clears it in its Finally block.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing


    ''' <summary>
    ''' One error number per phase, so a wrapped exception shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8904_PreInit_Error = 74522235
        AU3x8904_Init_Error = 74522236
        AU3x8904_InitComplete_Error = 74522237
        AU3x8904_PreTest_Error = 74522238
        AU3x8904_Test_Error = 74522239
        AU3x8904_TestComplete_Error = 74522240
    End Enum

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths and casts the shared pioPaths field to Component.Paths, so CType throws
    ''' if pioPaths holds another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Checks the application first, so an unusable setup returns its ReadyState before the working
    ''' folder is emptied or parameters are saved.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        auTools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim lclsReadyState As AssignedUnit.ReadyState

            lclsReadyState = pTools.IsValidApplication(MyBase.Resources)
            If lclsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                auTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lclsReadyState
            End If

            ' Clears the working folder before Init copies the exercise file into it.
            cTools.EmptyTheFolder(Paths.WorkingFolder(Resources))

            pTools.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources)

            'Sauvegarde user param avant Init
            userParameters = pTools.SaveUserParameters(MyBase.Resources)

        Catch wae As core.WindowsApplicationException
            ' An exception that already carries its own error number passes up untouched, so its
            ' number is not replaced by the PreInit number.
            auTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number and logged before it is
            ' rethrown.
            Dim jalralorEx As New core.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8904_PreInit_Error

            Trace.TraceError("Error : " & jalralorEx.ToString())

            auTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw jalralorEx

        End Try

        auTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Once all steps succeed, the base class's PreInit supplies the ReadyState.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source file into the working folder under its destination name and opens that
    ''' copy, so the learner edits the copy and never the source.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        auTools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside Try so the Finally block can reach it.
        Dim lFileInfos As cTools.FileInfos
        Try
            Dim lstFolderInfos As New cTools.FolderInfos

            lstFolderInfos.SourceFolder = Paths.SourceFilePath
            lstFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            ' Both file names come from the unit's resources, and Init, PreTest and TestComplete
            ' use the same destination name.
            lFileInfos = New cTools.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            lstFolderInfos.FileInfosList.Add(lFileInfos)
            cTools.FileCopy(lstFolderInfos)

            ' The opened document is kept in the field for PreTest and Test.
            document = ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")))
            document.Activate()

            iTools.ManageInitialView(Paths)

            ' Runs after the initial view is set and before FinalTasks, using the parameters saved
            ' in PreInit.
            iTools.SaveParamDocument(userParameters)

            'Toujours placer cet appel à la fin
            iTools.FinalTasks(MyBase.Resources, Paths)

        Catch wae As core.WindowsApplicationException
            auTools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New core.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8904_Init_Error

            Trace.TraceError("Error : " & jalralorEx.ToString())

            auTools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw jalralorEx

        Finally
            lFileInfos = Nothing
        End Try

        auTools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Adds no work of its own: it only traces and returns the base class's ReadyState.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        auTools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try


        Catch wae As core.WindowsApplicationException
            auTools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New core.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8904_InitComplete_Error

            Trace.TraceError("Error : " & jalralorEx.ToString())

            auTools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw jalralorEx

        End Try

        auTools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function


    ''' <summary>
    ''' Runs the checks in order and returns the first ReadyState that is not Ok, so each later
    ''' check assumes the earlier ones passed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        auTools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim lclsReadyState As AssignedUnit.ReadyState

            ' Common pre-test checks run before Word is activated or the document is touched.
            lclsReadyState = tTools.CommonTasks(MyBase.Resources)
            If lclsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                auTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclsReadyState
            End If

            'Activation de ocx Test si externe
            ApplicationManager.Activate()

            ' Checks the document against the working-file path that Init opened.
            lclsReadyState = tTools.GetDocument(MyBase.Resources, document, Paths.WorkingFile(Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If lclsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                auTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclsReadyState
            End If
            lclsReadyState = tTools.IsDocumentActive(MyBase.Resources, document)
            If lclsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                auTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclsReadyState
            End If

            lclsReadyState = tTools.ViewIncorrect(MyBase.Resources)
            If lclsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                auTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclsReadyState
            End If

            ' The exercise needs a bookmark named "e01" in the document.
            lclsReadyState = tTools.BookmarkExists(MyBase.Resources, document, New String() {"e01"})
            If lclsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                auTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclsReadyState
            End If

        Catch wae As core.WindowsApplicationException
            auTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New core.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8904_PreTest_Error

            Trace.TraceError("Error : " & jalralorEx.ToString())

            auTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw jalralorEx
        End Try

        auTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' The grade goes in the Score field: tracking off gives 0 with the Html_Response_SRF message,
    ''' and tracking on gives 100 with the well-done message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        auTools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Set before Try, so the caller's ByRef result is a fresh Result even when an exception
        ' follows.
        result = New AssignedUnit.Result()

        Try
            If document.TrackRevisions = False Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_SRF")
                auTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' Returns Ok although the score is 0, because a ReadyState of Ok means the test
                ' ran, not that the learner passed.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = MyBase.Resources.HtmlWellDone
            End If

        Catch wae As core.WindowsApplicationException
            auTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New core.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8904_Test_Error

            Trace.TraceError("Error : " & jalralorEx.ToString())

            auTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw jalralorEx
        Finally
            ' Runs on every exit from Test, including the early return, so the field is empty
            ' afterward.
            document = Nothing
        End Try

        auTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the learner's environment and closes files, and it stops at the first step that
    ''' does not return Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        auTools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim lclsReadyState As AssignedUnit.ReadyState

            lclsReadyState = tcTools.CommonTasks(MyBase.Resources)
            If lclsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common tasks return None, the files in the working and source folders
                ' are closed first, and a failed close is returned in place of the None state.
                If lclsReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lclsCloseReadyState As AssignedUnit.ReadyState = tcTools.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), MyBase.Resources)
                    If lclsCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        auTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lclsCloseReadyState
                    End If
                End If

                auTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lclsReadyState
            End If

            ' Document parameters are restored before the working file is closed.
            tcTools.RestoreParamDocument(userParameters)

            tcTools.CloseWorkingFile(MyBase.Resources)

            ' Other open files are closed next, and a non-Ok state stops the phase before the user
            ' parameters are restored.
            lclsReadyState = tcTools.CloseOtherFiles(MyBase.Resources)
            If lclsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                auTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lclsReadyState
            End If
            ' Puts back the parameters saved in PreInit.
            tcTools.RestoreUserParameters(userParameters)

            ' The folder cleanup runs here as well, after the user parameters are restored.
            lclsReadyState = tcTools.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), MyBase.Resources)
            If lclsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                auTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lclsReadyState
            End If

            ' Final tasks run last, and their ReadyState is returned only when it is not Ok.
            ' Otherwise the base class's TestComplete result is returned.
            lclsReadyState = tcTools.FinalTasks(Resources)
            If lclsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                auTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lclsReadyState
            End If

        Catch wae As core.WindowsApplicationException
            auTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim jalralorEx As New core.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU3x8904_TestComplete_Error

            Trace.TraceError("Error : " & jalralorEx.ToString())

            auTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw jalralorEx
        End Try

        auTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

End Class
