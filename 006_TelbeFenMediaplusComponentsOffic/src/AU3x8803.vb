' Drives one Word exercise unit through the lifecycle exposed by AssignedUnitModel. PreInit
' validates the application and empties a working folder. Init copies the exercise file and opens
' the copy in Word, InitComplete moves the selection to bookmark t01, PreTest checks the open
' document, and TestComplete restores settings and closes files. The userParameters and document
' fields carry state between phases, so PreInit and Init have to run before the phases that read
' them. Each phase returns any non-Ok ReadyState from a helper at once, passes
' WindowsApplicationException through, and wraps other exceptions with its own number.
Option Strict On
Option Explicit On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports WordInterop = Microsoft.Office.Interop.Word
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Partial Class AU3x8803
    Inherits AssignedUnitModel

#Region "Constants (Generated)"

    ''' <summary>
    ''' Numbers given to wrapped exceptions; only the first is explicit and the rest count up by
    ''' one, so AU3x8803_Init_Error is 74522021 and AU3x8803_isBookmarkS01_Error is 74522027.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8803_PreInit_Error = 74522020
        AU3x8803_Init_Error
        AU3x8803_InitComplete_Error
        AU3x8803_PreTest_Error
        AU3x8803_Test_Error
        AU3x8803_TestComplete_Error
        AU3x8803_FindText_Error
        AU3x8803_isBookmarkS01_Error
    End Enum

#End Region

#Region "Internal properties / Inner variables "

    ''' <summary>
    ''' Filled by PreInit, written into the document settings in Init and restored in TestComplete;
    ''' it stays Nothing until PreInit has run.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the working copy, then handed to the PreTest checks.
    ''' </summary>
    Private document As WordInterop.Document = Nothing

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base field pioPaths; DirectCast throws InvalidCastException if that field
    ''' holds an object of another type.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Interface "


    ''' <summary>
    ''' Returns the IsValidApplication result unchanged when it is not Ok, before any folder is
    ''' emptied; otherwise it clears the folder, runs the shared setup and saves the user's
    ''' parameters before deferring to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim rsResult As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            rsResult = My.Component.PreInit.IsValidApplication(Me.Resources)

            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rsResult

            End If

            FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources, False))

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch Ex As WindowsApplicationException

            ' Exceptions already wrapped by a helper are rethrown with Throw so their number and
            ' stack trace survive; FinTrace still closes the DebutTrace opened above, as it does
            ' on every exit path of each method here.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch Ex As Exception

            ' Any other failure becomes a WindowsApplicationException holding the original as
            ' inner exception and the PreInit number, so callers only ever receive that one
            ' exception type.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU3x8803_PreInit_Error}
            Trace.TraceError("Error : " & oEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx


        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Works on a copy: the file named by File_SourceName_1 is copied from Paths.SourceFilePath
    ''' into the working folder as File_DestinationName_1, and only that copy is opened in Word.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim fiaMyFilesInfoArray As FileInfos

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'Copy the file  
            Dim fcMyFileCopy = New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}

            fiaMyFilesInfoArray = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fcMyFileCopy.FileInfosList.Add(fiaMyFilesInfoArray)

            FileSystem.FileCopy(fcMyFileCopy)

            'Open the working file copied
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Made the active document before the Init helpers run, since they receive no document
            ' argument.
            document.Activate()

            My.Component.Init.ManageInitialView(Paths)
            ' Uses the parameters PreInit saved; TestComplete pairs this with
            ' RestoreParamDocument.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch Ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch Ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU3x8803_Init_Error}
            Trace.TraceError("Error : " & oEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx

        Finally

            ' Cleared in Finally so the reference is dropped on success and failure alike.
            fiaMyFilesInfoArray = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Scrolls with PageScroll(5) and then moves Word's selection to bookmark t01, so the user
    ''' starts at that point of the exercise.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oCommon As New Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Select the bookmark : t01
            oCommon.PageScroll(5)
            My.Component.ApplicationManager.Application.Selection.GoTo(What:=WordInterop.WdGoToItem.wdGoToBookmark, Name:="t01")

        Catch oEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch Ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU3x8803_InitComplete_Error}
            Trace.TraceError("Error : " & oEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete


    End Function

    ''' <summary>
    ''' Runs a chain of checks and stops at the first that is not Ok, returning its ReadyState for
    ''' the caller to act on; only when every check passes does it defer to the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim rsResult As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            rsResult = My.Component.PreTest.CommonTasks(Me.Resources, False)

            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult

            End If

            ' Activates the Word instance held by the application manager before the working
            ' document is fetched and checked.
            My.Component.ApplicationManager.Activate()

            'Get the working file
            rsResult = My.Component.PreTest.GetDocument(Me.Resources, document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult

            End If

            'Check if the document is active
            rsResult = My.Component.PreTest.IsDocumentActive(Me.Resources, document)

            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult
            End If

            'Check View
            rsResult = My.Component.PreTest.ViewIncorrect(Me.Resources)

            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult

            End If

            'Check bookmarks
            rsResult = My.Component.PreTest.BookmarkExists(Me.Resources, document, {"e01", "s01", "t01"})

            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult

            End If

            ' Runs only after e01, s01 and t01 were found: indexing Word's Bookmarks collection
            ' with a missing name raises an error, which IsBookmarS01OK would turn into an
            ' exception instead of a ReadyState.
            rsResult = IsBookmarS01OK(Me.Resources, document)

            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult

            End If

        Catch Ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch Ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU3x8803_PreTest_Error}
            Trace.TraceError("Error : " & oEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function


    ''' <summary>
    ''' Tears down in a fixed order: document parameters, working file, other open files, user
    ''' parameters, everything left in the Jalralor folders, then final tasks; the first non-Ok
    ''' result among the checked steps is returned and the remaining steps are skipped.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim rsResult As AssignedUnit.ReadyState
        Dim rsCloseResult As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Common tasks
            rsResult = My.Component.TestComplete.CommonTasks(Me.Resources, False)

            ' A None result still triggers the folder cleanup; if that cleanup fails its
            ' ReadyState is returned, otherwise the original None result is. Any other non-Ok
            ' result returns without cleanup.
            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'In case of empty structure : we close all files in jalralor folder
                If rsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    rsCloseResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.WorkingFolder(Me.Resources, False), Me.Resources)
                    If rsCloseResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rsCloseResult
                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsResult

            End If

            ' Runs while the working file is still open, before CloseWorkingFile below.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            rsResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsResult

            End If

            ' The user's own parameters, saved in PreInit, are put back only after the other files
            ' have been closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'All files closing in folders
            rsResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.WorkingFolder(Me.Resources, False), Me.Resources)

            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsResult

            End If


            'Final tasks
            rsResult = My.Component.TestComplete.FinalTasks(Me.Resources)

            If rsResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsResult

            End If


        Catch Ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch Ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU3x8803_TestComplete_Error}
            Trace.TraceError("Error : " & oEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#Region "Methods / Tools"

    ''' <summary>
    ''' Counts occurrences of sTexte in the range's text by restarting each search one character
    ''' past the last match start, so overlapping matches count: for "aaaa" and "aa" matches are
    ''' found at 0, 1 and 2, giving 3. IndexOf with a string argument is case-sensitive.
    ''' </summary>
    Private Function FindText(ByVal range As WordInterop.Range, ByVal sTexte As String) As Integer

        Dim lIndice As Integer = 0
        Dim iCompteur As Integer = 0

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "FindText")

        Try

            ' The loop ends once no match starts at or after lIndice; since lIndice always moves
            ' forward by at least one, each pass finds a later match than the one before.
            While range.Text.IndexOf(sTexte, lIndice) <> (-1)
                iCompteur += 1
                lIndice = range.Text.IndexOf(sTexte, lIndice) + 1
            End While

            Trace.TraceInformation("Retour : OK")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "retour :" & CStr(iCompteur))

            ' The count is returned by assigning to the function name; this is reached only when
            ' the loop finished without an exception.
            FindText = iCompteur

        Catch Ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
            Throw

        Catch Ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction FindText du point : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU3x8803_FindText_Error}
            Trace.TraceError("Error : " & oEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
            Throw oEx

        End Try

    End Function

#End Region

    ''' <summary>
    ''' Vérifie que le signet s01 du fichier d'exercice a gardé son texte ; sinon l'unité doit
    ''' être recommencée.
    ''' </summary>
    Private Function IsBookmarS01OK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState
        ' The document parameter shadows the field of the same name, so the check reads whichever
        ' document the caller passes; PreTest passes the field.
        Dim messageBoxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsBookmarS01OK")
        Try
            ' Word's Bookmark.Empty is True when the bookmark spans no text, for instance after
            ' its content was deleted; that case is reported as a restart request rather than an
            ' error.
            If document.Bookmarks("s01").Empty Then
                messageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent()
                messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarS01OK", "ShowDialogAndStartAgain")
                ' The message box content travels inside the ReadyState; this method shows nothing
                ' itself, leaving the dialog and restart to the caller.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
            End If
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarS01OK", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarS01OK")
            Throw
        Catch ex As Exception
            Dim err As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du signet s01 de la classe : " & Me.GetType.ToString, ex)
            ' Set after construction instead of in a With block; the resulting exception matches
            ' the other wrappers in this class.
            err.ErrorNumber = enuExceptionNumber.AU3x8803_isBookmarkS01_Error
            Trace.TraceError("Error : " & err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarS01OK")
            Throw err
        End Try
    End Function

End Class
