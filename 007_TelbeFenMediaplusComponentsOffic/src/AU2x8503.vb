''' <summary>
''' Drives one PowerPoint exercise through the plug-in lifecycle of PreInit, Init, InitComplete,
''' PreTest, Test and TestComplete, using helpers under My.Component for each phase. Init copies one
''' exercise file into the working folder and opens it into the presentation field. Test then checks
''' that a theme file exists in the themes folder and that the presentation's template name matches.
''' It then applies that theme file to a hidden scratch presentation and compares the resulting
''' colors and fonts through Theme. Fields carry state across the phases, so the host is expected to
''' call the phases in lifecycle order: userParameters comes from PreInit and is restored in
''' TestComplete, and presentation comes from Init and PreTest. Every phase returns the first non-Ok
''' ready state it meets, passes WindowsApplicationException through unchanged, and wraps any other
''' exception with that phase's error number.
''' </summary>
Friend Class AU2x8503
    Inherits AssignedUnitModel

#Region "Declaration des variables"

#End Region

#Region "Declaration des constantes"

#End Region

#Region "Declaration des enumérations"

    ''' <summary>
    ''' Enumérations
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Consecutive error codes, one per public phase and one for Theme; each phase's catch
        ''' block assigns its own code to the wrapping exception, so a logged ErrorNumber identifies
        ''' where the failure happened.
        ''' </summary>
        AU2x8503_preinit_error = 74531939
        AU2x8503_init_error = 74531940
        AU2x8503_initcomplete_error = 74531941
        AU2x8503_pretest_error = 74531942
        AU2x8503_test_error = 74531943
        AU2x8503_testcomplete_error = 74531944
        AU2x8503_theme_error = 74531945
    End Enum

#End Region

    ''' <summary>
    ''' Captured by PreInit through SaveParamApplication, then handed to Init's
    ''' SaveParamPresentation and FinalTasks and to every restore call in TestComplete; it stays
    ''' Nothing if PreInit returned early or threw before that point.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Rebuilt from the same two parts (Paths.Themes plus the Var_ThemeFile resource) in
    ''' InitComplete, Test and TestComplete rather than kept from a previous phase, so each phase
    ''' sees the current folder value.
    ''' </summary>
    Private themeFile As String

    ''' <summary>
    ''' The user's working presentation, set by Init from the opened destination file, passed to the
    ''' PreTest checks and read by Test for its template name; TestComplete clears it on every exit.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retourne le Guid de la classe
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid

        Get
            Return Nothing
        End Get

    End Property

#Region "Declaration des propriétés"

    ''' <summary>
    ''' Propriétés
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Reads and writes the inherited pioPaths field; CType raises an InvalidCastException
            ' on read if that field holds an object not convertible to Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes exposées de l'interface"

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim enuReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim cCommonTasksResult As My.Component.PreInit.AU101 = Nothing
        Dim sApplicationProcessName As String

        Try

            ' Each check returns its state immediately when it is not Ok, so later steps such as
            ' saving the application parameters never run for an absent application or an open
            ' dialog box.
            enuReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            sApplicationProcessName = Resources.ApplicationProcessName

            ' Uses the process name read from the resources just above, together with the
            ' resources and paths already prepared for this unit.
            My.Component.PreInit.CommonTasks(sApplicationProcessName, Resources, Paths, cCommonTasksResult)

            ' Must run before Init and TestComplete, which both rely on the parameters saved here.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            enuReadyState = My.Component.PreInit.FinalTasks(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

        Catch cApplicationException As Common.Exceptions.WindowsApplicationException
            ' Closes the trace before rethrowing, so every exit from the phase, normal or not, is
            ' paired with the DebutTrace call.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any exception that is not already a WindowsApplicationException is wrapped here with
            ' the original as inner exception, tagged with this phase's code, logged, then thrown.
            Dim cAppEx As Common.Exceptions.WindowsApplicationException
            cAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            cAppEx.ErrorNumber = enuExceptionNumber.AU2x8503_preinit_error
            Trace.TraceError("Error : " & cAppEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw cAppEx

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check above returned Ok; the base class then supplies the final
        ' ready state.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim enuReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim cFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim cFileInfos As Client.Plugin.Base.Component.FileInfos

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Failing common tasks stop Init before any file is copied or opened.
            enuReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return enuReadyState
            End If

            'création de cFolderInfos avec les chemins de fichiers source et destination
            cFolderInfos = New Client.Plugin.Base.Component.FolderInfos With
                  {.SourceFolder = Paths.SourceFilePath,
                   .DestinationFolder = Paths.WorkingFolder(Resources)}
            'ajout d'un fichier dans folderinfos
            cFileInfos = New Client.Plugin.Base.Component.FileInfos(
              Resources.GetStringValue("File_SourceName_1"),
              Resources.GetStringValue("File_DestinationName_1"))
            ' Exactly one source/destination name pair is registered, both read from resources;
            ' the destination name key is reused below to open the copied file.
            cFolderInfos.FileInfosList.Add(cFileInfos)
            'copie du fichier supplémentaire en cachant les fichiers destination
            Client.Plugin.Base.Component.FileSystem.FileCopy(cFolderInfos, False)

            'mise à jour de l'application
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture du fichier
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)

            ' The window is maximized only when a presentation was actually opened; otherwise the
            ' step is skipped without error.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch cApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim cAppEx As Common.Exceptions.WindowsApplicationException
            cAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            cAppEx.ErrorNumber = enuExceptionNumber.AU2x8503_init_error
            Trace.TraceError("Error : " & cAppEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw cAppEx
        Finally
            ' The Finally block drops the local file-info reference on every exit, including the
            ' early return and both rethrows.
            cFileInfos = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim enuReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Receives the presentation opened in Init; it is Nothing here if opening found
            ' nothing.
            My.Component.InitComplete.CommonTasks(presentation)

            ' Switches to normal view on slide 1 before the save that follows.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            themeFile = Paths.Themes(Resources) & "\" & Resources.GetStringValue("Var_ThemeFile")
            'on regarde si le fichier existe et si oui on le supprime
            If IO.File.Exists(themeFile) Then
                ' Attributes are reset to Normal first because File.Delete throws on a read-only
                ' file. Removing any leftover theme file means Test's existence check can only
                ' pass for a file written after this point.
                IO.File.SetAttributes(themeFile, IO.FileAttributes.Normal)
                IO.File.Delete(themeFile)
            End If

            ' Runs the ribbon's FileSave command on the active window, so it saves whichever
            ' presentation is active at that moment.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            enuReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return enuReadyState
            End If

        Catch cApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim cAppEx As Common.Exceptions.WindowsApplicationException
            cAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            cAppEx.ErrorNumber = enuExceptionNumber.AU2x8503_initcomplete_error
            Trace.TraceError("Error : " & cAppEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw cAppEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim enuReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Checks run in a fixed order, and the first non-Ok state is returned. GetPresentation
            ' must come before IsPresentationActive, TagOk and SlidesOk because those three read
            ' the presentation field.
            enuReadyState = My.Component.PreTest.CommonTasks(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            enuReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' The literal 5 is passed as-is to SlidesOk; its expected meaning is defined by that
            ' helper.
            enuReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreTest.FinalTasks(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

        Catch cApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim cAppEx As Common.Exceptions.WindowsApplicationException
            cAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            cAppEx.ErrorNumber = enuExceptionNumber.AU2x8503_pretest_error
            Trace.TraceError("Error : " & cAppEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw cAppEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' A failed check is reported through result with Score 0 and a resource message, while the
    ''' returned ready state stays Ok. Only exceptions signal a fault in the test itself, and Score
    ''' 100 is given only when all four checks pass.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Holds a scratch presentation created only to apply the theme file; the Finally block
        ' closes it if a path leaves it open.
        Dim appliedPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' Both flags start False and are passed ByRef to Theme, which may return before writing
        ' the font flag.
        Dim isColorSchemeOK As Boolean = False
        Dim isThemeFontSchemeOK As Boolean = False

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        'instanciation du paramètre result
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' Checks run in this order: theme file present, else Html_Response_SRF; template name
            ' equal ignoring case, else Html_Response_D; colors, else Html_Response_B; fonts, else
            ' Html_Response_C. If presentation is Nothing, reading TemplateName throws and the
            ' phase ends with the test error code.
            themeFile = Paths.Themes(Resources) & "\" & Resources.GetStringValue("Var_ThemeFile")

            'on vérifie que le fichier de thème créé existe bien
            If Not IO.File.Exists(themeFile) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'on verifie que le theme de la présentation est bien le bon
            If presentation.TemplateName.ToLower <> Resources.GetStringValue("Var_Template").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' msoFalse asks for a presentation without a window, so applying the theme never
            ' touches the user's open presentation.
            appliedPresentation = My.Component.ApplicationManager.Application.Presentations.Add(Microsoft.Office.Core.MsoTriState.msoFalse)
            appliedPresentation.ApplyTheme(themeFile)
            ' Reads the theme back from the slide master of the scratch presentation. For example,
            ' if all 12 colors match but a major font name differs, isColorSchemeOK is True,
            ' isThemeFontSchemeOK is False, and the result is Html_Response_C.
            Me.Theme(appliedPresentation.SlideMaster.Theme, isColorSchemeOK, isThemeFontSchemeOK)
            If Not isColorSchemeOK Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                ' Closing and clearing the reference before returning makes the Finally block's
                ' Nothing check skip a second Close.
                appliedPresentation.Close()
                appliedPresentation = Nothing
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            If Not isThemeFontSchemeOK Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                appliedPresentation.Close()
                appliedPresentation = Nothing
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            appliedPresentation.Close()
            appliedPresentation = Nothing

            ' Reached only when the file exists, the template matches and both schemes match.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch cApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim cAppEx As Common.Exceptions.WindowsApplicationException
            cAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            cAppEx.ErrorNumber = enuExceptionNumber.AU2x8503_test_error
            Trace.TraceError("Error : " & cAppEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw cAppEx
        Finally
            ' Closes the hidden presentation when no path above has closed it, then drops the
            ' local reference.
            If appliedPresentation IsNot Nothing Then
                appliedPresentation.Close()
            End If
            appliedPresentation = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim enuReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim enuCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' On a non-Ok state the application parameters are still restored before returning, so
            ' an early exit does not leave them as the exercise changed them.
            enuReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only when the returned state's value is 0 are the working folders emptied first.
                ' If that fails, the application parameters are restored and its state is
                ' returned.
                If enuReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    enuCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If enuCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return enuCloseReadyState
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            ' Deletes the theme file the user created, resetting attributes first for the same
            ' reason as in InitComplete, so it does not linger into a later run.
            themeFile = Paths.Themes(Resources) & "\" & Resources.GetStringValue("Var_ThemeFile")
            'on regarde si le fichier existe et si oui on le supprime
            If IO.File.Exists(themeFile) Then
                IO.File.SetAttributes(themeFile, IO.FileAttributes.Normal)
                IO.File.Delete(themeFile)
            End If

            ' Restoration happens in two steps: presentation parameters before the working file is
            ' closed, and application parameters only after the other files are closed
            ' successfully.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' Closes working file number 1, matching the single file pair copied in Init.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            enuReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Runs after the application parameters are restored; a non-Ok state here is returned
            ' before QuitAppForHiddenPresentation and FinalTasks.
            enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            enuReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

        Catch cApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim cAppEx As Common.Exceptions.WindowsApplicationException
            cAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            cAppEx.ErrorNumber = enuExceptionNumber.AU2x8503_testcomplete_error
            Trace.TraceError("Error : " & cAppEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw cAppEx
        Finally
            ' Clears the presentation reference on every exit, so a later run must open or fetch
            ' it again through Init or PreTest.
            presentation = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region


    ''' <summary>
    ''' Writes its results only through the two ByRef flags, returning at the first mismatch. A
    ''' color mismatch leaves the font flag untouched, and a major-font mismatch skips the
    ''' minor-font loop. Callers must therefore read isThemeFontSchemeOK only after isColorSchemeOK
    ''' is True.
    ''' </summary>
    Public Sub Theme(ByVal theme As Microsoft.Office.Core.OfficeTheme, ByRef isColorSchemeOK As Boolean, ByRef isThemeFontSchemeOK As Boolean)

        ' Twelve expected RGB values, compared in order against scheme slots 1 to 12.
        Dim colorScheme() As Integer = _
                {0, 16777215, 3160910, 13233915, 3056368, 5137573, 8424373, 7182531, 7640481, 2717121, 2039725, 3130623}

        ' Expected names for font-language indexes 1 to 3, compared with exact, case-sensitive
        ' string equality.
        Dim majorFonts() As String = {"Century Gothic", "", ""}
        Dim minorFonts() As String = {"Century Gothic", "", ""}

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Theme")

        Try

            For i As Integer = 0 To 11 Step 1

                ' The Office scheme index is one-based, so array position i is compared with slot
                ' i + 1; for example, colorScheme(0) is checked against slot 1 and colorScheme(11)
                ' against slot 12.
                If theme.ThemeColorScheme.Colors(CType(i + 1, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB <> colorScheme(i) Then
                    isColorSchemeOK = False
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Theme", "Couleurs Thème : false")
                    Return
                End If

            Next

            ' Set only after all 12 colors match.
            isColorSchemeOK = True

            For i As Integer = 0 To 2 Step 1

                ' Each index 1 to 3 of the major font is read by name and compared with majorFonts
                ' at position i.
                If theme.ThemeFontScheme.MajorFont.Item(CType(i + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> majorFonts(i) Then
                    isThemeFontSchemeOK = False
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Theme", "Polices Thème : false")
                    Return
                End If

            Next

            For i As Integer = 0 To 2 Step 1

                If theme.ThemeFontScheme.MinorFont.Item(CType(i + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> minorFonts(i) Then
                    isThemeFontSchemeOK = False
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Theme", "Polices Thème : false")
                    Return
                End If

            Next

            ' Reached only when all three major and all three minor names match.
            isThemeFontSchemeOK = True

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Theme", "Ok")

        Catch cApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Theme")
            Throw
        Catch ex As Exception
            Dim cAppEx As Common.Exceptions.WindowsApplicationException
            cAppEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isMedianTheme de la classe Tools", ex)
            cAppEx.ErrorNumber = enuExceptionNumber.AU2x8503_theme_error
            Trace.TraceError("Error : " & cAppEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Theme")
            Throw cAppEx
        End Try

    End Sub

End Class
