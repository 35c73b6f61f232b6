' Runs a graded PowerPoint exercise through the plugin lifecycle PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each of which ends by calling the base class version of the same
' phase once its own steps succeed. Every phase calls helpers under My.Component. It returns the
' first ReadyState that is not Ok, and it wraps any unexpected exception in a
' WindowsApplicationException that carries a number for that phase. Two fields carry state across
' phases: userParameters is captured in PreInit and restored in TestComplete, and presentation is
' opened in Init, checked in PreTest and Test, then cleared in TestComplete. The phases must run
' in lifecycle order, because Test reads presentation without checking it for Nothing.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component

''' <summary>
''' Assigned unit whose Test grades the working presentation by its slide count and by the tags on
''' its slides, then reports the score in a Result.
''' </summary>
Friend Class AU2x6106
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamPresentation and
    ''' FinalTasks in Init, and finally to the Restore helpers in TestComplete. If PreInit fails
    ''' before it is saved, it stays unset.
    ''' </summary>
    Private userParameters As UserParameters ' permet de stocker les parametres de l'utilisateur
    ''' <summary>
    ''' Opened in Init and passed to the InitComplete, PreTest and Test helpers. The Finally block
    ''' of TestComplete sets it back to Nothing on every exit.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing 'Variable globale

#Region "Properties"

    Public Sub New()
            MyBase.New()
    End Sub

        Public Overrides ReadOnly Property Guid() As System.Guid
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region "Initialisation de la classe"

        ''' <summary>
        ''' Shadows hides the base member of the same name, so Me.Paths in this class returns the
        ''' PowerPoint component Paths type, which has SourceFilePath, WorkingFolder, WorkingFile
        ''' and TemplateFolder. The value is stored in pioPaths.
        ''' </summary>
        Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
            Get
                Return Me.pioPaths
            End Get
            Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
                Me.pioPaths = Value
            End Set
        End Property

        ''' <summary>
        ''' The checks run in a fixed order: application installed, then no open dialog box, then
        ''' CommonTasks, then saving the user parameters, then FinalTasks. The first non-Ok state
        ''' stops the phase, and MyBase.PreInit runs only when every check passes.
        ''' </summary>
        Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

            ' Each early return and each catch calls FinTrace before leaving, so every DebutTrace
            ' is paired with a FinTrace whichever way the method exits.
            Try
                'isApplicationInstalled : vérifie que l'application nécessaire aux wizz est bien installée
                'IsDialogBoxClosed : vérifie qu'aucune boit de dialogue de l'application n'est encore active ,ce qui peut empecher 
                '                    l'acces a certains objets
                Dim rs As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = _
                    My.Component.PreInit.isApplicationInstalled(Me.Resources)
                If (rs.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                    Return rs
                End If
                ' This check runs only after the installation check returned Ok, so a missing
                ' application is reported ahead of an open dialog box.
                rs = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
                If (rs.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                    Return rs
                End If

                'CommonTasks : vérifie que Mediaplus est connecté à l'application voulu , vérifie que l'application n'a pas été fermée par l'utilisateur
                'entre la 1er et la 2eme manip ....
                My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
                'sauvegarde des paramètres de l'application (barre de formule ou autres peut être modifié)
                Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

                'FinalTasks : permet d'execuer certaines commandes propre a l'aplication avant d'attaquer l'init de la classe
                rs = My.Component.PreInit.FinalTasks(Me.Resources)
                ' FinalTasks runs after SaveParamApplication. A non-Ok result here therefore still
                ' leaves userParameters filled for a later restore.
                If (rs.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                    Return rs
                End If

            Catch ex As WindowsApplicationException
                ' A WindowsApplicationException raised by a helper is rethrown with Throw alone,
                ' which keeps its original number and stack trace.
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Throw
            Catch ex As Exception
                ' Any other exception is wrapped, with the original kept as the inner exception,
                ' and tagged with the PreInit number from enuExceptionNumber so the caller can
                ' tell which phase failed.
                Dim wae As WindowsApplicationException = New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
                wae.ErrorNumber = enuExceptionNumber.AU2x6106_PreInit_Error
                Trace.TraceError("Error : " & wae.ToString())
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Throw (wae)
            End Try

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' On success the phase returns the base class state, not a locally built Ok.
            Return MyBase.PreInit()

        End Function

        ''' <summary>
        ''' Copies the exercise file from the source folder into the working folder, opens that copy
        ''' in PowerPoint and maximizes its window. It then records the presentation settings. The
        ''' file names are read from the File_SourceName_1 and File_DestinationName_1 resources.
        ''' </summary>
        Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

            Dim leFichier As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
            Dim fichiersAuCopier As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            Try
                'CommonTasks : vérifie que Eniplugin est connecté a l'application voulu , vérifie que l'application n'a pas été fermée par l'utilisateur
                'entre la 1er et la 2eme manip ....
                Dim rs As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
                If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                    Return rs
                End If

                ' Describes a copy job: one source folder, one destination folder and a list of
                ' file pairs. This exercise adds a single pair.
                fichiersAuCopier = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
                fichiersAuCopier.SourceFolder = Me.Paths.SourceFilePath
                fichiersAuCopier.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
                ' The source name and the destination name are separate resources, so the copy in
                ' the working folder may have a different name from the source file.
                leFichier = _
                    New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                                                  Me.Resources.GetStringValue("File_DestinationName_1"))
                fichiersAuCopier.FileInfosList.Add(leFichier)
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fichiersAuCopier, False)

                ' The PowerPoint application is activated before the file is opened, so that the
                ' new window becomes the ActiveWindow used just below.
                My.Component.ApplicationManager.Application.Activate()

                ' The arguments of Presentations.Open are ReadOnly msoFalse, Untitled msoFalse and
                ' WithWindow msoTrue. The copy is therefore opened editable, under its own file
                ' name and in a visible window. The path is built from the same
                ' File_DestinationName_1 resource that the copy step used.
                Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), _
                                                                                             Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                                                             Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                                                             Microsoft.Office.Core.MsoTriState.msoTrue)
                'la fenetre est mise en plein écran
                If (Not Me.presentation Is Nothing) Then
                    ' Maximizes ActiveWindow, which relies on the presentation just opened being
                    ' the active window.
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
                End If

                'Sauvegarde parametres application
                My.Component.Init.SaveParamPresentation(Me.userParameters)

                'FinalTasks : permet d'execuer certaines commandes propre a l'aplication et ce juste avant la phase test
                My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)
            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim wae As WindowsApplicationException = New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                wae.ErrorNumber = enuExceptionNumber.AU2x6106_Init_Error
                Trace.TraceError("Error : " & wae.ToString())
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw (wae)
            Finally
                ' Runs on every exit and only drops the local copy descriptors. The opened
                ' presentation stays in the field.
                fichiersAuCopier = Nothing
                leFichier = Nothing
            End Try

            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Return MyBase.Init()
        End Function

        ''' <summary>
        ''' Prepares the opened presentation for the exercise: it runs the common helper, switches
        ''' to Normal view through ActiveSlide with the arguments 2 and True, then saves the file
        ''' and runs FinalTasks.
        ''' </summary>
        Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

            Try

                'CommonTasks : surcharge de faire un truc en plus que la classe squeelette si ncessaire
                My.Component.InitComplete.CommonTasks(Me.presentation)

                'ouverture du mode normal
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.[PowerPoint].PpViewType.ppViewNormal, 2, True)

                ' Saves the file through the FileSave ribbon command, after the view is set. The
                ' cast to _Application is needed to reach CommandBars and ExecuteMso.
                DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint._Application).CommandBars.ExecuteMso("FileSave")

                Dim rs As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
                If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                    Return rs
                End If
            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Throw
            Catch ex As Exception
                Dim wae As WindowsApplicationException = New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                wae.ErrorNumber = enuExceptionNumber.AU2x6106_InitComplete_Error
                Trace.TraceError("Error : " & wae.ToString())
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Throw (wae)
            End Try

            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Return MyBase.InitComplete()

        End Function

#End Region

#Region "Test de la classe"

        ''' <summary>
        ''' Checks, in order, the common conditions, then retrieves the presentation, then checks
        ''' that it is active and that its tags are present, then runs the final tasks. The first
        ''' state that is not Ok is returned before any later check runs.
        ''' </summary>
        Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

            Try
                'CommonTasks
                Dim rs As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
                If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rs
                End If

                'Activation de l'application Office ( en dernier plan derriere mediaplus ;)
                My.Component.ApplicationManager.Activate(False)

                'Recuperation de la presentation
                rs = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
                ' GetPresentation receives the field together with the destination file name. It
                ' runs before the activity and tag checks because both of them use the field.
                If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rs
                End If

                'Est ce que la presentation est active ?
                rs = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
                If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rs
                End If

                'Verifier si tout les objects sont present ?
                rs = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
                If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rs
                End If

                'Finaltask
                rs = My.Component.PreTest.FinalTasks(Me.Resources)
                If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rs
                End If

            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Throw
            Catch ex As Exception
                Dim wae As WindowsApplicationException = New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
                wae.ErrorNumber = enuExceptionNumber.AU2x6106_PreTest_Error
                Trace.TraceError("Error : " & wae.ToString())
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Throw (wae)
            End Try

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Return MyBase.PreTest()
        End Function

        ''' <summary>
        ''' Grades the presentation: score 0 for a wrong slide count, 0 for a missing tag on slides
        ''' 1 to 3, 0 when slide 4 carries an Identite tag that starts with the JALRALOR prefix, and
        ''' 100 otherwise. A grade is always reported through result, and the method itself returns
        ''' Ok.
        ''' </summary>
        Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Dim MonTag As New Tag
            Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

            ' Assigned before the Try, so the caller's ByRef variable already holds a new Result
            ' even when an exception escapes.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            Try

                'Verification Nombre de slides
                If Me.presentation.Slides.Count <> 4 Then
                    result.Score = 0
                    ' The #1 placeholder is replaced by the actual slide count. For example, a
                    ' presentation with 5 slides gets Html_Response_A with #1 replaced by 5.
                    result.Message = Me.Resources.GetStringValue("Html_Response_A").Replace("#1", Me.presentation.Slides.Count.ToString())
                    Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                    ' A failed grade still returns Ok: the ReadyState only reports that the test
                    ' ran, and the score is carried in result.
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                'verification tag
                If Not (MonTag.CheckTag(Me.presentation.Slides(1), "JALRALOR1")) Or Not (MonTag.CheckTag(Me.presentation.Slides(2), "JALRALOR2")) Or Not (MonTag.CheckTag(Me.presentation.Slides(3), "JALRALOR3")) Then
                    ' Reached when any of slides 1, 2 or 3 fails CheckTag with its expected name.
                    ' Slides are indexed from 1 in PowerPoint. The condition uses Or rather than
                    ' OrElse, so all three CheckTag calls run even after one fails.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                'verification slide 4
                Try
                    ' Only the first eight characters of the Identite tag are compared with the
                    ' prefix. When the value is shorter than eight characters, Substring throws
                    ' ArgumentOutOfRangeException, which the inner Catch swallows, so slide 4 is
                    ' then treated as passing.
                    If Me.presentation.Slides(4).Tags("Identite").Substring(0, 8) = "JALRALOR" Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")
                        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

                    End If

                Catch ex As ArgumentOutOfRangeException
                    'Ok Donc c'est bon 
                End Try

                ' Reached only when the count is exactly 4, all three tag checks passed, and slide
                ' 4 did not match the prefix.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone

            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
                Throw
            Catch ex As Exception
                Dim wae As WindowsApplicationException = New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
                wae.ErrorNumber = enuExceptionNumber.AU2x6106_Test_Error
                Trace.TraceError("Error : " & wae.ToString())
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
                Throw (wae)
            Finally
                ' Runs on every exit, including the early returns with score 0.
                MonTag = Nothing
            End Try

            Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

        End Function

        ''' <summary>
        ''' Undoes the setup. When CommonTasks is not Ok, only the application settings are
        ''' restored, and if that state is None the files in the working and template folders are
        ''' closed first. On the normal path, the presentation settings are restored, then the
        ''' working file and other files are closed, then the application settings are restored,
        ''' then the folders are cleared and the final tasks run.
        ''' </summary>
        Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

            Try


                Dim rs As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
                If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    ' Only the None state triggers closing the files in the working and template
                    ' folders. Any other non-Ok state skips the close and goes straight to
                    ' restoring the application settings.
                    If rs.ReadyState = ReadyState.EnuReadyState.None Then
                        Dim readyStateCloseFiles As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                        ' If closing fails during a stop, RestoreParamApplication runs before the
                        ' method returns.
                        If readyStateCloseFiles.ReadyState <> ReadyState.EnuReadyState.Ok Then
                            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                            Return readyStateCloseFiles
                        End If
                    End If
                    'els on ferme pas le classeur car il faut laisser l'appli en l etat 
                    My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return rs
                End If

                'restaure params application avant close workingfie
                My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)
                'Fermeture du working_file
                My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
                'Closefiles
                rs = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
                If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return rs
                End If

                'restaure params application avant close dossiers jalralor
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                'On ferme tout ce qui se trouve dans les dossiers jalralor
                rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return rs
                End If

                'Quit Mediaplus_window if all files are closed 'AUGARDER !!!
                My.Component.TestComplete.QuitAppForHiddenPresentation()

                'Permet de détecter les documents "Caches"
                rs = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
                If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return rs
                End If

            Catch wae As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Throw
            Catch ex As Exception
                Dim wae As WindowsApplicationException = New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
                wae.ErrorNumber = enuExceptionNumber.AU2x6106_TestComplete_Error
                Trace.TraceError("Error : " & wae.ToString())
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Throw (wae)
            Finally
                ' Finally also runs on the early Return statements, so the field is cleared on
                ' every exit from this phase, including exceptions.
                Me.presentation = Nothing
            End Try

            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Return MyBase.TestComplete()

        End Function

#End Region

#Region "Types imbriques"

        ''' <summary>
        ''' One distinct error number for each lifecycle phase, assigned to wae.ErrorNumber in that
        ''' phase's catch block. The values are consecutive and follow the order of the phases.
        ''' </summary>
        Friend Enum enuExceptionNumber As Integer
            AU2x6106_PreInit_Error = 22492434
            AU2x6106_Init_Error = 22492435
            AU2x6106_InitComplete_Error = 22492436
            AU2x6106_PreTest_Error = 22492437
            AU2x6106_Test_Error = 22492438
            AU2x6106_TestComplete_Error = 22492439
        End Enum

#End Region

    End Class
