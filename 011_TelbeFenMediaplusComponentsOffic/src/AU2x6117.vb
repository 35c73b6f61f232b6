' Runs one graded PowerPoint exercise as a chain of lifecycle overrides. PreInit checks the
' application and saves its user parameters. Init copies a source presentation into the working
' folder and opens it. InitComplete prepares the view, tags shapes and saves. PreTest checks that
' the working presentation is still open and intact, and Test scores whether a slide show of that
' file is running at position 3. TestComplete restores parameters and closes files. The
' presentation and userParameters fields carry state from one phase to the next, so the phases
' rely on running in that order. Every method rethrows WindowsApplicationException unchanged and
' wraps any other exception with its own number from enuExceptionNumber.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp
Imports TelbeFen.Common.Exceptions


Friend Class AU2x6117

    Inherits AssignedUnitModel

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Re-types the base field pioPaths as the PowerPoint Paths type, so the phases can call
    ''' WorkingFolder, TemplateFolder and SourceFilePath without casting. DirectCast throws
    ''' InvalidCastException if the base field holds any other type. The setter writes the same base
    ''' field, so the base class and this view always see one value.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#Region "Attributs"

    'Paramètres utilisateurs
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
    'Permet de sauvegarder le nom du fichier
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region "Appel aux fonctions"

#Region "PreInit"

    ''' <summary>
    ''' Runs the readiness checks in a fixed order: application installed, then no dialog box open,
    ''' then common setup and saving of the application parameters, then final tasks. The first
    ''' check that is not Ok is returned unchanged. The base PreInit is only reached when every
    ''' check passes.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim lioResult As Client.Plugin.Base.AssignedUnit.ReadyState

            lioResult = My.Component.PreInit.isApplicationInstalled(Resources)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return lioResult
            End If

            lioResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return lioResult
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            ' The parameters stored here are passed on later to Init (SaveParamPresentation,
            ' FinalTasks) and TestComplete (the Restore calls). Those phases see whatever this
            ' call stored, or Nothing if PreInit never reached this line.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            lioResult = My.Component.PreInit.FinalTasks(Resources)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return lioResult
            End If

        Catch loEx As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw keeps the original stack trace. Exceptions that are already
            ' WindowsApplicationException pass through without a second layer of wrapping.
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a WindowsApplicationException
            ' tagged with this phase's error number. It is logged through Trace before the trace
            ' scope is closed and the exception is thrown.
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            loEx.ErrorNumber = enuExceptionNumber.AU2x6117_PreInit_Error
            Trace.TraceError("Error : " & loEx.ToString)
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw loEx
        End Try

        FinTrace(Me.GetType().ToString(), "PreInit")


        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the file named by the resource File_SourceName_1 from the source path into the
    ''' working folder, under the name File_DestinationName_1. It then opens that copy in PowerPoint
    ''' and keeps it in the presentation field, which InitComplete, PreTest and TestComplete all
    ''' use.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "Init")

        ' These locals are declared outside the Try so that the Finally block can reach them on
        ' every exit path.
        Dim loFiles As Client.Plugin.Base.Component.FileInfos
        Dim loFolders As Client.Plugin.Base.Component.FolderInfos

        Try

            Dim lioResult As Client.Plugin.Base.AssignedUnit.ReadyState

            lioResult = My.Component.Init.CommonTasks(Resources, Paths)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "Init")
                Return lioResult
            End If

            ' Copie des fichiers
            loFolders = New Client.Plugin.Base.Component.FolderInfos
            loFolders.SourceFolder = Paths.SourceFilePath
            loFolders.DestinationFolder = Paths.WorkingFolder(Resources)

            ' One FileInfos entry pairs the source name with the destination name, and the folder
            ' pair added just above resolves both to full paths.
            loFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            loFolders.FileInfosList.Add(loFiles)
            Client.Plugin.Base.Component.FileSystem.FileCopy(loFolders, False)


            My.Component.ApplicationManager.Application.Activate()

            ' Ouverture du fichier de travail
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), , , Microsoft.Office.Core.MsoTriState.msoTrue)


            ' Open was called with WithWindow set to msoTrue, so a window normally exists. The
            ' maximize goes through ActiveWindow, which assumes the newly opened presentation
            ' holds the focus.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des paramètres utilisateurs
            My.Component.Init.SaveParamPresentation(userParameters)

            ' Receives the same userParameters saved in PreInit, after SaveParamPresentation has
            ' added the presentation-level settings.
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch loEx As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            loEx.ErrorNumber = enuExceptionNumber.AU2x6117_Init_Error
            Trace.TraceError("Error : " & loEx.ToString)
            FinTrace(Me.GetType().ToString(), "Init")
            Throw loEx

        Finally
            ' Runs on every exit, including the early return above and both rethrow paths.
            loFolders = Nothing
            loFiles = Nothing
        End Try

        FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Prepares the opened working file for the learner and saves it. The first non-Ok state from
    ''' FinalTasks is returned. Otherwise control defers to the base InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' Affichage de la vue PowerPoint
            ' =========================================================================
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

            ' Receives the presentation opened in Init. This is Nothing if that Open returned no
            ' object.
            My.Component.InitComplete.CommonTasks(presentation)

            ' Works on ActivePresentation rather than the field, so it targets the working file
            ' only while that file is the active presentation.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            ' Runs PowerPoint's built-in FileSave command through its ribbon control ID. Because
            ' it comes after TagShapes, the saved working file contains whatever the tagging
            ' changed.
            CType((My.Component.ApplicationManager.Application.CommandBars), Microsoft.Office.Core._CommandBars).ExecuteMso("FileSave")

            Dim lioResult As Client.Plugin.Base.AssignedUnit.ReadyState
            lioResult = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "InitComplete")
                Return lioResult
            End If
        Catch loEx As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            loEx.ErrorNumber = enuExceptionNumber.AU2x6117_InitComplete_Error
            Trace.TraceError("Error : " & loEx.ToString)
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw loEx
        End Try

        FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function


#End Region

#Region "PreTest"


    ''' <summary>
    ''' Checks in order that common conditions hold, the working presentation can be obtained, it is
    ''' active, its tags are intact, and its slides pass SlidesOk. The first state that is not Ok is
    ''' returned before Test runs.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim lioResult As Client.Plugin.Base.AssignedUnit.ReadyState

            lioResult = My.Component.PreTest.CommonTasks(Resources)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioResult
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Looks up the working file by its destination name from the resources, using the
            ' presentation reference kept since Init.
            lioResult = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioResult
            End If

            lioResult = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioResult
            End If

            lioResult = My.Component.PreTest.TagOk(Resources, presentation)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioResult
            End If

            lioResult = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioResult
            End If

            lioResult = My.Component.PreTest.FinalTasks(Resources)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioResult
            End If

        Catch loEx As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            loEx.ErrorNumber = enuExceptionNumber.AU2x6117_PreTest_Error
            Trace.TraceError("Error : " & loEx.ToString)
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw loEx
        End Try

        FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"

    ''' <summary>
    ''' Grades the learner's action. A ReadyState of Ok only means the test ran, and the outcome is
    ''' carried in result.Score and result.Message. The failure branches are checked in a fixed
    ''' order and the first one that matches decides the message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "Test")

        ' Prépare le résultat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            'Il faut qu'une présentation soit en cours en mode diaporama
            If My.Component.ApplicationManager.Application.SlideShowWindows.Count = 0 Then
                ' Si il n'y a pas de présentation en cours de lancement du diaporama
                result.Score = 0
                ' Case A: PowerPoint has no slide show window at all, for example when the learner
                ' never started a show.
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Le diaporama de la présentation doit être démarré
            If SlideShowOK() Is Nothing Then
                ' Si la présentation n'est pas en cours de lancement du diaporama
                result.Score = 0
                ' Case C: at least one slide show is running, but none of them shows the working
                ' file. For example, a single show of some other presentation ends up here and not
                ' in case A.
                result.Message = Resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'Il faut que le diaporama soit à la position 3
            If SlideShowOK().View.CurrentShowPosition <> 3 Then
                ' Si le diaporama n'est pas à la position attendue
                result.Score = 0
                ' Case B: the working file's show was found, but its CurrentShowPosition is not 3.
                ' A show left on position 1 or 4 scores 0 here. The window is fetched by a second
                ' SlideShowOK call, which scans all show windows again.
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Only reached when all three checks pass, which is the single path that gives a score
            ' of 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch loEx As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            loEx.ErrorNumber = enuExceptionNumber.AU2x6117_Test_Error
            Trace.TraceError("Error : " & loEx.ToString)
            FinTrace(Me.GetType().ToString(), "Test")
            Throw loEx
        End Try

        FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Cleans up after the test. On success it restores the presentation parameters, closes the
    ''' working file and then other files, restores the application parameters, closes everything
    ''' left in the working and template folders, quits the application for a hidden presentation,
    ''' and runs the final tasks. Each step with a ReadyState stops the sequence at its first non-Ok
    ''' result.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim lioResult As Client.Plugin.Base.AssignedUnit.ReadyState

            lioResult = My.Component.TestComplete.CommonTasks(Resources)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Only Ko closes files in the working and template folders. If that close fails,
                ' the application parameters are restored and its state is returned. Any other
                ' non-Ok state skips the closing but still restores them.
                If lioResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim lioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return lioReadyState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioResult
            End If

            ' Runs while the working file is still open, before CloseWorkingFile.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)


            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            lioResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioResult
            End If

            ' Application parameters are only restored on this path once CloseOtherFiles has
            ' reported Ok.
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            lioResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioResult
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()


            'FinalTasks
            lioResult = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If lioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioResult
            End If

        Catch loEx As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            loEx.ErrorNumber = enuExceptionNumber.AU2x6117_TestComplete_Error
            Trace.TraceError("Error : " & loEx.ToString)
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw loEx
        Finally
            ' Drops the reference kept since Init on every exit, whether by return or by throw. A
            ' later PreTest or Test on this instance therefore has no presentation to work with
            ' until Init runs again.
            presentation = Nothing
        End Try

        FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#Region "Fonctions annexes"

    ''' <summary>
    ''' Retourne NULL si la présentation en cours de diaporama n'est pas la bonne sinon elle la retourne
    ''' </summary>
    Private Function SlideShowOK() As Microsoft.Office.Interop.PowerPoint.SlideShowWindow

        ' Scans the slide show windows through the 1-based COM collection and returns the first
        ' whose presentation matches the working file name. Zero windows means the loop body never
        ' runs, and Nothing is returned.
        DebutTrace(Me.GetType().ToString(), "SlideShowOK")
        Dim index As Integer
        Try
            'On verifie que l'une des présentations en cours de diaporama est la bonne
            For index = 1 To My.Component.ApplicationManager.Application.SlideShowWindows.Count
                ' Both sides are compared in lower case. A match happens either directly or after
                ' AppExt is appended to the presentation Name. For example, a Name of "Deck" with
                ' an AppExt of ".pptx" becomes "deck.pptx" and matches a destination name of
                ' "Deck.pptx". AppExt itself is appended without lowering its case. Or, unlike
                ' OrElse, evaluates both sides every time.
                If CType(My.Component.ApplicationManager.Application.SlideShowWindows.Item(index).Presentation, Microsoft.Office.Interop.PowerPoint.Presentation).Name.ToLower = Resources.GetStringValue("File_DestinationName_1").ToLower Or _
                    CType(My.Component.ApplicationManager.Application.SlideShowWindows.Item(index).Presentation, Microsoft.Office.Interop.PowerPoint.Presentation).Name.ToLower & Resources.GetBaseStringValue("AppExt") = Resources.GetStringValue("File_DestinationName_1").ToLower Then
                    Trace.TraceInformation("Retour : ok")
                    FinTrace(Me.GetType().ToString(), "SlideShowOK", "Retour : ok")
                    ' The window is read again from the collection by the same index rather than
                    ' from the Presentation object used in the test.
                    Return My.Component.ApplicationManager.Application.SlideShowWindows.Item(index)
                End If
            Next index

            FinTrace(Me.GetType().ToString(), "SlideShowOK", "Retour : Nothing")
            Return Nothing

        Catch loEx As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "SlideShowOK")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsParagraphsCorrect", ex)
            loEx.ErrorNumber = enuExceptionNumber.AU2x6117_SlideShowOK_Error
            Trace.TraceError("Error : " & loEx.ToString)
            FinTrace(Me.GetType().ToString(), "SlideShowOK")
            Throw loEx
        End Try

    End Function

#End Region

    ''' <summary>
    ''' The values run on one by one from the first, so PreInit is 22492505, Init is 22492506, and
    ''' so on up to SlideShowOK at 22492511. Inserting a member in the middle shifts every number
    ''' after it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6117_PreInit_Error = 22492505
        AU2x6117_Init_Error
        AU2x6117_InitComplete_Error
        AU2x6117_PreTest_Error
        AU2x6117_Test_Error
        AU2x6117_TestComplete_Error
        AU2x6117_SlideShowOK_Error
    End Enum

End Class
