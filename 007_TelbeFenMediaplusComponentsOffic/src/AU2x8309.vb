' Runs one PowerPoint exercise through its phases: PreInit checks the application and saves the
' user's application settings, Init copies the exercise file into the working folder and opens it,
' InitComplete tags shapes and saves the file, PreTest checks the edited slide 2 and finds the
' tagged line, Test grades that line's format, and TestComplete restores settings and closes
' files. The phases share state through fields (saved user parameters, the open presentation, the
' shape state found in PreTest), so Test relies on PreTest having run and TestComplete on PreInit.
' Each phase returns the first non-Ok ready state a helper gives, rethrows
' WindowsApplicationException unchanged, wraps any other exception with a phase-specific error
' number, and on success returns the base class's same-named method.
Imports System.Runtime.InteropServices
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint
Imports Microsoft.Office.Interop
Imports Core = Microsoft.Office.Core

Friend Class AU2x8309
    Inherits AssignedUnitModel

#Region "Members"
    ''' <summary>
    ''' Set by PreInit from SaveParamApplication. Init passes it on to SaveParamPresentation and
    ''' FinalTasks, and TestComplete hands it back to RestoreParamPresentation and
    ''' RestoreParamApplication.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Filled by PreTest from CheckPresentationShape. Test reads its ShapeIndex, so Test must not
    ''' run before PreTest has set it.
    ''' </summary>
    Private returnShape As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tag.ShapeState
    ''' <summary>
    ''' Created with the instance and used by PreTest to find the tagged shape. TestComplete clears
    ''' it only after every step has returned Ok.
    ''' </summary>
    Private tag As New TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tag
    ''' <summary>
    ''' Opened by Init and then handed to the InitComplete, PreTest and Test helpers. Test indexes
    ''' its Slides collection directly.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Enums"
#If TRACE Then
    ''' <summary>
    ''' Error numbers written into WindowsApplicationException.ErrorNumber, one for each phase's
    ''' catch block. They exist only when the TRACE constant is defined, and every phase refers to
    ''' them.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8309_preinit_error = 74531731
        AU2x8309_init_error = 74531732
        AU2x8309_initcomplete_error = 74531733
        AU2x8309_pretest_error = 74531734
        AU2x8309_test_error = 74531735
        AU2x8309_testcomplete_error = 74531736
    End Enum
#End If
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid

    ''' <summary>
    ''' Shadows the base Paths so that callers get the PowerPoint component's Paths type. Both
    ''' accessors go through the base field pioPaths, and the getter converts it with CType.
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

#Region "Constructors"

    ''' <summary>
    ''' New function.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub New()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    '''    Pre-init.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path below, whether an early return, a catch or normal completion, calls
        ' FinTrace once to close this DebutTrace.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim lReadyState As AssignedUnit.ReadyState

            ' The application install check runs first and the open-dialog check second, so later
            ' steps run only when both report Ok.
            lReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lReadyState
            End If

            lReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lReadyState
            End If

            ' CommonTasks runs before SaveParamApplication, so the settings saved are those in
            ' place after the common preparation.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            ' Saved before FinalTasks is checked, so userParameters is set even when this phase
            ' returns a non-Ok state after this point.
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            lReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any exception other than WindowsApplicationException is wrapped, keeping the
            ' original as the inner exception, and logged before it is thrown.
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oExcept.ErrorNumber = enuExceptionNumber.AU2x8309_preinit_error
            Trace.TraceError("Error : " & oExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExcept
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The checks above only gate the result. When they all pass, the value returned is the
        ' base implementation's.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    '''     Sub Initialize() - puisque Sub New() peut être trop restrictif.
    ''' </summary>
    ''' <remarks>
    ''' tout ce qui peut générer une exception (utilisation de la persistance, création d'appel COM complexes, etc).
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can reach it.
        Dim fi As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try

            Dim lReadyState As AssignedUnit.ReadyState
            lReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return lReadyState
            End If

            ' The copy goes from Paths.SourceFilePath into this exercise's working folder. The
            ' source and destination names are both read from resources under the _1 keys.
            Dim fis As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Me.Resources)}
            fi = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            fis.FileInfosList.Add(fi)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fis, False)

            My.Component.ApplicationManager.Application.Activate()
            ' openFile receives the resource key "File_DestinationName_1" rather than the resolved
            ' name; PreTest resolves the same key before its call.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
            ' The window is maximised only when a presentation came back. With Nothing, the method
            ' goes on to save the presentation parameters anyway.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Runs after the file is opened, using the parameters saved in PreInit.
            My.Component.Init.SaveParamPresentation(userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExcept.ErrorNumber = enuExceptionNumber.AU2x8309_init_error
            Trace.TraceError("Error : " & oExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExcept
        Finally
            'Si Init n'a pas déjà libéré certains composants, libérer ici
            fi = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Initialise environnement pour accueillir exercice.
    ''' </summary>
    ''' <remarks>
    ''' Prérequis :
    ''' - Ouverture de la présentation
    ''' - dimension de la fenêtre principale de l'application
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Per the remarks, this needs the presentation opened and the window sized by Init.
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'Phase de tag des shapes
            My.Component.InitComplete.CommonTasks(presentation)

            'Affichage de la diapo 2
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

            'Tag sur la diapo n°2
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            ' Saves the active presentation through the ribbon's FileSave command after tagging,
            ' so the saved file holds the tags that PreTest looks for later.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim lReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return lReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExcept.ErrorNumber = enuExceptionNumber.AU2x8309_initcomplete_error
            Trace.TraceError("Error : " & oExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExcept
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Prérequis :
    ''' - Fermeture des fichiers workfolders?
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' The checks run in a fixed order and stop at the first non-Ok state, so a later check
            ' can assume every earlier one has passed.
            Dim lReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' Activation de la fenêtre application
            My.Component.ApplicationManager.Activate(False)

            ' GetPresentation gets the presentation field and the resolved destination file name.
            ' Later checks use the field, which should by then refer to the file the user edited.
            lReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            'Vérification du nombre de diapositives
            lReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' Looks on slide 2 for the shape carrying the Var_TagLine tag and stores the result
            ' for the three form checks below and for Test.
            returnShape = tag.CheckPresentationShape(presentation, 2, Resources.GetStringValue("Var_TagLine"), True)

            ' The deleted and grouped checks get the shape state found above, while the copied
            ' check gets the tag value from resources again.
            lReadyState = My.Component.PreTest.IsFormDeleted(Resources, presentation, 2, returnShape, CType(0, Core.MsoAutoShapeType))
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.IsFormCopied(Resources, presentation, 2, Resources.GetStringValue("Var_TagLine"))
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.IsFormGrouped(Resources, presentation, 2, returnShape)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.FinalTasks(Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oExcept.ErrorNumber = enuExceptionNumber.AU2x8309_pretest_error
            Trace.TraceError("Error : " & oExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExcept
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Vérifie la mise en forme de la ligne
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' i is the shape index on slide 2 taken from the shape state that PreTest stored.
        Dim i As Integer = 0
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result is always assigned, so the caller gets a fresh object even when an
        ' exception is thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            i = returnShape.ShapeIndex
            'Pour les lignes
            If presentation.Slides(2).Shapes(i).Line.Visible = Core.MsoTriState.msoFalse OrElse presentation.Slides(2).Shapes(i).Line.Transparency = 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf presentation.Slides(2).Shapes(i).Line.Weight <> 3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf presentation.Slides(2).Shapes(i).Line.DashStyle <> Core.MsoLineDashStyle.msoLineSysDash Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Full marks only when the line is visible, not fully transparent, exactly 3
                ' points wide and system-dashed.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oExcept.ErrorNumber = enuExceptionNumber.AU2x8309_test_error
            Trace.TraceError("Error : " & oExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oExcept
        End Try
        ' The wrong-answer branches above also return Ok, since a low score is still a completed
        ' test and not a failed phase.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Prérequis :
    ''' - Sauvegarde avant enregistrement du fichier
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' A state of None gets extra cleanup. Files in the working and template folders are
            ' closed first, and the application parameters are restored before either state is
            ' returned. The presentation parameters are not restored on this path.
            Dim lReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If lReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then 'Dossier employé non trouvé
                    Dim ValState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ValState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ValState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lReadyState
            End If

            ' On the normal path the presentation parameters are restored before the working file
            ' is closed, and the application parameters only after CloseOtherFiles.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' Closes working file 1, the one whose name is stored under File_DestinationName_1.
            ' Its result is not checked.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' A non-Ok state here returns before the application parameters are restored and
            ' before the folder files are closed.
            lReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Runs again after the application parameters are restored, on the working and
            ' template folders.
            lReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lReadyState
            End If

            ' Called only after every file-closing step above has returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            lReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oExcept.ErrorNumber = enuExceptionNumber.AU2x8309_testcomplete_error
            Trace.TraceError("Error : " & oExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExcept
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        'Si TestComplete n'a pas déjà libéré certains composants, libérer ici
        presentation = Nothing
        ' With returnShape cleared, a later Test call needs PreTest to run again and set it.
        returnShape = Nothing
        tag = Nothing
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

End Class
