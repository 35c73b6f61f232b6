' Drives one PowerPoint exercise through its lifecycle: it prepares the application, copies and
' opens a working presentation, checks whether the user has a slide show of that file at the
' expected position, then restores settings and closes files. The phases must run in order,
' because they share two fields. PreInit fills userParameters, which Init and TestComplete use.
' Init fills presentation, which InitComplete and PreTest reuse and TestComplete clears. Each
' phase stops at the first helper whose ReadyState is not Ok and returns that state. Otherwise it
' ends by deferring to the base implementation, except Test, which scores the user's work.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Windows.Automation
Imports PP = Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Friend Class AU2x8117
 Inherits AssignedUnitModel

#Region " Variables, Properties spécifiques au composant "
 ''' <summary>
 ''' Application settings captured in PreInit by SaveParamApplication. Init and TestComplete hand it
 ''' back to the helpers that save and restore presentation and application parameters, so PreInit
 ''' must have run first.
 ''' </summary>
 Private userParameters As Tools.UserParameters
 ''' <summary>
 ''' Working presentation opened in Init, reused by InitComplete and PreTest, and reset to Nothing
 ''' in the Finally of TestComplete whatever its outcome.
 ''' </summary>
 Private presentation As PP.Presentation = Nothing
 ''' <summary>
 ''' Error numbers set on wrapped exceptions, one per phase. Only the first value is explicit and
 ''' the rest count up by one, so init_error is 74531530 and slideshowok_error is 74531535.
 ''' </summary>
 Friend Enum enuExceptionNumber As Integer
  AU2x8117_preinit_error = 74531529
  AU2x8117_init_error
  AU2x8117_initcomplete_error
  AU2x8117_pretest_error
  AU2x8117_test_error
  AU2x8117_testcomplete_error
  AU2x8117_slideshowok_error
 End Enum
#End Region

 Public Overrides ReadOnly Property Guid() As System.Guid
  Get
   Return Nothing
  End Get
 End Property

 ''' <summary>
 ''' Typed view of the inherited pioPaths value. CType fails at runtime if that value cannot convert
 ''' to Paths.
 ''' </summary>
 Protected Property Paths() As Paths
  Get
   Return CType(pioPaths, Paths)
  End Get
  Set(value As Paths)
   pioPaths = value
  End Set
 End Property

#Region " PreInit "
 ''' <summary>
 ''' Checks the application and its dialog state, runs the shared setup, and records the user's
 ''' application settings before anything is changed.
 ''' </summary>
 Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
  Tracehelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
  Try
   Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
   ' Each check returns early on a non-Ok state, so later steps run only when PowerPoint is
   ' installed and no dialog box is left open.
   readyState = My.Component.PreInit.isApplicationInstalled(Resources)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
   readyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
   My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
   ' Must come before Init, because SaveParamPresentation and the TestComplete restore calls work
   ' on this object.
   userParameters = My.Component.PreInit.SaveParamApplication(Resources)
   readyState = My.Component.PreInit.FinalTasks(Resources)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
  Catch ex As Common.Exceptions.WindowsApplicationException
   Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw
  Catch ex As System.Exception
   Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
   e.ErrorNumber = enuExceptionNumber.AU2x8117_preinit_error
   Trace.TraceError("Error : " & e.ToString)
   Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw e
  End Try
  Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
  ' The base class gives the final state only when every check here was Ok.
  Return MyBase.PreInit()
 End Function
#End Region

#Region " Init "
 ''' <summary>
 ''' Copies the source file into the destination folder, opens the copy as the working presentation
 ''' and records presentation settings.
 ''' </summary>
 Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
  Tracehelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
  Dim fileinfo As Client.Plugin.Base.Component.FileInfos
  Try
   Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
   readyState = My.Component.Init.CommonTasks(Resources, Paths)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
   ' One folder pair, with one file entry mapping the File_SourceName_1 resource name to the
   ' File_DestinationName_1 name, from Paths.SourceFilePath to the folder returned by
   ' Paths(Resources).
   Dim listpathinfo As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
   fileinfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
   listpathinfo.FileInfosList.Add(fileinfo)
   Client.Plugin.Base.Component.FileSystem.FileCopy(listpathinfo, False)
   My.Component.ApplicationManager.Application.Activate()
   presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
   ' The window is maximized only when a presentation came back, so a missing file leaves the
   ' window state as it was.
   If Not presentation Is Nothing Then
    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PP.PpWindowState.ppWindowMaximized
   End If
   My.Component.Init.SaveParamPresentation(userParameters)
   My.Component.Init.FinalTasks(Resources, Paths, userParameters)
  Catch ex As Common.Exceptions.WindowsApplicationException
   Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw
  Catch ex As System.Exception
   Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
   e.ErrorNumber = enuExceptionNumber.AU2x8117_init_error
   Trace.TraceError("Error : " & e.ToString)
   Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw e
  Finally
   ' Runs on success and on error, dropping the file entry once the copy is done.
   fileinfo = Nothing
  End Try
  Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
  Return MyBase.Init()
 End Function
#End Region

#Region " InitComplete "
 ''' <summary>
 ''' Puts the opened presentation into its starting layout, tags its shapes and saves the result
 ''' before the user works on it.
 ''' </summary>
 Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
  Tracehelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
  Try
   ' Passes normal view, slide index 2 and True, so the user starts in editing view rather than in
   ' a slide show.
   My.Component.InitComplete.ActiveSlide(PP.PpViewType.ppViewNormal, 2, True)
   My.Component.InitComplete.CommonTasks(presentation)
   ' Works on the application's active presentation, not the presentation field. The two match
   ' only while the file opened in Init is still the active one.
   My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)
   ' Runs the FileSave command through the ribbon on the active window, so the tags set above are
   ' written into the destination copy.
   My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
   Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
   readyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
  Catch ex As Common.Exceptions.WindowsApplicationException
   Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw
  Catch ex As System.Exception
   Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
   e.ErrorNumber = enuExceptionNumber.AU2x8117_initcomplete_error
   Trace.TraceError("Error : " & e.ToString)
   Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw e
  End Try
  Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
  Return MyBase.InitComplete()
 End Function
#End Region

#Region " PreTest "
 ''' <summary>
 ''' Validates the state before scoring: the application, the working presentation, its tags and its
 ''' slides. The first failing check returns its state.
 ''' </summary>
 Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
  Tracehelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
  Try
   Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
   readyState = My.Component.PreTest.CommonTasks(Resources)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
   My.Component.ApplicationManager.Activate(False)
   ' Receives the shared presentation field together with the destination file name resolved from
   ' resources, so it can find the working file again.
   readyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
   readyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
   readyState = My.Component.PreTest.TagOk(Resources, presentation)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
   ' Passes 5 as the slide argument. The same presentation must already have passed
   ' IsPresentationActive and TagOk.
   readyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
   readyState = My.Component.PreTest.FinalTasks(Resources)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
  Catch ex As Common.Exceptions.WindowsApplicationException
   Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw
  Catch ex As System.Exception
   Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
   e.ErrorNumber = enuExceptionNumber.AU2x8117_pretest_error
   Trace.TraceError("Error : " & e.ToString)
   Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw e
  End Try
  Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
  Return MyBase.PreTest()
 End Function
#End Region

#Region " Test "
 ''' <summary>
 ''' Scores the user's work. Every outcome returns an Ok ReadyState, so only result.Score and
 ''' result.Message tell success from failure.
 ''' </summary>
 Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
  Tracehelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
  ' A new Result is always assigned, so the caller never gets back the object it passed in.
  result = New Client.Plugin.Interfaces.AssignedUnit.Result
  Try
   ' Checked first, so with no slide show running at all the user gets the SRF message rather than
   ' the C message.
   If My.Component.ApplicationManager.Application.SlideShowWindows.Count = 0 Then
    result.Score = 0
    result.Message = Resources.GetStringValue("Html_Response_SRF")
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name, "Html_Response_SRF")
    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
   End If
   ' A slide show is running, but none belongs to the working file.
   If SlideShowOK() Is Nothing Then
    result.Score = 0
    result.Message = Resources.GetStringValue("Html_Response_C")
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name, "Html_Response_C")
    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
   End If
   ' SlideShowOK is called again here and scans the windows afresh. A show of the working file
   ' gets the B message unless its current position is 3. For example, position 2 scores 0.
   If SlideShowOK.View.CurrentShowPosition <> 3 Then
    result.Score = 0
    result.Message = Resources.GetStringValue("Html_Response_B")
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name, "Html_Response_B")
    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
   End If
   ' Reached only when a show of the working file is at position 3.
   result.Score = 100
   result.Message = Resources.HtmlWellDone
  Catch ex As Common.Exceptions.WindowsApplicationException
   Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw
  Catch ex As System.Exception
   Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
   e.ErrorNumber = enuExceptionNumber.AU2x8117_test_error
   Trace.TraceError("Error : " & e.ToString)
   Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw e
  End Try
  Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name, "Ok")
  Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
 End Function
#End Region

#Region " TestComplete "
 ''' <summary>
 ''' Restores settings and closes the files, with a separate path for when the shared close-down
 ''' tasks do not report Ok.
 ''' </summary>
 Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
  Tracehelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
  Try
   Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
   readyState = My.Component.TestComplete.CommonTasks(Resources)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    ' A None state still tries to close every file in both folders. If that fails, its state is
    ' returned instead of the original one, after the application settings are restored.
    If readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
     Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
     If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
      My.Component.TestComplete.RestoreParamApplication(userParameters)
      Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
      Return closeState
     End If
    End If
    ' Every non-Ok path through this block restores the application settings before returning.
    My.Component.TestComplete.RestoreParamApplication(userParameters)
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
   ' Presentation settings are restored while the working file is still open, before
   ' CloseWorkingFile closes it.
   My.Component.TestComplete.RestoreParamPresentation(userParameters)
   My.Component.TestComplete.CloseWorkingFile(Resources, 1)
   readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
   My.Component.TestComplete.RestoreParamApplication(userParameters)
   ' Both folders are searched: the destination folder from Paths(Resources) and the template
   ' folder.
   readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
   ' Runs only after every close step returned Ok.
   My.Component.TestComplete.QuitAppForHiddenPresentation()
   readyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
   If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
    Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
    Return readyState
   End If
  Catch ex As Common.Exceptions.WindowsApplicationException
   Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw
  Catch ex As System.Exception
   Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
   e.ErrorNumber = enuExceptionNumber.AU2x8117_testcomplete_error
   Trace.TraceError("Error : " & e.ToString)
   Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw e
  Finally
   ' Cleared even when an exception escapes, so a later run must go through Init again before the
   ' field is used.
   presentation = Nothing
  End Try
  Tracehelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod().Name)
  Return MyBase.TestComplete()
 End Function
#End Region

#Region " Fonctions supplémentaires "
 ''' <summary>
 ''' Returns the first slide show window whose presentation is the working file, or Nothing when
 ''' none matches or no show is running.
 ''' </summary>
 Private Function SlideShowOK() As PP.SlideShowWindow
  Tracehelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod().Name)
  Try
   Dim countSlideShowWindows As Integer = My.Component.ApplicationManager.Application.SlideShowWindows.Count
   ' SlideShowWindows is a COM collection indexed from 1. When Count is 0 the loop does not run
   ' and the function returns Nothing.
   For ws As Integer = 1 To countSlideShowWindows
    ' Matches in two ways: the presentation name equals the destination name, or the name with the
    ' AppExt string appended equals it. Both sides are lowercased except AppExt, which is appended
    ' as is.
    If My.Component.ApplicationManager.Application.SlideShowWindows.Item(ws).Presentation.Name.ToLower() = Resources.GetStringValue("File_DestinationName_1").ToLower() Or My.Component.ApplicationManager.Application.SlideShowWindows.Item(ws).Presentation.Name.ToLower() & Resources.GetBaseStringValue("AppExt") = Resources.GetStringValue("File_DestinationName_1").ToLower() Then
     Trace.TraceInformation("Retour : ok")
     Tracehelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod().Name, "Retour : ok")
     Return My.Component.ApplicationManager.Application.SlideShowWindows.Item(ws)
    End If
   Next
   Tracehelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod().Name, "Retour : Nothing")
   Return Nothing
  Catch ex As Common.Exceptions.WindowsApplicationException
   Tracehelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw
  Catch ex As System.Exception
   Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsParagraphsCorrect" & "", ex)
   e.ErrorNumber = enuExceptionNumber.AU2x8117_slideshowok_error
   Trace.TraceError("Error : " & e.ToString)
   Tracehelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod().Name)
   Throw e
  End Try
 End Function
#End Region

End Class
