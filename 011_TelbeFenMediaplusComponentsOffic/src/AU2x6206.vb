' Grades a PowerPoint exercise on bullet formatting by overriding the AssignedUnitModel lifecycle:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. Init copies the exercise file and
' opens the copy. InitComplete tags slide 3 and the slide master and records counts. PreTest
' checks that the presentation and the tagged text shape are still usable. Test scores the bullets
' of that shape's paragraphs, and TestComplete restores settings and closes files. The phases
' share the presentation, the saved user parameters, the tag counts, the tagged shape state and
' the custom layout through fields, so they must run in that order on one instance. Each phase
' returns early with any non-Ok ReadyState from its helpers and wraps unexpected exceptions with
' its own error number.
Imports TelbeFen.Common.Exceptions
Imports System.Windows.Forms
Imports O = Microsoft.Office.Interop
Imports Core = Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Friend Class AU2x6206

   Inherits AssignedUnitModel

   ''' <summary>
   ''' Error numbers, one per phase plus CheckLayout, put on the WindowsApplicationException built
   ''' when a method wraps an unexpected exception, so the failing step can be told from the number
   ''' alone.
   ''' </summary>
   Friend Enum enuExceptionNumber
       AU2x6206_PreInit_Error = 22492576
       AU2x6206_Init_Error = 22492577
       AU2x6206_InitComplete_Error = 22492578
       AU2x6206_PreTest_Error = 22492579
       AU2x6206_Test_Error = 22492580
       AU2x6206_TestComplete_Error = 22492581
       AU2x6206_CheckLayout_Error = 22492582
   End Enum

#Region "Attributs"

   'Attributs
   Private userParameters As Tools.UserParameters
   ''' <summary>
   ''' Result of TagDesignSM in InitComplete; PreTest hands it to IsSlideMasterOK along with slide
   ''' numbers 3 and 5.
   ''' </summary>
   Private shapeCount As Integer = 0
   ''' <summary>
   ''' Result of TagSlideMasterLayout for the master layout matching slide 3's layout name at
   ''' InitComplete time; it is also handed to IsSlideMasterOK.
   ''' </summary>
   Private shapeLayout As Integer = 0
   ''' <summary>
   ''' Starts as Nothing and no line of this class assigns it directly. It is passed to
   ''' IsSlideMasterOK, then CheckLayout reads Shapes(2) from it, and TestComplete clears it.
   ''' </summary>
   Private customlayout As O.PowerPoint.CustomLayout = Nothing
   ''' <summary>
   ''' Passed to TagShapeOk in PreTest for the shape tagged JALRALOR2 on slide 3.
   ''' IsNumberparagraphOK and Test then read its ShapeIndex, so Test depends on PreTest having run
   ''' first.
   ''' </summary>
   Private shapeStateJALRALOR2_3 As Tag.ShapeState
   ''' <summary>
   ''' Opened in Init and used by every later phase; TestComplete clears it in its Finally block.
   ''' </summary>
   Private presentation As O.PowerPoint.Presentation = Nothing

#End Region


#Region "Contructor"
   'Contructor
   Public Sub New()

   End Sub
#End Region

#Region "Properties"
   Public Overrides ReadOnly Property Guid() As Guid
       Get

       End Get
   End Property


#End Region
   ''' <summary>
   ''' Shadows the base Paths with a property that reads and writes pioPaths. A call made through a
   ''' base-typed reference reaches the base member, not this one.
   ''' </summary>
   Protected Shadows Property Paths() As Component.Paths
       Get
           Return pioPaths
       End Get
       Set(value As Component.Paths)
           pioPaths = value
       End Set
   End Property

   ''' <summary>
   ''' The installation and open-dialog checks gate everything else and their state is returned
   ''' unchanged. After the common setup, the user's application settings are saved into
   ''' userParameters, which InitComplete extends and TestComplete restores.
   ''' </summary>
   Public Overrides Function PreInit() As AssignedUnit.ReadyState
       Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
       Dim readyState As AssignedUnit.ReadyState

       Try
           'Vérification de l'installation de l'application
           readyState = My.Component.PreInit.isApplicationInstalled(resources)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
               Return readyState
           End If

           'Vérification de l'absence de boite de dialogue
           readyState = My.Component.PreInit.IsDialogBoxClosed(resources)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
               Return readyState
           End If
           'Actions communes 
           My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, resources, Paths, Nothing)

           userParameters = My.Component.PreInit.SaveParamApplication(Resources)

           readyState = My.Component.PreInit.FinalTasks(Resources)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
               Return readyState
           End If

       Catch wae As WindowsApplicationException
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
           Throw
       Catch ex As System.Exception
           Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
           wae.ErrorNumber = enuExceptionNumber.AU2x6206_PreInit_Error
           Trace.TraceError("Error : " & wae.ToString())
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
           Throw wae
       End Try
       Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
       ' Reached only when every check returned Ok; the base class then supplies the final state.
       Return MyBase.PreInit()
   End Function

   ''' <summary>
   ''' Copies the exercise file from the source folder into the destination folder and opens only
   ''' the copy, so the source file is never modified.
   ''' </summary>
   Public Overrides Function Init() As AssignedUnit.ReadyState
       Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
       Dim readyState As AssignedUnit.ReadyState
       Dim filesInfos As Base.Component.FileInfos
       Dim foldersInfos As Base.Component.FolderInfos

       Try

           'action commune
           readyState = My.Component.Init.CommonTasks(Resources, Paths)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
               Return readyState
           End If
           foldersInfos = New Base.Component.FolderInfos
           foldersInfos.SourceFolder = Paths.SourceFilePath
           ' Paths(Resources) is the same folder that TestComplete later passes to
           ' CloseAllFilesInJalralorFolders.
           foldersInfos.DestinationFolder = Paths(Resources)
           filesInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
           foldersInfos.FileInfosList.Add(filesInfos)
           Base.Component.FileSystem.FileCopy(foldersInfos, False)

           My.Component.ApplicationManager.Application.Activate()
           ' The Open arguments are ReadOnly false, Untitled false and WithWindow true, so the
           ' copy opens editable, under its own file name, in a visible window.
           presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")),
                                                                           Core.MsoTriState.msoFalse, Core.MsoTriState.msoFalse, Core.MsoTriState.msoTrue)
           ' The window is maximized only when Open returned a presentation.
           If Not presentation Is Nothing Then
               My.Component.ApplicationManager.Application.ActiveWindow.WindowState = O.PowerPoint.PpWindowState.ppWindowMaximized
           End If

           ' Presentation-level settings join the application settings already in userParameters;
           ' TestComplete later passes them to RestoreParamPresentation.
           My.Component.Init.SaveParamPresentation(userParameters)
           My.Component.Init.FinalTasks(Resources, Paths, userParameters)

       Catch wae As WindowsApplicationException
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
           Throw
       Catch ex As System.Exception
           Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
           wae.ErrorNumber = enuExceptionNumber.AU2x6206_Init_Error
           Trace.TraceError("Error : " & wae.ToString())
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
           Throw wae
       Finally
           foldersInfos = Nothing
           filesInfos = Nothing
       End Try
       Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
       Return MyBase.Init()
   End Function

   ''' <summary>
   ''' Prepares the working copy before it is edited. It shows slide 3 in normal view, tags its
   ''' shapes, tags the slide master design and the layout slide 3 uses, records the paragraph count
   ''' of the text shape, and then saves the file.
   ''' </summary>
   Public Overrides Function InitComplete() As AssignedUnit.ReadyState
       Dim readyState As AssignedUnit.ReadyState
       Dim tagH As New Tag()
       Dim common As New tools.Common()
       Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
       Try
           My.Component.InitComplete.CommonTasks(presentation)
           My.Component.InitComplete.ActiveSlide(O.PowerPoint.PpViewType.ppViewNormal, 3, True)
           My.Component.InitComplete.TagShapes(presentation, 3, False)
           shapeCount = tagH.TagDesignSM(presentation, 0)
           ' The master custom layout is looked up by the name of slide 3's layout before it is
           ' tagged; the returned value becomes shapeLayout.
           shapeLayout = tagH.TagSlideMasterLayout(common.GetMasterCustomLayout(presentation.Slides(3).CustomLayout.Name, presentation, 1))
           ' Shape 2 is taken by position here, whereas Test uses the tagged index. PreTest passes
           ' this count to IsNumberparagraphOK with the tagged shape's index.
           userParameters.NumberParagraph = presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs.Count

           ' Runs the Save command on the working copy, so the tags just written are kept in the
           ' file on disk.
           My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

           readyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
               Return readyState
           End If
       Catch wae As WindowsApplicationException
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
           Throw
       Catch ex As System.Exception
           Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
           wae.ErrorNumber = enuExceptionNumber.AU2x6206_InitComplete_Error
           Trace.TraceError("Error : " & wae.ToString())
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
           Throw wae
       Finally
           tagH = Nothing
           common = Nothing
       End Try
       Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
       Return MyBase.InitComplete()
   End Function

   ''' <summary>
   ''' The checks run in a fixed order and the first non-Ok result is returned as is. TagShapeOk
   ''' must come before IsNumberparagraphOK because it supplies the shape index. IsSlideMasterOK
   ''' must come before CheckLayout, which reads customlayout.
   ''' </summary>
   Public Overrides Function PreTest() As AssignedUnit.ReadyState
       Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
       Dim readyState As AssignedUnit.ReadyState
       Try
           readyState = My.Component.PreTest.CommonTasks(Resources)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
               Return readyState
           End If

           'activer l'application
           My.Component.ApplicationManager.Activate(False)

           readyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
               Return readyState
           End If

           readyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
               Return readyState
           End If

           readyState = My.Component.PreTest.TagOk(Resources, presentation)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
               Return readyState
           End If

           readyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
               Return readyState
           End If

           'Récupération du tag:
           readyState = My.Component.PreTest.TagShapeOk(Resources, presentation, 3, "JALRALOR2", shapeStateJALRALOR2_3, False)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
               Return readyState
           End If

           readyState = My.Component.PreTest.IsNumberparagraphOK(Resources, presentation, 3, shapeStateJALRALOR2_3.ShapeIndex, userParameters.NumberParagraph)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
               Return readyState
           End If

           ' Receives the counts recorded in InitComplete, slide numbers 3 and 5, and the
           ' customlayout field.
           readyState = My.Component.PreTest.IsSlideMasterOK(Resources, presentation, shapeCount, 3, 5, customlayout, shapeLayout)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
               Return readyState
           End If

           ' The class's own rule on the slide master body style and the custom layout; a failure
           ' asks the host to show a warning and start again.
           readyState = CheckLayout(Resources, presentation, customlayout)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
               Return readyState
           End If

           readyState = My.Component.PreTest.FinalTasks(Resources)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
               Return readyState
           End If

       Catch wae As WindowsApplicationException
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
           Throw
       Catch ex As System.Exception
           Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
           wae.ErrorNumber = enuExceptionNumber.AU2x6206_PreTest_Error
           Trace.TraceError("Error : " & wae.ToString())
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
           Throw wae
       End Try
       Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
       Return MyBase.PreTest()
   End Function

   ''' <summary>
   ''' Grades paragraphs 1 to 9 of the tagged shape on slide 3. Each failing rule sets Score 0 with
   ''' a response key and still returns Ok, because a wrong answer is a graded result, not an error.
   ''' The order of the rules decides which message wins.
   ''' </summary>
   Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
       Dim textFrame As O.PowerPoint.TextFrame = Nothing
       Dim numPar As Integer
       Dim presenceErreur As Boolean = False
       Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
       result = New Interfaces.AssignedUnit.Result


       Try
           ' The shape index comes from the JALRALOR2 tag lookup done in PreTest rather than a
           ' fixed position, so the check follows the tagged shape even if the learner reorders
           ' shapes on slide 3.
           textFrame = presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame

           'Test sur le 8ème paragraphe
           If textFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Visible = Core.MsoTriState.msoFalse Then
               ' Paragraph 8 is checked first, and a hidden bullet there gives C.
               result.Score = 0
               result.Message = Resources.GetStringValue("Html_Response_C")
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
           ElseIf textFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Character = 61557 And textFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Font.Name = "Wingdings 3" And textFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Type = O.PowerPoint.PpBulletType.ppBulletUnnumbered Then
               result.Score = 0
               result.Message = Resources.GetStringValue("Html_Response_A")
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
           ElseIf (Not textFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Character = 36) And (Not textFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Character = 61476) Or (Not textFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Font.Name = "Wingdings") Then
               result.Score = 0
               result.Message = Resources.GetStringValue("Html_Response_B")
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
           End If

           'Test sur les autres paragraphes
           numPar = 1
           ' Paragraphs 1 to 7 are flagged when they use either of the two codes paragraph 8 must
           ' have. Paragraph 8 is skipped because it is expected to carry them.
           While numPar <= 7
               If textFrame.TextRange.Paragraphs(numPar).ParagraphFormat.Bullet.Character = 36 OrElse textFrame.TextRange.Paragraphs(numPar).ParagraphFormat.Bullet.Character = 61476 Then
                   presenceErreur = True
               End If
               numPar += 1
           End While

           ' Paragraph 9 is checked separately from the loop, and paragraphs after 9 are never
           ' examined.
           If textFrame.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Character = 36 OrElse _
               textFrame.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Character = 61476 Then
               presenceErreur = True
           End If

           ' F takes priority over the paragraph 9 rules and the paragraph 1 to 7 visibility rule
           ' below.
           If presenceErreur Then
               result.Score = 0
               result.Message = Resources.GetStringValue("Html_Response_F")
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
           ElseIf (Not textFrame.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Character = 61557) And textFrame.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Visible = Core.MsoTriState.msoTrue Then
               result.Score = 0
               result.Message = Resources.GetStringValue("Html_Response_E")
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
           ElseIf textFrame.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Visible = Core.MsoTriState.msoTrue Then
               result.Score = 0
               result.Message = Resources.GetStringValue("Html_Response_D")
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
           End If

           numPar = 1
           ' Last rule: paragraphs 1 to 7 each need a visible bullet, and the first hidden one
           ' gives G.
           While numPar <= 7
               If textFrame.TextRange.Paragraphs(numPar).ParagraphFormat.Bullet.Visible = Core.MsoTriState.msoFalse Then
                   result.Score = 0
                   result.Message = Resources.GetStringValue("Html_Response_G")
                   Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If
               numPar += 1
           End While


           ' Full marks only when four things hold: paragraph 8 has a visible bullet with code 36
           ' or 61476 in Wingdings, none of paragraphs 1 to 7 or 9 uses those codes, paragraph 9's
           ' bullet Visible is not msoTrue, and paragraphs 1 to 7 all have visible bullets.
           result.Score = 100
           result.Message = Resources.HtmlWellDone

       Catch wae As WindowsApplicationException
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
           Throw
       Catch ex As System.Exception
           Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
           wae.ErrorNumber = enuExceptionNumber.AU2x6206_Test_Error
           Trace.TraceError("Error : " & wae.ToString())
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
           Throw wae
       Finally
           textFrame = Nothing
       End Try

       ' Success path; the score and message are already stored in result.
       Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
       Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
   End Function

   ''' <summary>
   ''' On an Ok CommonTasks, the steps run in this order: restore presentation settings, close the
   ''' working copy and other files, restore application settings, close files in the exercise and
   ''' template folders, call QuitAppForHiddenPresentation, then run the final tasks.
   ''' </summary>
   Public Overrides Function TestComplete() As AssignedUnit.ReadyState
       Dim readyState As AssignedUnit.ReadyState = Nothing
       Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
       Try
           readyState = My.Component.TestComplete.CommonTasks(Resources)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               ' A None state still closes files left open in the exercise and template folders;
               ' if that closing fails, its state is returned in place of the original one.
               If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                   'fermeture de fichiers ouverts par l'utilisateur 
                   Dim newReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                   If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                       My.Component.TestComplete.RestoreParamApplication(userParameters)
                       Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                       Return newReadyState
                   End If
               End If

               ' Application settings are restored on every non-Ok path out of CommonTasks before
               ' returning.
               My.Component.TestComplete.RestoreParamApplication(userParameters)

               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
               Return readyState
           End If

           ' Presentation settings are restored while the working copy is still open;
           ' CloseWorkingFile follows.
           My.Component.TestComplete.RestoreParamPresentation(userParameters)

           My.Component.TestComplete.CloseWorkingFile(Resources, 1)
           'fermeture de fichiers ouverts par l'utilisateur 
           readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
               Return readyState
           End If

           My.Component.TestComplete.RestoreParamApplication(userParameters)

           'fermeture de fichiers ouverts par l'utilisateur 
           readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
               Return readyState
           End If

           'Quit Application for a Hidden presentation
           My.Component.TestComplete.QuitAppForHiddenPresentation()

           readyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
           If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
               Return readyState
           End If

       Catch wae As WindowsApplicationException
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
           Throw
       Catch ex As System.Exception
           Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
           wae.ErrorNumber = enuExceptionNumber.AU2x6206_TestComplete_Error
           Trace.TraceError("Error : " & wae.ToString())
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
           Throw wae
       Finally
           ' Cleared even when an exception escapes, so no reference to the closed presentation,
           ' the old tagged shape or the layout carries over into another run.
           presentation = Nothing
           shapeStateJALRALOR2_3 = Nothing
           customlayout = Nothing
       End Try
       Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
       Return MyBase.TestComplete()
   End Function

   ''' <summary>
   ''' Level 1 of the slide master body style and paragraph 1 of the custom layout must use code
   ''' 61557 or the Wingdings 3 font. Level 2 and paragraph 2 must keep a visible bullet. Otherwise
   ''' the method returns ShowDialogAndStartAgain with the General_Message_N warning.
   ''' </summary>
   Private Function CheckLayout(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal presentation As  O.PowerPoint.Presentation, ByVal customLayout As  O.PowerPoint.CustomLayout) As AssignedUnit.ReadyState

       Dim messageBoxContent As New V1.Forms.MessageBoxContent()

       Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "CheckLayout")
       Try
           ' The same warning content is attached to both failure states and also to the Ok state.
           With messageBoxContent
               .Message = resources.GetStringValue("General_Message_N")
               .Title = resources.GetStringValue("MessageBox_Title_Warning")
               .Buttons = MessageBoxButtons.OK
               .Icon = MessageBoxIcon.Warning
           End With

           'Test sur le masque des diapositives
           If ((Not presentation.SlideMaster.TextStyles(O.PowerPoint.PpTextStyleType.ppBodyStyle).Levels(1).ParagraphFormat.Bullet.Character = 61557) And _
               (Not presentation.SlideMaster.TextStyles(O.PowerPoint.PpTextStyleType.ppBodyStyle).Levels(1).ParagraphFormat.Bullet.Font.Name = "Wingdings 3") Or _
               presentation.SlideMaster.TextStyles(O.PowerPoint.PpTextStyleType.ppBodyStyle).Levels(2).ParagraphFormat.Bullet.Visible = Core.MsoTriState.msoFalse) Then
               ' Reached when (level 1 code is not 61557 And its font is not Wingdings 3) Or level
               ' 2 is hidden, because And binds tighter than Or. For example, code 61557 in Arial
               ' with level 2 visible gives (False And True) Or False = False, so this line is not
               ' reached.
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout", "ShowDialogAndStartAgain")
               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
           End If

           'Test sur les custom layouts
           If ((Not customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).ParagraphFormat.Bullet.Character = 61557) And _
               (Not customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).ParagraphFormat.Bullet.Font.Name = "Wingdings 3") _
               Or customLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).ParagraphFormat.Bullet.Visible = Core.MsoTriState.msoFalse) Then
               ' The same rule applied to shape 2 of customlayout, paragraphs 1 and 2; shape 2 is
               ' taken by position, not by tag.
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout", "ShowDialogAndStartAgain")
               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
           End If

           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout", "OK")
           ' Ok is returned only after both the slide master and the custom layout pass.
           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, messageBoxContent)
       Catch wae As WindowsApplicationException
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout")
           Throw
       Catch ex As System.Exception
           Dim wae As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
           wae.ErrorNumber = enuExceptionNumber.AU2x6206_CheckLayout_Error
           Trace.TraceError("Error : " & wae.ToString())
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CheckLayout")
           Throw wae
       End Try
   End Function


End Class
