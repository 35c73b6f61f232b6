' Runs one PowerPoint exercise through the plugin lifecycle. PreInit checks that the application
' is installed and that no dialog box is open, then saves the user's application settings. Init
' copies the exercise file into the working folder and opens it, and InitComplete tags the slide
' masters and layouts and saves the file. PreTest checks the presentation, Test grades it, and
' TestComplete restores the settings and closes the files. State passes between phases only
' through fields: savedUserParameters from PreInit, currentPresentation from Init and
' numberLayoutInitial, so the phases depend on being called in that order. Each phase closes its
' trace on every exit, rethrows WindowsApplicationException unchanged and wraps any other
' exception with the phase's own error number.
Option Strict On
Option Explicit On
Imports TelbeFen.Common.Exceptions
Imports System.IO
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports xlPP = Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports VB = Microsoft.VisualBasic
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component


Friend Class AU2x8508
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The values run consecutively, one per lifecycle phase. Each phase sets its own value on the
    ''' WindowsApplicationException that wraps an unexpected exception, so a logged number shows
    ''' which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8508_preinit_error = &H4714483
        AU2x8508_init_error = &H4714484
        AU2x8508_initcomplete_error = &H4714485
        AU2x8508_pretest_error = &H4714486
        AU2x8508_test_error = &H4714487
        AU2x8508_testcomplete_error = &H4714488
    End Enum

    '************ Data common to all versions and used in the global class *********

    Private savedUserParameters As Tools.UserParameters

    '************ Beginning of data specific to the version and used in this class *

    Private shapeCount1Facette As Integer
    ''' <summary>
    ''' Init sets this from openFile, PreTest and Test read it, and TestComplete's Finally block
    ''' clears it. If it is still Nothing when Test runs, the Slides access throws and is wrapped
    ''' with the test error number.
    ''' </summary>
    Private currentPresentation As Presentation = Nothing
    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0. The same field goes to TagDesignLayoutSM in
    ''' InitComplete and to TagDesignsLayoutSMOk in PreTest, so the later check sees whatever the
    ''' earlier phase left in it.
    ''' </summary>
    Private numberLayoutInitial As Integer = Nothing

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#Region "Public Method - métier"

    ''' <summary>
    ''' Classe exécutée dès l'ajout de la maquette, 
    ''' Effectue les actions nécessaires au démarrage de l'application et à l'ouverture du fichier de traval 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim _readyState As ReadyState

            ' The installation and dialog-box checks come first, so CommonTasks and the settings
            ' save are never reached while either check reports a non-Ok state.
            _readyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' The Ok branch is empty and falls through to the next step. Every other state is
            ' returned as is, after the trace is closed.
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                    Return _readyState
            End Select

            _readyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                    Return _readyState
            End Select

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' ******* sauvegarde des paramètres de l’application **********

            savedUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' savedUserParameters is filled before FinalTasks runs, so the field already holds the
            ' settings even when FinalTasks returns a non-Ok state.
            _readyState = My.Component.PreInit.FinalTasks(Me.Resources)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                    Return _readyState
            End Select

        Catch ex As WindowsApplicationException

            ' A WindowsApplicationException from a helper already carries its own number. A bare
            ' Throw rethrows it with its original stack trace instead of wrapping it a second
            ' time.
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            'Remarque : cette erreur est afficher dans le module de pré-initialisation de la fonction TaskInit.InitComponent ... Ne pas rajouter de messagebox.
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the pre-initialisation number and logged through
            ' Trace.TraceError. The original exception stays reachable as the inner exception.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x8508_preinit_error
            Trace.TraceError("Error : " & newException.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            'Remarque : cette erreur est afficher dans le module de pré-initialisation de la fonction TaskInit.InitComponent ... Ne pas rajouter de messagebox.
            Throw newException

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' This line is reached only when all three gated checks returned Ok, and the returned
        ' state then comes from the base class.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Copies the exercise file from the source folder to the working folder, opens the copy and
    ''' maximizes its window. It then passes savedUserParameters to the presentation-level save and
    ''' to the final positioning step, so PreInit must have run first for those calls to get the
    ''' saved settings.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim destinationFileInfos As FileInfos

        Try

            Dim _readyState As ReadyState

            _readyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                    Return _readyState
            End Select

            ' *** Copie des fichiers dans les répertoires propres à l'application ***

            Dim copyFolderInfos As New FolderInfos With {
                .SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}
            ' A single FileInfos pairs the source and destination names read from resources.
            ' Adding it to FileInfosList makes FileCopy copy exactly that one file from
            ' SourceFilePath into the working folder.
            destinationFileInfos = New FileInfos(Me.Resources.GetStringValue(Tools.enuString.File_SourceName_1.ToString), Me.Resources.GetStringValue(Tools.enuString.File_DestinationName_1.ToString))
            copyFolderInfos.FileInfosList.Add(destinationFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(copyFolderInfos, False)

            My.Component.ApplicationManager.Application.Activate()

            ' **** Ouverture des différents fichiers ****
            currentPresentation = My.Component.Init.openFile(Tools.enuString.File_DestinationName_1.ToString, Me.Resources, Me.Paths)

            ' openFile may return Nothing. In that case the window is left as it is and the phase
            ' still goes on to the following steps.
            If currentPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' This call and FinalTasks both get savedUserParameters as PreInit captured it. If
            ' PreInit never ran, the field is still Nothing when they receive it.
            My.Component.Init.SaveParamPresentation(savedUserParameters)

            ' ****** Situe l'apprenant a l'endroit où il doit travailler (si besoin) ******
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, savedUserParameters)

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x8508_init_error
            Trace.TraceError("Error : " & newException.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newException

        Finally
            ' The Finally block clears the local on every exit, including the early return and
            ' both rethrows.
            destinationFileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Permet de configurer les icones pour voir le quadrillage,
    ''' et le masquer, ensuite afficher le panneau d'office (logo office ) en haut de PowerPoint, et l'epaissir
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' tagTool is created before the Try, so the Finally block can release it on every exit
        ' path.
        Dim tagTool As New Tools.Tag

        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' *** Mise en place des quadrillages
            My.Component.InitComplete.CommonTasks(currentPresentation)

            ' The grid setup above uses currentPresentation, while both tagging calls work on
            ' ActivePresentation with the argument 2. The count returned here is stored in
            ' shapeCount1Facette, and the layout tagging receives numberLayoutInitial.
            Me.shapeCount1Facette = tagTool.TagDesignSM(My.Component.ApplicationManager.Application.ActivePresentation, 2)
            tagTool.TagDesignLayoutSM(My.Component.ApplicationManager.Application.ActivePresentation, 2, Me.numberLayoutInitial)

            ' *** Save the file ***********
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' The FileSave ribbon command has already run when FinalTasks is called. The tags
            ' written above are therefore saved in the file even if FinalTasks returns a non-Ok
            ' state.
            Dim _readyState As ReadyState

            _readyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                    Return _readyState
            End Select

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception

            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x8508_initcomplete_error
            Trace.TraceError("Error : " & newException.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newException

        Finally
            tagTool = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs eight gated checks in a fixed order and returns the first non-Ok state. The later
    ''' checks assume the presentation was found and made active by the earlier ones.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim _readyState As ReadyState
        ' index starts at 0 and is handed to hasDesignName and then to TagDesignsLayoutSMOk. The
        ' layout check therefore works with whatever value the design-name check leaves in it.
        Dim index As Integer = 0

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            _readyState = My.Component.PreTest.CommonTasks(Me.Resources)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return _readyState
            End Select

            ' Activate(False) is not gated: nothing it produces is inspected, and the checks after
            ' it run regardless.
            My.Component.ApplicationManager.Activate(False)

            '*** Récupération de la présentation ***'
            _readyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.currentPresentation, Resources.GetStringValue(Tools.enuString.File_DestinationName_1.ToString))
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return _readyState
            End Select

            _readyState = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.currentPresentation)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return _readyState
            End Select

            '*** Vérification de la mise en place des macros pour utilisateurs trop avancés ***'
            _readyState = My.Component.PreTest.TagOk(Me.Resources, Me.currentPresentation)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return _readyState
            End Select

            ' The 5 passed here matches the upper bound of Test's loop, which reads slides 2 to 5
            ' by index.
            _readyState = My.Component.PreTest.SlidesOk(Me.Resources, Me.currentPresentation, 5)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return _readyState
            End Select

            ' The design name looked up is the Var_SlideMasterFinal resource, the same name Test
            ' compares every slide's design against.
            _readyState = My.Component.PreTest.hasDesignName(Me.Resources, Me.currentPresentation, Resources.GetStringValue(Tools.enuString.Var_SlideMasterFinal.ToString), index)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return _readyState
            End Select

            _readyState = My.Component.PreTest.TagDesignsLayoutSMOk(Me.Resources, Me.currentPresentation, index, Me.numberLayoutInitial)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return _readyState
            End Select


            _readyState = My.Component.PreTest.FinalTasks(Me.Resources)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return _readyState
            End Select

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception

            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x8508_pretest_error
            Trace.TraceError("Error : " & newException.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newException

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' This line is reached only after all eight gates return Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the presentation by filling result, and it always returns Ok when no exception
    ''' occurs. A failed exercise is reported through Score 0 and a resource message rather than
    ''' through the ReadyState. The checks stop at the first failure, so only one message is given.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' result is replaced before the Try, so the caller's variable holds a new object even when
        ' an exception is thrown afterwards.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' Every slide's design name must equal Var_SlideMasterFinal, compared in lower case,
            ' so a design named ABC matches a resource value of abc. With zero slides the loop
            ' does nothing, and the Slides(1) access that follows throws and is wrapped with the
            ' test error number.
            For index As Integer = 1 To currentPresentation.Slides.Count
                If currentPresentation.Slides(index).Design.Name.ToLower <> Me.Resources.GetStringValue(Tools.enuString.Var_SlideMasterFinal.ToString).ToLower Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue(enuString.Html_Response_SRF.ToString)
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", enuString.Html_Response_SRF.ToString)
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next index

            'Slide initial non modifié
            If (currentPresentation.Slides(1).Layout <> PpSlideLayout.ppLayoutTitle) Or (currentPresentation.Slides(1).CustomLayout.Name = Me.Resources.GetStringValue(Tools.enuString.Var_UntagedLayout.ToString)) Then
                ' Slide 1 fails when its layout is not the title layout or its custom layout still
                ' carries the Var_UntagedLayout name. Because Or does not short-circuit, both
                ' conditions are evaluated every time.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue(enuString.Html_Response_B.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", Tools.enuString.Html_Response_B.ToString)
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Slides vides
            For index As Integer = 2 To 5
                ' Slides 2 to 5 must each use the object layout, and slides after the fifth are
                ' not checked. For example, a slide 3 with any other layout gives Score 0 with
                ' Html_Response_C. With fewer than five slides, Slides(index) throws and the error
                ' ends up wrapped with the test error number.
                If (currentPresentation.Slides(index).Layout <> PpSlideLayout.ppLayoutObject) Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue(Tools.enuString.Html_Response_C.ToString)
                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", Tools.enuString.Html_Response_C.ToString)
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next index

            ' Score 100 is set only after every slide passed all three checks.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception

            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x8508_test_error
            Trace.TraceError("Error : " & newException.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newException

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Classe d'action de fermeture des applications, permet de restituer la main a l'apprenant dans son environment initial
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            ' On this path the Select Case returns after restoring the application settings, so
            ' the steps below run only when CommonTasks returns Ok.
            Dim _readyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    ' On a User_error, files left open in the working and template folders are
                    ' closed first. On any other failure, application settings are still restored
                    ' before returning. If that close fails, the settings are restored and its state
                    ' is returned.
                    If _readyState.ReadyState = ReadyState.EnuReadyState.None Then
                        'S'il existe un document JalralorPres
                        Dim closeReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                        Select Case closeReadyState.ReadyState
                            Case ReadyState.EnuReadyState.Ok
                            Case Else
                                My.Component.TestComplete.RestoreParamApplication(Me.savedUserParameters)
                                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                                Return closeReadyState
                        End Select
                    End If
                    My.Component.TestComplete.RestoreParamApplication(Me.savedUserParameters)
                    Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return _readyState
            End Select

            ' Presentation parameters are restored before the working file is closed. Application
            ' parameters are restored only after CloseOtherFiles returns Ok, so a non-Ok state
            ' from CloseOtherFiles returns before RestoreParamApplication runs.
            My.Component.TestComplete.RestoreParamPresentation(Me.savedUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            _readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return _readyState
            End Select
            My.Component.TestComplete.RestoreParamApplication(Me.savedUserParameters)
            ' The working and template folders are cleaned only after the application settings
            ' have been restored. QuitAppForHiddenPresentation is reached only when this cleanup
            ' returns Ok.
            _readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return _readyState
            End Select
            ' Nothing this call produces is checked, and FinalTasks runs next regardless.
            My.Component.TestComplete.QuitAppForHiddenPresentation()
            _readyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            Select Case _readyState.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case Else
                    Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return _readyState
            End Select

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU2x8508_testcomplete_error
            Trace.TraceError("Error : " & newException.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newException

        Finally

            ' The Finally block clears the presentation reference on every exit, including each
            ' early return and both rethrows. A later Test on this instance then finds no
            ' presentation.
            currentPresentation = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Public Method - technique"

    ''' <summary>
    ''' Shadows the base Paths with the PowerPoint-specific type and is backed by the inherited
    ''' pioPaths field. The getter's DirectCast throws InvalidCastException when pioPaths holds any
    ''' other type, and the setter stores the value without conversion.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            Return DirectCast(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

End Class
