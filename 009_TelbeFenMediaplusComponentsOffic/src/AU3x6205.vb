' Runs one Word-based exercise through the phases PreInit, Init, InitComplete, PreTest and
' TestComplete, which share state through the class fields. PreInit validates the application,
' empties the working folder and saves the user parameters. Init copies a source file into the
' working folder and opens the copy in Word, and InitComplete records the paragraph count and
' theme of that copy as a baseline. PreTest checks the live document against that baseline, and
' TestComplete restores parameters and closes files, so the phases only work in that order. Every
' phase passes WindowsApplicationException through unchanged and wraps any other exception with
' its own enuExceptionNumber.
Imports WordInterop = Microsoft.Office.Interop.Word
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ResourceManager

Friend Class AU3x6205
    Inherits AssignedUnitModel

#Region " INTERFACE IModuleV2 - PROPERTY "
    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region " PROPRIETES "
    ''' <summary>
    ''' Reinterprets the base field pioPaths as Component.Paths and hides the base member of the
    ''' same name; if pioPaths holds an object not convertible to Component.Paths, CType throws
    ''' InvalidCastException.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get

        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by PreInit, handed to SaveParamDocument in Init, and read again by
    ''' RestoreParamDocument and RestoreUserParameters in TestComplete; it stays Nothing if PreInit
    ''' returns early or throws before the save.
    ''' </summary>
    Dim userParameters As Tools.UserParameters

    ''' <summary>
    ''' Carries the ParagraphsCount captured in InitComplete into the IsNumberparagraphOK check in
    ''' PreTest, so the instance must live across both phases.
    ''' </summary>
    Dim documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Set only by Init when the working copy is opened; InitComplete and PreTest read it, so
    ''' calling them before Init makes document Nothing and the first member access fails.
    ''' </summary>
    Dim document As WordInterop.Document = Nothing
    ''' <summary>
    ''' Theme baseline taken from the document in InitComplete and later compared against the
    ''' current DocumentTheme by isCorrectTheme in PreTest.
    ''' </summary>
    Dim initThemeProperties As Array
#End Region

#Region "PREINIT"

    ''' <summary>
    ''' Returns the validation state as soon as it is not Ok, skipping the folder emptying and the
    ''' parameter save; otherwise ends with the base class PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim tmpReadyState As Base.AssignedUnit.ReadyState
        Dim gWEApplicationException As Common.Exceptions.WindowsApplicationException

        Try

            tmpReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' An invalid application stops here before any file is deleted, so the working folder
            ' survives a failed validation.
            If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReadyState
            End If

            'Vide le dossier de travail
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Resources))

            ' Runs the shared pre-initialisation tasks keyed on the application process name from
            ' the resources.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des paramètres utilisateurs 
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch gJALRALORException As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the application type keep their own error number; the bare
            ' Throw rethrows them with their original stack after closing the trace.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with a phase-specific message and number, logged
            ' through Trace, and thrown in place of the original, which stays reachable as the
            ' inner exception.
            gWEApplicationException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex)
            gWEApplicationException.ErrorNumber = enuExceptionNumber.AU3x6205_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", CType(gWEApplicationException, Common.Exceptions.BaseException).ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw gWEApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function
#End Region

#Region " INIT "
    ''' <summary>
    ''' The source file is copied before it is opened, so Word edits only the copy in the working
    ''' folder and the file at SourceFilePath stays untouched.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim folderInfos As Base.Component.FolderInfos
        Dim fileInfos As Base.Component.FileInfos

        Try
            Dim gWEApplicationException As Common.Exceptions.WindowsApplicationException

            Try
                folderInfos = New Base.Component.FolderInfos()
                folderInfos.SourceFolder = Me.Paths.SourceFilePath
                folderInfos.DestinationFolder = Me.Paths.WorkingFolder(Resources)

                ' The destination name read here must match the one used to open the file below,
                ' because both the copy and the Open build their path from File_DestinationName_1.
                fileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                folderInfos.FileInfosList.Add(fileInfos)

                ' FileCopy must finish before Documents.Open, since the opened path points at the
                ' copied file.
                Base.Component.FileSystem.FileCopy(folderInfos)

                ' Keeps the opened document in the field so that InitComplete and PreTest work on
                ' this same object.
                document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
                document.Activate()

                My.Component.Init.ManageInitialView(Me.Paths)
                ' Stores the parameters saved in PreInit; if PreInit returned early, Nothing is
                ' passed here.
                My.Component.Init.SaveParamDocument(userParameters)

                My.Component.Init.FinalTasks(Resources, Me.Paths)

            Catch gWEApplicationException1 As Common.Exceptions.WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw

            Catch ex As Exception
                gWEApplicationException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
                gWEApplicationException.ErrorNumber = enuExceptionNumber.AU3x6205_Init_Error
                Trace.TraceError(String.Concat("Error : ", CType(gWEApplicationException, Common.Exceptions.BaseException).ToString()))
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw gWEApplicationException
            End Try

        Finally
            ' The Finally runs on success and on every throw path, so the two locals are cleared
            ' either way.
            folderInfos = Nothing
            fileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region

#Region "INITCOMPLETE"
    ''' <summary>
    ''' Captures the baseline only after Init has opened the document; a NullReferenceException from
    ''' a missing document would be wrapped as InitComplete_Error.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim officeTheme As New Tools.OfficeTheme
        Dim commonTasks As New Tools.Common
        Try

            ' This count is the reference that IsNumberparagraphOK compares against during
            ' PreTest.
            documentManager.ParagraphsCount = document.Paragraphs.Count
            initThemeProperties = officeTheme.getPropertiesTheme(document.DocumentTheme)

            commonTasks.PageScroll(3)

            ' Places the Word selection on bookmark t01, one of the three bookmarks whose presence
            ' PreTest later requires.
            My.Component.ApplicationManager.Application.Selection.GoTo(WordInterop.WdGoToItem.wdGoToBookmark, , , "t01")

        Catch gJALRALORException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim gWEApplicationException As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            gWEApplicationException.ErrorNumber = enuExceptionNumber.AU3x6205_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", CType(gWEApplicationException, Common.Exceptions.BaseException).ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw gWEApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region " PRETEST "
    ''' <summary>
    ''' Runs the checks as a chain in which each runs only if the previous one returned Ok, and the
    ''' first non-Ok state is returned at once. For example, if BookmarkExists fails, neither the
    ''' paragraph count nor the theme is checked. The base class PreTest result is returned only
    ''' when all seven checks pass.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim tmpReadyState As Base.AssignedUnit.ReadyState
        Dim gWEApplicationException As Common.Exceptions.WindowsApplicationException

        Try
            tmpReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If tmpReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Word is brought to the foreground before the document is located and checked for
                ' being active.
                My.Component.ApplicationManager.Activate()

                ' Looks up the working copy by the same path that Init opened, using the shared
                ' document field.
                tmpReadyState = My.Component.PreTest.GetDocument(Resources, document, Me.Paths.WorkingFile(resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
                If tmpReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    tmpReadyState = My.Component.PreTest.IsDocumentActive(resources, document)
                    If tmpReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        tmpReadyState = My.Component.PreTest.ViewIncorrect(Resources)
                        If tmpReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                            ' All three bookmarks e01, s01 and t01 are checked here.
                            tmpReadyState = My.Component.PreTest.BookmarkExists(Resources, document, "e01", "s01", "t01")
                            If tmpReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                                ' Compares the current document with the ParagraphsCount recorded
                                ' in InitComplete.
                                tmpReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
                                If tmpReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                                    ' Last check, against the theme properties captured in
                                    ' InitComplete; only a non-Ok result returns early, and an Ok
                                    ' result falls through to the base result.
                                    tmpReadyState = My.Component.PreTest.isCorrectTheme(Resources, initThemeProperties, document.DocumentTheme)
                                    If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                                        Return tmpReadyState
                                    End If
                                Else
                                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                                    Return tmpReadyState
                                End If
                            Else
                                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                                Return tmpReadyState
                            End If
                        Else
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                            Return tmpReadyState
                        End If
                    Else
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                        Return tmpReadyState
                    End If
                Else
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return tmpReadyState
                End If
            Else
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

        Catch gJALRALORException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            gWEApplicationException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), ex)
            gWEApplicationException.ErrorNumber = enuExceptionNumber.AU3x6205_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", CType(gWEApplicationException, Common.Exceptions.BaseException).ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw gWEApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region


#Region " TESTCOMPLETE "
    ''' <summary>
    ''' On Ok, the steps run in this order: restore document parameters, close the working file,
    ''' close other files, restore user parameters, close all files in the folders, then the final
    ''' tasks, stopping at the first step that returns a non-Ok state. When the common tasks return
    ''' something other than Ok, the method returns that state without restoring parameters.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim tmpReadyState As Base.AssignedUnit.ReadyState

            tmpReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If tmpReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' The document parameters are restored before the working file is closed, and the
                ' user parameters only after the other files have closed.
                My.Component.TestComplete.RestoreParamDocument(userParameters)
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)

                tmpReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

                If tmpReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    My.Component.TestComplete.RestoreUserParameters(userParameters)

                    ' Passes both the working folder and the folder that PreInit emptied.
                    tmpReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths(Resources), Resources)
                    If tmpReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        tmpReadyState = My.Component.TestComplete.FinalTasks(Resources)
                        If tmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                            Return tmpReadyState
                        End If

                    Else
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return tmpReadyState
                    End If
                Else
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return tmpReadyState
                End If
            Else
                ' A None state from the common tasks still triggers the folder cleanup. The
                ' original state is returned unless the cleanup itself is not Ok, in which case
                ' the cleanup state wins; any other non-Ok state returns with no cleanup.
                If tmpReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeReadyState As Base.AssignedUnit.ReadyState

                    closeReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths(Resources), Resources)
                    If closeReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState

            End If
        Catch ex As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim gWEApplicationException As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), ex)
            gWEApplicationException.ErrorNumber = enuExceptionNumber.AU3x6205_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", CType(gWEApplicationException, Common.Exceptions.BaseException).ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw gWEApplicationException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every TestComplete step returned Ok.
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Fonctions supplémentaires"
    ''' <summary>
    ''' Compares the formatting of a paragraph's range with a reference range and returns True only
    ''' when they match. The checks run in this order: visibility of the left, top, right and bottom
    ''' borders, then the four line widths, the outside border color, the highlight color index, and
    ''' the paragraph shading background pattern color index. The first mismatch returns False. A
    ''' Nothing paragraph returns False without touching bravoRange; a Nothing bravoRange fails on
    ''' first access and is wrapped as HasBravoManip_Error.
    ''' </summary>
    Private Function HasBravoManip(ByVal paragraph As WordInterop.Paragraph, ByVal bravoRange As WordInterop.Range) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasBravoManip")

        Dim toTest As WordInterop.Range

        Try
            If paragraph Is Nothing Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False : Paragraphe inexistant")
                Return False
            Else

                toTest = paragraph.Range

                If toTest.Borders(WordInterop.WdBorderType.wdBorderLeft).Visible = bravoRange.Borders(WordInterop.WdBorderType.wdBorderLeft).Visible Then
                    If toTest.Borders(WordInterop.WdBorderType.wdBorderTop).Visible = bravoRange.Borders(WordInterop.WdBorderType.wdBorderTop).Visible Then
                        If toTest.Borders(WordInterop.WdBorderType.wdBorderRight).Visible = bravoRange.Borders(WordInterop.WdBorderType.wdBorderRight).Visible Then
                            ' The empty Then branch means all four visibilities match, and
                            ' execution falls through to the width checks.
                            If toTest.Borders(WordInterop.WdBorderType.wdBorderBottom).Visible = bravoRange.Borders(WordInterop.WdBorderType.wdBorderBottom).Visible Then

                            Else
                                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                                Return False
                            End If
                        Else
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                            Return False
                        End If
                    Else
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                        Return False
                    End If
                Else
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                    Return False
                End If


                ' The widths are compared only after all four visibilities have matched; OrElse
                ' stops at the first side whose width differs.
                If toTest.Borders(WordInterop.WdBorderType.wdBorderLeft).LineWidth <> bravoRange.Borders(WordInterop.WdBorderType.wdBorderLeft).LineWidth _
                        OrElse toTest.Borders(WordInterop.WdBorderType.wdBorderTop).LineWidth <> bravoRange.Borders(WordInterop.WdBorderType.wdBorderTop).LineWidth _
                        OrElse toTest.Borders(WordInterop.WdBorderType.wdBorderRight).LineWidth <> bravoRange.Borders(WordInterop.WdBorderType.wdBorderRight).LineWidth _
                        OrElse toTest.Borders(WordInterop.WdBorderType.wdBorderBottom).LineWidth <> bravoRange.Borders(WordInterop.WdBorderType.wdBorderBottom).LineWidth Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                    Return False
                End If

                ' OutsideColor is taken from the whole Borders collection rather than from a
                ' single side.
                If toTest.Borders.OutsideColor <> bravoRange.Borders.OutsideColor Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                    Return False
                End If

                If toTest.HighlightColorIndex <> bravoRange.HighlightColorIndex Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                    Return False
                End If

                If toTest.ParagraphFormat.Shading.BackgroundPatternColorIndex <> bravoRange.ParagraphFormat.Shading.BackgroundPatternColorIndex Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "False")
                    Return False
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip", "True")
                Return True

            End If

        Catch gJALRALORException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip")
            Throw

        Catch ex As Exception
            Dim gWEApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue dans la fonction HasBravoManip", ex)
            gWEApplicationException.ErrorNumber = enuExceptionNumber.AU3x6205_HasBravoManip_Error
            ' Unlike the phase methods, this logs through the exception's own ToString, without
            ' casting to BaseException first.
            Trace.TraceError("Error : " & gWEApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasBravoManip")
            Throw gWEApplicationException
        End Try
    End Function
#End Region

#Region " ENUMERATIONS D'EXCEPTIONS "
    ''' <summary>
    ''' The phase numbers are consecutive values, while HasBravoManip uses a separate value; each
    ''' Catch block assigns one of these to ErrorNumber, so changing a value changes the number
    ''' reported for that phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x6205_PreInit_Error = 22371959
        AU3x6205_Init_Error = 22371960
        AU3x6205_InitComplete_Error = 22371961
        AU3x6205_PreTest_Error = 22371962
        AU3x6205_Test_Error = 22371963
        AU3x6205_TestComplete_Error = 22371964
        AU3x6205_HasBravoManip_Error = 22372518

    End Enum

#End Region

End Class
