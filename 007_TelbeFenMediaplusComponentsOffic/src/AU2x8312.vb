' A PowerPoint exercise unit that copies a practice presentation, opens it, tags its shapes and
' masters, and then grades whether the learner gave the slide-1 title the preset text effect
' msoTextEffect35. The host is expected to call the overridden phases in order: PreInit, Init,
' InitComplete, PreTest, Test, then TestComplete. The private fields carry state between the
' phases: userParameters from PreInit to TestComplete, presentation from Init onward, shape counts
' from InitComplete to PreTest, and shapeStateTitle and customLayout from PreTest to Test. Every
' phase rethrows WindowsApplicationException unchanged and wraps any other exception with its own
' error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Crée un logo
''' </summary>
''' <remarks></remarks>
Friend Class AU2x8312
    Inherits AssignedUnitModel

#Region " Properties "
    'Enumeration des numéros d'exception gérés
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Error numbers placed on wrapped exceptions; each later member is one more than the
        ''' previous, so init_error is 74531751 and checkmask_error is 74531756.
        ''' </summary>
        AU2x8312_preinit_error = 74531750
        AU2x8312_init_error
        AU2x8312_initcomplete_error
        AU2x8312_pretest_error
        AU2x8312_test_error
        AU2x8312_testcomplete_error
        AU2x8312_checkmask_error
    End Enum


#End Region

#Region " Attributes "
    ''' <summary>
    ''' Application settings captured in PreInit and handed back in Init and TestComplete, so the
    ''' learner's settings can be restored after the exercise.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Title shape state passed to TagShapeOk in PreTest; Test reads its ShapeIndex to find the
    ''' title on slide 1.
    ''' </summary>
    Private shapeStateTitle As Tag.ShapeState
    ''' <summary>
    ''' Number of tagged design-master shapes, set in InitComplete and compared in PreTest by
    ''' IsSlideMasterOK.
    ''' </summary>
    Private countShapeDesign As Integer
    ''' <summary>
    ''' Number of tagged shapes on the layout used by slide 1, set in InitComplete and compared in
    ''' PreTest.
    ''' </summary>
    Private countShapeLayout As Integer
    ''' <summary>
    ''' Layout handed to IsSlideMasterOK and then to CheckMask; it stays Nothing until PreTest and
    ''' is cleared again in TestComplete.
    ''' </summary>
    Private customLayout As CustomLayout
    ''' <summary>
    ''' Presentation opened in Init and used by every later phase; TestComplete sets it back to
    ''' Nothing.
    ''' </summary>
    Private presentation As Presentation
#End Region

    ''' <summary>
    ''' Start with zero counts and no presentation or layout, so a unit that has not been through
    ''' Init has nothing to check.
    ''' </summary>
    Sub New()
        countShapeDesign = 0
        countShapeLayout = 0
        customLayout = Nothing
        presentation = Nothing
    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property


#Region " Gestion des fichiers "
    ''' <summary>
    ''' Reads and writes the base field pioPaths, hiding any base Paths member for code that goes
    ''' through this class.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region " PreInit "
    ''' <summary>
    ''' pré-initialise l'exercice
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Checks run in sequence and the first non-Ok state is returned at once, so nothing is
        ' configured when the application is missing or a dialog is still open.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim res As AssignedUnit.ReadyState


            'vérifie que l'application est installée sur la machine de l'apprenant
            res = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If
            'vérifie qu'aucune application dans la même famille ne soit déjà en cours d'execution
            res = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If
            ' Only runs once both checks passed; the application settings are saved right after,
            ' before FinalTasks can stop the phase.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            res = My.Component.PreInit.FinalTasks(Me.Resources)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already-typed errors are rethrown as they are, so their own error number reaches the
            ' caller.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped and given the preinit error number; the original
            ' exception stays available as the inner exception.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8312_preinit_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok.
        Return MyBase.PreInit()
    End Function
#End Region


#Region " Init "
    ''' <summary>
    ''' initialise l'exercice
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' If the common init tasks do not return Ok, the file is neither copied nor opened.
            Dim res = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return res
            End If

            ' Source and destination file names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1; the destination folder is resolved from the resources
            ' through Paths.
            Dim folder As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Me.Resources)}
            Dim file As New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folder.FileInfosList.Add(file)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folder, False)


            '~~> Active l'application (important, pour la manip de fenêtre plus loin)
            My.Component.ApplicationManager.Application.Activate()

            '~~> Ouvre le fichier avec l'application
            presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            ' The window is maximised only when openFile returned a presentation; the parameter
            ' and final tasks run even when it did not.
            If Not presentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8312_init_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2
        Finally

        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

    ''' <summary>
    ''' Marque les formes de la diapositive et du masque, puis enregistre le fichier
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim tag As New Tag
        Dim commons As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            My.Component.InitComplete.CommonTasks(Me.presentation)
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
            ' Tags the shapes on slide 1 of the opened presentation before the masters are
            ' counted.
            My.Component.InitComplete.TagShapes(presentation, 1, False)
            ' The number of tagged design-master shapes is stored so that PreTest can tell whether
            ' the learner added or removed shapes on the master.
            countShapeDesign = tag.TagDesignSM(presentation, 0)
            ' Looks up the master layout by the name of slide 1's layout and tags its shapes; the
            ' count returned is kept for the same comparison in PreTest.
            countShapeLayout = tag.TagSlideMasterLayout(commons.GetMasterCustomLayout(presentation.Slides.Item(1).CustomLayout.Name, presentation, 1))
            ' Saves the active presentation after tagging and before the final tasks run.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            Dim res = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return res
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8312_initcomplete_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw ex2
        Finally
            ' The local helpers are released on every exit, including the early return.
            tag = Nothing
            commons = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function


    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Same early-exit pattern as PreInit: each check runs only if all earlier ones
            ' returned Ok, and the first failing state goes to the caller.
            Dim readyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Locates the working presentation by its destination file name; all later checks use
            ' the presentation field.
            readyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If


            ' Checks slide 1 for the shape tagged with the Var_TagTitle resource value and passes
            ' shapeStateTitle, which Test uses afterwards to find the title.
            readyState = My.Component.PreTest.TagShapeOk(Me.Resources, presentation, 1, Me.Resources.GetStringValue("Var_TagTitle"), shapeStateTitle, True)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' Compares the current master and layout against the shape counts recorded in
            ' InitComplete, and passes customLayout on for CheckMask.
            readyState = My.Component.PreTest.IsSlideMasterOK(Me.Resources, presentation, countShapeDesign, 1, customLayout, countShapeLayout, 1)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' Runs after the master check so that it sees the customLayout passed there; it
            ' returns ShowDialogAndStartAgain when the effect was put on the master or layout.
            readyState = CheckMask(Me.Resources, presentation, customLayout)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8312_pretest_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw ex2
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' A new result object is assigned before any work, so the caller never gets back a result
        ' object left from an earlier call.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            'Titre
            Dim titleTextEffect As TextEffectFormat = Nothing
            ' Any lookup failure, such as a bad ShapeIndex, a missing slide or a Nothing
            ' presentation, is swallowed here and leaves titleTextEffect as Nothing, which scores
            ' 0.
            Try
                titleTextEffect = presentation.Slides.Item(1).Shapes(shapeStateTitle.ShapeIndex).TextEffect
            Catch ex As Exception

            End Try

            ' Full marks only when the title's preset effect is exactly msoTextEffect35; for
            ' example, a title that has msoTextEffect35 scores 100, while one with any other
            ' preset scores 0.
            If (titleTextEffect Is Nothing) OrElse (titleTextEffect.PresetTextEffect <> Microsoft.Office.Core.MsoPresetTextEffect.msoTextEffect35) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                ' A wrong answer still returns Ok, because the grade travels in result.Score and
                ' result.Message, not in the ready state.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8312_test_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' reset l'application avant d'éxecuter l'unité suivante
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim res As AssignedUnit.ReadyState

            ' A non-Ok state from the common tasks ends the phase, but the application settings
            ' are restored on each of those exits.
            res = My.Component.TestComplete.CommonTasks(Me.Resources)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers an attempt to close every file in the working and
                ' template folders; if that attempt also fails, its state is returned instead of
                ' the original one.
                If res.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            ' Presentation settings are restored before the working file is closed.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)


            ' If other files cannot be closed, the phase returns here, before the application
            ' settings are restored and before the folders are swept.
            res = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)


            ' Closes anything still open from the working or template folders before the
            ' application is quit.
            res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            ' Quits the application only after every file that can be closed has been closed.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            res = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8312_testcomplete_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2
        Finally
            ' Runs on every exit, including early returns and exceptions, so the next unit starts
            ' with no presentation, title state or layout; the shape counts are simply overwritten
            ' by the next InitComplete.
            presentation = Nothing
            shapeStateTitle = Nothing
            customLayout = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#Region " Private functions "

    Private Function CheckMask(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal customLayout As CustomLayout) As AssignedUnit.ReadyState
        ' The warning content is built before any check and returned in both outcomes, so the
        ' caller always gets a filled message box description.
        Dim msgContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent()
        Tracehelp.DebutTrace(Me.GetType.ToString, "CheckMask")
        Try
            msgContent.Message = resources.GetStringValue("General_Message_N")
            msgContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
            msgContent.Buttons = Windows.Forms.MessageBoxButtons.OK
            msgContent.Icon = Windows.Forms.MessageBoxIcon.Exclamation
            Dim shpEffTitreM As TextEffectFormat = Nothing
            Dim shpEffTitreL As TextEffectFormat = Nothing
            Try
                ' Reads the third shape of the slide master; an index out of range or a shape
                ' without a text effect leaves shpEffTitreM as Nothing.
                shpEffTitreM = presentation.SlideMaster.Shapes(3).TextEffect
            Catch ex As Exception

            End Try
            Try
                ' Reads the first shape of the layout found in PreTest; if customLayout is still
                ' Nothing, the exception is swallowed and shpEffTitreL stays Nothing.
                shpEffTitreL = customLayout.Shapes(1).TextEffect
            Catch ex As Exception

            End Try
            ' Either shape having msoTextEffect35 triggers the warning; for example, a master with
            ' the effect and a layout without it still gives ShowDialogAndStartAgain, while a null
            ' effect on both sides gives Ok.
            If (Not shpEffTitreM Is Nothing AndAlso shpEffTitreM.PresetTextEffect = Microsoft.Office.Core.MsoPresetTextEffect.msoTextEffect35) Or (Not shpEffTitreL Is Nothing AndAlso shpEffTitreL.PresetTextEffect = Microsoft.Office.Core.MsoPresetTextEffect.msoTextEffect35) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckMask", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgContent)
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckMask")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckMask", ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8312_checkmask_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckMask")
            Throw ex2
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "CheckMask", "OK")
        ' Ok is returned only when neither the master nor the layout carries the effect.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, msgContent)
    End Function
#End Region

End Class
