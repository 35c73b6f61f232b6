' Runs one PowerPoint exercise through the assigned-unit phases. PreInit checks the application
' and saves the user's application settings. Init copies the exercise file and opens it, and
' InitComplete tags slide 1 and its layout, then saves. PreTest finds the presentation again and
' checks its tags, slides and master. Test grades the single WordArt shape the user added, and
' TestComplete restores settings and closes files. The fields userParameters and presentation
' carry state between phases, so PreInit and Init must run before the later phases.
#Region " Imports "

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

#End Region

Friend Class AU2x8311
    Inherits AssignedUnitModel

#Region " Properties "

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete passes it to the restore calls, so it is Nothing unless PreInit
    ''' has completed.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the value returned by TagDesignSM during InitComplete.
    ''' </summary>
    Private countShape As Integer = 0
    ''' <summary>
    ''' Set by openFile in Init and used by InitComplete, PreTest, Test and NewShapeOK.
    ''' TestComplete's Finally block resets it to Nothing on every exit.
    ''' </summary>
    Private presentation As Presentation = Nothing

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Shadows the base member of the same name and reads and writes pioPaths, so every helper call
    ''' in this class that receives Me.Paths uses that same object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Members "

    ''' <summary>
    ''' Checks run as a chain of gates: application installed, then dialog box closed, then common
    ''' and final tasks. The first non-Ok ReadyState is returned unchanged and skips the remaining
    ''' steps and the base call.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim result As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            result = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Common tasks run before the settings snapshot on the next line, and that snapshot
            ' must exist before Init and TestComplete use userParameters.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            result = My.Component.PreInit.FinalTasks(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows the original exception with its stack trace. Only the trace
            ' end is recorded, because the exception is already of the project's own type.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and kept as the inner exception,
            ' so callers only ever receive WindowsApplicationException from this phase.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x8311_preinit_error)
            Trace.TraceError("Error : " + e.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try
        ' Every exit path calls FinTrace once, which keeps each DebutTrace paired with exactly one
        ' FinTrace.
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when all three gated checks returned Ok.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fi As FileInfos = Nothing
        Try
            Dim result As ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            'copy files
            Dim folders As New FolderInfos
            ' The source comes from Paths.SourceFilePath, and the destination comes from the Paths
            ' default property indexed by Resources.
            folders.SourceFolder = Paths.SourceFilePath
            folders.DestinationFolder = Paths(Resources)

            ' Copies one file pair whose source and destination names come from resource keys.
            fi = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(fi)

            FileSystem.FileCopy(folders, False)

            'open file
            My.Component.ApplicationManager.Application.Activate()
            ' Receives the resource key rather than the resolved file name; openFile is given
            ' Resources and Paths to resolve it.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)


            ' The window is maximized only when a presentation was opened. If it is Nothing, the
            ' method still goes on to save parameters and run final tasks.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If


            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x8311_init_error)
            Trace.TraceError("Error : " + e.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            ' The Finally block clears the local FileInfos reference on success and on failure
            ' alike.
            fi = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Dim cmmn As New Tools.Common
        Dim tagOperation As New Tools.Tag

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Prepares slide 1 in normal view before any tagging, because the tagging calls below
            ' all address slide 1 of this presentation.
            My.Component.InitComplete.CommonTasks(presentation)
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
            My.Component.InitComplete.TagShapes(presentation, 1, False)

            countShape = tagOperation.TagDesignSM(presentation, 0)
            ' Looks up slide 1's custom layout by name in the master through
            ' GetMasterCustomLayout, then tags that layout.
            tagOperation.TagSlideMasterLayout(cmmn.GetMasterCustomLayout(presentation.Slides(1).CustomLayout.Name, presentation, 1))

            ' Saves through the ribbon's FileSave command, so the tags written above are stored in
            ' the file before the user starts working.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Unlike Init, this phase returns a non-Ok FinalTasks result to the caller instead of
            ' ignoring it.
            Dim result As ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x8311_initcomplete_error)
            Trace.TraceError("Error : " + e.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        Finally
            tagOperation = Nothing
            cmmn = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Actions to do before the test.
    ''' </summary>
    ''' <returns>ReadyState as ok, ko, cancel, return.</returns>
    Public Overrides Function PreTest() As ReadyState
        ' Each check below runs only if every earlier one returned Ok. The first failing
        ' ReadyState is returned as is.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim result As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'activation de l'application depuis autre processus
            My.Component.ApplicationManager.Activate(False)
            ' Finds the working presentation again by its destination file name, using the field
            ' set in Init.
            result = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' Confirms that the presentation found above is the active one before its contents are
            ' inspected.
            result = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'test presence du tag même si c'est pas le bon fichier
            result = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Test présence de slides ajoutés ou supprimés ( modifiable )
            result = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Test si nouveau shape dans Mask
            result = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, presentation, 1, 0, 0)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Reached only when tags, slide count and master checks have all passed.
            result = My.Component.PreTest.FinalTasks(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x8311_pretest_error)
            Trace.TraceError("Error : " + e.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Function which test the result of the user during an exercise
    ''' </summary>
    ''' <returns>Result should contains multiple feedback messages associated to a parameter and an error level.
    ''' Eg: a translated html response message just below the exercise and a string error message displayed in a bubble
    ''' close to the concerned parameter. Furthermore, score should between 0 and 100. </returns>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        ' Returns Ok even when the user's work is wrong. A wrong answer is reported through
        ' result.Score and result.Message, not through the ReadyState.
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The ByRef parameter is replaced with a new Result, so the caller never keeps values from
        ' an earlier run.
        result = New Result
        Dim presShp As NewShape
        Try
            ' Every rule below reads the summary built by NewShapeOK from slide 1.
            presShp = NewShapeOK(presentation)

            'Design : Un seul objet supplémentaire par rapport au modèle 
            If presShp.CountNewShape > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Design : Un shape unique qui n'est pas un groupe
            If presShp.GroupShape = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Wordart existe
            If presShp.CountNewShape = 0 Or presShp.WordArtExist = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Design : Le style Wordart est A.5.4.1 (A.5.2.4 dans PPT2003)
            If presShp.WordArtEffect = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Design : Un objet word art avec un texte differant par rapport à Votre titre
            If presShp.WordArtText = Me.Resources.GetStringValue("Var_DefaultTextWordArt") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Design : L'objet wordart doit contenir du texte
            If presShp.WordArtText.Trim() = "" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Example: one new non-group AutoShape using msoTextEffect33 whose text is not the
            ' default passes every rule and scores 100.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x8311_test_error)
            Trace.TraceError("Error : " + e.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            ' Resets the local structure to its default values; it is a value type, so nothing
            ' outside this method is affected.
            presShp = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
    ''' <summary>
    ''' Test la présence de shapes
    ''' Hypothèse: seul 1 shape doit être présent pour chaque Test
    ''' </summary>
    ''' <param name="presentation">présentation courante</param>
    ''' <remarks>
    ''' Comme chaque serveur PowerPoint est indépendant, il est impossible que deux exercices
    ''' transgressent cette hypothèse
    ''' </remarks>
    Private Function NewShapeOK(ByVal presentation As Presentation) As NewShape

        ' Builds the summary that Test grades, looking only at shapes on slide 1.
        Dim presShp As New NewShape
        Dim textEffect As TextEffectFormat = Nothing
        Dim oTag As New Tag

        Tracehelp.DebutTrace(Me.GetType.ToString, "NewShapeOK")
        Try
            ' Flags are reset explicitly. WordArtText is left Nothing until a shape with a
            ' readable TextEffect is found.
            presShp.CountNewShape = 0
            presShp.GroupShape = False
            presShp.WordArtEffect = False
            presShp.WordArtExist = False

            'Test existance de shape
            For i As Integer = 1 To presentation.Slides(1).Shapes.Count

                'Test des objets insérés
                If oTag.CheckTag(presentation.Slides(1).Shapes.Item(i), String.Empty) = True Then

                    'Si un des objets est un groupe
                    If presentation.Slides(1).Shapes.Item(i).Type = MsoShapeType.msoGroup Then
                        presShp.GroupShape = True
                    End If
                    ' Groups are counted too, so a group alone gives CountNewShape 1 with
                    ' GroupShape True.
                    presShp.CountNewShape += 1

                    'Design : Un shape unique qui n'est pas un groupe
                    '    Le style Wordart est A.5.4.1 (A.5.2.4 dans PPT2003)
                    '    Un objet word art avec un texte différant par rapport à Votre titre
                    If presentation.Slides(1).Shapes.Item(i).Type = MsoShapeType.msoAutoShape Then

                        ' WordArt is searched for only in AutoShapes whose ShapeStyle is
                        ' msoShapeStyleNotAPreset.
                        If presentation.Slides(1).Shapes.Item(i).ShapeStyle = MsoShapeStyleIndex.msoShapeStyleNotAPreset Then

                            ' Reading TextEffect throws on shapes that carry no text effect. The
                            ' catch marks WordArt as absent and moves to the next shape. This can
                            ' clear a True set by an earlier shape, so the last AutoShape examined
                            ' decides the flag.
                            Try
                                textEffect = presentation.Slides(1).Shapes.Item(i).TextEffect
                            Catch ex As Exception
                                presShp.WordArtExist = False
                                Continue For
                            End Try
                            presShp.WordArtExist = True
                            ' The original text is kept here, and line breaks are stripped before
                            ' the preset is read.
                            presShp.WordArtText = textEffect.Text
                            textEffect.Text = textEffect.Text.Replace(vbCr, String.Empty)

                            ' A match sets WordArtEffect to True. The flag is never set back to
                            ' False later in the loop.
                            If textEffect.PresetTextEffect = MsoPresetTextEffect.msoTextEffect33 Then
                                presShp.WordArtEffect = True
                            End If

                            ' Writes the saved original text back, so the user's text is left as
                            ' it was before the inspection.
                            textEffect.Text = presShp.WordArtText

                        End If
                    End If
                End If
            Next

            Tracehelp.FinTrace(Me.GetType.ToString, "NewShapeOK")
            Return presShp
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "NewShapeOK")
            Throw
        Catch ex As Exception
            ' Failures inside the loop are reported with NewShapeOK's own error number rather than
            ' Test's number.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction NewShapeOK du point : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x8311_newshapeok_error)
            Trace.TraceError("Error : " + e.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "NewShapeOK")
            Throw e
        Finally
            textEffect = Nothing
            oTag = Nothing
        End Try
    End Function

    Public Overrides Function TestComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' When CommonTasks does not return Ok and its state is None, files in the exercise and
            ' template folders are closed first. In both non-Ok cases the application settings are
            ' restored before the result is returned.
            Dim result As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If result.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim res As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return res
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Normal path: presentation settings are restored first, then the working file and
            ' other files are closed, then application settings are restored, the folders are
            ' cleared and the application is quit.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' A non-Ok result here returns before RestoreParamApplication is called.
            result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Closes whatever is still open from the destination folder, taken from the Paths
            ' default property, and from the template folder.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            result = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x8311_testcomplete_error)
            Trace.TraceError("Error : " + e.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        Finally
            ' Clearing the field on every exit means any later test needs Init or PreTest to set
            ' presentation again.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
    ''' <summary>
    ''' Summary produced by NewShapeOK and read by Test. Being a structure, it is returned as a
    ''' copy.
    ''' </summary>
    Private Structure NewShape
        Dim GroupShape As Boolean
        Dim WordArtExist As Boolean
        Dim CountNewShape As Integer
        Dim WordArtEffect As Boolean
        Dim WordArtText As String
    End Structure

#End Region

#Region " Exception Numbers "

    ''' <summary>
    ''' One distinct error number for each phase and one for NewShapeOK. Each catch block puts its
    ''' number into ErrorNumber when it wraps a non-project exception.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8311_preinit_error = 74531743
        AU2x8311_init_error = 74531744
        AU2x8311_initcomplete_error = 74531745
        AU2x8311_pretest_error = 74531746
        AU2x8311_test_error = 74531747
        AU2x8311_testcomplete_error = 74531748
        AU2x8311_newshapeok_error = 74531749
    End Enum

#End Region

End Class
