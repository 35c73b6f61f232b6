' Runs one graded PowerPoint exercise through the plugin lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit captures the user's application settings into
' userParameters. Init copies the exercise file into the working and template folders and opens
' the working copy. InitComplete saves that copy and records its last write time in
' fileProgramSaveDate, which Test uses as the baseline for deciding whether the learner saved a
' new template. Test checks that template and fills the Result. TestComplete restores settings and
' closes files. Each phase returns the first non-Ok ready state, passes
' WindowsApplicationException through and wraps any other exception with its own error number.
Imports Microsoft.Office.Core
''' <summary>
''' Classe AU_2x6601
''' </summary>
''' <remarks>
''' </remarks>
Friend Class AU2x6601
       Inherits AssignedUnitModel

#Region " Member variables "

       ''' <summary>
       ''' Filled in PreInit from SaveParamApplication, then handed to the Init tasks and to every
       ''' restore call in TestComplete. It stays Nothing if PreInit returns early or throws before
       ''' that assignment.
       ''' </summary>
       Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters

       ''' <summary>
       ''' Traitement sur le fichier source 1
       ''' </summary>
       ''' <remarks>
       ''' </remarks>
       Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
       ''' <summary>
       ''' Baseline write time of the opened working presentation, taken right after the save in
       ''' InitComplete. If InitComplete has not run, it keeps the Date default, so any existing
       ''' template passes the save check in Test.
       ''' </summary>
       Private fileProgramSaveDate As Date

#End Region
       ''' <summary>
       ''' Retourne le GUID de l'unité
       ''' </summary>
       ''' <value></value>
       ''' <returns></returns>
       ''' <remarks>
       ''' </remarks>
       Public Overrides ReadOnly Property Guid() As System.Guid
           Get
               ' Returns Guid.Empty instead of a distinct value.
               Return System.Guid.Empty
           End Get
       End Property

#Region "Méthodes"
       ''' <summary>
       ''' Enumeration des erreurs du module
       ''' </summary>
       ''' <remarks></remarks>
       Friend Enum enuExceptionNumber
           ''' <summary>
           ''' The later members follow on from this base value: Init is base+1, InitComplete
           ''' base+2, PreTest base+3, Test base+4 and TestComplete base+5. Inserting or reordering
           ''' members shifts the numbers the catch blocks report.
           ''' </summary>
           AU2x6601_PreInit_Error = &H1573780
           AU2x6601_Init_Error
           AU2x6601_InitComplete_Error
           AU2x6601_PreTest_Error
           AU2x6601_Test_Error
           AU2x6601_TestComplete_Error
       End Enum
       ''' <summary>
       ''' Shadows the base Paths with this more specific type. Both accessors go through pioPaths,
       ''' so this property and that field hold the same object.
       ''' </summary>
       Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
           Get
               Return pioPaths
           End Get
           Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
               pioPaths = value
           End Set
       End Property
       ''' <summary>
       '''  Pré-initialisation de l'unité, permet aussi de faire une vérification au préalable sur l'unité afin de valider qu'il a une possibilité de traiter l'unité ou non
       ''' </summary>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           ' Every exit path calls FinTrace so each DebutTrace has a matching end entry. Any new
           ' early return or throw must do the same.
           Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
           Try
               Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
               ' The checks run in a fixed order: application installed, then dialog boxes closed.
               ' The first non-Ok state is returned as is, which also skips the common tasks and
               ' the saving of user parameters below.
               oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
               If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return oReadyState
               End If
               oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
               If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return oReadyState
               End If
               'Common tasks
               My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
               ' The settings are captured after the common tasks and before the final tasks.
               ' TestComplete later restores them from this object.
               userParameters = My.Component.PreInit.SaveParamApplication(Resources)
               'Final tasks
               oReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
               ' Even when final tasks fail, userParameters is already set, so a later
               ' TestComplete can still restore it.
               If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return oReadyState
               End If
           Catch oEx As Common.Exceptions.WindowsApplicationException
               Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw
           Catch oEx As Exception
               Dim oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
               oWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
               ' Tags the wrapper with the PreInit code so callers can tell which phase failed.
               oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6601_PreInit_Error
               Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
               Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw oWindowsApplicationException
           Finally
           End Try
           Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
           ' When every check is Ok, the base class's PreInit supplies the result.
           Return MyBase.PreInit()

       End Function


       ''' <summary>
       ''' Initialisation de l'unité
       ''' </summary>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
           ' These are declared outside the Try so the Finally block can clear them on every path.
           Dim oFileInfosItem As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
           Dim oFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
           Dim oFolderInfos2 As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
           Try
               ' The shared Init tasks must succeed before any file is copied. A non-Ok state
               ' returns before the copy or open steps.
               Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
               If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                   Return oReadyState
               End If

               ' The same source and destination names are copied twice. First they go to the
               ' working folder with False passed to FileCopy, then to the template folder with
               ' True. Only the destination folder and that Boolean differ between the two copies.
               oFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
               oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
               oFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
               oFileInfosItem = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
               oFolderInfos.FileInfosList.Add(oFileInfosItem)
               TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

               oFolderInfos2 = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
               oFolderInfos2.SourceFolder = Me.Paths.SourceFilePath
               oFolderInfos2.DestinationFolder = Me.Paths.TemplateFolder(Me.Resources)
               ' A new FileInfos is created here rather than reusing the one already added to the
               ' first list.
               oFileInfosItem = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
               oFolderInfos2.FileInfosList.Add(oFileInfosItem)
               TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos2, True)

               My.Component.ApplicationManager.Application.Activate()
               ' Presentations.Open takes FileName, ReadOnly, Untitled and WithWindow. The working
               ' copy is therefore opened editable, keeping its file name, inside a visible
               ' window.
               presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
               ' The window is maximized only when Open returned a presentation, so ActiveWindow
               ' is not touched otherwise.
               If presentation Is Nothing = False Then
                   My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
               End If

               ' Presentation-level settings are saved only after the file is open and
               ' userParameters exists. They are restored in TestComplete.
               My.Component.Init.SaveParamPresentation(userParameters)

               'Tâches finales
               My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)
           Catch oEx As Common.Exceptions.WindowsApplicationException
               Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
               Throw
           Catch oEx As Exception
               Dim oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
               oWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
               oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6601_Init_Error
               Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
               Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
               Throw oWindowsApplicationException
           Finally
               ' Clears the local helper objects on both the success path and the failure path.
               oFolderInfos = Nothing
               oFileInfosItem = Nothing
               oFolderInfos2 = Nothing
           End Try
           Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
           Return MyBase.Init()
       End Function

       ''' <summary>
       ''' Pré - Initialisation complète
       ''' </summary>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
           Try
               ' Uses the presentation opened in Init. If Init did not set it, the steps below
               ' fail and the error is wrapped with the InitComplete number.
               My.Component.InitComplete.CommonTasks(presentation)

               ' Switches to Normal view on slide 1 before saving.
               My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

               ' Runs the built-in FileSave command, so the working file is written before its
               ' time stamp is read just below.
               My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

               ' A FullName starting with "http", compared after ToLower, is a web location. It is
               ' mapped to a local path through formatLocalSkyDrivePath and encodePath before
               ' File.GetLastWriteTime can read it.
               If presentation.FullName.ToLower.StartsWith("http") Then
                   fileProgramSaveDate = System.IO.File.GetLastWriteTime(Paths.encodePath(Paths.formatLocalSkyDrivePath(presentation.FullName, Resources, "")))
               Else
                   fileProgramSaveDate = System.IO.File.GetLastWriteTime(presentation.FullName)
               End If

               ' The final tasks run only after the baseline date is stored. A non-Ok state is
               ' returned without calling the base method.
               Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
               If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                   Return oReadyState
               End If
           Catch oEx As Common.Exceptions.WindowsApplicationException
               Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw
           Catch oEx As Exception
               Dim oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
               oWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
               oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6601_InitComplete_Error
               Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
               Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw oWindowsApplicationException
           End Try
           Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
           Return MyBase.InitComplete()

       End Function

       ''' <summary>
       ''' Pré - test avant la correction de l'unité afin de valider qu'il a une possibilité de corriger l'unité ou non
       ''' </summary>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
           Try
               Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
               If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return (oReadyState)
               End If
               My.Component.ApplicationManager.Activate(False)
               oReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
               If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return (oReadyState)
               End If
           Catch oEx As Common.Exceptions.WindowsApplicationException
               Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw
           Catch oEx As Exception
               Dim oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
               oWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
               oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6601_PreTest_Error
               Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
               Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw oWindowsApplicationException
           Finally
           End Try
           Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

           Return MyBase.PreTest()

       End Function

       ''' <summary>
       ''' Test de la correction de l'unité
       ''' </summary>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           ' These are declared before the Try so the Finally block can close workingPresentation
           ' and see whether it was opened here.
           Dim strTemplateProcessingFile As String = String.Empty
           Dim strFilePathName As String = String.Empty
           Dim strFilePathName2 As String = String.Empty
           Dim fileProgram As Date
           Dim workingPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
           Dim bAlreadyOpen As Boolean = False
           Dim oTag As New Tools.Tag
           Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
           ' A fresh Result is assigned before the Try, so the caller gets a new object even when
           ' an exception is thrown.
           result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
           Try
               ' Three candidate paths share the base name from File_DestinationName_3 in the
               ' template folder and differ only by extension. For a name N they are N.potx, N.pot
               ' and N.potm, and only .potx is graded.
               strTemplateProcessingFile = IO.Path.Combine(Me.Paths.TemplateFolder(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_3") & ".potx")
               strFilePathName = IO.Path.Combine(Me.Paths.TemplateFolder(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_3") & ".pot")
               strFilePathName2 = IO.Path.Combine(Me.Paths.TemplateFolder(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_3") & ".potm")

               ' Without a .potx file, the presence of N.pot or N.potm selects response B, and
               ' having neither selects response A. Both paths score 0 but return an Ok state,
               ' because the grade is carried in result, not in the ready state.
               If IO.File.Exists(strTemplateProcessingFile) = False Then
                   If (IO.File.Exists(strFilePathName) Or IO.File.Exists(strFilePathName2)) Then
                       result.Score = 0
                       result.Message = Me.Resources.GetStringValue("Html_Response_B")
                       Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                       Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                   Else
                       result.Score = 0
                       result.Message = Me.Resources.GetStringValue("Html_Response_A")
                       Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                       Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                   End If
               End If

               ' The PowerPoint Presentations collection is 1-based. Full names are compared
               ' case-insensitively, so a template the learner still has open is reused, not
               ' opened a second time.
               For i As Integer = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                   If CType(My.Component.ApplicationManager.Application.Presentations(i), Microsoft.Office.Interop.PowerPoint.Presentation).FullName.ToLower = strTemplateProcessingFile.ToLower Then
                       workingPresentation = My.Component.ApplicationManager.Application.Presentations(i)
                       bAlreadyOpen = True
                       Exit For
                   End If
               Next
               If bAlreadyOpen = False Then
                   ' Opened read-only with a window, using the same argument order as in Init.
                   ' bAlreadyOpen stays False so the Finally block closes only this instance.
                   workingPresentation = My.Component.ApplicationManager.Application.Presentations.Open(strTemplateProcessingFile.ToString, True, False, True)
               End If
               ' The template must have been written strictly after the baseline. For example, a
               ' baseline of 10:00:00 and a template time of 10:00:00 gives response C, while
               ' 10:00:01 passes.
               fileProgram = IO.File.GetLastWriteTime(strTemplateProcessingFile)
               If fileProgram <= fileProgramSaveDate Then 'Le fichier a t-il été enregistré
                   result.Score = 0
                   result.Message = Me.Resources.GetStringValue("Html_Response_C")
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                   Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If
               ' Exactly one slide is required. With 3 slides, "#1" in response D is replaced by
               ' "3".
               If workingPresentation.Slides.Count <> 1 Then
                   result.Score = 0
                   result.Message = Me.Resources.GetStringValue("Html_Response_D").Replace("#1", workingPresentation.Slides.Count.ToString)
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                   Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If
               ' The tag check looks only at slide 1. On failure it reuses response D, whose "#1"
               ' is always "1" at this point because of the slide count check above.
               If oTag.CheckTag(workingPresentation.Slides(1), "JALRALOR1") = False Then
                   result.Score = 0
                   result.Message = Me.Resources.GetStringValue("Html_Response_D").Replace("#1", workingPresentation.Slides.Count.ToString)
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                   Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If
               ' A score of 100 is reached only after the .potx exists, is newer than the
               ' baseline, has one slide and passes the tag check.
               result.Score = 100
               result.Message = Me.Resources.HtmlWellDone
           Catch oEx As Common.Exceptions.WindowsApplicationException
               Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
               Throw
           Catch oEx As Exception
               Dim oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
               oWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
               oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6601_Test_Error
               Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
               Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
               Throw oWindowsApplicationException
           Finally
               ' Closes the presentation only when this method opened it, leaving any file the
               ' learner had open untouched. Because the condition uses And, both sides are always
               ' evaluated.
               If Not workingPresentation Is Nothing And bAlreadyOpen = False Then workingPresentation.Close()
               oTag = Nothing
               workingPresentation = Nothing
           End Try
           Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
           ' Every path that does not throw returns Ok. The pass or fail outcome lives only in
           ' result.Score and result.Message.
           Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
       End Function

       ''' <summary>
       ''' Tests complémentaires après la correction de l'unité
       ''' </summary>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           ' Teardown order matters here. Presentation settings are restored before files close,
           ' application settings after, then the folders are cleaned and the application may
           ' quit.
           Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
           Try

               ' When the common tasks are not Ok, the fallback block tries to close everything in
               ' the working and template folders. Application settings are restored before any
               ' return, but presentation settings are not restored on this path.
               Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
               If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                   ''===PLAN B=====
                   If oReadyState.ReadyState = False Then
                       ' If this folder cleanup is not Ready, application settings are restored and
                       ' its state is returned.
                       Dim oReadyState2 As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                       ' If the folder cleanup also fails, its state takes precedence over the
                       ' original one.
                       If oReadyState2.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                           My.Component.TestComplete.RestoreParamApplication(userParameters)
                           Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                           Return oReadyState2
                       End If
                   End If
                   ''=================================================
                   'Tâche finale
                   My.Component.TestComplete.RestoreParamApplication(userParameters)
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return oReadyState
               End If

               'Restaure les paramètres utilisateurs de la présentation
               My.Component.TestComplete.RestoreParamPresentation(userParameters)

               'Fermeture du fichier en cours d'exploitation
               My.Component.TestComplete.CloseAllFilesWithName(Me.Resources.GetStringValue("File_DestinationName_3"))
               ' The files matching the File_DestinationName_3 name are closed first, then the
               ' working file, and only then any other open files.
               My.Component.TestComplete.CloseWorkingFile(Me.Resources, 3)

               'Fermeture des autres fichiers ouverts dans PowerPoint
               oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
               ' If closing the other files fails, this returns before application settings are
               ' restored or the folders are cleaned.
               If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return oReadyState
               End If

               'Restaure les paramètres utilisateurs de l'application
               My.Component.TestComplete.RestoreParamApplication(userParameters)

               ''===PLAN B=====
               oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
               ' Folder cleanup runs after application settings are restored, so a failure here
               ' still leaves those settings restored.
               If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return oReadyState
               End If
               '=================================================

               presentation = Nothing
               ' The field is cleared before QuitAppForHiddenPresentation so this unit no longer
               ' holds the presentation when the application may quit.
               My.Component.TestComplete.QuitAppForHiddenPresentation()

               oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
               If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return oReadyState
               End If
           Catch oEx As Common.Exceptions.WindowsApplicationException
               Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw
           Catch oEx As Exception
               Dim oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
               oWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
               oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6601_TestComplete_Error
               Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
               Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw oWindowsApplicationException
           Finally
               ' Also cleared in Finally, so an early return or an exception does not leave the
               ' reference in place.
               presentation = Nothing
           End Try
           Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
           ' When every teardown step is Ok, the base class's TestComplete supplies the result.
           Return MyBase.TestComplete()
       End Function

#End Region


   End Class
