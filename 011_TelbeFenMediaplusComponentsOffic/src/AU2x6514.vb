' Drives one PowerPoint exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, each overriding AssignedUnitModel. PreInit saves the user's settings, and Init
' copies the exercise file into the unit folder and opens it into currentPresentation.
' InitComplete tags the shapes on slide 8 and saves the file, and PreTest checks the file and
' records the Var_TagVideo shape in currentShapeState. Test grades that shape's media start and
' end points, and TestComplete restores the settings, closes files and releases the fields. The
' phases share these fields, so they must run in that order on one instance, and each phase
' returns the first non-Ok ReadyState that one of its helpers reports.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Class AU2x6514 : Inherits AssignedUnitModel

#Region "Variables"
   ''' <summary>
   ''' Filled by PreInit from SaveParamApplication, then handed to Init's setup calls and to every
   ''' restore call in TestComplete. It stays Nothing if PreInit returns before that call.
   ''' </summary>
   Private savedUserParameters As UserParameters
   ''' <summary>
   ''' Written by PreTest from CheckPresentationShape. Test reads its ShapeIndex, so Test relies on
   ''' PreTest having reached that step.
   ''' </summary>
   Private currentShapeState As Tag.ShapeState
   Private shapeTag As New Tag
   ''' <summary>
   ''' Nothing until Init opens the working copy. InitComplete, PreTest and Test then all act on
   ''' this same Presentation object.
   ''' </summary>
   Private currentPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Properties"
   Public Overrides ReadOnly Property Guid() As System.Guid
      Get
         Return Nothing
      End Get
   End Property

   ''' <summary>
   ''' Shadows the base member, so calls made through this class read and write pioPaths.
   ''' Paths(Resources) is the unit folder, and SourceFilePath is where the original file is copied
   ''' from.
   ''' </summary>
   Protected Shadows Property Paths() As Powerpoint.Component.Paths
      Get
         Return pioPaths
      End Get
      Set(ByVal value As Powerpoint.Component.Paths)
         pioPaths = value
      End Set
   End Property
#End Region

#Region "Enum"
   ''' <summary>
   ''' One error number per phase, in consecutive order. Each is set on the
   ''' WindowsApplicationException that wraps any unexpected exception raised in that phase.
   ''' </summary>
   Friend Enum enuExceptionNumber
      AU2x6514_PreInit_Error = 22492981
      AU2x6514_Init_Error = 22492982
      AU2x6514_InitComplete_Error = 22492983
      AU2x6514_PreTest_Error = 22492984
      AU2x6514_Test_Error = 22492985
      AU2x6514_TestComplete_Error = 22492986
   End Enum
#End Region

#Region "PreInit"
   ''' <summary>
   ''' Stops at the first failing readiness check: first application installed, then no dialog box
   ''' open, then the closing tasks. The user's settings are saved between these checks so they can
   ''' be restored in TestComplete. The base PreInit result is returned only when every check is Ok.
   ''' </summary>
   Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
      Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
      Try
         Dim rsReturn As Base.AssignedUnit.ReadyState
         rsReturn = My.Component.PreInit.isApplicationInstalled(Resources)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return rsReturn
         End If
         rsReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return rsReturn
         End If
         'Actions communes aux unités
         My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
         'Sauvegarde des paramètres utilisateurs
         savedUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
         'Actions en fin de preinit
         rsReturn = My.Component.PreInit.FinalTasks(Resources)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return rsReturn
         End If
      Catch eCatch As Common.Exceptions.WindowsApplicationException
         Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw
      Catch eCatch As Exception
         Dim eThrown As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, eCatch)
         eThrown.ErrorNumber = enuExceptionNumber.AU2x6514_PreInit_Error
         Trace.TraceError("Error : " & eThrown.ToString)
         Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw eThrown
      End Try
      Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
      ' Reached only when all checks returned Ok, so the base class decides the final state.
      Return MyBase.PreInit()
   End Function
#End Region

#Region "Init"
   ''' <summary>
   ''' Copies the exercise file into the unit folder under its destination name and opens that copy.
   ''' It then applies the saved settings. Only the first common-tasks call can end Init early with
   ''' a non-Ok state.
   ''' </summary>
   Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
      Dim info As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
      Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
      Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
      Try
         Dim rsReturn As Base.AssignedUnit.ReadyState
         'Actions communes aux unités
         rsReturn = My.Component.Init.CommonTasks(Resources, Paths)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Return rsReturn
         End If

         ' copie des dossiers de la stagiaire vers le dossier de l'unité
         folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
         folderInfos.SourceFolder = Paths.SourceFilePath
         ' The file named by File_SourceName_1 in the source folder is copied into the unit folder
         ' as File_DestinationName_1. Open and PreTest both look the file up by that destination
         ' name.
         folderInfos.DestinationFolder = Paths(Resources)
         info = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                          Resources.GetStringValue("File_DestinationName_1"))
         folderInfos.FileInfosList.Add(info)
         Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)
         ' Ouvrir le fichier
         My.Component.ApplicationManager.Application.Activate()
         ' Under the PowerPoint Open signature, the arguments mean not read-only, not untitled,
         ' and shown in a window. The working copy is therefore editable and visible to the user.
         currentPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Resources, (Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
         ' The window is maximized only when Open returned a presentation. The setup calls below
         ' run either way.
         If Not currentPresentation Is Nothing Then
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
         End If
         ' Exécuter les actions de pré-paramétrage
         My.Component.Init.SaveParamPresentation(savedUserParameters)
         ' Actions à la fin de l'initalisation
         My.Component.Init.FinalTasks(Resources, Paths, savedUserParameters)
      Catch eCatch As Common.Exceptions.WindowsApplicationException
         Tracehelp.FinTrace(Me.GetType.ToString, "Init")
         Throw
      Catch eCatch As Exception
         Dim eThrown As Common.Exceptions.WindowsApplicationException
         eThrown = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                       Me.GetType.ToString, eCatch)
         eThrown.ErrorNumber = enuExceptionNumber.AU2x6514_Init_Error
         Trace.TraceError("Error : " & eThrown.ToString)
         Tracehelp.FinTrace(Me.GetType.ToString, "Init")
         Throw eThrown
      Finally
         ' Runs on success and on every exception, clearing the copy descriptors after FileCopy
         ' has used them.
         folderInfos = Nothing
         info = Nothing
      End Try
      Tracehelp.FinTrace(Me.GetType.ToString, "Init")
      Return MyBase.Init()
   End Function
#End Region

#Region "InitComplete"
   ''' <summary>
   ''' Prepares slide 8 of the opened presentation and saves the result. PreTest and Test later
   ''' check that same slide.
   ''' </summary>
   Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
      Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
      Try
         Dim rsReturn As Base.AssignedUnit.ReadyState
         'Actions communes aux unités
         My.Component.InitComplete.CommonTasks(currentPresentation)
         ' Activer la diapositive cible
         My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 8, True)
         ' Tags the shapes of slide 8 so that the PreTest checks TagOk and CheckPresentationShape
         ' can find them again.
         My.Component.InitComplete.TagShapes(currentPresentation, 8, False)
         ' Runs the ribbon Save command on the active presentation, so the tagged state is written
         ' to the working file before FinalTasks.
         My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
         rsReturn = My.Component.InitComplete.FinalTasks(Resources, Paths)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Return rsReturn
         End If
      Catch eCatch As Common.Exceptions.WindowsApplicationException
         Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw
      Catch eCatch As Exception
         Dim eThrown As Common.Exceptions.WindowsApplicationException
         eThrown = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                       Me.GetType.ToString, eCatch)
         eThrown.ErrorNumber = enuExceptionNumber.AU2x6514_InitComplete_Error
         Trace.TraceError("Error : " & eThrown.ToString)
         Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw eThrown
      End Try
      Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Return MyBase.InitComplete()
   End Function
#End Region

#Region "PreTest"
   ''' <summary>
   ''' Validates the presentation before grading, in a fixed order. The file must be found, be
   ''' active and keep its tags, and slide 8 must exist. Then the tagged shape is located, and it
   ''' must neither have been deleted nor grouped. The first non-Ok result is returned, so later
   ''' checks run only on a presentation that passed the earlier ones.
   ''' </summary>
   Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
      Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
      Try
         Dim rsReturn As Base.AssignedUnit.ReadyState
         'Actions communes aux unités
         rsReturn = My.Component.PreTest.CommonTasks(Resources)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return rsReturn
         End If
         ' Activation de l'application
         My.Component.ApplicationManager.Activate(False)

         ' Finds the working file by its destination name in the unit folder, using
         ' currentPresentation.
         rsReturn = My.Component.PreTest.GetPresentation(Resources, Paths, currentPresentation, Resources.GetStringValue("File_DestinationName_1"))
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return rsReturn
         End If
         rsReturn = My.Component.PreTest.IsPresentationActive(Resources, currentPresentation)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return rsReturn
         End If
         rsReturn = My.Component.PreTest.TagOk(Resources, currentPresentation)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return rsReturn
         End If
         rsReturn = My.Component.PreTest.SlidesOk(Resources, currentPresentation, 8)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return rsReturn
         End If
         ' The shape tagged with the Var_TagVideo value on slide 8 is located here. The resulting
         ' state feeds the deleted and grouped checks below, and it gives Test its ShapeIndex.
         currentShapeState = shapeTag.CheckPresentationShape(currentPresentation, 8, Resources.GetStringValue("Var_TagVideo"), True)
         rsReturn = My.Component.PreTest.IsFormDeleted(Resources, currentPresentation, 8, currentShapeState, Nothing)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return rsReturn
         End If
         rsReturn = My.Component.PreTest.IsFormGrouped(Resources, currentPresentation, 8, currentShapeState)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return rsReturn
         End If

         'Actions à la fin du pré-test
         rsReturn = My.Component.PreTest.FinalTasks(Resources)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return rsReturn
         End If
      Catch eCatch As Common.Exceptions.WindowsApplicationException
         Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw
      Catch eCatch As Exception
         Dim eThrown As Common.Exceptions.WindowsApplicationException
         eThrown = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                       Me.GetType.ToString, eCatch)
         eThrown.ErrorNumber = enuExceptionNumber.AU2x6514_PreTest_Error
         Trace.TraceError("Error : " & eThrown.ToString)
         Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw eThrown
      End Try
      Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
      Return MyBase.PreTest()
   End Function

#End Region

#Region "Test"
   ''' <summary>
   ''' Grades the MediaFormat trim of the tagged shape on slide 8, which PowerPoint gives in
   ''' milliseconds. Every graded outcome returns Ok, so the verdict lives only in result.Score and
   ''' result.Message. result is always replaced by a new Result first.
   ''' </summary>
   Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
      Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
      result = New Client.Plugin.Interfaces.AssignedUnit.Result
      Try
         ' VB And/Or do not short-circuit, so every MediaFormat read here runs even after the
         ' first operand is False. For example, start 0 with end 10041 matches and gives
         ' Html_Response_A with a score of 0.
         If currentPresentation.Slides(8).Shapes(currentShapeState.ShapeIndex).MediaFormat.StartPoint = 0 And _
             (currentPresentation.Slides(8).Shapes(currentShapeState.ShapeIndex).MediaFormat.EndPoint = 10040 Or _
             currentPresentation.Slides(8).Shapes(currentShapeState.ShapeIndex).MediaFormat.EndPoint = 10041 Or _
             currentPresentation.Slides(8).Shapes(currentShapeState.ShapeIndex).MediaFormat.EndPoint = 10066) Then

            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_A")
            Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
         Else
            ' Reached only when the first test failed. Any start other than 0, or any end other
            ' than 5000, gives Html_Response_B. For example, start 0 with end 4000 gives B, and
            ' start 300 with end 5000 also gives B.
            If Not currentPresentation.Slides(8).Shapes(currentShapeState.ShapeIndex).MediaFormat.StartPoint = 0 Or _
               Not currentPresentation.Slides(8).Shapes(currentShapeState.ShapeIndex).MediaFormat.EndPoint = 5000 Then

               result.Score = 0
               result.Message = Resources.GetStringValue("Html_Response_B")
               Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
               Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
         End If
         ' Only start 0 with end 5000 gets here, scoring 100 with the well-done message.
         result.Score = 100
         result.Message = Resources.HtmlWellDone
      Catch eCatch As Common.Exceptions.WindowsApplicationException
         Tracehelp.FinTrace(Me.GetType.ToString, "Test")
         Throw
      Catch eCatch As Exception
         Dim eThrown As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, eCatch)
         eThrown.ErrorNumber = enuExceptionNumber.AU2x6514_Test_Error
         Trace.TraceError("Error : " & eThrown.ToString)
         Tracehelp.FinTrace(Me.GetType.ToString, "Test")
         Throw eThrown
      End Try
      Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
      Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
   End Function
#End Region

#Region "TestComplete"
   ''' <summary>
   ''' Undoes the unit's setup. When CommonTasks is not Ok, only the application settings are
   ''' restored before the early return. The open files in the unit and template folders are also
   ''' closed first, but only if that state is None. On the Ok path the work is done in this order:
   ''' presentation settings are restored, the working file and other files are closed, application
   ''' settings are restored, the folder files are closed, a hidden slideshow application is quit,
   ''' and the final tasks run.
   ''' </summary>
   Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
      Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
      Try
         Dim rsReturn As Base.AssignedUnit.ReadyState
         rsReturn = My.Component.TestComplete.CommonTasks(Resources)

         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            ' Only the None state triggers closing the folder files. Any other non-Ok state skips
            ' straight to restoring the application settings.
            If rsReturn.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
               ' Fermeture des présentations ouvertes
               Dim rsClose As Base.AssignedUnit.ReadyState
               rsClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
               If rsClose.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  ' Application settings are restored even when closing fails, and the closing
                  ' failure is what gets returned rather than the CommonTasks state.
                  My.Component.TestComplete.RestoreParamApplication(savedUserParameters)
                  Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                  Return rsClose
               End If
            End If
            ' Actions spécifiques au testcomplete
            ' Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamApplication(savedUserParameters)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return rsReturn
         End If
         ' Restauration des paramètres utilisateurs
         My.Component.TestComplete.RestoreParamPresentation(savedUserParameters)
         'Fermeture du fichier de travail
         My.Component.TestComplete.CloseWorkingFile(Resources, 1)
         ' Fermeture des présentations ouvertes
         rsReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return rsReturn
         End If
         ' Actions spécifiques au testcomplete
         My.Component.TestComplete.RestoreParamApplication(savedUserParameters)
         ' Runs after the working file and the other files are already closed. It then catches
         ' anything still open in the unit or template folder.
         rsReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return rsReturn
         End If
         'Fermeture de l'appli si diaporama hidden
         My.Component.TestComplete.QuitAppForHiddenPresentation()
         'Actions à la fin du testcomplete
         rsReturn = My.Component.TestComplete.FinalTasks(Resources, Paths)
         If rsReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return rsReturn
         End If
      Catch eCatch As Common.Exceptions.WindowsApplicationException
         Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw
      Catch eCatch As Exception
         Dim eThrown As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, eCatch)
         eThrown.ErrorNumber = enuExceptionNumber.AU2x6514_TestComplete_Error
         Trace.TraceError("Error : " & eThrown.ToString)
         Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw eThrown
      End Try
      ' Released once TestComplete has got through: after an early return the next test still needs them.
      currentPresentation = Nothing
      currentShapeState = Nothing
      shapeTag = Nothing
      Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
      ' Only a TestComplete that ran every step releases the fields and defers to the base result.
      Return MyBase.TestComplete()
   End Function
#End Region

End Class
