' Grades one PowerPoint exercise through the plugin's phase sequence. PreInit checks the
' application and saves user settings, and Init copies the source file to a working file and opens
' it. InitComplete tags the slide, design and layout shapes and saves the file, PreTest validates
' the open presentation, Test scores the title's text shadow, and TestComplete restores settings
' and closes files. The phases share state through fields: userParameters from PreInit,
' presentation from Init, the shape counts from InitComplete, and shapeTitle and customLayout
' handed through PreTest. Every phase and helper lets a WindowsApplicationException pass
' unchanged, and logs and wraps any other exception with its own enuExceptionNumber.
Imports ppt = Microsoft.Office.Interop.PowerPoint
Imports o = Microsoft.Office.Core
Imports Tools = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Friend Class AU2x6313
	Inherits AssignedUnitModel

#Region " Variables "
    ''' <summary>
    ''' Application settings captured in PreInit; Init passes them to SaveParamPresentation and
    ''' FinalTasks, and TestComplete hands them back to the restore calls.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Handed to TagShapeOk in PreTest; Test then reads its ShapeIndex to pick the title shape on
    ''' slide 1, so Test needs PreTest to have run on this instance first.
    ''' </summary>
    Private shapeTitle As Tools.Tag.ShapeState
    ''' <summary>
    ''' Counts returned by the tagging calls in InitComplete and passed to IsSlideMasterOK in
    ''' PreTest; both stay 0 if InitComplete never ran.
    ''' </summary>
    Private countShapeDesign As Integer = 0
    Private countShapeLayout As Integer = 0
    ''' <summary>
    ''' Handed to IsSlideMasterOK and then to CheckMask, whose check reads its first shape, so it
    ''' must refer to a layout by the time CheckMask runs; TestComplete resets it to Nothing.
    ''' </summary>
    Private customLayout As ppt.CustomLayout = Nothing
    ''' <summary>
    ''' Used by InitComplete to look up the master custom layout; TestComplete sets it to Nothing in
    ''' its Finally block.
    ''' </summary>
    Private common As New Tools.Common
    ''' <summary>
    ''' Opened in Init and read by every later phase; TestComplete drops the reference whatever the
    ''' outcome.
    ''' </summary>
    Private presentation As ppt.Presentation = Nothing

#End Region


#Region " Member "
	''' <summary>
	''' One error number per phase and helper, stored on the WindowsApplicationException that the
	''' matching method raises when it wraps an unexpected exception.
	''' </summary>
	Friend enum enuExceptionNumber
        AU2x6313_PreInit_Error = 22492731
        AU2x6313_Init_Error = 22492732
        AU2x6313_InitComplete_Error = 22492733
        AU2x6313_PreTest_Error = 22492734
        AU2x6313_Test_Error = 22492735
        AU2x6313_TestComplete_Error = 22492736
		AU2x6313_ShapeSameStyle_Error = 22492737
		AU2x6313_CheckMask_Error = 22492738
	End enum

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property

	''' <summary>
	''' Hides the base member and exposes the base's pioPaths field typed as Component.Paths; the
	''' getter's CType throws if pioPaths holds an incompatible type.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return CType(MyBase.pioPaths, Component.Paths)
		End Get
		Set(ByVal Value As Component.Paths)
			MyBase.pioPaths = Value
		End Set
	End Property

	''' <summary>
	''' Stops at the first check that is not Ok, so a missing application or an open dialog box
	''' returns before CommonTasks runs and before userParameters is assigned.
	''' </summary>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")
		Try
			Dim RetourPreInit As Client.Plugin.Base.AssignedUnit.ReadyState


			RetourPreInit = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			If (RetourPreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
				Return RetourPreInit
			End If

			RetourPreInit = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
			If (RetourPreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
				Return RetourPreInit
			End If

			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

			' Captured before FinalTasks so that TestComplete can later restore these same
			' settings.
			userParameters = My.Component.PreInit.SaveParamApplication(Resources)

			RetourPreInit = My.Component.PreInit.FinalTasks(Resources)
			If (RetourPreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
				Return RetourPreInit
			End If

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
			Throw
		Catch ex As Exception
			Dim waeException As Common.Exceptions.WindowsApplicationException
			waeException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
			waeException.ErrorNumber = enuExceptionNumber.AU2x6313_PreInit_Error

			' Only wrapped exceptions are logged here; a WindowsApplicationException passing
			' through the first Catch is rethrown without logging.
			Trace.TraceError("Error : " & waeException.ToString)
			Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
			Throw waeException
		End Try

		Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
		' Reached only when every check returned Ok, in which case the base implementation's state
		' becomes this phase's result.
		Return MyBase.PreInit()
	End Function

	''' <summary>
	''' Copies the exercise file from the source folder to the destination folder, opens the copy in
	''' PowerPoint and records presentation settings; the copy is the file every later phase grades.
	''' </summary>
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "Init")
		Dim fi As Client.Plugin.Base.Component.FileInfos
		Dim ffis As Client.Plugin.Base.Component.FolderInfos

		Try
			Dim returnState As Client.Plugin.Base.AssignedUnit.ReadyState

			returnState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
			If (returnState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
				Return returnState
			End If

			' A single entry maps the source file name to the destination name, both read from the
			' File_SourceName_1 and File_DestinationName_1 resources.
			ffis = New Client.Plugin.Base.Component.FolderInfos
			ffis.SourceFolder = Me.Paths.SourceFilePath
			ffis.DestinationFolder = Me.Paths(Me.Resources)

			fi = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
			ffis.FileInfosList.Add(fi)

			Client.Plugin.Base.Component.FileSystem.FileCopy(ffis, False)

			My.Component.ApplicationManager.Application.Activate()

			' Opens the working copy writable (ReadOnly msoFalse), under its own file name
			' (Untitled msoFalse) and in a window (WithWindow msoTrue); the window is maximized
			' only when Open returned a presentation.
			presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), o.MsoTriState.msoFalse, o.MsoTriState.msoFalse, o.MsoTriState.msoTrue)
			If presentation IsNot Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ppt.PpWindowState.ppWindowMaximized
			End If

			' Uses the userParameters captured in PreInit, so PreInit must have completed on this
			' instance before Init.
			My.Component.Init.SaveParamPresentation(userParameters)

			My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)
		Catch ex As Common.Exceptions.WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
			Throw
		Catch ex As Exception
			Dim waeException As Common.Exceptions.WindowsApplicationException
			waeException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
			waeException.ErrorNumber = enuExceptionNumber.AU2x6313_Init_Error

			Trace.TraceError("Error : " & waeException.ToString)
			Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
			Throw waeException
		Finally
			ffis = Nothing
			fi = Nothing
		End Try
		Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Init")
		Return MyBase.Init()
	End Function

	''' <summary>
	''' Prepares the opened working file for grading: it tags slide 1's shapes, then the design's
	''' slide master and the matching master layout, keeps both counts for PreTest, and saves the
	''' file.
	''' </summary>
	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim tag As New Tools.Tag
		Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")
		Try
            Dim returnState As Client.Plugin.Base.AssignedUnit.ReadyState

            My.Component.InitComplete.CommonTasks(presentation)

            My.Component.InitComplete.ActiveSlide(ppt.PpViewType.ppViewNormal, 1, True)
            My.Component.InitComplete.TagShapes(presentation, 1, False)
            countShapeDesign = tag.TagDesignSM(presentation, 0)
            ' Looks up the master custom layout by the name of slide 1's layout, so the layout
            ' count comes from whichever master layout shares that name; a presentation without a
            ' slide 1 throws here and is wrapped with InitComplete_Error.
            countShapeLayout = tag.TagSlideMasterLayout(common.GetMasterCustomLayout(presentation.Slides(1).CustomLayout.Name, presentation, 1))

            ' Saves through the ribbon's FileSave command so the tags written above are stored in
            ' the working file before FinalTasks runs.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            returnState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

            If (returnState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return returnState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim waeException As Common.Exceptions.WindowsApplicationException
            waeException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            waeException.ErrorNumber = enuExceptionNumber.AU2x6313_InitComplete_Error

            Trace.TraceError("Error : " & waeException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw waeException
        Finally
            tag = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

	''' <summary>
	''' Runs its checks in a fixed order: presentation found and active, tags, slides, the title
	''' tag, the slide master against the InitComplete counts, then CheckMask; the first ReadyState
	''' that is not Ok is returned and later checks are skipped.
	''' </summary>
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")
		Try
			Dim ptResult As Client.Plugin.Base.AssignedUnit.ReadyState

			ptResult = My.Component.PreTest.CommonTasks(Me.Resources)
			If (ptResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return ptResult
			End If

			My.Component.ApplicationManager.Activate(False)

			ptResult = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
			If (ptResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return ptResult
			End If

			ptResult = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
			If (ptResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return ptResult
			End If

			ptResult = My.Component.PreTest.TagOk(Me.Resources, presentation)
			If (ptResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return ptResult
			End If

			ptResult = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)
			If (ptResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return ptResult
			End If

            ' The tag name comes from the Var_TagTitle resource, and shapeTitle is handed over
            ' here, before Test reads its ShapeIndex.
            ptResult = My.Component.PreTest.TagShapeOk(Me.Resources, presentation, 1, Me.Resources.GetStringValue("Var_TagTitle"), shapeTitle, True)
            If (ptResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ptResult
            End If

            ' Uses the shape counts recorded in InitComplete; if InitComplete did not run they are
            ' still 0.
            ptResult = My.Component.PreTest.IsSlideMasterOK(Me.Resources, presentation, countShapeDesign, 1, customLayout, countShapeLayout, 1)
            If (ptResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ptResult
            End If

            ' Runs after IsSlideMasterOK and before FinalTasks, so when the graded shadow is found
            ' on the master or layout, PreTest returns ShowDialogAndStartAgain and Test is not
            ' reached through this path.
            ptResult = CheckMask(Me.Resources, presentation, customLayout)
            If (ptResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ptResult
            End If


			ptResult = My.Component.PreTest.FinalTasks(Me.Resources)
			If (ptResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
				Return ptResult
			End If
		Catch ex As Common.Exceptions.WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim waeException As Common.Exceptions.WindowsApplicationException
			waeException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
			waeException.ErrorNumber = enuExceptionNumber.AU2x6313_PreTest_Error

			Trace.TraceError("Error : " & waeException.ToString)
			Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
			Throw waeException
		End Try

		Tools.Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
		Return MyBase.PreTest()
	End Function

	''' <summary>
	''' Scores the title's text shadow on slide 1 by the first matching case: no visible shadow
	''' gives Html_Response_A, a shadow ShapeSameStyle rejects gives Html_Response_C, a style or
	''' offset mismatch gives Html_Response_B, and only a matching outer shadow scores 100. Every
	''' graded outcome returns Ok; only exceptions leave the method another way.
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim shape As ppt.Shape = Nothing
		Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "Test")
		' Assigned before the Try, so the caller's ByRef variable is replaced even when an
		' exception follows.
		result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Relies on shapeTitle from PreTest; a Nothing shapeTitle or an index with no matching
            ' shape throws and is wrapped with Test_Error.
            shape = presentation.Slides(1).Shapes(shapeTitle.ShapeIndex)

            ' Visible is a tri-state, so a text range whose runs disagree reports
            ' msoTriStateMixed, not msoFalse, and falls through to ShapeSameStyle.
            If shape.TextFrame2.TextRange.Font.Shadow.Visible = o.MsoTriState.msoFalse Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf ShapeSameStyle(shape) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf shape.TextFrame2.TextRange.Font.Shadow.Style <> o.MsoShadowStyle.msoShadowStyleOuterShadow Or Math.Round(shape.TextFrame2.TextRange.Font.Shadow.OffsetX, 4) <> -15.0283 Or Math.Round(shape.TextFrame2.TextRange.Font.Shadow.OffsetY, 5) <> 19.23534 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                ' Résultat 3 : Bon résultat !
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone

            End If
		Catch ex As Common.Exceptions.WindowsApplicationException
			Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test")
			Throw
		Catch ex As Exception
			Dim waeException As Common.Exceptions.WindowsApplicationException
			waeException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
			waeException.ErrorNumber = enuExceptionNumber.AU2x6313_Test_Error

			Trace.TraceError("Error : " & waeException.ToString)
			Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test")
			Throw waeException
		Finally
			shape = Nothing
		End Try

		' Reached only by the score-100 case; the failing branches return their own Ok state
		' earlier with a different trace label.
		Tools.Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' Restores the user's settings and closes the files the exercise opened; the Finally block
	''' runs on every exit, so afterwards presentation, shapeTitle, customLayout and common hold
	''' Nothing.
	''' </summary>
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")
		Try
			Dim tcr As Client.Plugin.Base.AssignedUnit.ReadyState

			tcr = My.Component.TestComplete.CommonTasks(Me.Resources)
			' When CommonTasks is not Ok, a None state additionally triggers closing the files in
			' the working and template folders; application settings are restored on both exits of
			' this branch, but presentation settings are not.
			If (tcr.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

				If (tcr.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
					Dim tcr2 As Client.Plugin.Base.AssignedUnit.ReadyState
					tcr2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
					' If that cleanup fails, its state is returned in place of the CommonTasks
					' state.
					If (tcr2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
						My.Component.TestComplete.RestoreParamApplication(userParameters)
						Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
						Return tcr2
					End If
				End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return tcr

            End If

            ' On the normal path presentation settings are restored before the working file is
            ' closed, and application settings only after the other files are closed; a failure in
            ' CloseOtherFiles returns before RestoreParamApplication runs.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            tcr = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If (tcr.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return tcr
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            tcr = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If (tcr.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return tcr
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            tcr = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If (tcr.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return tcr
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim waeException As Common.Exceptions.WindowsApplicationException
            waeException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            waeException.ErrorNumber = enuExceptionNumber.AU2x6313_TestComplete_Error

            Trace.TraceError("Error : " & waeException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw waeException
        Finally
            presentation = Nothing
            shapeTitle = Nothing
            customLayout = Nothing
            common = Nothing

        End Try


        Tools.Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


#End Region

    ''' <summary>
    ''' Returns False for a text range whose shadow styles are mixed, or for an outer shadow whose
    ''' OffsetX and OffsetY both equal Int32.MinValue; every other combination, including a
    ''' non-outer style, returns True and leaves Test to judge style and offsets.
    ''' </summary>
    Private Function ShapeSameStyle(ByVal shape As ppt.Shape) As Boolean

        ' Int32.MinValue widened to Double, -2147483648.0, is the exact value both offsets are
        ' compared against; since And does not short-circuit, all three properties are read in
        ' that branch.
        Dim i As Double = Int32.MinValue

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "ShapeSameStyle")

        Try
            ' Checked first, so a mixed style returns False without reading the offsets.
            If shape.TextFrame2.TextRange.Font.Shadow.Style = o.MsoShadowStyle.msoShadowStyleMixed Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "ShapeSameStyle", "False")
                Return False
            ElseIf shape.TextFrame2.TextRange.Font.Shadow.Style = o.MsoShadowStyle.msoShadowStyleOuterShadow And shape.TextFrame2.TextRange.Font.Shadow.OffsetX = i And shape.TextFrame2.TextRange.Font.Shadow.OffsetY = i Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "ShapeSameStyle", "False")
                Return False
            Else
                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "ShapeSameStyle", "True")
                Return True
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "ShapeSameStyle")
            Throw
        Catch ex As Exception
            Dim waeException As Common.Exceptions.WindowsApplicationException
            waeException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ShapeSameStyle du point : " & Me.GetType().ToString, ex)
            waeException.ErrorNumber = enuExceptionNumber.AU2x6313_ShapeSameStyle_Error

            Trace.TraceError("Error : " & waeException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "ShapeSameStyle")
            Throw waeException
        End Try

    End Function
    
    ''' <summary>
    ''' Looks for the graded shadow (outer style, OffsetX rounding to -15.0283, OffsetY rounding to
    ''' 19.23534) on the slide master's third shape or on customLayout's first shape; if either one
    ''' has it, returns ShowDialogAndStartAgain, otherwise Ok.
    ''' </summary>
    Private Function CheckMask(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal presentation As ppt.Presentation, ByVal customLayout As ppt.CustomLayout) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim msg As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString, "CheckMask")

        Try

            ' Built before the check and attached to both returned states, so the caller receives
            ' the General_Message_N text with the warning title and icon whichever state comes
            ' back.
            With msg
                .Message = resources.GetStringValue("General_Message_N")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
            End With
            
            ' The presentation parameter shadows the field of the same name. Because VB's And and
            ' Or evaluate both sides, the master's third shape and the layout's first shape are
            ' always both read; if either is missing, or customLayout is Nothing, the resulting
            ' exception is wrapped with CheckMask_Error.
            If (presentation.SlideMaster.Shapes(3).TextFrame2.TextRange.Font.Shadow.Style = o.MsoShadowStyle.msoShadowStyleOuterShadow And Math.Round(presentation.SlideMaster.Shapes(3).TextFrame2.TextRange.Font.Shadow.OffsetX, 4) = -15.0283 And Math.Round(presentation.SlideMaster.Shapes(3).TextFrame2.TextRange.Font.Shadow.OffsetY, 5) = 19.23534) Or (customLayout.Shapes(1).TextFrame2.TextRange.Font.Shadow.Style = o.MsoShadowStyle.msoShadowStyleOuterShadow And Math.Round(customLayout.Shapes(1).TextFrame2.TextRange.Font.Shadow.OffsetX, 4) = -15.0283 And Math.Round(customLayout.Shapes(1).TextFrame2.TextRange.Font.Shadow.OffsetY, 5) = 19.23534) Then

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
            Else

                Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask", "OK")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok, msg)

            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask")
            Throw
        Catch ex As Exception
            Dim waeException As Common.Exceptions.WindowsApplicationException
            waeException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CheckMask", ex)
            waeException.ErrorNumber = enuExceptionNumber.AU2x6313_CheckMask_Error

            Trace.TraceError("Error : " & waeException.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CheckMask")
            Throw waeException
        End Try

    End Function

End Class
