' Runs one Word exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, and grades whether a theme file saved during the exercise has the expected colours
' and fonts. PreInit checks the application and saves the user parameters. Init copies the source
' file into the working folder and opens it in Word. InitComplete deletes any earlier theme file,
' so only a file produced afterwards can be graded. Test applies the theme to a hidden scratch
' document and scores it, and TestComplete restores parameters and closes files. Each phase
' rethrows a WindowsApplicationException unchanged and wraps any other exception in one carrying
' that phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.Component
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Word


#Region "AU3X6408"
Class AU3x6408
  Inherits AssignedUnitModel

#Region "Enumerations"
  ''' <summary>
  ''' Each phase's catch block puts the matching value into ErrorNumber, so a logged failure names
  ''' the phase in which it happened.
  ''' </summary>
  Friend Enum enuExceptionNumber
      AU3x6408_PreInit_Error = 22382059
      AU3x6408_Init_Error = 22382060
      AU3x6408_InitComplete_Error = 22382061
      AU3x6408_PreTest_Error = 22382062
      AU3x6408_Test_Error = 22382063
      AU3x6408_TestComplete_Error = 22382064
      AU3x6408_IsThemeCorrectlyModified_Error = 22372624
  End Enum
#End Region

#Region "New"
  ''' <summary>
  ''' Filled by PreInit, written into the document by Init through SaveParamDocument, and restored
  ''' twice by TestComplete. It stays Nothing if PreInit returns early with a non-Ok state.
  ''' </summary>
  Private savedUserParameters As Tools.UserParameters
  ''' <summary>
  ''' Opened by Init and handed to the PreTest checks. Test's Finally block sets it to Nothing, so
  ''' it no longer refers to the document after Test.
  ''' </summary>
  Private wordDocument As Document = Nothing
#End Region

#Region "Properties"

  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
      Return New Guid
    End Get
  End Property

  Protected Property Paths() As Paths
    Get
      ' CType throws InvalidCastException if the base field holds something other than a Paths
      ' instance.
      Return CType(pioPaths, Paths)
    End Get
    Set(ByVal value As Paths)
      pioPaths = value
    End Set
  End Property
#End Region

  Public Overrides Function PreInit() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
    Try
      ' Runs before anything is changed. A non-Ok state returns at once, so no folder is emptied
      ' and no parameters are saved.
      Dim vReadyState = My.Component.PreInit.IsValidApplication(Resources)
      If vReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return vReadyState
      End If
      FileSystem.EmptyTheFolder(Paths(Resources))
      My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
      ' Must run in PreInit, because Init and TestComplete both read this saved copy.
      savedUserParameters = My.Component.PreInit.SaveUserParameters(Resources)
    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw
    Catch ex As Exception
      ' Unlike the other phases, this one logs the inner exception rather than the wrapper.
      Dim wAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
      wAppEx.ErrorNumber = enuExceptionNumber.AU3x6408_PreInit_Error
      Trace.TraceError("Error : " + ex.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw wAppEx
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    Return MyBase.PreInit
  End Function

  Public Overrides Function Init() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
    Dim vFileInfos As FileInfos
    Dim vFolderInfos As FolderInfos
    Try
      Try
        ' Describes a single copy: the source file named by File_SourceName_1 goes into the
        ' working folder under the name File_DestinationName_1.
        vFolderInfos = New FolderInfos
        vFolderInfos.SourceFolder = Paths.SourceFilePath
        vFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

        vFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
        vFolderInfos.FileInfosList.Add(vFileInfos)
        FileSystem.FileCopy(vFolderInfos)

        ' Opens the copy, not the source, and uses the same path expression that PreTest later
        ' passes to GetDocument.
        wordDocument = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
        wordDocument.Activate()

        ' The initial view is set first, then the saved parameters are written to the document,
        ' then the final tasks run.
        My.Component.Init.ManageInitialView(Paths)
        My.Component.Init.SaveParamDocument(savedUserParameters)
        My.Component.Init.FinalTasks(Resources, Paths)
      Catch ex As WindowsApplicationException
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Throw
      Catch ex As Exception
        Dim wAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
        wAppEx.ErrorNumber = enuExceptionNumber.AU3x6408_Init_Error
        Trace.TraceError("Error : " + wAppEx.ToString)
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Throw wAppEx
      End Try
    Finally
      ' Runs on success and on failure, and only drops the local references.
      vFolderInfos = Nothing : vFileInfos = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    Return MyBase.Init
  End Function

  Public Overrides Function InitComplete() As ReadyState
    Dim sFullThemePath As String = String.Empty
    Dim sDocPath As String = String.Empty
    Dim w As String = String.Empty
    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
    Try
      ' Must stay identical to the path built in Test. Otherwise the file deleted here and the
      ' file graded there would differ.
      sFullThemePath = Paths.FullThemesPath(Resources) + "\" + Resources.GetStringValue("Var_ThemeFile")
      If (System.IO.File.Exists(sFullThemePath)) Then
        ' File.Delete fails on a read-only file, so the attributes are reset to Normal first.
        System.IO.File.SetAttributes(sFullThemePath, System.IO.FileAttributes.Normal)
        System.IO.File.Delete(sFullThemePath)
      End If
    Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw
    Catch ex As Exception
      Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU3x6408_InitComplete_Error
      Trace.TraceError("Error : " + wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw wae
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete
  End Function

  Public Overrides Function PreTest() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
    Try
      ' Each check returns its own non-Ok state as soon as it fails, so later checks run only when
      ' every earlier one passed.
      Dim vReadyState = My.Component.PreTest.CommonTasks(Resources, False)
      If vReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return vReadyState
      End If
      My.Component.ApplicationManager.Activate()

      ' Checks the document opened by Init against the working file path computed the same way as
      ' in Init.
      vReadyState = My.Component.PreTest.GetDocument(Resources, wordDocument, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
      If vReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return vReadyState
      End If

      vReadyState = My.Component.PreTest.IsDocumentActive(Resources, wordDocument)
      If vReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return vReadyState
      End If

      vReadyState = My.Component.PreTest.ViewIncorrect(Resources)
      If vReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return vReadyState
      End If

      ' The working document must contain the bookmark e01 before the test can run.
      vReadyState = My.Component.PreTest.BookmarkExists(Resources, wordDocument, "e01")
      If vReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return vReadyState
      End If

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw
    Catch ex As Exception
      Dim wAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
      wAppEx.ErrorNumber = enuExceptionNumber.AU3x6408_PreTest_Error
      Trace.TraceError("Error " + wAppEx.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw wAppEx
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
    Return MyBase.PreTest
  End Function

  Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
    Dim docTheme As New Tools.OfficeTheme
    Dim sFullThemePath As String = String.Empty
    Dim oDocument As Document = Nothing
    Dim vTabCorrectlyModified() As Boolean = Nothing
    TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
    ' A fresh Result is assigned to the ByRef argument before anything else, so every early return
    ' sets Score and Message on a new object.
    result = New Interfaces.AssignedUnit.Result()
    Try
      sFullThemePath = Paths.FullThemesPath(Resources) + "\" + Resources.GetStringValue("Var_ThemeFile")
      ' InitComplete deleted any earlier file, so a missing file means no theme was saved during
      ' the exercise. That case scores 0 with message A.
      If Not (System.IO.File.Exists(sFullThemePath)) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_A")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
        Return New ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If
      ' The fourth argument makes the scratch document invisible, and the theme is applied there
      ' so the working document is not modified.
      oDocument = My.Component.ApplicationManager.Application.Documents.Add(, , , False)
      Try
        ' Word raises a COMException when it cannot apply the file as a theme. The scratch
        ' document is closed without saving before message B is returned.
        oDocument.ApplyDocumentTheme(sFullThemePath)
      Catch ex As System.Runtime.InteropServices.COMException
        oDocument.Close(WdSaveOptions.wdDoNotSaveChanges)
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
        Return New ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End Try
      ' The results are read from the theme before the scratch document is closed, because the
      ' checks below only use the returned flags.
      vTabCorrectlyModified = Me.IsThemeCorrectlyModified(oDocument.DocumentTheme)
      oDocument.Close(WdSaveOptions.wdDoNotSaveChanges)

      ' The colour result is checked first. With wrong colours, message C is returned whatever the
      ' fonts are.
      If vTabCorrectlyModified(0) = False Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_C")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
        Return New ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If
      'vTabCorrectlyModified(1) = modification de la Police Pour les titres
      'vTabCorrectlyModified(2) = modification de la Police Pour le corps
      If vTabCorrectlyModified(1) = False Or vTabCorrectlyModified(2) = False Then
        ' A mismatch in either font gives message D. For example, correct heading fonts with a
        ' wrong body font still scores 0.
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_D")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
        Return New ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Reached only when all three flags are True.
      result.Score = 100
      result.Message = Resources.HtmlWellDone

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw
    Catch ex As Exception
      Dim wAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
      wAppEx.ErrorNumber = enuExceptionNumber.AU3x6408_Test_Error
      Trace.TraceError("Error : " + wAppEx.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw wAppEx
    Finally
      ' Runs on every exit, including the early returns above.
      wordDocument = Nothing
      docTheme = Nothing
      oDocument = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
    Return New ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
  End Function

  Public Overrides Function TestComplete() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
    Try
      ' A None state gets one extra attempt to close the files in the working folders before
      ' returning. If that close fails, its state is returned instead of None. Any other non-Ok
      ' state returns directly.
      Dim vReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
      If vReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        If vReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
          Dim vCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
          If vCloseReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return vCloseReadyState
          End If
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return vReadyState
      End If
      ' The saved document parameters are restored before working file 1 is closed.
      My.Component.TestComplete.RestoreParamDocument(savedUserParameters)
      My.Component.TestComplete.CloseWorkingFile(Resources, 1)

      ' A non-Ok result here returns before RestoreUserParameters, so the user parameters are then
      ' left unrestored.
      vReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
      If vReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return vReadyState
      End If
      My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

      ' Closing the folder files and the final tasks run only after the user parameters have been
      ' restored.
      vReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
      If vReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return vReadyState
      End If

      vReadyState = My.Component.TestComplete.FinalTasks(Resources)
      If vReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return vReadyState
      End If
    Catch EX As TelbeFen.Common.Exceptions.WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw
    Catch ex As Exception
      Dim wae As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU3x6408_TestComplete_Error
      Trace.TraceError("Error : " + wae.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw wae
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
    Return MyBase.TestComplete
  End Function

#Region "Private methods"
  ''' <summary>
  ''' retourne un tableau indiquant si les couleurs, la police des titres et la police du corps du thème sont correctement modifiées
  ''' </summary>
  Private Function IsThemeCorrectlyModified(ByVal theme As Microsoft.Office.Core.OfficeTheme) As Boolean()
    ' Index 0 is the colours, 1 the heading fonts and 2 the body fonts. The flags start True and
    ' are only ever set to False. Every check runs with no early exit, so several flags can end up
    ' False at once.
    Dim tabCorrectlyModified() As Boolean = {True, True, True}
    TraceHelp.DebutTrace(Me.GetType.ToString, "IsThemeCorrectlyModified")
    Try
      ' Holds twelve expected RGB integers, one for each theme colour slot, in slot order.
      Dim tabColorCorrectlyModifiedDef() As Integer = {0, 16777215, 5332805, 13426658, 3722137, 3646819, 7317303, 10731844, 13611854, 16368465, 556014, 2980759}
      Dim i As Integer = 0
      Dim oMso As MsoThemeColorSchemeIndex
      'On teste ici si les couleurs du thème sont correctement modifié
      For i = 0 To 11
        ' Converts the zero-based array position to the one-based MsoThemeColorSchemeIndex. For
        ' example, i = 0 reads slot 1 and compares it with the first array entry, and i = 11 reads
        ' slot 12.
        oMso = i + 1
        If theme.ThemeColorScheme.Colors(oMso).RGB <> tabColorCorrectlyModifiedDef(i) Then
          ' FinTrace is written once per mismatch, so a bad theme can log several end-trace
          ' entries for this call.
          TraceHelp.FinTrace(Me.GetType.ToString, "IsThemeCorrectlyModified", "False")
          tabCorrectlyModified(0) = False
        End If
      Next

      'On teste ici si la police des titres a bien été modifié
      'on teste premièrement le cas d'école, la police latin
      Dim okModified As Boolean = True
      ' Holds the expected names for font language indexes 1 to 3. Each one must match exactly,
      ' and index 1 must be Georgia.
      Dim tabLatinNameVerif() As String = {"Georgia", "", ""}
      Dim j As Integer = 0
      Dim oFontLanguageIndex As Microsoft.Office.Core.MsoFontLanguageIndex
      For j = 0 To 2
        ' Same conversion as for the colours: j = 0 reads font language index 1.
        oFontLanguageIndex = j + 1
        If theme.ThemeFontScheme.MajorFont.Item(oFontLanguageIndex).Name <> tabLatinNameVerif(j) Then
          TraceHelp.FinTrace(Me.GetType.ToString, "IsThemeCorrectlyModified", "False")
          tabCorrectlyModified(1) = False
        End If
      Next
      'on teste ici le corps
      For j = 0 To 2
        ' Compares against the same expected array as the heading fonts, so the body fonts must
        ' carry exactly the same names.
        oFontLanguageIndex = j + 1
        If theme.ThemeFontScheme.MinorFont.Item(oFontLanguageIndex).Name <> tabLatinNameVerif(j) Then
          TraceHelp.FinTrace(Me.GetType.ToString, "IsThemeCorrectlyModified", "False")
          tabCorrectlyModified(2) = False
        End If
      Next
      TraceHelp.FinTrace(Me.GetType.ToString, "IsThemeCorrectlyModified", "vTabReturn")
    Catch wae As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "IsThemeCorrectlyModified")
      Throw
    Catch ex As Exception
      ' Wrapped with its own error number, and then wrapped again by the catch block in Test as a
      ' Test error.
      Dim wAppEx As New WindowsApplicationException("Une erreur est survenue durant l'appel IsThemeCorrectlyModified de la classe : " + Me.GetType.ToString, ex)
      wAppEx.ErrorNumber = enuExceptionNumber.AU3x6408_IsThemeCorrectlyModified_Error
      Trace.TraceError("Error : " + wAppEx.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "IsThemeCorrectlyModified")
      Throw wAppEx
    End Try
    ' Returned only when no exception occurred. The caller reads all three positions, so the array
    ' must keep exactly three entries.
    Return tabCorrectlyModified
  End Function
#End Region

End Class
#End Region
