' Runs one PowerPoint exercise through the plugin lifecycle, one phase per method. PreInit checks
' the application, closes no dialog and saves the user's settings. Init copies the exercise file
' into the working folder and opens it. InitComplete tags the first slide, records the design and
' layout tag values and saves the file. PreTest gets the presentation back and runs a fixed chain
' of checks. Test scores the learner and TestComplete restores settings and closes files. Each
' phase returns the first non-Ok ReadyState it meets, or defers to the base class when everything
' passes. The presentation, the saved user parameters and the tag values are set by earlier phases
' and read by later ones, so the phases must run in that order.
Option Explicit On
Option Strict On

Imports ofppt = Microsoft.Office.Interop.PowerPoint
Imports ofcore = Microsoft.Office.Core

Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.WizardDocument
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools


Friend Class AU2x8305
    Inherits AssignedUnitModel


#Region " Enumeration "
    '===================
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Error codes, one for each phase. Each is set as ErrorNumber only when a phase wraps an
        ''' exception that is not already a WindowsApplicationException; exceptions of that type
        ''' keep the number they carry.
        ''' </summary>
        AU2x8305_preinit_error = 74531704
        AU2x8305_init_error = 74531705
        AU2x8305_initcomplete_error = 74531706
        AU2x8305_pretest_error = 74531707
        AU2x8305_test_error = 74531708
        AU2x8305_testcomplete_error = 74531709
        AU2x8305_isformdeleted305_error = 74531710
    End Enum
#End Region

#Region " Membres privés "
    '=====================
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set in InitComplete by TagDesignSM and passed to NewShapeInMask and IsSlideMasterOK in
    ''' PreTest. It stays 0 if InitComplete never ran or failed before that line.
    ''' </summary>
    Private shapeDesign As Integer = 0
    ''' <summary>
    ''' Set in InitComplete from the slide master layout that matches slide 1's custom layout name.
    ''' PreTest compares it the same way as shapeDesign.
    ''' </summary>
    Private shapeLayout As Integer = 0
    ''' <summary>
    ''' Filled in PreTest by CheckPresentationShape and then read by both IsFormDeleted and
    ''' IsFormGrouped, so it must be set before those two checks run.
    ''' </summary>
    Private returnShape As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tag.ShapeState
    ''' <summary>
    ''' Created with the instance and used by InitComplete, PreTest and Test. It is cleared only at
    ''' the very end of TestComplete.
    ''' </summary>
    Private tag As New TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tag
    ''' <summary>
    ''' Passed as is to IsSlideMasterOK in PreTest.
    ''' </summary>
    Private customLayout As ofppt.CustomLayout = Nothing
    ''' <summary>
    ''' Opened in Init and re-obtained in PreTest. InitComplete, PreTest and Test all work on slide
    ''' 1 of this presentation.
    ''' </summary>
    Private presentation As ofppt.Presentation = Nothing
#End Region

#Region " Propriétés "
    '=================
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so callers see the PowerPoint component type, which gives access to
    ''' SourceFilePath, WorkingFolder and TemplateFolder. The CType throws InvalidCastException if
    ''' pioPaths holds another type, and each phase then wraps that exception with its own code.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " Méthodes publiques "
    '==========================

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' Checks run in order: application installed, then no dialog box open. Each check
            ' stops the phase with its own state before any setup work is done.
            Dim steReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return (steReadyState)
            End If
            steReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return (steReadyState)
            End If

            ' Shared setup runs only after both checks pass. The parameters saved just after it
            ' are the ones TestComplete later restores.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            steReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return (steReadyState)
            End If

        Catch ex As Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so its own ErrorNumber reaches
            ' the caller. The same pattern appears in every phase.
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit code and traced before it is thrown.
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(AU2x8305.enuExceptionNumber.AU2x8305_preinit_error)
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw (newEx)
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every check returned Ok, so the base class decides the final state.
        Return (MyBase.PreInit())
    End Function

    '========================================================================================================================
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    '========================================================================================================================
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so the Finally block can release it on every path.
        Dim fiiCurrent As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            ' A non-Ok state here returns before any file is copied or opened.
            Dim steReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return (steReadyState)
            End If

            Dim fisCurrent As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            ' Copies one file from the source folder to the working folder. Both file names come
            ' from the File_SourceName_1 and File_DestinationName_1 resource keys.
            fisCurrent = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            fisCurrent.SourceFolder = Me.Paths.SourceFilePath
            fisCurrent.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            fiiCurrent = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
                    Me.Resources.GetStringValue("File_SourceName_1"), _
                    Me.Resources.GetStringValue("File_DestinationName_1"))
            fisCurrent.FileInfosList.Add(fiiCurrent)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fisCurrent, False)

            ' The application is activated before the copied file is opened.
            My.Component.ApplicationManager.Application.Activate()

            ' openFile receives the resource key, not the file name. The window is maximised only
            ' when a presentation came back; a Nothing result does not stop Init.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)
            If (presentation IsNot Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ofppt.PpWindowState.ppWindowMaximized
            End If

            ' Uses userParameters from PreInit, so PreInit must have run on this instance first.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch ex As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(AU2x8305.enuExceptionNumber.AU2x8305_init_error)
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw (newEx)
        Finally
            fiiCurrent = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

        Return (MyBase.Init())
    End Function

    '==============================================================================================================================
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Supplies GetMasterCustomLayout below and is released in Finally.
        Dim oCommon As New Tools.Common()
        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' Needs the presentation that Init opened. If Init got Nothing back, the call to
            ' presentation.Slides below throws and the error is wrapped with the InitComplete
            ' code.
            My.Component.InitComplete.CommonTasks(presentation)

            ' Slide 1 is shown in normal view before its shapes are tagged. The tag values are
            ' then read from that same slide.
            My.Component.InitComplete.ActiveSlide(ofppt.PpViewType.ppViewNormal, 1, True)
            My.Component.InitComplete.TagShapes(presentation, 1, False)

            'Etendue de la modif
            shapeDesign = tag.TagDesignSM(presentation, 0)
            ' The slide collection is indexed through CObj because the interop indexer takes an
            ' Object and Option Strict forbids the implicit conversion. For example, if slide 1
            ' uses a layout named "Title", the master layout with that name is tagged and its
            ' value is kept for PreTest.
            shapeLayout = tag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(presentation.Slides(CObj(1)).CustomLayout.Name, presentation, 1))
            'Etendue de la modif

            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Runs after FileSave, so the tags just added are part of the saved working copy.
            Dim steReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return (steReadyState)
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
             & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(AU2x8305.enuExceptionNumber.AU2x8305_initcomplete_error)
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw (newEx)
        Finally
            oCommon = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return (MyBase.InitComplete())
    End Function

    '=============================================================================================================================
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Placeholder value only; it is set to the rectangle type before its first use.
        Dim shape As ofcore.MsoAutoShapeType = CType(0, ofcore.MsoAutoShapeType)
        Dim steReadyState As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            'Vérifier que MS Office PowerPoint est installé
            steReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (steReadyState)
            End If
            ' GetPresentation looks the presentation up again by the destination file name from
            ' Init.
            My.Component.ApplicationManager.Activate(False)
            steReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (steReadyState)
            End If

            'Vérifier que la présentation apprenant est active
            steReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (steReadyState)
            End If

            'Test sur le tag du fichier apprenant
            steReadyState = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (steReadyState)
            End If

            steReadyState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (steReadyState)
            End If
            ' Looks up the shape tagged with the Var_TagRectangle value on slide 1. The result
            ' feeds the next two checks.
            returnShape = tag.CheckPresentationShape(presentation, 1, Me.Resources.GetStringValue("Var_TagRectangle"), True)

            shape = ofcore.MsoAutoShapeType.msoShapeRectangle
            'Test sur le Rectangle qui doit avoir disparu à cause EFFACER MAITRE
            steReadyState = My.Component.PreTest.IsFormDeleted(Me.Resources, presentation, 1, Me.returnShape, shape)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (steReadyState)
            End If

            'Vérification de l'objet (rectangle) à l'interieur du groupe
            steReadyState = My.Component.PreTest.IsFormGrouped(Me.Resources, presentation, 1, Me.returnShape)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (steReadyState)
            End If
            'Nouveau titre qui doit être ajouté
            steReadyState = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, presentation, 1, shapeDesign, shapeLayout)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (steReadyState)
            End If

            steReadyState = My.Component.PreTest.IsSlideMasterOK(Me.Resources, presentation, shapeDesign, 1, customLayout, shapeLayout, 1)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (steReadyState)
            End If

            ' Fin de la classe
            steReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (steReadyState)
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU2x8305_pretest_error)
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw (newEx)
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' The base PreTest gives the final state only after all of this class's checks returned
        ' Ok.
        Return (MyBase.PreTest())
    End Function

    '=============================================================================================================================
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        'initialise le resultat
        result = New AssignedUnit.Result()

        Try
            'Test sur l'apprenant
            If tag.CountTagShape(Me.presentation, 1, Me.Resources.GetStringValue("Var_TagRectangle"), Nothing) = 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")

                ' Test returns Ok in both outcomes; only result.Score and result.Message tell pass
                ' from fail.
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(AU2x8305.enuExceptionNumber.AU2x8305_test_error)
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw (newEx)
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
    End Function

    '======================================================================================================================================
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' A non-Ok state skips the normal closing steps below and returns the original state.
            Dim steReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Only a None state gets an extra attempt to close files in the working and
                ' template folders. If that attempt fails, its state is returned instead of the
                ' original one.
                If (steReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim steReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If (steReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return (steReadyState2)
                    End If
                End If

                ' Application parameters are restored on each early return from this block.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return (steReadyState)
            End If

            ' Presentation parameters are restored while the working file is still open. The file
            ' is closed only afterwards.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' A failure here returns before the application parameters are restored below.
            steReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return (steReadyState)
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Closes any files still open in the working and template folders, after the
            ' application parameters have been restored.
            steReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return (steReadyState)
            End If

            ' Runs only after every earlier step succeeded.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            steReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If (steReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return (steReadyState)
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU2x8305_testcomplete_error)
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw (newEx)
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        ' Clearing these means a further InitComplete, PreTest or Test on this same instance would
        ' hit Nothing.
        tag = Nothing
        returnShape = Nothing

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' The base TestComplete gives the final state.
        Return (MyBase.TestComplete())
    End Function
#End Region

End Class
