' Grades one PowerPoint exercise through the plugin's fixed lifecycle: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the host application and saves the
' user's settings. Init copies the exercise file into the working and template folders and opens
' the working copy. InitComplete saves that copy and records its last write time, and Test later
' compares the submitted .potx template against that time. TestComplete closes every file involved
' and restores the saved settings. Three fields carry state between phases: userParameters (set in
' PreInit, used until TestComplete), presentation (Init to TestComplete) and fileProgramSaveDate
' (InitComplete to Test), so the phases must run in that order.
Imports System.IO
Imports Microsoft.Office.Interop

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Win32Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports System.Runtime.InteropServices
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1


''' <summary>
''' Each override follows the same pattern: it wraps its steps in DebutTrace/FinTrace and stops at
''' the first ReadyState that is not Ok, returning that state. A WindowsApplicationException is
''' rethrown unchanged. Any other exception is wrapped with the phase's own enuExceptionNumber.
''' </summary>
Friend Class AU2x8601
    Inherits AssignedUnitModel

#Region " Constructeur "
    Public Sub New()
        MyBase.New()
        ' The presentation is set in Init, read in InitComplete, and cleared again in
        ' TestComplete.
        Me.presentation = Nothing
    End Sub
#End Region

#Region " Champs globaux "
    ''' <summary>
    ''' Captured by SaveParamApplication in PreInit and handed to Init and TestComplete for saving
    ''' and restoring. It stays Nothing if PreInit returned before reaching that call.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    Private presentation As Presentation
    ''' <summary>
    ''' This is the last write time of the working file, taken just after the save in InitComplete.
    ''' If InitComplete never ran, it keeps the DateTime default (MinValue), so Test's date check
    ''' would accept any existing template.
    ''' </summary>
    Private fileProgramSaveDate As DateTime
#End Region

#Region " Variables "
    ''' <summary>
    ''' Each phase's catch-all sets its own consecutive code, so a wrapped error shows which phase
    ''' failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8601_preinit_error = 74532083
        AU2x8601_init_error = 74532084
        AU2x8601_initcomplete_error = 74532085
        AU2x8601_pretest_error = 74532086
        AU2x8601_test_error = 74532087
        AU2x8601_testcomplete_error = 74532088
    End Enum
#End Region

#Region " Overridable properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Because this is declared Shadows, only calls made through this class's type reach this
    ''' accessor over pioPaths. Calls through a base-typed reference resolve to the base member.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " Overridable Methods "

#Region " PreInit "
    ''' <summary>
    ''' Steps run in a fixed order: installation check, open-dialog check, common tasks, saving the
    ''' application settings, then final tasks. Only when every check returns Ok is the base PreInit
    ''' result returned.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim objReadyState As ReadyState

            objReadyState = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)
            If objReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objReadyState
            End If

            objReadyState = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
            If objReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objReadyState
            End If

            ' The application process name is passed so the common tasks act on the host
            ' application's process.
            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources, Me.Paths, Nothing)
            ' Settings are captured here, before Init opens or changes anything, so TestComplete
            ' can restore the user's original state.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)

            objReadyState = My.Component.PreInit.FinalTasks(MyBase.Resources)
            If objReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objReadyState
            End If

        Catch objWindowsApplicationException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw keeps the original stack trace and avoids wrapping an exception that
            ' already carries an error number.
            Throw

        Catch objException As Exception
            ' The original exception is kept as the inner exception, and the message names the
            ' concrete class.
            Dim objWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), objException)

            objWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x8601_preinit_error

            Trace.TraceError("Error : " & objWindowsApplicationException2.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw objWindowsApplicationException2
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' This is reached only when all three ReadyState checks were Ok.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' The same source file name is copied twice, once into the working folder and once into the
    ''' template folder. The two copies differ only in destination and in the Boolean flag passed to
    ''' FileSystem.FileCopy. The working copy is then opened and its window maximized.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear it on every exit.
        Dim objFileInfos As FileInfos

        Try

            Dim objReadyState As ReadyState

            objReadyState = My.Component.Init.CommonTasks(MyBase.Resources, Me.Paths)
            If objReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return objReadyState
            End If

            ' The default indexed Paths(Resources) gives the working destination folder, and
            ' TemplateFolder(Resources) gives the folder that Test later searches.
            Dim objFolderInfos As New FolderInfos With {
                .SourceFolder = Me.Paths.SourceFilePath,
                .DestinationFolder = Me.Paths(MyBase.Resources)
            }

            objFileInfos = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"),
                                         MyBase.Resources.GetStringValue("File_DestinationName_1"))

            objFolderInfos.FileInfosList.Add(objFileInfos)
            FileSystem.FileCopy(objFolderInfos, False)

            Dim objFolderInfos2 As New FolderInfos With {
                .SourceFolder = Me.Paths.SourceFilePath,
                .DestinationFolder = Me.Paths.TemplateFolder(MyBase.Resources)
            }

            objFileInfos = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"),
                                         MyBase.Resources.GetStringValue("File_DestinationName_1"))

            objFolderInfos2.FileInfosList.Add(objFileInfos)
            FileSystem.FileCopy(objFolderInfos2, True)

            My.Component.ApplicationManager.Application.Activate()

            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", MyBase.Resources, Me.Paths)
            ' openFile can return Nothing. In that case the window is left alone, but
            ' InitComplete's FullName access then fails and is reported as
            ' AU2x8601_initcomplete_error.
            If Me.presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Presentation-level settings are saved here and restored by RestoreParamPresentation
            ' in TestComplete.
            My.Component.Init.SaveParamPresentation(Me.userParameters)
            My.Component.Init.FinalTasks(MyBase.Resources, Me.Paths, Me.userParameters)

        Catch objWindowsApplicationException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch objException As Exception
            Dim objWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), objException)

            objWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x8601_init_error

            Trace.TraceError("Error : " & objWindowsApplicationException2.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw objWindowsApplicationException2

        Finally
            ' Runs on every exit, including the early Return and rethrows.
            objFileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' The opened presentation is prepared, shown in normal view on slide 1, and saved. The file's
    ''' resulting timestamp becomes the baseline for Test.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            My.Component.InitComplete.CommonTasks(Me.presentation)
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            ' This runs the built-in Save ribbon command, so the timestamp read next reflects this
            ' save. Any later save of the template must be newer than it.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            If Me.presentation.FullName.ToLower.StartsWith("http") Then
                fileProgramSaveDate = File.GetLastWriteTime(Paths.encodePath(Paths.formatLocalSkyDrivePath(Me.presentation.FullName, MyBase.Resources, "")))
            Else
                fileProgramSaveDate = File.GetLastWriteTime(Me.presentation.FullName)
            End If

            Dim objReadyState As ReadyState

            objReadyState = My.Component.InitComplete.FinalTasks(MyBase.Resources, Me.Paths)
            If objReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return objReadyState
            End If

        Catch objWindowsApplicationException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch objException As Exception
            Dim objWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), objException)

            objWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x8601_initcomplete_error

            Trace.TraceError("Error : " & objWindowsApplicationException2.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw objWindowsApplicationException2
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Between the two ReadyState checks, the host application is activated with a False argument.
    ''' The base PreTest result is returned only if both checks are Ok.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim objReadyState As ReadyState

            objReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If objReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            objReadyState = My.Component.PreTest.FinalTasks(MyBase.Resources)
            If objReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

        Catch objWindowsApplicationException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch objException As Exception
            Dim objWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), objException)

            objWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x8601_pretest_error

            Trace.TraceError("Error : " & objWindowsApplicationException2.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw objWindowsApplicationException2
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"
    ''' <summary>
    ''' Scores the submission, 0 or 100, by setting result.Score and result.Message. A failed check
    ''' is a grading outcome, not an error, so every scored path returns an Ok ReadyState. Only
    ''' exceptions escape as errors.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim FileNameWithPotPattern As String = String.Empty
        Dim FileNameWithPotxPattern As String = String.Empty
        Dim FileNameWithPotmPattern As String = String.Empty
        Dim objPresentation As Presentation = Nothing
        Dim bolisAlreadyOpen As Boolean = False
        Dim objTag As New Tag

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' result is ByRef and replaced with a new object, so the caller never sees values from an
        ' earlier run.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            ' All three candidates share the template folder and the File_DestinationName_3 base
            ' name. For a base name "X", the paths are X.potx, X.pot and X.potm.
            FileNameWithPotxPattern = IO.Path.Combine(Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_3") & ".potx")
            FileNameWithPotPattern = IO.Path.Combine(Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_3") & ".pot")
            FileNameWithPotmPattern = IO.Path.Combine(Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_3") & ".potm")

            If Not File.Exists(FileNameWithPotxPattern) Then  ' if file with pot extension exist, it's not the right type of file
                ' With no .potx present, a .pot or .potm under the same name gives
                ' Html_Response_B. Neither gives Html_Response_SRF.
                If File.Exists(FileNameWithPotPattern) Or File.Exists(FileNameWithPotmPattern) Then
                    result.Score = 0
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                    Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B") 'fichier mal enregistré
                    Return New ReadyState(ReadyState.enuReadyState.Ok)
                Else
                    result.Score = 0
                    result.Message = MyBase.Resources.GetStringValue("Html_Response_SRF")
                    Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF") ' fichier Source non trouvé
                    Return New ReadyState(ReadyState.enuReadyState.Ok)
                End If
            End If


            ' We check if file is open
            For i = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                ' The comparison is case-insensitive on the full path, so a file with the same
                ' name open from another folder is not reused. The Presentations collection is
                ' indexed from 1.
                If My.Component.ApplicationManager.Application.Presentations.Item(i).FullName.ToLower = FileNameWithPotxPattern.ToLower Then
                    objPresentation = My.Component.ApplicationManager.Application.Presentations.Item(i)
                    bolisAlreadyOpen = True
                    Exit For
                End If
            Next

            ' if not we open it
            If Not bolisAlreadyOpen Then
                ' The arguments are ReadOnly = true, Untitled = false and WithWindow = true, so
                ' the check reads the file without modifying it.
                objPresentation = My.Component.ApplicationManager.Application.Presentations.Open(FileNameWithPotxPattern.ToString, MsoTriState.msoTrue, MsoTriState.msoFalse, MsoTriState.msoTrue)
            End If

            ' A template last written at or before the InitComplete save was not saved during the
            ' exercise. For example, with a baseline of 10:00:00, a file written at 09:59:30 gets
            ' Html_Response_C, while one written at 10:05:00 goes on to the slide checks.
            If File.GetLastWriteTime(FileNameWithPotxPattern) <= fileProgramSaveDate Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C") ' fichier enregistré dans la période d'édition
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' "#1" in the message is replaced by the actual count, so a template with 3 slides
            ' gets "3" in its text.
            If objPresentation.Slides.Count <> 1 Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_D").Replace("#1", objPresentation.Slides.Count.ToString)
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D") ' Nombre de diapositives non conforme
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' The single slide must carry this tag. A correct count with a different slide
            ' gets the same response as a wrong count, "#1" replaced by that count too.
            If Not objTag.CheckTag(objPresentation.Slides.Item(1), "JALRALOR1") Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_D").Replace("#1", objPresentation.Slides.Count.ToString)
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D") ' Nombre de diapositives non conforme
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If


            ' The success message comes from Resources.HtmlWellDone rather than GetStringValue,
            ' and this is the only path that sets a score of 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch objWindowsApplicationException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch objException As Exception
            Dim objWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), objException)

            objWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x8601_test_error

            Trace.TraceError("Error : " & objWindowsApplicationException2.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw objWindowsApplicationException2

        Finally
            ' Because Finally also runs after each early Return, a presentation opened by Test is
            ' closed on every outcome. One the user already had open is left open.
            If objPresentation IsNot Nothing And bolisAlreadyOpen = False Then
                objPresentation.Close()
            End If
            objTag = Nothing
            objPresentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' This is reached only after the full-score path. Every other outcome has already
        ' returned.
        Return New ReadyState(ReadyState.enuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' If CommonTasks is not Ok, only the application settings are restored before returning. The
    ''' presentation settings, the named-file closes and the final tasks are skipped on that path.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' 1. On ferme toutes les applications si elles n'ont pas été fermées par le client
            ' 2. On supprimes les préférences dans le registre ainsi que les blocages de fenetre
            ' 3. On ferme tout fichier incluant dans son nom le nom du nom du fichier à enregistrer
            ' 4. On ferme le fichier en cours d'exploitation
            ' 5. On ferme tous les autres fichiers
            ' 6. On supprimes les préférences dans le registre ainsi que les blocages de fenetre
            ' 7. On ferme tout fichier dans le dossier Jalralor
            ' 8. On ferme PowerPoint si la présentation est invisible

            Dim objReadyState As ReadyState

            ' A None state gets one more check. If the folder sweep also fails, that sweep's state
            ' is returned instead of CommonTasks' state.
            objReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If objReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then

                ' on test si le programme du stagiaire a été enregistré sous le bon nom et donc affiché dans l'onglet fichiers ouverts du poste stagiaire
                If objReadyState.ReadyState = ReadyState.enuReadyState.None Then

                    ' on test si le programme du stagiaire est toujours présent dans le poste stagiaire, s'il a été effacer ou enregistrer dans un autre dossier 
                    ' ou même sous un autre nom, le test n'est pas validé
                    Dim objReadyState2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)

                    If objReadyState2.ReadyState <> ReadyState.enuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return objReadyState2
                    End If
                End If

                ' This is reached for any other non-Ok state, or for None when the folder sweep
                ' succeeded. Either way, CommonTasks' own state is returned.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState

            End If
            ' Presentation settings are restored while the files are still open, before the
            ' closing steps below.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            ' Files whose name contains File_DestinationName_3 are closed first, then the working
            ' file selected by index 3, then all remaining files.
            My.Component.TestComplete.CloseAllFilesWithName(MyBase.Resources.GetStringValue("File_DestinationName_3"))
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 3)

            objReadyState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            If objReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            ' Application settings are restored after the other files are closed and before the
            ' folder sweep, so the early return at 431 happens with settings already restored.
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
            If objReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            ' The field is cleared before the application is possibly quit, and the Finally block
            ' clears it again on every exit path.
            Me.presentation = Nothing

            ' Per its name, this quits the application when the presentation is hidden, which
            ' matches step 8 of the list above.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            objReadyState = My.Component.TestComplete.FinalTasks(MyBase.Resources, Me.Paths)
            If objReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

        Catch objWindowsApplicationException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch objException As Exception
            Dim objWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), objException)

            objWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x8601_testcomplete_error

            Trace.TraceError("Error : " & objWindowsApplicationException2.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw objWindowsApplicationException2

        Finally
            Me.presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' This is reached only when every ReadyState check in the Ok path passed.
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
