' Grades a Word exercise on a theme file by preparing a working copy of a source document,
' checking that the session is ready, then loading the saved theme into a hidden scratch document
' and comparing its colors and fonts with fixed expected values. PreInit saves the user parameters
' into savedUserParameters, which Init and TestComplete later read. Init opens the working copy
' into document, which PreTest then inspects. Each phase rethrows WindowsApplicationException
' unchanged and wraps any other exception with its own error number. A phase returns the first
' non-Ok state it meets; when every step succeeds, it hands off to the base class.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports  TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Imports AUTheme = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports AUWord = TelbeFen.Mediaplus.Components.Office.V2016.Word

Partial Friend Class AU3x8408
  Inherits AssignedUnitModel


#Region "Fields"

  ''' <summary>
  ''' Filled by SaveUserParameters in PreInit, then passed to SaveParamDocument in Init and to both
  ''' restore calls in TestComplete; it stays Nothing if PreInit returned early.
  ''' </summary>
  Private savedUserParameters As Tools.UserParameters
  ''' <summary>
  ''' Working copy opened in Init and checked in PreTest; Test's Finally drops this reference
  ''' without closing the document.
  ''' </summary>
  Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region


#Region "Constructor"


#End Region


#Region "Properties"

  Public Overrides ReadOnly Property Guid As Guid
    Get
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Reads and writes the inherited pioPaths field, casting it to Component.Paths on every read;
  ''' CType throws InvalidCastException if pioPaths holds an incompatible type.
  ''' </summary>
  Protected Property Paths As Component.Paths
    Get
      Return CType(pioPaths, Component.Paths)
    End Get
    Set(value As Component.Paths)
      pioPaths = value
    End Set
  End Property
#End Region


#Region "Methods"

  ''' <summary>
  ''' Validates the application first and returns that state as is when it is not Ok, so the folder
  ''' is not emptied and no parameters are saved; otherwise it empties the Paths(Resources, False)
  ''' folder, runs the common tasks and saves the user parameters.
  ''' </summary>
  Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
    Try

      ' Assigning to the function name lets the early exit below return the validation state
      ' directly.
      PreInit = My.Component.PreInit.IsValidApplication(Resources)
      If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return PreInit
      End If

      ' Nettoyer le dossier
      FileSystem.EmptyTheFolder(Paths(Resources, False))

      My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)
      ' Must run before Init and TestComplete, since both read savedUserParameters.
      savedUserParameters = My.Component.PreInit.SaveUserParameters(Resources)


    Catch ex As WindowsApplicationException
      ' An exception already of the plugin type keeps its own error number; any other exception is
      ' wrapped below with this phase's number.
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw

    Catch ex As Exception
      Dim jalralorException As New WindowsApplicationException( _
        "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
      jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU3x8408_PreInit_Error)
      Trace.TraceError("Error : " & ex.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw jalralorException
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

    Return MyBase.PreInit()

  End Function


  ''' <summary>
  ''' Copies the source file from SourceFilePath into the session working folder under the
  ''' destination name, opens that copy in Word, then sets the initial view, records the document
  ''' parameters and runs the final tasks.
  ''' </summary>
  Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
    Dim fileInfo As FileInfos
    Try
      ' Copie du fichier sources dans le dossier de la session
      Dim folderInfo As New FolderInfos() With { _
        .SourceFolder = Paths.SourceFilePath, _
        .DestinationFolder = Paths.WorkingFolder(Resources)}
      ' The source and destination names both come from resource strings, and the file is added as
      ' the only entry of folderInfo before FileCopy runs.
      fileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), _
      Resources.GetStringValue("File_DestinationName_1"))
      folderInfo.FileInfosList.Add(fileInfo)
      FileSystem.FileCopy(folderInfo)

      ' Ouvrir le document cible
      document = My.Component.ApplicationManager.Application.Documents.Open( _
                      Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
      ' Makes the copy the active document, which PreTest later requires through IsDocumentActive.
      document.Activate()

      My.Component.Init.ManageInitialView(Paths)

      ' Sauvegarde des options de paramètre de document
      My.Component.Init.SaveParamDocument(savedUserParameters)

      My.Component.Init.FinalTasks(Resources, Paths)

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw

    Catch ex As Exception
      Dim jalralorException As New WindowsApplicationException( _
          "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
      jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU3x8408_Init_Error)
      Trace.TraceError("Error : " & jalralorException.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw jalralorException

    Finally
      ' Runs on both success and failure, so the local entry is released either way.
      fileInfo = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    Return MyBase.Init()

  End Function


  ''' <summary>
  ''' Deletes any theme file already present at the expected path, so Test can only find a file
  ''' written after this point.
  ''' </summary>
  Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
    Dim themesPath As String = String.Empty
    Dim themeName As String = String.Empty
    Dim themeFullName As String = String.Empty
    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

    Try
      themesPath = Paths.FullThemesPath(Resources) & "\" & Resources.GetStringValue("Var_ThemeFile")
      If IO.File.Exists(themesPath) Then
        ' Resetting the attributes first lets File.Delete succeed on a read-only file, which it
        ' otherwise refuses with UnauthorizedAccessException.
        IO.File.SetAttributes(themesPath, IO.FileAttributes.Normal)
        IO.File.Delete(themesPath)
      End If

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw

    Catch ex As Exception
      Dim jalralorException As New WindowsApplicationException( _
        "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
      jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU3x8408_InitComplete_Error)
      Trace.TraceError("Error : " & jalralorException.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw jalralorException
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

    Return MyBase.InitComplete()

  End Function


  ''' <summary>
  ''' Runs a chain of readiness checks and returns the first non-Ok state: common tasks, locating
  ''' the working document, its active state, the view mode, and the presence of the e01 bookmark.
  ''' </summary>
  Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

    Try
      PreTest = My.Component.PreTest.CommonTasks(Resources, False)
      If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return PreTest
      End If

      ' Word is brought forward before the document checks that follow.
      My.Component.ApplicationManager.Activate()

      'On récupère le handle du document à contrôler
      PreTest = My.Component.PreTest.GetDocument( _
                Resources, _
                document, _
                Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), _
                Paths)

      ' GetDocument receives the working file path and Paths so it can find the document that Init
      ' opened.
      If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return PreTest
      End If

      'On vérifie qu'il est actif
      PreTest = My.Component.PreTest.IsDocumentActive(Resources, document)
      If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return PreTest
      End If

      '******************************************************************
      '* Le document doit être affiché dans le mode Lecture plein écran *
      '******************************************************************
      PreTest = My.Component.PreTest.ViewIncorrect(Resources)
      If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return PreTest
      End If

      ' Vérifier la présence des signets 
      PreTest = My.Component.PreTest.BookmarkExists(Resources, document, {"e01"})
      ' Only one bookmark name is passed in the array, so this check covers e01 alone.
      If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return PreTest
      End If

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw

    Catch ex As Exception
      Dim jalralorException As New WindowsApplicationException( _
        "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
      jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU3x8408_PreTest_Error)
      Trace.TraceError("Error " & jalralorException.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw jalralorException

    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

    Return MyBase.PreTest()

  End Function


  ''' <summary>
  ''' Scores 0 or 100 and always returns an Ok state for a graded outcome, so only exceptions make
  ''' the phase fail. The checks run in priority order: missing file (SRF), theme that cannot be
  ''' applied (B), wrong colors (C), then wrong major or minor fonts (D).
  ''' </summary>
  Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
    Dim officeThemeTool As OfficeTheme = New OfficeTheme
    Dim themesPath As String = String.Empty
    Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
    Dim vTabEvalComponents() As Boolean = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

    ' A new Result replaces whatever the caller passed, before any check runs.
    result = New Client.Plugin.Interfaces.AssignedUnit.Result

    Try
      ' Vérification de la présence du fichier de thèmes
      themesPath = Paths.FullThemesPath(Resources) & "\" & Resources.GetStringValue("Var_ThemeFile")
      ' InitComplete removed any earlier file at this path, so its absence means no theme was
      ' saved during the activity.
      If Not IO.File.Exists(themesPath) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_SRF")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

      End If

      ' The fourth argument of Documents.Add is Visible, so the theme is applied to a hidden blank
      ' document and the student's document is left untouched.
      oDoc = My.Component.ApplicationManager.Application.Documents.Add(, , , False)
      Try
        ' ApplyDocumentTheme raises COMException when the file cannot be loaded as a theme; that
        ' case closes the scratch document without saving and grades the attempt B.
        oDoc.ApplyDocumentTheme(themesPath)
      Catch comException As System.Runtime.InteropServices.COMException
        oDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End Try

      ' The theme is read before the scratch document closes, because DocumentTheme belongs to
      ' that document.
      vTabEvalComponents = IsThemeCorrectlyModified(oDoc.DocumentTheme)
      oDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)

      ' Colors are checked first, so a file with wrong colors and wrong fonts receives message C,
      ' not D.
      If Not vTabEvalComponents(0) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_C")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' A mismatch in either the major or the minor font list gives the same D message.
      If Not vTabEvalComponents(1) Or Not vTabEvalComponents(2) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_D")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      'Tout est ok
      result.Score = 100
      ' Reached only when all three flags are True.
      result.Message = Resources.HtmlWellDone

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw

    Catch ex As Exception
      Dim jalralorException As New WindowsApplicationException( _
      "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
      jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU3x8408_Test_Error)
      Trace.TraceError("Error : " & jalralorException.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw jalralorException

    Finally
      ' Finally also runs on each early Return above, so after any Test call both references are
      ' Nothing.
      document = Nothing
      oDoc = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

  End Function

  ''' <summary>
  ''' Runs the common tasks; on success it restores document parameters, closes the working file and
  ''' other files, restores user parameters, clears the session folders and runs final tasks,
  ''' stopping at the first non-Ok state.
  ''' </summary>
  Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

    Try
      TestComplete = My.Component.TestComplete.CommonTasks(Resources, False)
      If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        ' For example, if CommonTasks returns None and the folder cleanup returns Ok, the None
        ' state is returned; if the cleanup fails, its state is returned instead. Any other non-Ok
        ' state returns without cleanup.
        If TestComplete.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
          Dim closeState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                         Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
          If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return closeState
          End If
        End If
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Return TestComplete
      End If

      'Remise en l'état initial des options de paramètre du document 
      My.Component.TestComplete.RestoreParamDocument(savedUserParameters)

      'Fermer les documents ouverts lors de l'activité
      My.Component.TestComplete.CloseWorkingFile(Resources, 1)
      ' Only CloseOtherFiles is checked here; the result of CloseWorkingFile is not looked at.
      TestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
      If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return TestComplete
      End If

      ' Reverses SaveUserParameters from PreInit and runs only after the working files have been
      ' closed.
      My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

      'Effacer tous les fichiers du répertoire de la leçon
      TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
      Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
      If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return TestComplete
      End If

      'Tâches finales
      TestComplete = My.Component.TestComplete.FinalTasks(Resources)
      If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return TestComplete
      End If

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw

    Catch ex As Exception
      Dim jalralorException As New WindowsApplicationException( _
          "Une erreur est survenue durant la phase du testcomplete de la classe : " _
          & Me.GetType.ToString, ex)
      jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU3x8408_TestComplete_Error)
      Trace.TraceError("Error : " & jalralorException.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw jalralorException
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

    Return MyBase.TestComplete()

  End Function

#End Region


#Region "Methodes privées"

  ''' <summary>
  ''' Returns three flags: index 0 for the twelve scheme colors, 1 for the major fonts, 2 for the
  ''' minor fonts. Each flag starts True, and any single mismatch sets it False. The loops do not
  ''' stop early, so every slot is compared.
  ''' </summary>
  Private Function IsThemeCorrectlyModified(ByVal theme As Microsoft.Office.Core.OfficeTheme) As Boolean()
    ' Expected RGB integers for the twelve color scheme slots in order; slot i is compared with
    ' element i - 1.
    Dim vTabCouleurs() As Integer = New Integer() _
      {0, 16777215, 5332805, 13426658, 3722137, 3646819, 7317303, 10731844, 13611854, 16368465, 556014, 2980759}
    Dim vTabEvalComponents() As Boolean
    ' Expected names for the three font language slots; the major and minor font loops both
    ' compare against this same list.
    Dim vTabPoliceTheme() As String = New String() {"Georgia", String.Empty, String.Empty}

    TraceHelp.DebutTrace(Me.GetType.ToString, "IsThemeCorrectlyModified")

    ' ReDim with upper bound 2 gives three elements, indices 0 to 2.
    ReDim vTabEvalComponents(2)

    vTabEvalComponents(0) = True
    vTabEvalComponents(1) = True
    vTabEvalComponents(2) = True

    Try
      'theme.ThemeColorScheme
      For i As Integer = 1 To 12
        ' With i = 1, scheme slot 1 is compared with vTabCouleurs(0); once a flag is False, later
        ' matching slots do not set it back to True.
        If theme.ThemeColorScheme.Colors(CType(i, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB <> vTabCouleurs(i - 1) Then
          ' Logged once per mismatching slot, so several traces can appear for a single call.
          TraceHelp.FinTrace(Me.GetType.ToString, "IsThemeCorrectlyModified", "False")
          vTabEvalComponents(0) = False
        End If
      Next

      'theme.ThemeFontScheme.MajorFont
      For i As Integer = 1 To 3
        ' Slot i of the major font is compared by name with vTabPoliceTheme(i - 1); any difference
        ' clears flag 1.
        If theme.ThemeFontScheme.MajorFont.Item(CType(i, Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> vTabPoliceTheme(i - 1) Then
          TraceHelp.FinTrace(Me.GetType.ToString, "IsThemeCorrectlyModified", "False")
          vTabEvalComponents(1) = False
        End If
      Next

      'theme.ThemeFontScheme.MinorFont
      For i As Integer = 1 To 3
        ' Same comparison as the major font loop, but a mismatch clears flag 2.
        If theme.ThemeFontScheme.MinorFont.Item(CType(i, Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> vTabPoliceTheme(i - 1) Then
          TraceHelp.FinTrace(Me.GetType.ToString, "IsThemeCorrectlyModified", "False")
          vTabEvalComponents(2) = False
        End If
      Next

      TraceHelp.FinTrace(Me.GetType.ToString, "IsThemeCorrectlyModified", "vTabReturn")

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "IsThemeCorrectlyModified")
      Throw
    Catch ex As Exception
      Dim jalralorException As New WindowsApplicationException( _
      "Une erreur est survenue durant l'appel IsThemeCorrectlyModified de la classe : " & Me.GetType.ToString(), ex)
      jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU3x8408_IsThemeCorrectlyModified_Error)
      Trace.TraceError("Error : " & jalralorException.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString, "IsThemeCorrectlyModified")
      Throw jalralorException
    End Try

    ' Reached only when no exception was thrown, so callers never receive a partly filled array.
    Return vTabEvalComponents

  End Function

#End Region
End Class
