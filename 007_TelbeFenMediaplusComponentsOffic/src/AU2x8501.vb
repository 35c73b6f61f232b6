' Runs one PowerPoint exercise through the plugin lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. It copies a source presentation into the working folder, opens
' and saves it, and before grading refuses a deck whose slide master or first-slide layout already
' carries NEW_COLOR. It then grades whether only slide 1 has a solid NEW_COLOR background while
' every later slide keeps a solid INITIAL_COLOR. It also restores the application and presentation
' settings and closes the files. Two fields link the phases: userParameters is filled in PreInit
' and read in Init and TestComplete, and presentation is set in Init, used by PreTest and Test,
' and cleared in TestComplete. Each phase returns at once on the first ReadyState that is not Ok,
' and otherwise hands back the base class result.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Friend Class AU2x8501
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error codes set on the wrapped exception, one for each phase plus one for CheckMask, as
    ''' consecutive values so a logged number shows which method failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8501_preinit_error = &H46CFDF4 '74531924
        AU2x8501_init_error = &H46CFDF5 '74531925
        AU2x8501_initcomplete_error = &H46CFDF6 '74531926
        AU2x8501_pretest_error = &H46CFDF7 '74531927
        AU2x8501_test_error = &H46CFDF8 '74531928
        AU2x8501_testcomplete_error = &H46CFDF9 '74531929
        AU2x8501_checkmask_error = &H46CFDFA  '74531930
    End Enum

    ''' <summary>
    ''' Application settings captured in PreInit, so PreInit must run before Init, which hands them
    ''' to SaveParamPresentation and FinalTasks. TestComplete reads them back on every branch that
    ''' restores the application settings.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' The working presentation, opened in Init and handed to PreTest's GetPresentation and to the
    ''' Test checks. TestComplete's Finally resets it to Nothing on every exit, including early
    ''' returns and exceptions.
    ''' </summary>
    Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing


    ''' <summary>
    ''' Background colour that untouched slides must keep, compared against Fill.ForeColor.RGB in
    ''' Test.
    ''' </summary>
    Private Const INITIAL_COLOR As Integer = &HFFFFFF    '16777215
    ''' <summary>
    ''' Colour the exercise expects on slide 1. CheckMask also rejects the deck when this colour is
    ''' found on the slide master or on the layout.
    ''' </summary>
    Private Const NEW_COLOR As Integer = &HFCF5DF    '16578015

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reinterprets the base class's pioPaths as the PowerPoint component's Paths type. DirectCast
    ''' throws InvalidCastException if pioPaths holds any other type, so every phase that reads
    ''' Paths depends on the base class having stored this type.
    ''' </summary>
    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            Return DirectCast(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

    '''	-----------------------------------------------------------------
    '''	<summary>
    ''' This method is called by plugin as the first method of the interface
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit from this method, whether a return or a throw, is paired with a FinTrace for
        ' this DebutTrace, so traces stay balanced.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérifie si l'application powerpoint est installée

            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            ' If PowerPoint is not installed, the open-dialog check and the CommonTasks work below
            ' are skipped.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            ' Must run before SaveParamApplication so that the settings captured next reflect the
            ' prepared application.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Me.Paths, Nothing)

            'à appeler avant  PreInitPresentation
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Recupération des dernières infos de traçage et enregistrement dans le memo
            ReadyState = My.Component.PreInit.FinalTasks(Resources)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If
        Catch appEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception is kept as the inner exception, and the phase-specific number
            ' makes the logged error traceable to PreInit.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8501_preinit_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok, so the final state comes from the base class.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim files As Client.Plugin.Base.Component.FileInfos
        Try

            ' A non-Ok state here stops Init before any file is copied or opened.
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Me.Paths)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return ReadyState
            End If

            ' Builds a single copy job: the file named by File_SourceName_1 in SourceFilePath is
            ' copied to File_DestinationName_1 in the destination folder from Paths(Resources).
            Dim folders As New Client.Plugin.Base.Component.FolderInfos()
            folders.SourceFolder = Me.Paths.SourceFilePath
            folders.DestinationFolder = Me.Paths(Resources)

            files = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(files)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folders, False)

            ' PowerPoint is activated before the copied file is opened, so the window maximized
            ' below belongs to the visible application.
            My.Component.ApplicationManager.Application.Activate()

            ' The resource key is passed here, not the resolved file name, so openFile resolves
            ' the name itself. When it returns Nothing the maximize step is skipped, and Init
            ' still carries on to save the presentation settings.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Me.Paths)
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'à appeler avant initPresetnation
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Me.Paths, userParameters)

        Catch appEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8501_init_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' The local FileInfos reference is released on both success and failure paths.
            files = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    '''	-----------------------------------------------------------------
    '''	<summary>
    ''' This method is called by plugin after init completion 
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Relies on presentation having been set by Init, because this phase only receives it
            ' through the field.
            My.Component.InitComplete.CommonTasks(presentation)
            'Lancement de la vue Normal
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
            'Sauvegarde du fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            'Recupération des dernières infos de traçage et enregistrement dans le memo
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Me.Paths)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ReadyState
            End If


        Catch appEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8501_initcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try


        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function


    '''	-----------------------------------------------------------------
    '''	<summary>
    ''' This method is called by plugin before applied test
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Helper used only to look up the master layout; it and the layout are cleared in the
        ' Finally block.
        Dim com As New Tools.Common()
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim masterCustomLayout As CustomLayout
        Try
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' The checks run in a fixed order, each needing the previous one to succeed: the
            ' presentation is located, confirmed active, its tag checked, its slides checked, and
            ' only then is the mask inspected.
            My.Component.ApplicationManager.Activate(False)

            ReadyState = My.Component.PreTest.GetPresentation(Resources, Me.Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Finds the master-level custom layout that has the same name as slide 1's layout, so
            ' CheckMask can test the layout the first slide actually uses. This line throws if the
            ' presentation has no slides, and the generic catch wraps that as a pre-test error.
            masterCustomLayout = com.GetMasterCustomLayout(presentation.Slides.Item(1).CustomLayout.Name, presentation, 1)

            ' A ShowDialogAndStartAgain state from CheckMask is returned as-is, carrying its
            ' warning message box content to the caller.
            ReadyState = CheckMask(Resources, presentation, masterCustomLayout)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.FinalTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch appEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8501_pretest_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            ' Local COM references are dropped whether PreTest returns, fails or throws.
            com = Nothing
            masterCustomLayout = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    '''	-----------------------------------------------------------------
    '''	<summary>This method makes the apprentice test 
    ''' The return value is a result class with the rate and the html comment
    ''' </summary>    
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh result object is assigned before any check, so the caller never gets back a
        ' Result from an earlier run, even when a check throws.
        result = New Interfaces.AssignedUnit.Result

        Try
            'Vérifie que le background du premier slide est modifié
            If presentation.Slides.Item(1).Background.Fill.Type = MsoFillType.msoFillSolid Then

                If presentation.Slides.Item(1).Background.Fill.ForeColor.RGB = INITIAL_COLOR Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_SRF")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If


                If presentation.Slides.Item(1).Background.Fill.ForeColor.RGB <> NEW_COLOR Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If


            End If


            'Vérifie que le background du premier slide n'est pas modifié
            If presentation.Slides.Item(1).Background.Fill.Type <> MsoFillType.msoFillSolid Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que le background des slides suivants ne sont pas modifiés
            For currentSlide As Integer = 2 To presentation.Slides.Count
                If presentation.Slides.Item(currentSlide).Background.Fill.Type <> MsoFillType.msoFillSolid Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                If presentation.Slides.Item(currentSlide).Background.Fill.ForeColor.RGB <> INITIAL_COLOR Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Full score only when slide 1 is solid NEW_COLOR and every other slide is solid
            ' INITIAL_COLOR. Every failing answer scores 0 with its own message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch appEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8501_test_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState


        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' When CommonTasks is not Ok, the clean-up below is skipped in favour of restoring the
            ' application settings and returning CommonTasks' own state. The only exception is the
            ' early return inside the None branch, which passes back the close result instead.
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If (ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    ' On InvalidCritical, all files in the Jalralor folders are closed first.
                    ' If that fails, the application settings are restored and its state is
                    ' returned at once.
                    Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return result
                    End If
                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If


            'Restauration des paramètres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Fermeture du document actif 
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermetures des fichiers autres que celui travaillé
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failed close of the other files returns before the application settings are
            ' restored and before the Jalralor folders are closed.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Restauration des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            'Fermeture de tous les documents dans les répertoires [JalralorFiles] et [JalralorPendingFiles]
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Quitter For Hidden Presentation
            My.Component.TestComplete.QuitAppForHiddenPresentation()
            'Recupération des dernières infos de traçage et enregistrement dans le memo
            ReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch appEx As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8501_testcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        Finally
            'Libère la mémoire occupée par l'objet
            presentation = Nothing

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close and restore step returned Ok.
        Return MyBase.TestComplete()

    End Function

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Vérifie si la présentation contient un masque et affiche un message d'erreur si c'est le cas
    ''' </summary>
    Private Function CheckMask(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As AssignedUnit.ReadyState
        ' The warning message box is filled in before the check, so both the Ok state and the
        ' ShowDialogAndStartAgain state carry it, and the caller shows it only for the latter.
        Dim msg As New MessageBoxContent

        Tracehelp.DebutTrace(Me.GetType.ToString, "CheckMask")

        Try
            msg.Message = resources.GetStringValue("General_Message_N")
            msg.Title = resources.GetStringValue("MessageBox_Title_Warning")
            msg.Buttons = System.Windows.Forms.MessageBoxButtons.OK
            msg.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation


            ' AndAlso ensures ForeColor.RGB is read only when the fill is solid. The Or between
            ' the two groups does not short-circuit, so the layout side is read even when the
            ' master already matches, and customLayout must not be Nothing. Example: master solid
            ' INITIAL_COLOR and layout solid NEW_COLOR gives ShowDialogAndStartAgain.
            If ((presentation.SlideMaster.Background.Fill.Type = MsoFillType.msoFillSolid) AndAlso (presentation.SlideMaster.Background.Fill.ForeColor.RGB = NEW_COLOR)) _
            Or ((customLayout.Background.Fill.Type = MsoFillType.msoFillSolid) AndAlso (customLayout.Background.Fill.ForeColor.RGB = NEW_COLOR)) Then

                Tracehelp.FinTrace(Me.GetType.ToString, "CheckMask", "ShowDialogAndStartAgain")
                ' The colour was found at master or layout level, so the deck is rejected before
                ' Test can grade it.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
            End If

            Tracehelp.FinTrace(Me.GetType.ToString, "CheckMask", "OK")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, msg)
        Catch appEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckMask")
            Throw
        Catch ex As Exception
            ' The wrapped exception carries the CheckMask error number, distinct from PreTest's,
            ' while any WindowsApplicationException passes through unchanged.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x8501_checkmask_error
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckMask")
            Throw newEx
        End Try
    End Function
End Class
