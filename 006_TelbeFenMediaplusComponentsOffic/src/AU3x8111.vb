' Grades a Word exercise in which the user must apply a required document theme, following a
' lifecycle of PreInit, Init, InitComplete, PreTest, Test and TestComplete overrides inherited
' from AssignedUnitModel. PreInit clears the source folder and saves the user's Office parameters
' into userParameters, which Init writes into the document and TestComplete later restores. Init
' copies the source file into the working folder and opens the copy, and InitComplete snapshots
' the active document's theme into propertyThemeOffice so Test can tell whether anything changed.
' Test compares the current theme first against that snapshot and then against fixed colour and
' font values in isThemeAsked. Each phase logs entry and exit, rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own number from
' enuExceptionNumber.
Imports System.IO

Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Interop

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Core = Microsoft.Office.Core

Friend Class AU3x8111
    Inherits AssignedUnitModel

#Region "Class Variables"

#Region "Paths Variables"

    ''' <summary>
    ''' Shadows the base Paths so callers get the component-specific type; the getter uses
    ''' DirectCast on the shared pioPaths field, so it throws InvalidCastException if that field
    ''' holds some other Paths type, while the setter stores whatever it is given.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Filled by PreInit and read by Init (written into the document) and by TestComplete (restored
    ''' twice), so PreInit must run before both.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' VB names are case-insensitive, so the Document used in PreTest and Test is this same field;
    ''' Init sets it to the opened copy and Test clears it in its Finally block.
    ''' </summary>
    Dim document As Document = Nothing

    Private officeTheme As New Tools.OfficeTheme
    ''' <summary>
    ''' Theme properties captured in InitComplete; Test relies on it as the baseline, so
    ''' InitComplete must run before Test.
    ''' </summary>
    Dim propertyThemeOffice As Array = Nothing
#End Region

#Region "Class Enumerations"

    ''' <summary>
    ''' One error number per phase plus one for isThemeAsked, in consecutive order, copied into the
    ''' ErrorNumber of the wrapping exception so a failure can be traced to its phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8111_PreInit_Error = 74521293
        AU3x8111_Init_Error = 74521294
        AU3x8111_InitComplete_Error = 74521295
        AU3x8111_PreTest_Error = 74521296
        AU3x8111_Test_Error = 74521297
        AU3x8111_TestComplete_Error = 74521298
        AU3x8111_isThemeAsked_Error = 74521299
    End Enum

#End Region

#Region "Class Methods & Function"

    Public Overrides ReadOnly Property [Guid]() As System.Guid

    ''' <summary>
    ''' Returns early with the validation state when the application is not valid, so the folder is
    ''' emptied and parameters saved only after validation reports Ok; otherwise the base result is
    ''' returned.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.[GetType].ToString, "PreInit")

        Try
            ' Any state other than Ok is handed back to the caller as is, after closing the trace.
            Dim readyStatePreInit = My.Component.PreInit.IsValidApplication(Me.Resources)

            If readyStatePreInit.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "PreInit")
                Return readyStatePreInit
            End If

            'tasks specific
            '-----------------------------------
            Base.Component.FileSystem.EmptyTheFolder(Paths.SourceFolder(Resources, False))

            'tasks common
            '-----------------------------------
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'tasks specific
            '-----------------------------------
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch exc As WindowsApplicationException
            ' Already-wrapped exceptions pass through unchanged so their original error number is
            ' kept; only the trace is closed here.
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number, logged, and thrown with the
            ' original as inner exception.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.[GetType].ToString, _
                    ex) With {.ErrorNumber = enuExceptionNumber.AU3x8111_PreInit_Error}
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "PreInit")
            Throw newException
        End Try

        Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "PreInit")
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Copies the exercise file, opens the copy in Word, sets up the view and stores userParameters
    ''' in it; the user only ever edits the copy in the working folder, not the source.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.[GetType].ToString, "Init")

        Dim lFileInfos As Base.Component.FileInfos

        Try

            'tasks specific
            '-----------------------------------
            'copy of the source file in the target folder
            Dim lFoldersInfos As New Base.Component.FolderInfos
            ' The copy goes from SourceFilePath into the working folder under the name read from
            ' File_DestinationName_1, which is the same name PreTest later uses to find the
            ' working file.
            With lFoldersInfos
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.WorkingFolder(Resources)
            End With
            lFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lFoldersInfos.FileInfosList.Add(lFileInfos)
            ' If the copy fails, the exception is wrapped with the Init number below;
            ' Documents.Open is never reached.
            Base.Component.FileSystem.FileCopy(lFoldersInfos)

            'open the working document (i.e. in the target folder)
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Activating makes this document the ActiveDocument that InitComplete and Test read
            ' the theme from.
            document.Activate()

            'Initialisation de l'affichage
            '-----------------------------------
            My.Component.Init.ManageInitialView(Paths)

            'Save global parameters in document
            '-----------------------------------
            My.Component.Init.SaveParamDocument(userParameters)

            'tasks common to all Assigned Units of this plugin (Components.Office.V2016.Word.AssignedUnit_Commun)
            '----------------------------------------------------------------------------------------
            My.Component.Init.FinalTasks(Me.Resources, Paths)

        Catch exc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType].ToString, _
                    ex) With {.ErrorNumber = enuExceptionNumber.AU3x8111_Init_Error}
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "Init")
            Throw newException
        Finally
            ' The Finally runs on success and failure alike, releasing the local reference before
            ' the trace is closed.
            lFileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Runs after Init has activated the working copy, so the snapshot reflects the theme the
    ''' exercise starts with.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.[GetType].ToString, "InitComplete")
        Try


            ' Stores the theme's properties as an array that Test later passes to
            ' isEqualArrayPropertiesTheme.
            propertyThemeOffice = officeTheme.getPropertiesTheme(My.Component.ApplicationManager.Application.ActiveDocument.DocumentTheme)

        Catch exc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType].ToString, _
                    ex) With {.ErrorNumber = enuExceptionNumber.AU3x8111_InitComplete_Error}
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "InitComplete")
            Throw newException
        End Try
        Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' A chain of checks, each of which stops the phase and returns its own state when it is not
    ''' Ok: common tasks, locating the working document, the document being active, the view being
    ''' correct, and bookmark e01 being present.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.[GetType].ToString, "PreTest")

        Try
            ' Reused for every check, so the state returned is always that of the first check that
            ' failed.
            Dim readyStatePreTest As Base.AssignedUnit.ReadyState

            'tasks common
            '-----------------------------------
            readyStatePreTest = My.Component.PreTest.CommonTasks(Me.Resources, False)

            ' Office is activated only after the common tasks succeed.
            If readyStatePreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "PreTest")
                Return readyStatePreTest
            End If

            'tasks specific
            '-----------------------------------
            'Activation d'Office
            My.Component.ApplicationManager.Activate()

            'Récupération du document de travail
            readyStatePreTest = My.Component.PreTest.GetDocument(Me.Resources, Document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            ' The working file path is rebuilt from the same resource name Init used when copying,
            ' so both point to the same file.
            If readyStatePreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "PreTest")
                Return readyStatePreTest
            End If

            'Vérification que le document est actif
            readyStatePreTest = My.Component.PreTest.IsDocumentActive(Me.Resources, Document)

            If readyStatePreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "PreTest")
                Return readyStatePreTest
            End If

            'Vérification que l'affichage est ok
            readyStatePreTest = My.Component.PreTest.ViewIncorrect(Me.Resources)

            If readyStatePreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "PreTest")
                Return readyStatePreTest
            End If

            'Vérification de la présence du signet
            readyStatePreTest = My.Component.PreTest.BookmarkExists(Me.Resources, Document, {"e01"})

            ' If all checks pass, control falls through to the base PreTest result.
            If readyStatePreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "PreTest")
                Return readyStatePreTest
            End If

        Catch exc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.[GetType].ToString, _
                    ex) With {.ErrorNumber = enuExceptionNumber.AU3x8111_PreTest_Error}
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "PreTest")
            Throw newException
        End Try

        Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Scores the user's theme change: 0 with Html_Response_SRF if the theme is identical to the
    ''' InitComplete snapshot, 0 with Html_Response_B if it changed but does not match isThemeAsked,
    ''' and 100 with HtmlWellDone otherwise.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim myArrayPropertiesTheme As Array = Nothing
        Tools.TraceHelp.DebutTrace(Me.[GetType].ToString, "Test")

        ' A fresh Result is assigned before the Try, so the caller receives an object even if
        ' grading throws.
        result = New Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Reads whatever document is active now rather than the one opened in Init, so the
            ' theme graded is that of the document in front of the user.
            Document = My.Component.ApplicationManager.Application.ActiveDocument
            myArrayPropertiesTheme = officeTheme.getPropertiesTheme(Document.DocumentTheme)

            ' The unchanged case is checked first so a user who did nothing gets the SRF message,
            ' not the wrong-theme one.
            If officeTheme.isEqualArrayPropertiesTheme(propertyThemeOffice, myArrayPropertiesTheme) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "Test", "Html_Response_SRF")
                ' Returning from inside the Try still runs the Finally, so Document is cleared on
                ' these early exits too.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Reached only when the theme differs from the snapshot; a theme that differs but
                ' fails any value in isThemeAsked scores 0.
                If Not isThemeAsked(Document.DocumentTheme) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "Test", "Html_Response_B")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If


            ' Reached only when the theme changed and isThemeAsked returned True.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.[GetType].ToString, _
                    ex) With {.ErrorNumber = enuExceptionNumber.AU3x8111_Test_Error}
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "Test")
            Throw newException
        Finally
            ' Clears the field on every path, including exceptions and early returns.
            Document = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading: restores document and user parameters, closes the working and other
    ''' files, then closes everything in the working and source folders before the common final
    ''' tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.[GetType].ToString, "TestComplete")

        Try

            Dim readyStateTestComplete = My.Component.TestComplete.CommonTasks(Me.Resources, False)

            ' When the common tasks are not Ok, none of the restore or close steps below run; only
            ' the None state triggers an attempt to close the folder files first.
            If readyStateTestComplete.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Not ready : Try to close all the working file and the source file(just in case)
                If readyStateTestComplete.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If closing is blocked, that state is returned instead of the common one, so
                    ' the caller acts on the blocking state.
                    Dim readyStateCloseFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.SourceFolder(Resources, False), Me.Resources)

                    'If cannot closeAllFilesInJalralorFolders(because of dialog), the final result has to be the dialog.
                    If readyStateCloseFiles.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "TestComplete")
                        Return readyStateCloseFiles
                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "TestComplete")
                ' For states other than None, or after a successful close, the original
                ' common-tasks state is returned.
                Return readyStateTestComplete

            End If

            'tasks specific
            '-----------------------------------
            ';Restauration des paramètre office de depart
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'Fermeture du document
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des autres documents (exercice)
            readyStateTestComplete = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' Stops before restoring user parameters if other files could not be closed.
            If readyStateTestComplete.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "TestComplete")
                Return readyStateTestComplete
            End If

            'Restauration des parametres office de depart
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'delete all the files in the temp folders (working folder and file Path)
            'and for each file, delete all the bakup files (code added for J-284, but copied from the plugin school)
            readyStateTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.SourceFolder(Resources, False), Me.Resources)

            ' The folder cleanup runs after the parameters are restored, and a non-Ok state here
            ' skips the final common tasks.
            If readyStateTestComplete.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "TestComplete")
                Return readyStateTestComplete
            End If

            'tasks common to all Assigned Units of this plugin (Components.Office.V2016.Word.AssignedUnit_Commun)
            '----------------------------------------------------------------------------------------
            readyStateTestComplete = My.Component.TestComplete.FinalTasks(Me.Resources)

            If readyStateTestComplete.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "TestComplete")
                Return readyStateTestComplete
            End If

        Catch exc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.[GetType].ToString, _
                    ex) With {.ErrorNumber = enuExceptionNumber.AU3x8111_TestComplete_Error}
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "TestComplete")
            Throw newException
        End Try
        Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#Region "Specific function for test"

    ''' <summary>
    ''' Returns True only if all 12 theme colours and the first three major and minor font names
    ''' match the expected arrays, stopping at the first mismatch.
    ''' </summary>
    Private Function isThemeAsked(ByVal theme As Microsoft.Office.Core.OfficeTheme) As Boolean
        Tools.TraceHelp.DebutTrace(Me.[GetType].ToString, "isThemeAsked")
        ' Each entry is compared with the RGB of the scheme colour at index i + 1, because the
        ' scheme index starts at 1 while the array starts at 0; for example i = 0 checks scheme
        ' colour 1 against arrayThemecolor(0).
        Dim arrayThemecolor As Integer() = {0, 16777215, 4406316, 15461355, 2540176, 2203732, 2013670, 1599207, 1716164, 5605009, 3984025, 8507833}
        Dim arrayMajorFont As String() = {"Trebuchet MS", "", ""}
        ' Both variables refer to the same array, so the minor font names are held to exactly the
        ' same expected values as the major ones.
        Dim arrayMinorFont As String() = arrayMajorFont
        Try
            For i = 0 To 11
                If theme.ThemeColorScheme.Colors(CType(i + 1, Core.MsoThemeColorSchemeIndex)).RGB <> arrayThemecolor(i) Then
                    Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "isThemeAsked", "False")
                    Return False
                End If
            Next
            For i = 0 To 2
                ' Language slots 1 to 3 are read by casting i + 1 to MsoFontLanguageIndex and
                ' compared by name with arrayMajorFont(i); slot 1 must be Trebuchet MS.
                If theme.ThemeFontScheme.MajorFont.Item(CType(i + 1, Core.MsoFontLanguageIndex)).Name <> arrayMajorFont(i) Then
                    Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "isThemeAsked", "False")
                    Return False
                End If
            Next
            For i = 0 To 2
                If theme.ThemeFontScheme.MinorFont.Item(CType(i + 1, Core.MsoFontLanguageIndex)).Name <> arrayMinorFont(i) Then
                    Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "isThemeAsked", "False")
                    Return False
                End If
            Next
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "isThemeAsked", "True")
            Return True
        Catch exc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "isThemeAsked")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant l'appel de isThemeAsked de la classe : " & Me.[GetType].ToString, _
                    ex) With {.ErrorNumber = enuExceptionNumber.AU3x8111_isThemeAsked_Error}
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.[GetType].ToString, "isThemeAsked")
            Throw newException
        End Try

    End Function

#End Region

#End Region

End Class
