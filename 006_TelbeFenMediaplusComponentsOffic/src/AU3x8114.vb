' Runs one Word exercise unit through the phases PreInit, Init, PreTest and TestComplete, and each
' phase hands its work to shared helpers under My.Component and returns a ReadyState. PreInit
' checks the application, empties a folder and keeps the user parameters. Init copies the exercise
' file into the working folder, opens it in Word and keeps the document. PreTest runs a chain of
' checks on that document and stops at the first state that is not Ok. TestComplete restores the
' saved parameters and closes files, so the phases must run in this order for the shared fields to
' be filled. In every phase a WindowsApplicationException is rethrown unchanged, any other
' exception is wrapped with that phase's error number, and FinTrace is written on every exit path.
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports w = Microsoft.Office.Interop.Word

Friend Class AU3x8114
   Inherits AssignedUnitModel

#Region " Declarations "

   ''' <summary>
   ''' Only the first value is fixed, and each later member is one higher: Init_Error is 74521314
   ''' and GreenTextOK_Error is 74521319.
   ''' </summary>
   Private Enum enuExceptionNumber
      AU3x8114_PreInit_Error = 74521313
      AU3x8114_Init_Error
      AU3x8114_InitComplete_Error
      AU3x8114_PreTest_Error
      AU3x8114_Test_Error
      AU3x8114_TestComplete_Error
      AU3x8114_GreenTextOK_Error
   End Enum

   ''' <summary>
   ''' Filled by PreInit, then used by Init to save the document parameters and by TestComplete to
   ''' restore them; it stays Nothing if PreInit did not reach its last step.
   ''' </summary>
   Private userParameters As AssignedUnits.Tools.UserParameters
   ''' <summary>
   ''' Opened by Init on the working copy, then passed to each document check in PreTest.
   ''' </summary>
   Private document As w.Document = Nothing
   ''' <summary>
   ''' Created with the instance and handed to IsNumberparagraphOK before its BookmarkText("s01") is
   ''' read, so those two calls in PreTest must keep that order.
   ''' </summary>
   Private documentManager As New Tools.DocumentManager

#End Region

#Region " AssignedUnit overriding "

   Public Overrides ReadOnly Property Guid As Guid
      Get
         Return New Guid()
      End Get
   End Property


   ''' <summary>
   ''' Shadows hides the base member by name, so code that reaches this object through a base-type
   ''' reference uses the base Paths, not this accessor over pioPaths.
   ''' </summary>
   Protected Shadows Property Paths() As Component.Paths
      Get
         Return Me.pioPaths
      End Get
      Set(value As Component.Paths)
         Me.pioPaths = value
      End Set
   End Property

   ''' <summary>
   ''' Returns the validation state as soon as it is not Ok, before any folder is emptied or
   ''' parameter saved; on success the result comes from MyBase.PreInit.
   ''' </summary>
   Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

      TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
      Try

         Dim state As Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
         If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return state
         End If

         ' Cleared before Init copies the exercise file, so files left by an earlier run do not
         ' remain in this folder.
         Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))

         My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

         Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

      Catch wae As Common.Exceptions.WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw
      Catch ex As Exception
         ' Any other failure is wrapped with this phase's number and logged before it is thrown.
         Dim wae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
         wae.ErrorNumber = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.AU3x8114.enuExceptionNumber.AU3x8114_PreInit_Error
         Trace.TraceError("Error : " & wae.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw wae
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Return MyBase.PreInit()

   End Function


   Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

      TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
      ' Declared outside the Try so the Finally block can clear it on both success and failure.
      Dim fileInfos As Plugin.Base.Component.FileInfos
      Try
         'déplacement des fichiers
         Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos()
         folderInfos.SourceFolder = Paths.SourceFilePath
         folderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

         ' The destination name from File_DestinationName_1 is used again to build the path opened
         ' here and the path PreTest looks up, so all three must name the same file.
         fileInfos = New Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
         folderInfos.FileInfosList.Add(fileInfos)

         Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

         ' Word opens the copy in the working folder, while the source file is only read by the
         ' copy step.
         document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
         document.Activate()

         ' The initial view is set up before the document parameters are saved and the final tasks
         ' run.
         My.Component.Init.ManageInitialView(Me.Paths)

         My.Component.Init.SaveParamDocument(Me.userParameters)

         My.Component.Init.FinalTasks(Me.Resources, Paths)

      Catch wae As Common.Exceptions.WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "Init")
         Throw
      Catch ex As Exception
         Dim wae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
         wae.ErrorNumber = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.AU3x8114.enuExceptionNumber.AU3x8114_Init_Error
         Trace.TraceError("Error : " & wae.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "Init")
         Throw wae
      Finally
         fileInfos = Nothing
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Return MyBase.Init()
   End Function

   Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

      TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

      Try

         Dim state As Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
         If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return state
         End If


         ' Word is brought to the front before the document checks run.
         My.Component.ApplicationManager.Activate()

         'Activate a document
         state = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
         If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return state
         End If

         'Verify if Document is Active
         state = My.Component.PreTest.IsDocumentActive(Resources, document)
         If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return state
         End If

         'Click on correct view
         state = My.Component.PreTest.ViewIncorrect(Me.Resources)
         If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return state
         End If

         'Search pseudo-bookmarks
         state = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
         If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return state
         End If

         'Verify the text number in the document
         state = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
         If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return state
         End If

         'Verify if Green Paragraph
         state = GreenTextOK(Resources, document, documentManager.BookmarkText("s01").Replace(Convert.ToChar(224), Convert.ToChar(97)))
         If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return state
         End If


      Catch wae As Common.Exceptions.WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw
      Catch ex As Exception
         Dim wae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
         wae.ErrorNumber = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.AU3x8114.enuExceptionNumber.AU3x8114_PreTest_Error
         Trace.TraceError("Error : " & wae.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw wae
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Return MyBase.PreTest()

   End Function


   ''' <summary>
   ''' Returns the CommonTasks state directly when it is not Ok, except that a None state first
   ''' closes files in the working folders, and if that closing fails its state is returned instead.
   ''' </summary>
   Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

      TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
      Try

         Dim state As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
         If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            If state.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
               Dim closeState As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources), Me.Resources)
               If closeState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                  Return closeState
               End If
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return state
         End If

         ' The document parameters are restored while the working file is still open, before
         ' CloseWorkingFile runs.
         My.Component.TestComplete.RestoreParamDocument(Me.userParameters)


         My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

         state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
         If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return state
         End If

         ' User parameters are restored only after the other files have closed successfully; an
         ' earlier return leaves them unrestored.
         My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

         ' Runs the same folder clean-up that the None branch above uses, here on the normal
         ' completion path.
         state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources), Me.Resources)
         If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return state
         End If

         'AU final
         state = My.Component.TestComplete.FinalTasks(Me.Resources)
         If state.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return state
         End If


      Catch wae As Common.Exceptions.WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw
      Catch ex As Exception
         Dim wae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
         wae.ErrorNumber = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.AU3x8114.enuExceptionNumber.AU3x8114_TestComplete_Error
         Trace.TraceError("Error : " & wae.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw wae
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Return MyBase.TestComplete()

   End Function

#End Region

#Region " Code "

   ''' <summary>
   ''' The resources and document parameters take the place of the class members with those names
   ''' inside this method. The check passes only when the second paragraph, lowercased with 'à'
   ''' turned into 'a', equals the lowercased expected text.
   ''' </summary>
   Private Function GreenTextOK(ByVal resources As Plugin.Base.V1.ResourceManager, ByVal document As w.Document, ByVal text As String) As Plugin.Base.AssignedUnit.ReadyState
      ' Created on every call but filled only when the check fails.
      Dim content As New Plugin.Base.V1.Forms.MessageBoxContent()

      TraceHelp.DebutTrace(Me.GetType.ToString, "GreenTextOK")
      Try

         'We ensure that the second paragraph holds the expected text
         If document.Paragraphs.Count < 2 OrElse (document.Paragraphs(2).Range.Text.ToLower.Replace(Convert.ToChar(224), Convert.ToChar(97)) <> text.ToLower) Then
            Dim msg As String = resources.GetStringValue("General_Message_D")

            content.Message = msg
            content.Title = resources.GetStringValue("MessageBox_Title_Warning")
            content.Buttons = MessageBoxButtons.OK
            content.Icon = MessageBoxIcon.Exclamation
            TraceHelp.FinTrace(Me.GetType.ToString, "GreenTextOK", "ShowDialogAndStartAgain")
            ' On a mismatch the caller gets a warning dialog and the phase is asked to start
            ' again, instead of an exception.
            Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)
         End If
         TraceHelp.FinTrace(Me.GetType.ToString, "GreenTextOK", "Ok")
         Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      Catch wae As Common.Exceptions.WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "GreenTextOK")
         Throw
      Catch ex As Exception
         Dim wae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de GreenText de la classe : " & Me.GetType.ToString, ex)
         wae.ErrorNumber = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.AU3x8114.enuExceptionNumber.AU3x8114_GreenTextOK_Error
         Trace.TraceError("Error : " & wae.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "GreenTextOK")
         Throw wae
      End Try
   End Function

#End Region

End Class
