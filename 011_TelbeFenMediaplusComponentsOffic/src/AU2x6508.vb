' Drives one PowerPoint exercise through the assigned-unit phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Each phase hands most of its work to helpers under My.Component
' and then defers to the base class. The fields carry state between phases: userParameters is
' captured in PreInit and used again in Init and TestComplete, presentation is opened in Init,
' read by the later phases and cleared in TestComplete, and numberLayoutInitial goes to the
' tagging in InitComplete and again to the layout check in PreTest. Every phase brackets its work
' with DebutTrace and FinTrace, returns the first non-Ok ReadyState from a helper unchanged, and
' wraps unexpected exceptions with a phase-specific error number. Test scores the presentation by
' checking slide designs and layouts, stopping at the first failed check.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common

Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools


'''<exclude />
Friend Class AU2x6508
    Inherits AssignedUnitModel

#Region "Constantes"

    ''' <summary>
    ''' One error number per phase. The matching member becomes ErrorNumber only when that phase
    ''' wraps an exception that is not already a WindowsApplicationException, so the number shows
    ''' which phase of this class failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6508_PreInit_Error = 22492944
        AU2x6508_Init_Error = 22492945
        AU2x6508_InitComplete_Error = 22492946
        AU2x6508_PreTest_Error = 22492947
        AU2x6508_Test_Error = 22492948
        AU2x6508_TestComplete_Error = 22492949
    End Enum
#End Region

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then handed to the Init helpers and to the
    ''' restore helpers in TestComplete, so PreInit must run before either of those phases.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Receives the value returned by TagDesignSM in InitComplete.
    ''' </summary>
    Private shapeCount1Facette As Integer

#Region "Properties"
    ''' <summary>
    ''' Set when Init opens the working copy, read by InitComplete, PreTest and Test, and reset to
    ''' Nothing by the Finally block of TestComplete.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' Starts at 0 and is passed both to TagDesignLayoutSM in InitComplete and to
    ''' TagDesignsLayoutSMOk in PreTest, so those two phases share this one field.
    ''' </summary>
    Private numberLayoutInitial As Integer = 0

#End Region

#Region "Constructeurs"

#End Region

#Region "Destructeurs"

#End Region

#Region "Parameters"

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the inherited pioPaths field under the more specific Component.Paths type. The
    ''' getter uses CType, so reading it when pioPaths holds an object of another type raises
    ''' InvalidCastException.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Method"

#Region "PreInit"
#Region "PreInit"
    ''' <summary>
    ''' Runs the isolation checks in a fixed order: first the application must be installed, then no
    ''' dialog box may be open. It returns the first non-Ok state and skips the remaining setup, and
    ''' it hands over to MyBase.PreInit only when every step passes.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            'Isulation Tests
            Dim retour = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retour
            End If
            retour = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retour
            End If

            'Common Tasks
            Dim strProcessNames = Me.Resources.ApplicationProcessName

            ' Common setup receives the application process name from the resources. Its outcome
            ' is not captured here, so only an exception from it stops the phase.
            My.Component.PreInit.CommonTasks(strProcessNames, Me.Resources, Me.Paths, Nothing)

            'Save Param
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Final Tasks

            retour = My.Component.PreInit.FinalTasks(Me.Resources)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retour
            End If


        Catch objEx As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException from a helper already carries its own number, so it is
            ' rethrown as is after the trace is closed.
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch objEx As Exception
            ' Any other exception is wrapped with the PreInit number, written to the trace
            ' listeners through TraceError, and thrown in place of the original, which stays
            ' reachable as the inner exception.
            Dim objNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, objEx)
            objNewEx.ErrorNumber = CType(enuExceptionNumber.AU2x6508_PreInit_Error, Int32)

            Dim debugSt = "Error : " & objNewEx.ToString
            System.Diagnostics.Trace.TraceError(debugSt)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw objNewEx
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when no check returned early and no exception escaped.
        Return MyBase.PreInit()
    End Function
#End Region
#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the exercise file from the source folder into the working folder and opens that copy
    ''' in PowerPoint. The presentation field set here is what the later phases inspect.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim myFileinfo As Client.Plugin.Base.Component.FileInfos
        Dim myFolderInfo As Client.Plugin.Base.Component.FolderInfos

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "Init")
        Try

            'Common Tasks
            Dim retour = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return retour
            End If

            ' A single FolderInfos entry pairs the source and working folders with one file, which
            ' is renamed from File_SourceName_1 to File_DestinationName_1 during the copy.
            myFolderInfo = New Client.Plugin.Base.Component.FolderInfos
            myFolderInfo.SourceFolder = Me.Paths.SourceFilePath
            myFolderInfo.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            myFileinfo = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            myFolderInfo.FileInfosList.Add(myFileinfo)
            ' The copy must finish before Open below, which looks for the file under its
            ' destination name inside the working folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfo, False)

            CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint._Application).Activate()
            ' The Presentations.Open arguments are ReadOnly = false, Untitled = false and
            ' WithWindow = true, so the copy opens editable, under its own file name, in a visible
            ' window.
            presentation = CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint._Application).Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)


            ' Skipped when Open returned Nothing, so in that case the window state is left as it
            ' was.
            If presentation IsNot Nothing Then
                CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint._Application).ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Save Param
            My.Component.Init.SaveParamPresentation(userParameters)

            'Final Tasks
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch objEx As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch objEx As Exception
            Dim objNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, objEx)
            objNewEx.ErrorNumber = CType(enuExceptionNumber.AU2x6508_Init_Error, Int32)
            Dim debugSt = "Error : " & objNewEx.ToString
            System.Diagnostics.Trace.TraceError(debugSt)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw objNewEx
        Finally
            ' The Finally block runs on every exit, including the early Return and rethrown
            ' exceptions, and releases both local references.
            myFolderInfo = Nothing
            myFileinfo = Nothing

        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

#Region "InitComplete"
    ''' <summary>
    ''' Tags the opened presentation and saves it, so the tags are written into the working file
    ''' before the test phases read it. The design index 2 is passed to both tagging calls.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim myTag = New Tag
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try


            My.Component.InitComplete.CommonTasks(presentation)

            ' Both tagging calls act on ActivePresentation rather than on the presentation field,
            ' so the file opened in Init must still be the active one at this point.
            shapeCount1Facette = myTag.TagDesignSM(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint._Application).ActivePresentation, 2)
            myTag.TagDesignLayoutSM(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint._Application).ActivePresentation, 2, numberLayoutInitial)


            ' ExecuteMso runs the ribbon's FileSave command, which saves the active presentation
            ' together with the tags just added.
            CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint._Application).CommandBars.ExecuteMso("FileSave")

            'Final Tasks
            Dim retour = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return retour
            End If

        Catch objEx As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch objEx As Exception
            Dim objNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, objEx)
            objNewEx.ErrorNumber = CType(enuExceptionNumber.AU2x6508_InitComplete_Error, Int32)
            Dim debugSt = "Error : " & objNewEx.ToString
            System.Diagnostics.Trace.TraceError(debugSt)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw objNewEx
        Finally
            myTag = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Checks the presentation step by step before scoring. Each helper gates the next one, so the
    ''' first non-Ok state is returned and the later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Goes in as 0 to hasDesignName, and whatever it holds afterwards is given to
        ' TagDesignsLayoutSMOk, so these two checks must stay in this order.
        Dim numSM As Integer = 0

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            Dim retour = My.Component.PreTest.CommonTasks(Me.Resources)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Receives the presentation field together with the expected working file name, the
            ' same File_DestinationName_1 value used by Init.
            retour = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If


            retour = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Reponse B
            retour = My.Component.PreTest.TagOk(Resources, presentation)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Reponse C

            retour = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If


            ' Looks for the design named by Var_SlideMasterFinal, the same resource value that
            ' Test compares each slide's design name against.
            retour = My.Component.PreTest.hasDesignName(Resources, presentation, Resources.GetStringValue("Var_SlideMasterFinal"), numSM)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If


            ' Checks the layouts under design numSM against numberLayoutInitial, the field that
            ' was passed to TagDesignLayoutSM in InitComplete.
            retour = My.Component.PreTest.TagDesignsLayoutSMOk(Resources, presentation, numSM, numberLayoutInitial)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            retour = My.Component.PreTest.FinalTasks(Resources)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If


        Catch objEx As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch objEx As Exception
            Dim objNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, objEx)
            objNewEx.ErrorNumber = CType(enuExceptionNumber.AU2x6508_PreTest_Error, Int32)
            Dim debugSt = "Error : " & objNewEx.ToString
            System.Diagnostics.Trace.TraceError(debugSt)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw objNewEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Scores the presentation in three checks, A to C. The first failing check sets Score to 0
    ''' with its own message and returns, and only a presentation that passes all three gets 100 and
    ''' HtmlWellDone. ReadyState is Ok in both cases: it reports that the test ran, while result
    ''' carries the outcome.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "Test")

        ' result is replaced with a fresh object on entry, so nothing from the caller's instance
        ' survives.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        Try
            '
            ' --------------------------------------------------
            ' Reponse A
            ' --------------------------------------------------
            '
            ' - Verifier que les maitres de diapositives sont bien des modéles de M2-Jalralor
            For i As Integer = 1 To presentation.Slides.Count
                ' The comparison ignores case, so a design named "Final" matches a resource value
                ' "final". The loop covers every slide. For example, if slides 1 to 4 match and
                ' slide 5 does not, it stops at i = 5 with Html_Response_A.
                If presentation.Slides(i).Design.Name.ToLower <> Resources.GetStringValue("Var_SlideMasterFinal").ToLower Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next
            '
            ' --------------------------------------------------
            ' Reponse B
            ' --------------------------------------------------
            '
            ' - Verifier que la disposition de la premiere diapo est bien M2_1Facette
            If presentation.Slides(1).Layout <> Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutCustom Then
                ' Slide 1 passes only with ppLayoutCustom. Any other layout value leads to
                ' Html_Response_B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '
            ' --------------------------------------------------
            ' Reponse C
            ' --------------------------------------------------
            ' - Verifier que la disposition de toutes les autres diapo est bien M2-JALRALOR_1FACETTE
            For i As Integer = 2 To 5
                ' Slides 2 to 5 must each report ppLayoutObject. The indexes are fixed, so slide 6
                ' and later are never checked here. For example, if slide 3 reports ppLayoutText,
                ' i = 2 passes, i = 3 fails and the message is Html_Response_C.
                If presentation.Slides(i).Layout <> Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutObject Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next
            '
            ' Le test est valid
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch objEx As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch objEx As Exception
            Dim objNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, objEx)
            objNewEx.ErrorNumber = CType(enuExceptionNumber.AU2x6508_Test_Error, Int32)
            Dim debugSt = "Error : " & objNewEx.ToString
            System.Diagnostics.Trace.TraceError(debugSt)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw objNewEx
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        ' Reached only after all three checks have passed.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Cleans up in a fixed order: restore the presentation settings, close the working file, close
    ''' other files, restore the application settings, close the files in the working and template
    ''' folders, quit the application, then run the final tasks. Any checked step that is not Ok
    ''' returns its state at once.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim retour As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            'Common Tasks
            retour = My.Component.TestComplete.CommonTasks(Me.Resources)

            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files in the working
                ' and template folders. If that closing fails, its state is returned instead of
                ' the CommonTasks state, after the application settings are restored.
                If retour.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                ' Every non-Ok CommonTasks outcome restores the application settings saved in
                ' PreInit before returning.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return retour
            End If


            My.Component.TestComplete.RestoreParamPresentation(userParameters)


            ' Closes working file number 1. Its result is not checked.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            retour = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return retour
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' On this path the folder sweep runs after RestoreParamApplication, whereas the None
            ' branch above sweeps before restoring.
            retour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return retour
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Final Tasks
            retour = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return retour
            End If


        Catch objEx As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch objEx As Exception
            Dim objNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, objEx)
            objNewEx.ErrorNumber = CType(enuExceptionNumber.AU2x6508_TestComplete_Error, Int32)
            Dim debugSt = "Error : " & objNewEx.ToString
            System.Diagnostics.Trace.TraceError(debugSt)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw objNewEx
        Finally
            ' Runs on every exit, including early returns and exceptions, so any later phase on
            ' this instance sees Nothing instead of the presentation opened in Init.
            Me.presentation = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
