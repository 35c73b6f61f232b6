' Runs a Word document exercise through the plugin lifecycle. PreInit validates the application
' and saves user parameters, Init copies and opens the working file, InitComplete records the
' paragraph count and theme and selects bookmark t01, PreTest chains checks, and TestComplete
' restores settings and closes files. The phases share the fields userParameters, document,
' documentManager and initThemeProperties, so they must run in that order. Every phase traces
' entry and exit, rethrows WindowsApplicationException unchanged and wraps any other exception
' with the error number for that phase.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports MsWord = Microsoft.Office.Interop.Word

Friend Class AU3x8205
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit. Init hands it to SaveParamDocument, and TestComplete hands it to both
    ''' restore calls, so it is Nothing if PreInit failed or was skipped.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance so that InitComplete can set ParagraphsCount and PreTest can pass
    ''' the same object to IsNumberparagraphOK.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Stays Nothing until Init opens the working copy. If InitComplete or PreTest runs earlier,
    ''' reading its members raises NullReferenceException, which is then wrapped as that phase's
    ''' error.
    ''' </summary>
    Private document As MsWord.Document = Nothing
    ''' <summary>
    ''' Theme snapshot taken once in InitComplete; PreTest compares it against the document's
    ''' current DocumentTheme.
    ''' </summary>
    Private initThemeProperties As Array


#Region "Enumérations"
    ' Enumère les codes erreurs
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One distinct value per method, set only in that method's generic catch, so the
        ''' ErrorNumber on a wrapped exception tells which phase failed.
        ''' </summary>
        AU3x8205_PreInit_Error = 74521385
        AU3x8205_Init_Error = 74521386
        AU3x8205_InitComplete_Error = 74521387
        AU3x8205_PreTest_Error = 74521388
        AU3x8205_Test_Error = 74521389
        AU3x8205_TestComplete_Error = 74521390
        AU3x8205_HasBravoManip_Error = 74521391
    End Enum
#End Region


#Region "Interfaces de communication DIP"
    'Retourne le GUID de la classe spécifique
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member of the same name and reads and writes pioPaths directly. Calls such
    ''' as Paths(Resources, False) pass their arguments to the object this returns.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns early with the validation state when the application check fails. In that case
    ''' nothing is emptied and userParameters is not saved.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oReadyState As ReadyState

            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' The folder is emptied before the common tasks and the parameter snapshot. A failure
            ' here aborts PreInit, wrapped as PreInit_Error.
            PluginComponent.FileSystem.EmptyTheFolder(Paths(Resources, False))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8205_PreInit_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWindowsApplicationException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Each local check can only short-circuit; on success the returned state always comes from
        ' the base implementation.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so that the Finally block can clear it on every exit path.
        Dim vargFileInfos As PluginComponent.FileInfos
        Try

            Dim vargFolderInfos As New PluginComponent.FolderInfos
            With vargFolderInfos
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.WorkingFolder(Resources)
            End With

            ' Both file names come from resources under the _1 keys. The same destination key is
            ' used again to build the path that is opened below and rechecked in PreTest.
            vargFileInfos = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            vargFolderInfos.FileInfosList.Add(vargFileInfos)

            ' The copy must finish before Open, because the document opened is the one in the
            ' working folder, not the one at SourceFilePath.
            PluginComponent.FileSystem.FileCopy(vargFolderInfos)

            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Activation comes before ManageInitialView and SaveParamDocument, which act through
            ' the application rather than through this document object.
            document.Activate()

            My.Component.Init.ManageInitialView(Paths)

            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8205_Init_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWindowsApplicationException
        Finally
            vargFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Local helpers; only their results persist, through documentManager and
        ' initThemeProperties.
        Dim themeHelper As New Tools.OfficeTheme
        Dim commonTools As New Tools.Common
        Try

            ' Baseline count recorded before the user acts. PreTest passes documentManager to
            ' IsNumberparagraphOK, which receives this value.
            documentManager.ParagraphsCount = document.Paragraphs.Count

            ' Invokes the OfficeTheme instance's default member on the opened document's theme and
            ' keeps the resulting Array for isCorrectTheme in PreTest.
            initThemeProperties = themeHelper(document.DocumentTheme)

            commonTools.PageScroll(3)

            ' The empty arguments leave Which and Count at their defaults, so only the bookmark
            ' name selects the target. If t01 is absent, Word raises an error, which is wrapped as
            ' InitComplete_Error.
            My.Component.ApplicationManager.Application.Selection.GoTo(MsWord.WdGoToItem.wdGoToBookmark, , , "t01")

        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8205_InitComplete_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok, so later checks
    ''' never run once one fails. For example, a missing bookmark stops the run before the paragraph
    ''' count or the theme is compared.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim oParamReadyState As ReadyState

            oParamReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If oParamReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oParamReadyState
            End If

            ' Brings the application forward after the common tasks pass and before the
            ' document-level checks run.
            My.Component.ApplicationManager.Activate()

            ' document is passed along with the expected working-file path, so GetDocument can
            ' check that same file.
            oParamReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oParamReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oParamReadyState
            End If

            oParamReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If oParamReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oParamReadyState
            End If

            oParamReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If oParamReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oParamReadyState
            End If

            ' Bookmarks e01, s01 and t01 must all be named here; t01 is also the target used in
            ' InitComplete.
            oParamReadyState = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01", "t01"})
            If oParamReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oParamReadyState
            End If

            oParamReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            If oParamReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oParamReadyState
            End If

            oParamReadyState = My.Component.PreTest.isCorrectTheme(Resources, initThemeProperties, document.DocumentTheme)
            If oParamReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oParamReadyState
            End If

        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8205_PreTest_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Cleanup order matters. Document parameters are restored before the working file is closed,
    ''' other files are closed next, and user parameters are restored before the folders are
    ''' cleared. FinalTasks runs last and only if every earlier step returned Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim oParamReadyState As ReadyState

            oParamReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If oParamReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a None state triggers the folder close. If that close is not Ok, its own
                ' state replaces the original one. Otherwise the original non-Ok state is
                ' returned, and parameters are not restored on this path.
                If oParamReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oParamReadyState
            End If

            My.Component.TestComplete.RestoreParamDocument(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oParamReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oParamReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oParamReadyState
            End If

            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Unlike the early path above, this close runs only after the working file and other
            ' files have been handled.
            oParamReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If oParamReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oParamReadyState
            End If

            oParamReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If oParamReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oParamReadyState
            End If

        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8205_TestComplete_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region


#Region "Methodes privés"

    ''' <summary>
    ''' Returns True only when the paragraph's range matches bravoRange on all checked formatting:
    ''' visibility and line width of the left, top, right and bottom borders, outside border color,
    ''' highlight index and shading background index. The first mismatch returns False. A Nothing
    ''' paragraph returns False without comparing, but a Nothing bravoRange raises
    ''' NullReferenceException on the first member access, which is wrapped as HasBravoManip_Error.
    ''' </summary>
    Private Function HasBravoManip(ByVal paragraph As MsWord.Paragraph, ByVal bravoRange As MsWord.Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasBravoManip")

        Try

            If paragraph Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False : Paragraphe inexistant")
                Return False
            End If

            With paragraph.Range

                ' Si bordures différentes de Bravo
                If .Borders(MsWord.WdBorderType.wdBorderLeft).Visible <> bravoRange.Borders(MsWord.WdBorderType.wdBorderLeft).Visible OrElse _
                    .Borders(MsWord.WdBorderType.wdBorderTop).Visible <> bravoRange.Borders(MsWord.WdBorderType.wdBorderTop).Visible OrElse _
                    .Borders(MsWord.WdBorderType.wdBorderRight).Visible <> bravoRange.Borders(MsWord.WdBorderType.wdBorderRight).Visible OrElse _
                    .Borders(MsWord.WdBorderType.wdBorderBottom).Visible <> bravoRange.Borders(MsWord.WdBorderType.wdBorderBottom).Visible Then

                    TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                    Return False
                End If

                ' Si différence entre width des bordures
                If .Borders(MsWord.WdBorderType.wdBorderLeft).LineWidth <> bravoRange.Borders(MsWord.WdBorderType.wdBorderLeft).LineWidth OrElse _
                   .Borders(MsWord.WdBorderType.wdBorderTop).LineWidth <> bravoRange.Borders(MsWord.WdBorderType.wdBorderTop).LineWidth OrElse _
                   .Borders(MsWord.WdBorderType.wdBorderRight).LineWidth <> bravoRange.Borders(MsWord.WdBorderType.wdBorderRight).LineWidth OrElse _
                   .Borders(MsWord.WdBorderType.wdBorderBottom).LineWidth <> bravoRange.Borders(MsWord.WdBorderType.wdBorderBottom).LineWidth Then

                    TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                    Return False
                End If

                ' Si différence entre couleur des bordures
                If .Borders.OutsideColor <> bravoRange.Borders.OutsideColor Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                    Return False
                End If

                ' Si highlight différent de bravo
                If .HighlightColorIndex <> bravoRange.HighlightColorIndex Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                    Return False
                End If

                ' Si différence de couleur de fond
                If .ParagraphFormat.Shading.BackgroundPatternColorIndex <> bravoRange.ParagraphFormat.Shading.BackgroundPatternColorIndex Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                    Return False
                End If

            End With

            TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "True")
            Return True

        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue dans la fonction HasBravoManip", oException)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8205_HasBravoManip_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip")
            Throw oWindowsApplicationException
        End Try

    End Function

#End Region

End Class
