' Drives one PowerPoint exercise through the assigned-unit lifecycle: it copies a source
' presentation into the working folder, opens it, tags slide 4, then checks and grades the picture
' the user worked on. The phases share four fields. userParameters is saved in PreInit and
' restored in TestComplete, presentation is opened in Init, and returnPicture is located through
' tag in PreTest and read by Test, so Test needs PreInit, Init and PreTest to have run first on
' the same instance. Each phase hands a non-Ok ReadyState straight back to its caller and calls
' the base implementation only when every step passed. A WindowsApplicationException passes
' through unchanged, while any other exception is wrapped with the phase's own error number and
' traced.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports System.Runtime.InteropServices
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Core
Imports TelbeFen.Common
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint
''' <summary>
''' The slide index 4 is written literally in InitComplete, PreTest and Test, so moving the graded
''' picture to another slide means changing it in all three places.
''' </summary>
Friend Class AU2x6320
    Inherits AssignedUnitModel


    ''' <summary>
    ''' One error number per lifecycle phase, consecutive from PreInit to TestComplete; each catch
    ''' block sets the matching one on the wrapping exception, so a logged failure shows which phase
    ''' threw.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6320_PreInit_Error = 22492782
        AU2x6320_Init_Error = 22492783
        AU2x6320_InitComplete_Error = 22492784
        AU2x6320_PreTest_Error = 22492785
        AU2x6320_Test_Error = 22492786
        AU2x6320_TestComplete_Error = 22492787
    End Enum

#Region "Variables and Properties"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then handed to SaveParamPresentation and
    ''' FinalTasks in Init and to the restore calls in TestComplete; if PreInit returns early on one
    ''' of its first two checks, it is not refreshed.
    ''' </summary>
    Dim userParameters As UserParameters
    ''' <summary>
    ''' Set by tag.CheckPresentationShape in PreTest; Test uses its ShapeIndex to reach the graded
    ''' picture on slide 4.
    ''' </summary>
    Dim returnPicture As Tag.ShapeState
    ''' <summary>
    ''' Created with the instance and set to Nothing only at the end of a TestComplete that passes
    ''' every step.
    ''' </summary>
    Dim tag As New Tag
    ''' <summary>
    ''' Working copy opened in Init; InitComplete, PreTest and Test all act on it, and it stays
    ''' Nothing until Init reaches the Open call.
    ''' </summary>
    Dim presentation As PowerPointInterop.Presentation = Nothing

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Shadows the base Paths and reads and writes pioPaths directly; the indexed form
    ''' Paths(Resources) is the folder the source file is copied into, whose open files TestComplete
    ''' later closes together with the template folder.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' Checks in a fixed order that the application is installed and that no dialog box is open,
    ''' returning the first non-Ok state; only then do the common tasks run and the application
    ''' settings get captured into userParameters before FinalTasks.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim methodeName As String = Me.GetType.ToString()
        Tracehelp.DebutTrace(methodeName, "PreInit")
        Try
            Dim readyState As ReadyState
            readyState = My.Component.PreInit.IsApplicationInstalled(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "PreInit")
                Return readyState
            End If

            readyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "PreInit")
                Return readyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            readyState = My.Component.PreInit.FinalTasks(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "PreInit")
                Return readyState
            End If
        Catch expWin As WindowsApplicationException
            Tracehelp.FinTrace(methodeName, "PreInit")
            Throw
        Catch ex As Exception
            ' Any exception that is not already a WindowsApplicationException is wrapped here with
            ' the PreInit number and traced; every phase below repeats this pattern with its own
            ' number.
            Dim expwinapp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            expwinapp.ErrorNumber = enuExceptionNumber.AU2x6320_PreInit_Error
            Trace.TraceError("Error : " & expwinapp.ToString())
            Tracehelp.FinTrace(methodeName, "PreInit")
            Throw expwinapp
        End Try
        Tracehelp.FinTrace(methodeName, "PreInit")

        ' Reached only when every check returned Ok; the base PreInit then gives the final state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Prepares the working file: after the common checks it copies File_SourceName_1 from
    ''' SourceFilePath into Paths(Resources) under the name File_DestinationName_1, then opens that
    ''' copy in PowerPoint.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim methodeName As String = Me.GetType.ToString()
        Tracehelp.DebutTrace(methodeName, "Init")
        Try

            Dim readyState As ReadyState
            readyState = My.Component.Init.CommonTasks(Resources, Paths)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "Init")
                Return readyState
            End If

            Dim fileInfos As FileInfos
            Dim folderInfos As New FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(Resources)

            ' The destination name must match the one passed to WorkingFile for the Open call and
            ' to GetPresentation in PreTest, otherwise the file opened and checked is not the copy
            ' made here.
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            FileSystem.FileCopy(folderInfos, False)

            'activation de powerpoint
            My.Component.ApplicationManager.Application.Activate()

            'ouverture du fichier
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' Open is called not read-only, not untitled and with a window; the window is
            ' maximized only when Open handed back a presentation, and it is reached through
            ' ActiveWindow, which relies on the new window being the active one.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PowerPointInterop.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des Options de la présentation
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "Init")
                Return readyState
            End If
        Catch Ex As WindowsApplicationException
            Tracehelp.FinTrace(methodeName, "Init")
            Throw
        Catch ex As Exception
            Dim expwinapp As WindowsApplicationException
            expwinapp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            expwinapp.ErrorNumber = enuExceptionNumber.AU2x6320_Init_Error
            Trace.TraceError("Error : " & expwinapp.ToString())
            Tracehelp.FinTrace(methodeName, "Init")
            Throw expwinapp
        End Try
        Tracehelp.FinTrace(methodeName, "Init")

        ' Base Init runs only after the file has been copied and opened and its presentation
        ' options saved.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Tags the shapes of slide 4 in the active presentation, shows that slide in normal view and
    ''' saves, so the tags are in the working file on disk before FinalTasks runs.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim methodeName As String = Me.GetType.ToString()
        Tracehelp.DebutTrace(methodeName, "InitComplete")
        Try

            My.Component.InitComplete.CommonTasks(presentation)
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)
            My.Component.InitComplete.ActiveSlide(PowerPointInterop.PpViewType.ppViewNormal, 4, True)
            ' ExecuteMso with FileSave acts on the active presentation, as the ribbon Save command
            ' does, so the working copy must still be the active presentation at this point.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            Dim readyState As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "InitComplete")
                Return readyState
            End If
        Catch expWin As WindowsApplicationException
            Tracehelp.FinTrace(methodeName, "InitComplete")
            Throw
        Catch ex As Exception
            Dim expwinapp As WindowsApplicationException
            expwinapp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            expwinapp.ErrorNumber = enuExceptionNumber.AU2x6320_InitComplete_Error
            Trace.TraceError("Error : " & expwinapp.ToString())
            Tracehelp.FinTrace(methodeName, "InitComplete")
            Throw expwinapp
        End Try
        Tracehelp.FinTrace(methodeName, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Verifies that the user's presentation can be graded. Each check returns its state as soon as
    ''' it is not Ok, so later checks assume the earlier ones passed: SlidesOk with 4 runs only once
    ''' IsPresentationActive and TagOk have both returned Ok.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim methodeName As String = Me.GetType.ToString()
        Tracehelp.DebutTrace(methodeName, "PreTest")
        Try
            Dim readyState As Base.AssignedUnit.ReadyState

            readyState = My.Component.PreTest.CommonTasks(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "PreTest")
                Return readyState
            End If

            My.Component.ApplicationManager.Activate(False)

            'Récupération de la présentation de l'utilisateur
            'et synchronisation sur le fichier de travail
            readyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.TagOk(Resources, presentation)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "PreTest")
                Return readyState
            End If

            ' Reads ActivePresentation rather than the presentation field and relies on
            ' IsPresentationActive above for both to be the same file. The shape on slide 4
            ' carrying the Var_TagPicture tag is located here because IsFormDeleted and
            ' IsFormGrouped both take the result.
            returnPicture = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 4, Resources.GetStringValue("Var_TagPicture"), True)

            ' Slide index 1 and the located shape state are passed in; a non-Ok state from either
            ' form check ends PreTest before FinalTasks.
            readyState = My.Component.PreTest.IsFormDeleted(Resources, presentation, 1, returnPicture, Nothing)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsFormGrouped(Resources, presentation, 1, returnPicture)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.FinalTasks(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "PreTest")
                Return readyState
            End If
        Catch expWin As WindowsApplicationException
            Tracehelp.FinTrace(methodeName, "PreTest")
            Throw
        Catch ex As Exception
            Dim expwinapp As WindowsApplicationException
            expwinapp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            expwinapp.ErrorNumber = enuExceptionNumber.AU2x6320_PreTest_Error
            Trace.TraceError("Error : " & expwinapp.ToString())
            Tracehelp.FinTrace(methodeName, "PreTest")
            Throw expwinapp
        End Try
        Tracehelp.FinTrace(methodeName, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the picture found in PreTest by reading TransparencyColor of shape
    ''' returnPicture.ShapeIndex on slide 4 of the presentation field: two specific values score 0
    ''' with response A or B, and any other value scores 100. If presentation is Nothing, the first
    ''' access throws and is reported with the Test error number.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As Base.AssignedUnit.ReadyState
        Dim methodeName As String = Me.GetType.ToString()
        ' Integer.MinValue held as a Single, -2147483648, is the value the first check compares
        ' TransparencyColor against; being a power of two, it converts to Single without rounding.
        Dim value As Single = Integer.MinValue
        Tracehelp.DebutTrace(methodeName, "Test")
        ' result is replaced before the Try, so the caller gets a fresh Result even when the Try
        ' below throws.
        result = New Result
        Try
            'Test si image supprimée 
            If presentation.Slides(4).Shapes(returnPicture.ShapeIndex).PictureFormat.TransparencyColor = value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(methodeName, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Test si la couleur de transparence est à 0
            If presentation.Slides(4).Shapes(returnPicture.ShapeIndex).PictureFormat.TransparencyColor = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(methodeName, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' Both early exits also return Ok, so the caller tells the outcomes apart by Score and
            ' Message, not by the ReadyState.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch Ex As WindowsApplicationException
            Tracehelp.FinTrace(methodeName, "Test")
            Throw
        Catch ex As Exception
            Dim expwinapp As WindowsApplicationException
            expwinapp = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            expwinapp.ErrorNumber = enuExceptionNumber.AU2x6320_Test_Error
            Trace.TraceError("Error : " & expwinapp.ToString())
            Tracehelp.FinTrace(methodeName, "Test")
            Throw expwinapp
        End Try

        Tracehelp.FinTrace(methodeName, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores settings and closes files after grading. A non-Ok state from CommonTasks takes the
    ''' early branch, where only the application settings are restored. On the normal path, the
    ''' presentation options are restored before the working file at index 1 is closed, and the
    ''' application options only after CloseOtherFiles returns Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim methodeName As String = Me.GetType.ToString()
        Tracehelp.DebutTrace(methodeName, "TestComplete")
        Try
            Dim readyState As Base.AssignedUnit.ReadyState
            readyState = My.Component.TestComplete.CommonTasks(Resources)

            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'en cas de timeout, test impossible
                'on gere ici le timeout puisque lorsque l'on test si tout est fermé, on attend d'avoir assez de fichier
                'ouvert dans les fichiers de travail, alors que tout est potentiellement ouvert


                If (readyState.ReadyState = ReadyState.EnuReadyState.None) Then

                    ' On a timeout, all files in the working and template folders are closed. If
                    ' that succeeds, readyState is returned below, so
                    ' RestoreParamPresentation, CloseWorkingFile, QuitAppForHiddenPresentation,
                    ' FinalTasks and the base TestComplete are all skipped.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    ' If the forced close fails, its own state is returned instead of the timeout
                    ' state, after the application settings have been restored.
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(methodeName, "TestComplete")
                        Return closeState
                    End If


                End If

                ' Every non-Ok CommonTasks result that does not throw ends here or just above,
                ' with the application settings restored and the base TestComplete not called.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(methodeName, "TestComplete")
                Return readyState

            End If

            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' A failure here returns before RestoreParamApplication and before the folder cleanup
            ' below.
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "TestComplete")
                Return readyState
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'on referme tous les fichiers des dossiers de travail
            'on est sur de vider la memoire de basegencheck, mais cela bloque la main
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' QuitAppForHiddenPresentation and FinalTasks run only when this close returned Ok.
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "TestComplete")
                Return readyState
            End If
            ' on quitte l'appli si cela est voulu
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            readyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(methodeName, "TestComplete")
                Return readyState
            End If
        Catch expWin As WindowsApplicationException
            Tracehelp.FinTrace(methodeName, "TestComplete")
            Throw
        Catch ex As Exception
            Dim expwinapp As WindowsApplicationException
            expwinapp = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            expwinapp.ErrorNumber = enuExceptionNumber.AU2x6320_TestComplete_Error
            Trace.TraceError("Error : " & expwinapp.ToString())
            Tracehelp.FinTrace(methodeName, "TestComplete")
            Throw expwinapp
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        tag = Nothing
        returnPicture = Nothing
        Tracehelp.FinTrace(methodeName, "TestComplete")

        ' Base TestComplete is reached only on the path where every step returned Ok, after the
        ' three shared fields have been cleared.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
