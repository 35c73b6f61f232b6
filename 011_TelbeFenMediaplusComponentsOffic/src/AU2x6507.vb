' Runs a graded PowerPoint exercise through the plugin's phase overrides in a fixed order. PreInit
' checks the application and saves user settings. Init copies two files into a working folder and
' opens the first. InitComplete tags the slide master shapes, clears the second design's
' background transparency and saves. PreTest checks the presentation's structure, and Test grades
' the background fills of designs 1 and 2. TestComplete restores settings and closes files. The
' fields userParameters, shapeCount and presentation carry state from earlier phases to later
' ones, so the phases must run in this order. Every phase rethrows WindowsApplicationException
' unchanged and wraps any other exception with that phase's enuExceptionNumber value.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
''' <summary>
''' Classe principale du Composant PowerPoint pour la fiche AU2x6507
''' </summary>
Friend Class AU2x6507
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then handed to SaveParamPresentation and
    ''' Init.FinalTasks in Init and to the restore calls in TestComplete. It stays Nothing if
    ''' PreInit returns or throws before that call.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Count returned by TagDesignSM in InitComplete, which PreTest passes to TagShapesDesignsOk.
    ''' It is 0 if InitComplete has not run.
    ''' </summary>
    Private shapeCount As Integer
    ''' <summary>
    ''' Opened in Init, handed to the PreTest helpers, read by Test, and set back to Nothing in the
    ''' Finally block of TestComplete.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' Test compares the Single transparency of design 2's background with this value using an
    ''' exact inequality, so only a value read back equal to 0.8 passes.
    ''' </summary>
    Private Const EXPECTED_TRANSPARENCY As Single = 0.8
    ''' <summary>
    ''' GUID de la classe
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#Region "Override AssignedUnitModel"
    ''' <summary>
    ''' Reads and writes pioPaths directly, and Shadows hides the base member of the same name, so
    ''' every phase here resolves paths through that field.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Classe exécutée en phase de PreInit
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.debutTrace(Me.GetType.ToString(), "PreInit")
        Try

            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

            '--- Vérification installation 
            result = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A failed installation check returns immediately, so the dialog check, the parameter
            ' save and MyBase.PreInit are all skipped.
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreInit")
                Return result
            End If

            ' Runs only once the application is known to be installed.
            result = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreInit")
                Return result
            End If

            ' Its return value is not inspected. Only the installation check, the dialog check and
            ' FinalTasks can stop PreInit early.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            ' Captures the application settings that TestComplete later passes to
            ' RestoreParamApplication on each of its exit paths except the one after
            ' CloseOtherFiles fails.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)
            result = My.Component.PreInit.FinalTasks(Resources)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreInit")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any unexpected error is wrapped so callers always receive a
            ' WindowsApplicationException carrying the PreInit error number, and it is logged
            ' before being thrown.
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            EX2.ErrorNumber = enuExceptionNumber.AU2x6507_PreInit_Error
            Trace.TraceError("Error : " & EX2.ToString)
            Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreInit")
            Throw EX2
        End Try
        Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every checked step returned Ok, and the base result becomes the phase
        ' result.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Classe exécutée en phase de Init
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.debutTrace(Me.GetType.ToString(), "Init")
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Try

            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

            ' If the common Init tasks fail, no file is copied and PreTest will later find no
            ' working file to open.
            result = My.Component.Init.CommonTasks(Resources, Paths)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "Init")
                Return result
            End If


            '--------------- Preparation des copies de fichiers --------------------------------

            folderInfos = New Client.Plugin.Base.Component.FolderInfos()


            '------------------ Copie des sources vers le répertoire de travail   -------------------
            folderInfos.SourceFolder = Paths.SourceFilePath
            ' Both files land in the working folder, which TestComplete later clears with
            ' CloseAllFilesInJalralorFolders.
            folderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            '- Base
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            folderInfos.FileInfosList.Add(fileInfos)

            ' Copies every FileInfos entry in the list from SourceFolder to DestinationFolder in
            ' one call.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            '----- Ouverture de PowerPoint
            My.Component.ApplicationManager.Application.Activate()
            ' The path is built from the working folder and destination name 1, matching where
            ' FileCopy put the first file.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' If Open returns Nothing, maximizing is skipped, but SaveParamPresentation and
            ' FinalTasks still run.
            If Not (presentation Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            My.Component.Init.SaveParamPresentation(userParameters)


            ' Its result is not inspected, so Init goes on to MyBase.Init after this call.
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.finTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            EX2.ErrorNumber = enuExceptionNumber.AU2x6507_Init_Error
            Trace.TraceError("Error : " & EX2.ToString)
            Tools.Tracehelp.finTrace(Me.GetType.ToString(), "Init")
            Throw EX2
        Finally
            ' Runs on success, early return and exception alike, releasing the local references to
            ' the copy descriptors.
            folderInfos = Nothing
            fileInfos = Nothing
        End Try
        Tools.Tracehelp.finTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim namesTags As New Tools.Tag
        Tools.Tracehelp.debutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' The inner Try maps exceptions, and the outer Finally releases namesTags on every
            ' exit, including the early return.
            Try
                ' il faut désactiver les protections du template en modifiant dans le XML le paramètre autoformat="" (pssibilité de le faire aussi directement sous powerpoint)
                My.Component.InitComplete.CommonTasks(presentation)
                ' Switches the UI to slide master view before the masters are tagged.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewSlideMasterView")

                ' Tags the design shapes of the active presentation with the argument 0 and keeps
                ' the returned count, which PreTest later uses as the expected number of tagged
                ' shapes.
                shapeCount = namesTags.TagDesignSM(My.Component.ApplicationManager.Application.ActivePresentation, 0)
                ' Clears design 2's background transparency and makes it solid, so the saved
                ' starting file does not already pass the transparency check in Test.
                resetTransparency()
                ' Saves through the UI command, so the tags and the reset background are stored in
                ' the working file before testing.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

                Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
                If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    Tools.Tracehelp.finTrace(Me.GetType.ToString(), "InitComplete")
                    Return result
                End If


            Catch ex As WindowsApplicationException
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "InitComplete")
                Throw
            Catch ex As System.Exception
                Dim ex2 As WindowsApplicationException

                ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
                ex2.ErrorNumber = enuExceptionNumber.AU2x6507_InitComplete_Error
                Trace.TraceError("Error : " & ex2.ToString)
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "InitComplete")
                Throw ex2
            End Try
        Finally
            namesTags = Nothing
        End Try
        Tools.Tracehelp.finTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.debutTrace(Me.GetType.ToString(), "PreTest")
        Try

            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

            result = My.Component.PreTest.CommonTasks(Resources)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If


            '---------------------- Ouverture du localfile Finale ----------------------------------------------
            My.Component.ApplicationManager.Activate(False)
            ' Fetches the working file by destination name 1. All the structural checks below run
            ' on the presentation passed here.
            result = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            '---------------------- Tests Présentation ----------------------------------------------

            result = My.Component.PreTest.TagOk(Resources, presentation)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            ' The design-count check runs before Test, which indexes Designs(1) and Designs(2)
            ' directly.
            result = My.Component.PreTest.NumberDesignsOk(Resources, presentation, 2)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            ' Uses the count recorded in InitComplete, tying this check to the shapes tagged at
            ' that time.
            result = My.Component.PreTest.TagShapesDesignsOk(Resources, presentation, shapeCount)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.FinalTasks(Resources)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            EX2.ErrorNumber = enuExceptionNumber.AU2x6507_PreTest_Error
            Trace.TraceError("Error : " & EX2.ToString)
            Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreTest")
            Throw EX2
        End Try
        Tools.Tracehelp.finTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim common As New Tools.Common
        Tools.Tracehelp.debutTrace(Me.GetType.ToString(), "Test")
        ' A new Result is assigned first, so the caller's ByRef argument is always replaced, even
        ' when a check returns early.
        result = New Interfaces.AssignedUnit.Result
        Try
            ' Checks are ordered, and the first match decides the message. A textured fill on
            ' design 2 gives C. Any other non-picture fill gives A. A picture fill whose
            ' transparency is not 0.8 gives B. A first design without a solid fill gives D.
            If presentation.Designs(2).SlideMaster.Background.Fill.Type = Microsoft.Office.Core.MsoFillType.msoFillTextured Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                ' A wrong answer still returns an Ok ReadyState. The ReadyState reports that the
                ' test ran, while the score of 0 carries the failure.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            If (presentation.Designs(2).SlideMaster.Background.Fill.Type <> Microsoft.Office.Core.MsoFillType.msoFillPicture) And (presentation.Designs(2).SlideMaster.Background.Fill.Type <> Microsoft.Office.Core.MsoFillType.msoFillTextured) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only with a picture fill on design 2. For example, a picture at transparency
            ' 0.5 stops here with message B.
            If presentation.Designs(2).SlideMaster.Background.Fill.Transparency <> EXPECTED_TRANSPARENCY Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when design 2 is correct. For example, a picture at 0.8 with a gradient
            ' on design 1 stops here with message D.
            If presentation.Designs(1).SlideMaster.Background.Fill.Type <> Microsoft.Office.Core.MsoFillType.msoFillSolid Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Every check passed: design 2 has a picture fill at transparency 0.8 and design 1 is
            ' solid.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.finTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim ex2 As WindowsApplicationException
            ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x6507_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.Tracehelp.finTrace(Me.GetType.ToString(), "Test")
            Throw ex2
        Finally
            common = Nothing
        End Try

        Tools.Tracehelp.finTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.debutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

            result = My.Component.TestComplete.CommonTasks(Resources)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' A None state takes the fuller cleanup path. If closing all files in the working
                ' and template folders succeeds, execution falls through to the normal sequence
                ' below. If it fails, settings are restored and that failure is returned.
                If result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then ' il faut faire la procedure complete de resetTestComplete
                    Dim reset As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not (reset.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.finTrace(Me.GetType.ToString(), "TestComplete")
                        Return reset
                    End If
                Else
                    ' Any other non-Ok state restores the application settings before returning,
                    ' so a failed check still leaves the user's settings in place.
                    My.Component.TestComplete.RestoreParamApplication(userParameters)
                    Tools.Tracehelp.finTrace(Me.GetType.ToString(), "TestComplete")
                    Return result
                End If
            End If
            ' Clears the transparency and fill of design 2 again before the presentation settings
            ' are restored and the working file is closed.
            resetTransparency()


            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' An early return here happens before RestoreParamApplication runs.
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            ' Application settings are restored before the working and template folders are
            ' cleared.
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If
            My.Component.TestComplete.QuitAppForHiddenPresentation()
            ' The Finally below clears presentation whether FinalTasks succeeds, fails or throws.
            result = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Not (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.finTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.finTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim ex2 As WindowsApplicationException
            ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x6507_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.Tracehelp.finTrace(Me.GetType.ToString(), "TestComplete")
            Throw ex2
        Finally
            presentation = Nothing
        End Try
        Tools.Tracehelp.finTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

#Region "Methodes privates"
    ''' <summary>
    ''' Sets the transparency of design 2's background to 0, then polls it up to 50 times at 100 ms
    ''' intervals, so the wait is at most about 5 seconds. It then activates the application, makes
    ''' the fill solid and applies the background. It works on ActivePresentation rather than the
    ''' presentation field.
    ''' </summary>
    Private Sub resetTransparency()
        Try
            My.Component.ApplicationManager.Application.ActivePresentation.Designs(2).SlideMaster.Background.Fill.Transparency = 0.0
            Dim i As Integer
            ' The loop exits as soon as the value reads back as 0. If it never does, execution
            ' continues after the last sleep.
            For i = 1 To 50
                If My.Component.ApplicationManager.Application.ActivePresentation.Designs(2).SlideMaster.Background.Fill.Transparency = 0 Then Exit For
                System.Threading.Thread.Sleep(100)
            Next


            My.Component.ApplicationManager.Application.Activate()
            ' A solid fill replaces any picture or texture, so design 2 no longer matches the
            ' picture fill that Test expects.
            My.Component.ApplicationManager.Application.ActivePresentation.Designs(2).SlideMaster.Background.Fill.Solid()
            My.Component.ApplicationManager.Application.ActivePresentation.Designs(2).SlideMaster.Background.Apply()
        Catch ex As Exception

        End Try
    End Sub
#End Region


    ''' <summary>
    ''' One consecutive number per phase, assigned to ErrorNumber in that phase's catch block so a
    ''' logged error identifies which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6507_PreInit_Error = 22492938
        AU2x6507_Init_Error = 22492939
        AU2x6507_InitComplete_Error = 22492940
        AU2x6507_PreTest_Error = 22492941
        AU2x6507_Test_Error = 22492942
        AU2x6507_TestComplete_Error = 22492943
    End Enum


End Class
