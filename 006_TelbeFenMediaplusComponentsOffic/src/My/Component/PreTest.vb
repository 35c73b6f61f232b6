' Pre-checks run before a Word exercise unit starts. Each one inspects the Word process, the Word
' application, a Word Document or a file on disk, and returns an AssignedUnit.ReadyState. The
' state is Ok, or else ShowDialogAndStartAgain or ShowDialogAndWaitForManualAction, each carrying
' a warning MessageBoxContent built from localized resource strings. Every method opens a trace
' with TraceHelp.DebutTrace and closes it with FinTrace; normal exits also pass the outcome label.
' WindowsApplicationException is rethrown unchanged, while any other exception is wrapped,
' numbered from the private enum and logged. GetDocument is the only method that locates a
' Document, returning it through a ByRef argument; the document-based checks take a Document as
' input.
Imports System.IO
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports Microsoft.Office.Interop.Word
Imports office = Microsoft.Office.Core
Imports ResourceManager = TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager

Namespace My.Component
''' <summary>
''' Holds only Shared functions and has a private constructor, so it is never instantiated and keeps
''' no state of its own between calls.
''' </summary>
Friend NotInheritable Class PreTest

    ''' <summary>
    ''' Private so that callers reach the checks only through the class name.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "hasAppWord"

    ''' <summary>
    ''' Verify the correct number of process Winword
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function hasAppWord(resources As V1.ResourceManager) As AssignedUnit.ReadyState
        ' Assigned on every branch inside the Try, and both Catch blocks always throw, so the
        ' Return at the end only ever sees a value set by one of the branches.
        Dim readyState As AssignedUnit.ReadyState

        ' Stays Nothing on the Ok path; a message is built only when the user must be warned.
        Dim messageBoxContent As MessageBoxContent = Nothing

        'CRÉATION D'AU         - APPEL DES TÂCHES COMMUNES (hasAppWord())
        TraceHelp.DebutTrace("PreTest", "hasAppWord")

        ' Each failing branch ends with Exit Try, which jumps straight to the Return below, so at
        ' most one ReadyState is produced per call.
        Try
            'terminer depuis la gestion des AM
            If ApplicationManager.getProcess.HasExited Then
                ' If ApplicationManager.getProcess cannot be read, for example when
                ' Process.HasExited throws because no process is associated, that error goes to
                ' the generic Catch and is wrapped rather than producing a dialog.
                messageBoxContent = New MessageBoxContent()
                messageBoxContent.Message = resources.GetStringValue("General_Message_AM")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                ' FinTrace is given the same label as the state about to be returned, so the trace
                ' shows which branch ended the check.
                TraceHelp.FinTrace("PreTest", "hasAppWord", "ShowDialogAndStartAgain")
                ' An exited process leads to ShowDialogAndStartAgain rather than waiting, because
                ' nothing the user does in the current session can bring that process back.
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)

                Exit Try
            End If

            ''CREATON D'AU         - TEST SI PROGRAMME BON NOMBRE WINWORD
            If Not System.Diagnostics.Process.GetProcessesByName("WINWORD").Length = 1 Then
                messageBoxContent = New MessageBoxContent()
                messageBoxContent.Message = resources.GetStringValue("General_Message_J")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "hasAppWord", "ShowDialogAndWaitForManualAction")
                ' This branch waits for manual action instead of restarting, so the user can close
                ' the extra Word instances and then continue.
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)

                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "hasAppWord", "Ok")
            ' Ok carries no MessageBoxContent, so callers must not expect a message on this state.
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DE VERIFICIATION SI WORD EST EN COURS D'UTILISATION
            TraceHelp.FinTrace("PreTest", "hasAppWord")
            ' A bare Throw keeps the original stack and error number, so an error already wrapped
            ' by a deeper call is not wrapped a second time.
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DE VERIFICIATION SI WORD EST EN COURS D'UTILISATION
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de hasAppWord du pré-test d'une AU", ex)
            ' The enum value identifies which pre-check failed; it is set before the exception is
            ' logged and thrown.
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_hasAppWord_Error)
            ' ToString includes the inner exception, so the trace keeps the underlying cause even
            ' though callers see only the wrapper.
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "hasAppWord")
            Throw exception

        End Try

        Return readyState

    End Function

#End Region

#Region "CommonTasks"

    ''' <summary>
    ''' Verify the state process Winword
    ''' </summary>
    ''' <param name="resources">les ressources linguistiques</param>
    ''' <param name="is101AU">Boolean sur la res est 101AU</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function CommonTasks(resources As V1.ResourceManager, Optional is101AU As Boolean = False) As AssignedUnit.ReadyState
        ' Like hasAppWord, this is assigned only inside the Select Case, and no Case Else exists.
        Dim readyState As AssignedUnit.ReadyState
        ' Captured once, so the Select Case and the is101AU test below both work from the same
        ' snapshot of the application state.
        Dim applicationState As ApplicationManager.EnuApplicationSate

        Dim messageBoxContent As MessageBoxContent = Nothing

        'CRÉATION D'AU         - APPEL DES TÂCHES COMMUNES (CommonTasks())
        TraceHelp.DebutTrace("PreTest", "CommonTasks")

        Try
            ' All decisions below depend on this single call; ApplicationManager is not queried
            ' again in this method.
            applicationState = ApplicationManager.IsApplicationAlive()

            ' An applicationState matching none of the Cases leaves readyState unassigned, so the
            ' Return gives its type's default value.
            Select Case applicationState
                ' A busy application is treated as temporary: the user is asked to finish what
                ' Word is doing, and the check waits rather than restarting.
                Case ApplicationManager.EnuApplicationSate.IsBusy
                    messageBoxContent = New MessageBoxContent()
                    messageBoxContent.Message = resources.GetStringValue("General_Message_AL")
                    messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxContent.Buttons = MessageBoxButtons.OK
                    messageBoxContent.Icon = MessageBoxIcon.Warning

                    TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndWaitForManualAction")
                    readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)

                ' Both states share one warning and lead to ShowDialogAndStartAgain, except for
                ' the is101AU case handled just below.
                Case ApplicationManager.EnuApplicationSate.NotVisible, ApplicationManager.EnuApplicationSate.NotValide
                    ' Only the pair is101AU = True with NotVisible is accepted. For example,
                    ' is101AU True with NotValide still falls through to the warning, and is101AU
                    ' False with NotVisible also warns. And evaluates both sides, which is
                    ' harmless here because both are plain values.
                    If is101AU And applicationState = ApplicationManager.EnuApplicationSate.NotVisible Then
                        ' Jumps to the label inside the Ok case, so the accepted NotVisible state
                        ' is traced and returned exactly like a real Ok.
                        GoTo case_EnuApplicationSate_Ok
                    End If

                    messageBoxContent = New MessageBoxContent()
                    messageBoxContent.Message = resources.GetStringValue("General_Message_AM")
                    messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxContent.Buttons = MessageBoxButtons.OK
                    messageBoxContent.Icon = MessageBoxIcon.Warning

                    TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndStartAgain")
                    readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)

                Case ApplicationManager.EnuApplicationSate.Ok
' Shared target of the GoTo above and of the Ok Case, keeping a single Ok exit for this method.
case_EnuApplicationSate_Ok:
                    TraceHelp.FinTrace("PreTest", "CommonTasks", "Ok")
                    readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End Select

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DES TÂCHES COMMUNES
            TraceHelp.FinTrace("PreTest", "CommonTasks")
            ' Errors already wrapped below ApplicationManager.IsApplicationAlive pass through with
            ' their own error number.
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DES TÂCHES COMMUNES
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de CommonTasks du pré-test d'une AU", ex)
            ' Marks the wrapper as coming from CommonTasks, so it can be told apart from the same
            ' wrapping done in hasAppWord.
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_CommonTasks_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "CommonTasks")
            Throw exception

        End Try

        Return readyState

    End Function

#End Region

#Region "GetDocument"

    ''' <summary>
    ''' Set the document to modified
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="document">document active</param>
    ''' <param name="documentName">Nom du document traité</param>
    ''' <param name="path">chemin jusque au repertoires de traitement</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDocument(resources As V1.AssignedUnit.ResourceManager, ByRef document As Document, ByVal documentName As String, path As Paths) As AssignedUnit.ReadyState
        ' The parameter named path is of type Paths, and VB names are case-insensitive, so inside
        ' this method Path means this argument rather than System.IO.Path.
        Dim readyState As AssignedUnit.ReadyState
        ' Created up front but only filled when no matching document is found.
        Dim messageBoxContent As New MessageBoxContent()

        'CRÉATION D'AU         - RÉCUPÈRE LE DOCUMENT ACTIF
        TraceHelp.DebutTrace("PreTest", "GetDocument")

        Try
            ' With no open documents, the caller's variable is cleared at once, which leads to the
            ' start-again warning below.
            If ApplicationManager.Application.Documents.Count = 0 Then
                document = Nothing
            Else
                With ApplicationManager.Application
                    ' Each candidate is stored in the ByRef document before it is compared. A
                    ' match leaves it there through Exit For, and a mismatch resets it to Nothing,
                    ' so after the loop document holds the match or Nothing. With two open
                    ' documents where the second matches, document is first doc1, then Nothing,
                    ' then doc2.
                    For Each parseDocument As Document In .Documents
                        document = parseDocument
                        ' FullName goes through formatLocalSkyDrivePath and then encodePath, and
                        ' both sides are lowercased. documentName must therefore be supplied in
                        ' that same converted form, but letter case does not matter.
                        If path.encodePath(path.formatLocalSkyDrivePath(document.FullName, resources, "")).ToLower() = documentName.ToLower() Then
                            Exit For
                        End If
                        ' Without this reset, a failed search would leave the last document
                        ' examined in the caller's variable and the Nothing test below would pass.
                        document = Nothing
                    Next
                End With
            End If

            ' Covers both the empty-Documents case and the case where no name matched.
            If document Is Nothing Then
                messageBoxContent.Message = resources.GetStringValue("General_Message_C")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "GetDocument", "ShowDialogAndStartAgain")
                ' Because document is ByRef, the caller's variable is Nothing whenever this state
                ' is returned.
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "GetDocument", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DE LA DETECTION DU DERNIER DOCUMENT ACTIF
            TraceHelp.FinTrace("PreTest", "GetDocument")
            ' If encodePath or formatLocalSkyDrivePath throws mid-loop, the caller's document
            ' still holds the candidate that was being compared when the error occurred.
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DE LA DETECTION DU DERNIER DOCUMENT ACTIF
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de GetDocument du pré-test d'une AU", ex)
            ' Numbered separately so that a failure while reading Word's Documents collection can
            ' be traced to this check.
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_GetDocument_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "GetDocument")
            Throw exception

        End Try

        Return readyState
    End Function

#End Region

#Region "IsDocumentActive"

    ''' <summary>
    ''' S'assurer que le document à traiter soit bien actif
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="document"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsDocumentActive(resources As V1.ResourceManager, document As Document) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As New MessageBoxContent()

        'CRÉATION D'AU         - DOCUMENT ACTIF
        TraceHelp.DebutTrace("PreTest", "IsDocumentActive")

        Try
            ' The document found earlier must be the one Word reports as active. Comparing with
            ' Equals means a Nothing document raises an exception, which is wrapped below rather
            ' than turned into a warning.
            If Not document.Equals(ApplicationManager.Application.ActiveDocument) Then
                messageBoxContent.Message = resources.GetStringValue("General_Message_A")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "IsDocumentActive", "ShowDialogAndWaitForManualAction")
                ' Waits for manual action, since the user only has to bring the right document to
                ' the front.
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "IsDocumentActive", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DU TEST DOCUMENT ACTIF
            TraceHelp.FinTrace("PreTest", "IsDocumentActive")
            ' Lets already-numbered errors through untouched.
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DU TEST DOCUMENT ACTIF
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de IsDocumentActive du pré-test d'une AU", ex)
            Trace.TraceError("Error : " & exception.ToString())
            ' The error number is set after the trace line here, so the logged text is produced
            ' before ErrorNumber is assigned.
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_IsDocumentActive_Error)
            TraceHelp.FinTrace("PreTest", "IsDocumentActive")
            Throw exception

        End Try

        Return readyState
    End Function

#End Region

#Region "BookmarkExists"

    ''' <summary>
    ''' Test if bookmarks exists in document
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="document">document active</param>
    ''' <param name="bookmarks">names bookmarks</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function BookmarkExists(resources As V1.ResourceManager, document As Document, ParamArray bookmarks As String()) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As New MessageBoxContent()
        ' Copies the ParamArray into a list that is iterated below and cleared in Finally.
        Dim arrayListBookmark As New List(Of String)

        'CRÉATION D'AU         - PRESENCE DE SIGNETS
        TraceHelp.DebutTrace("PreTest", "BookmarkExists")

        Try
            ' With no bookmark names passed, the array is empty, the loop never runs and the
            ' result is Ok.
            arrayListBookmark.AddRange(bookmarks)

            ' Stops at the first missing name: later names are not checked, and only one warning
            ' is produced however many are missing.
            For Each bookmark As String In arrayListBookmark
                ' Exists is looked up by exact bookmark name in the document's Bookmarks
                ' collection.
                If Not document.Bookmarks.Exists(bookmark) Then
                    messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                    messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxContent.Buttons = MessageBoxButtons.OK
                    messageBoxContent.Icon = MessageBoxIcon.Warning

                    TraceHelp.FinTrace("PreTest", "BookmarkExists", "ShowDialogAndStartAgain")
                    readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                    Exit Try
                End If
            Next

            TraceHelp.FinTrace("PreTest", "BookmarkExists", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DU TEST DE PRESENCE DE SIGNETS
            TraceHelp.FinTrace("PreTest", "BookmarkExists")
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DU TEST DE PRESENCE DE SIGNETS
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de BookmarkExists du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_BookmarkExists_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "BookmarkExists")
            Throw exception

        Finally
            ' Runs on every exit, including Exit Try and the rethrows above.
            arrayListBookmark = Nothing

        End Try

        Return readyState
    End Function

#End Region

#Region "BookmarkTextOK"

    ''' <summary>
    ''' Test text of bookmark
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="bookmark"></param>
    ''' <param name="textBookmark"></param>
    ''' <param name="listChar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function BookmarkTextOK(resources As V1.ResourceManager, bookmark As Bookmark, textBookmark As String, Optional listChar As List(Of Char) = Nothing) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As New MessageBoxContent()
        ' Used only when listChar is supplied; the plain comparison further down reads the range
        ' text again.
        Dim bookmarkText As String = String.Empty

        'CRÉATION D'AU         - VÉRIFICATION DU TEXTE DU SIGNET
        TraceHelp.DebutTrace("PreTest", "BookmarkTextOK")

        Try
            ' When listChar is given, the check normalizes the text first; when listChar is
            ' Nothing, only the direct comparison further down applies.
            If Not listChar Is Nothing Then
                ' Lowercased before removal, so uppercase letters in listChar never match and are
                ' never removed.
                bookmarkText = bookmark.Range.Text.ToLower()
                For Each Car As Char In listChar
                    ' Removes every occurrence of each character. For example, text "A-B C" with
                    ' listChar {"-"c, " "c} becomes "a-b c", then "ab c", then "abc". Only the
                    ' document text is stripped, so textBookmark must already be written without
                    ' those characters.
                    While bookmarkText.IndexOf(Car) <> -1
                        bookmarkText = bookmarkText.Remove(bookmarkText.IndexOf(Car), 1)
                    End While
                Next
                ' A match jumps past the direct comparison to the Ok label. A mismatch here fails
                ' at once, even if the unstripped text would have matched.
                If bookmarkText = textBookmark.ToLower() Then
                    ' Needed because the direct comparison would otherwise run on the unstripped
                    ' text and reject a match that was just accepted.
                    GoTo textBookmarkOk
                Else
                    messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                    messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxContent.Buttons = MessageBoxButtons.OK
                    messageBoxContent.Icon = MessageBoxIcon.Warning

                    TraceHelp.FinTrace("PreTest", "BookmarkTextOK", "ShowDialogAndStartAgain")
                    readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                    ' An empty listChar, not Nothing, also takes this branch, so it acts as a
                    ' lowercase-only comparison.
                    Exit Try
                End If
            End If


            ' Compares the whole range text without trimming, so any extra character Word includes
            ' in the range has to be part of textBookmark.
            If Not bookmark.Range.Text.ToLower() = textBookmark.ToLower() Then
                messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "BookmarkTextOK", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

' Reached by falling through from the direct comparison or by the GoTo from the stripped
' comparison.
textBookmarkOk:
            TraceHelp.FinTrace("PreTest", "BookmarkTextOK", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VÉRIFICATION DU TEXTE DU SIGNET
            TraceHelp.FinTrace("PreTest", "BookmarkTextOK")
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VÉRIFICATION DU TEXTE DU SIGNET
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de BookmarkTextOK du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_BookmarkTextOK_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "BookmarkTextOK")
            Throw exception
        End Try

        Return readyState
    End Function

#End Region

#Region "BookmarkLenght"

    ''' <summary>
    ''' Test number character of bookmark
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="bookmark"></param>
    ''' <param name="minLenght"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function BookmarkLenght(resources As V1.ResourceManager, bookmark As Bookmark, minLenght As Integer) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As New MessageBoxContent()

        'CRÉATION D'AU         - VÉRIFICATION DU NOMBRE DE CARACTÈRE DU SIGNET => MINIMUM => minLenght
        TraceHelp.DebutTrace("PreTest", "BookmarkLenght")

        Try
            ' Leading and trailing white space is ignored before counting. With minLenght 3, text
            ' "  ab  " trims to "ab" of length 2 and fails; exactly 3 characters pass, and a
            ' minLenght of 0 or less always passes.
            If bookmark.Range.Text.Trim().Length < minLenght Then
                messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "BookmarkLenght", "ShowDialogAndStartAgain")
                ' A text that is too short leads to start again rather than waiting, like the
                ' other bookmark checks.
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "BookmarkLenght", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VÉRIFICATION DU NOMBRE DE CARACTÈRE DU SIGNET
            TraceHelp.FinTrace("PreTest", "BookmarkLenght")
            ' Errors from reading bookmark.Range, such as a bookmark deleted since it was
            ' obtained, are wrapped by the next Catch unless they are already numbered.
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VÉRIFICATION DU NOMBRE DE CARACTÈRE DU SIGNET
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de BookmarkLenght du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_BookmarkLenght_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "BookmarkLenght")
            Throw exception

        End Try

        Return readyState
    End Function

#End Region

#Region "BookmarkInOnlyOneParagraph"

    ''' <summary>
    ''' Test si un méme signet est unique donc dans un seul paragraphe
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="document"></param>
    ''' <param name="numParagraph"></param>
    ''' <param name="nameBookmark"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function BookmarkInOnlyOneParagraph(resources As V1.ResourceManager, document As Document, numParagraph As Integer, nameBookmark As [String]) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As New MessageBoxContent()

        'CRÉATION D'AU         - PRESENCE D'UN SIGNET UNIQUE DANS 1 UN SEUL PARAGRAPH
        TraceHelp.DebutTrace("PreTest", "BookmarkInOnlyOneParagraph")

        Try
            ' The warning is built before any test because the three failing branches below all
            ' return the same message.
            messageBoxContent.Message = resources.GetStringValue("General_Message_D")
            messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
            messageBoxContent.Buttons = MessageBoxButtons.OK
            messageBoxContent.Icon = MessageBoxIcon.Warning
            'test si le signet est dans le paragraph donne
            If Not document.Paragraphs(numParagraph).Range.Bookmarks.Exists(nameBookmark) Then
                TraceHelp.FinTrace("PreTest", "BookmarkInOnlyOneParagraph", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If
            'test si le signet est dans le paragraph précedent
            If Not document.Paragraphs(numParagraph).Previous Is Nothing AndAlso document.Paragraphs(numParagraph).Previous().Range.Bookmarks.Exists(nameBookmark) Then
                TraceHelp.FinTrace("PreTest", "BookmarkInOnlyOneParagraph", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If
            'test si le signet est dans le paragraph suivant
            If Not document.Paragraphs(numParagraph).Next Is Nothing AndAlso document.Paragraphs(numParagraph).Next().Range.Bookmarks.Exists(nameBookmark) Then
                TraceHelp.FinTrace("PreTest", "BookmarkInOnlyOneParagraph", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "BookmarkInOnlyOneParagraph", "Ok")
            ' Ok means the bookmark was found in paragraph numParagraph and in neither neighbour.
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VÉRIFICATION DE PRESENCE D'UN SIGNET UNIQUE DANS UN SEUL PARAGRAPH
            TraceHelp.FinTrace("PreTest", "BookmarkInOnlyOneParagraph")
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VÉRIFICATION DE PRESENCE D'UN SIGNET UNIQUE DANS UN SEUL PARAGRAPH
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de BookmarkInOnlyOneParagraph du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_BookmarkInOnlyOneParagraph_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "BookmarkInOnlyOneParagraph")
            Throw exception

        End Try

        Return readyState
    End Function

#End Region

#Region "IsNumberparagraphOK"

    ''' <summary>
    ''' Passes only when the document's paragraph count equals documentManager.ParagraphsCount; one
    ''' paragraph more or fewer both fail.
    ''' </summary>
    Friend Shared Function IsNumberparagraphOK(resources As V1.ResourceManager, document As Document, documentManager As DocumentManager) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As New MessageBoxContent()

        'CRÉATION D'AU         - NOMBRE DE PARAGRAPHES
        TraceHelp.DebutTrace("PreTest", "IsNumberparagraphOK")

        Try
            If document.Paragraphs.Count <> documentManager.ParagraphsCount Then
                messageBoxContent.Message = resources.GetStringValue("General_Message_B")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "IsNumberparagraphOK", "ShowDialogAndStartAgain")
                ' Any added or deleted paragraph would shift the paragraph positions that other
                ' checks such as BookmarkInOnlyOneParagraph rely on, hence start again.
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "IsNumberparagraphOK", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            ' Errors already numbered, for example from documentManager, keep their number.
            TraceHelp.FinTrace("PreTest", "IsNumberparagraphOK")
            Throw

        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de IsNumberparagraphOK du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_IsNumberparagraphOK_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "IsNumberparagraphOK")
            Throw exception

        End Try

        Return readyState

    End Function

#End Region

#Region "isCorrectTheme"

    ''' <summary>
    ''' Test theme
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="themeInit">valeur initiale du theme sélectionné</param>
    ''' <param name="themeCompare">valeur positioné du theme dans word</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function isCorrectTheme(resources As V1.ResourceManager, themeInit As Array, themeCompare As Microsoft.Office.Core.OfficeTheme) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        ' A fresh helper instance per call supplies both the conversion and the comparison used
        ' below.
        Dim officeTheme As New TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.OfficeTheme()
        Dim messageBoxContent As New MessageBoxContent()

        'CRÉATION D'AU         - VÉRIFICATION DU CORRECT THÈME
        TraceHelp.DebutTrace("PreTest", "isCorrectTheme")

        Try
            ' The helper's default member turns the Word theme into a value compared with
            ' themeInit by isEqualArrayPropertiesTheme; the meaning of equality belongs to that
            ' helper.
            If Not officeTheme.isEqualArrayPropertiesTheme(officeTheme(themeCompare), themeInit) Then
                ' Replaces the instance created at the top with a fresh one before filling it.
                messageBoxContent = New MessageBoxContent()
                messageBoxContent.Message = resources.GetStringValue("General_Message_F")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "isCorrectTheme", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "isCorrectTheme", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VERIFICATION DU BON THÈME WORD
            TraceHelp.FinTrace("PreTest", "isCorrectTheme")
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VERIFICATION DU BON THÈME WORD
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de isCorrectTheme du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_isCorrectTheme_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "isCorrectTheme")
            Throw exception

        End Try

        Return readyState

    End Function

#End Region

#Region "structureTableOk"

    ''' <summary>
    ''' Test structure tables in document (count of column, row, cell)
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="document"></param>
    ''' <param name="countTable"></param>
    ''' <param name="indexTable"></param>
    ''' <param name="countColumn"></param>
    ''' <param name="countRow"></param>
    ''' <param name="countCell"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function structureTableOk(resources As V1.ResourceManager, document As Document, countTable As Integer, indexTable As Integer, countColumn As Integer, countRow As Integer, countCell As Integer) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        ' Prepared before any test because every failing branch below returns this same warning.
        Dim messageBoxContent As New V1.Forms.MessageBoxContent()
        'CRÉATION D'AU         - STUCTURE TABLEAU
        TraceHelp.DebutTrace("PreTest", "structureTableOk")
        Try
            messageBoxContent.Message = resources.GetStringValue("General_Message_D")
            messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
            messageBoxContent.Buttons = MessageBoxButtons.OK
            messageBoxContent.Icon = MessageBoxIcon.Warning

            ' The whole document must contain exactly countTable tables, not at least that many.
            If Not document.Tables.Count = countTable Then
                TraceHelp.FinTrace("PreTest", "structureTableOk", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If
            ' Or evaluates all three counts before deciding, and any one mismatch fails.
            ' Cells.Count is compared on its own because merged cells make it differ from columns
            ' times rows: a plain 3-column, 4-row table has 12 cells. An indexTable outside 1 to
            ' Tables.Count raises an error that reaches the outer Catch.
            If Not document.Tables(indexTable).Columns.Count = countColumn Or Not document.Tables(indexTable).Rows.Count = countRow Or Not document.Tables(indexTable).Range.Cells.Count = countCell Then
                TraceHelp.FinTrace("PreTest", "structureTableOk", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            Dim objColumn As Column
            ' Reads each column from 1 to countColumn only to see whether Word allows it; Word
            ' refuses to return individual columns in some tables with mixed cell widths.
            Try
                For i As Integer = 1 To countColumn
                    objColumn = document.Tables(indexTable).Columns(i)
                Next
            Catch ex As Exception
                TraceHelp.FinTrace("PreTest", "structureTableOk", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                ' Returns from inside the outer Try after tracing, so the Ok assignment below is
                ' skipped.
                Return readyState
            End Try

            TraceHelp.FinTrace("PreTest", "structureTableOk", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DE VERIFICATION STRUCTURE TABLEAU
            TraceHelp.FinTrace("PreTest", "structureTableOk")
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DE VERIFICATION STRUCTURE TABLEAU
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de structureTableOk du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_structureTableOk_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "structureTableOk")
            Throw exception

        Finally

        End Try

        Return readyState

    End Function

#End Region

#Region "valuesTableOk"

    ''' <summary>
    ''' Test values of table
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="initialValues"></param>
    ''' <param name="finalValues"></param>
    ''' <param name="sort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function valuesTableOk(resources As V1.ResourceManager, initialValues As List(Of String), finalValues As List(Of String), Optional sort As Boolean = False) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As New MessageBoxContent()
        ' Helper that owns the list comparison; it is released in Finally.
        Dim common As New TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.Common()

        'CRÉATION D'AU         - VALEURS TABLEAU
        TraceHelp.DebutTrace("PreTest", "valuesTableOk")

        Try
            ' Whether order matters, and how sort changes the comparison, is decided inside
            ' Common.ListEquals; this method only forwards the flag.
            If Not common.ListEquals(initialValues, finalValues, sort) Then
                ' Replaces the instance created at the top before filling in the warning.
                messageBoxContent = New MessageBoxContent()
                messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "valuesTableOk", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "valuesTableOk", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DE VERIFICATION VALEURS TABLEAU
            TraceHelp.FinTrace("PreTest", "valuesTableOk")
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DE VERIFICATION VALEURS TABLEAU
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de valuesTableOk du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_valuesTableOk_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "valuesTableOk")
            Throw exception

        Finally
            ' Runs on every exit path, including the rethrows.
            common = Nothing

        End Try

        Return readyState
    End Function

#End Region

#Region "hasShapesOk"

    ''' <summary>
    ''' Vérifie que les formes du fichier d'exercice sont toujours dans le document : un document
    ''' sans forme a été modifié hors de l'exercice, l'unité doit être recommencée.
    ''' </summary>
    Friend Shared Function hasShapesOk(resources As V1.ResourceManager, document As Document) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As New MessageBoxContent()

        TraceHelp.DebutTrace("PreTest", "hasShapesOk")

        Try
            ' Only Document.Shapes is counted, and in Word that collection does not include inline
            ' shapes. A document whose pictures are all inline therefore still counts zero here
            ' and fails; one shape of any kind is enough to pass.
            If document.Shapes.Count = 0 Then
                messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "hasShapesOk", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "hasShapesOk", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "hasShapesOk")
            Throw

        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de hasShapesOk du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_hasShapesOk_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "hasShapesOk")
            Throw exception

        End Try

        Return readyState
    End Function

#End Region

#Region "hasTemplate"

    ''' <summary>
    ''' Verify if a file exists
    ''' </summary>
    ''' <param name="templatePath">la chemin durectoire du template</param>
    ''' <param name="sTemplateFile"></param>
    ''' <param name="resources"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function hasTemplate(templatePath As String, sTemplateFile As String, resources As V1.ResourceManager) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As MessageBoxContent = Nothing

        'CRÉATION D'AU         - PRÉSENCE DE TEMPLATE
        TraceHelp.DebutTrace("PreTest", "hasTemplate")

        Try
            ' Path.Combine joins the directory and file name, and GetFullPath resolves a relative
            ' result against the process's current directory. If sTemplateFile is already rooted,
            ' Combine returns it unchanged. File.Exists returns False for a directory or an
            ' unreadable path, while characters that are invalid in a path raise an error that is
            ' wrapped below.
            If Not File.Exists(Path.GetFullPath(Path.Combine(templatePath, sTemplateFile))) Then

                messageBoxContent = New MessageBoxContent()

                messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "hasTemplate", "ShowDialogAndStartAgain")
                ' A missing template cannot be fixed in Word by the user, so the unit has to start
                ' again.
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "hasTemplate", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VÉRIFICATION DU TEMPLATE
            TraceHelp.FinTrace("PreTest", "hasTemplate")
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VÉRIFICATION DU TEMPLATE
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de hasTemplate du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_hasTemplate_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "hasTemplate")
            Throw exception

        End Try

        Return readyState
    End Function

#End Region

#Region "hasDocument"

    ''' <summary>
    ''' Verify if a file exists
    ''' </summary>
    ''' <param name="documentPath">chemin directoire document Aller à la working</param>
    ''' <param name="documentFile">document.docx</param>
    ''' <param name="resources"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function hasDocument(documentPath As String, documentFile As String, resources As V1.ResourceManager) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As MessageBoxContent = Nothing

        'CRÉATION D'AU         - PRÉSENCE DE DOCUMENT
        TraceHelp.DebutTrace("PreTest", "hasDocument")

        Try
            ' Uses the same path building as hasTemplate: for example, documentPath "work" and
            ' documentFile "document.docx" are joined and made absolute before the existence test.
            If Not File.Exists(Path.GetFullPath(Path.Combine(documentPath, documentFile))) Then
                messageBoxContent = New MessageBoxContent()
                messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "hasDocument", "ShowDialogAndStartAgain")
                ' Only existence is tested; the file's content or whether it is open in Word is
                ' not examined here.
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "hasDocument", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VÉRIFICATION DU DOCUMENT
            TraceHelp.FinTrace("PreTest", "hasDocument")
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VÉRIFICATION DU DOCUMENT
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de hasDocument du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_hasDocument_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "hasDocument")
            Throw exception

        End Try

        Return readyState
    End Function

#End Region

#Region "CountSectionOk"

    ''' <summary>
    ''' Present number section in document
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="document"> document</param>
    ''' <param name="countSection">number section</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function CountSectionOk(resources As V1.ResourceManager, document As Document, countSection As Integer) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As New MessageBoxContent()

        'CRÉATION D'AU         - NOMBRE DE SECTION
        TraceHelp.DebutTrace("PreTest", "CountSectionOk")

        Try
            ' Requires an exact count, so both an added and a removed section break fail.
            If Not document.Sections.Count = countSection Then
                messageBoxContent = New MessageBoxContent()
                messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "CountSectionOk", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "CountSectionOk", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "CountSectionOk")
            Throw

        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de CountSectionOk du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_CountSectionOk_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "CountSectionOk")
            Throw exception

        End Try

        Return readyState
    End Function

#End Region

#Region "CountTableOfContents"

    ''' <summary>
    ''' Present number tableOfContents in document
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="document"> document</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function CountTableOfContents(resources As V1.ResourceManager, document As Document) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As New MessageBoxContent()
        'CRÉATION D'AU         - NOMBRE DE SEMMAIRE
        TraceHelp.DebutTrace("PreTest", "CountTableOfContents")
        Try
            ' Exactly one table of contents is required: a document with none or with two fails.
            If document.TablesOfContents.Count <> 1 Then
                messageBoxContent = New MessageBoxContent()
                messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "CountTableOfContents", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "CountTableOfContents", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DE VERIFICATION D'UNE TABLE DE MATIERE CASSE
            TraceHelp.FinTrace("PreTest", "CountTableOfContents")
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DE VERIFICATION D'UNE TABLE DE MATIERE CASSE
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de CountTableOfContents du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_CountTableOfContents_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "CountTableOfContents")
            Throw exception

        End Try

        Return readyState
    End Function

#End Region

#Region "isMergedDocument"

    ''' <summary>
    ''' Is it a merged document
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="document"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function isMergedDocument(resources As V1.ResourceManager, document As Document) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As New MessageBoxContent()

        'CRÉATION D'AU         - TEST CHAMPS - Document fusionner
        TraceHelp.DebutTrace("PreTest", "isMergedDocument")

        Try
            ' Any main document type other than wdNotAMergeDocument passes, so the check accepts
            ' every kind of mail-merge main document Word reports.
            If document.MailMerge.MainDocumentType = WdMailMergeMainDocType.wdNotAMergeDocument Then
                messageBoxContent = New MessageBoxContent()
                messageBoxContent.Message = resources.GetStringValue("General_Message_D")
                messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace("PreTest", "isMergedDocument", "ShowDialogAndStartAgain")
                readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Exit Try
            End If

            TraceHelp.FinTrace("PreTest", "isMergedDocument", "Ok")
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isMergedDocument")
            Throw

        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de isMergedDocument du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_isMergedDocument_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "isMergedDocument")
            Throw exception

        End Try

        Return readyState
    End Function

#End Region

#Region "ViewIncorrect"

    Friend Shared Function ViewIncorrect(resources As V1.ResourceManager) As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim messageBoxContent As New MessageBoxContent()

        'CRÉATION D'AU         - VÉRIFICATION DU MODE DU DOCUMENT
        TraceHelp.DebutTrace("PreTest", "ViewIncorrect")

        Try
            ' With no Word windows open, all view checks are skipped and the method returns Ok.
            If ApplicationManager.Application.Windows.Count > 0 Then

                '' AU CROSS - Mode Zoom Avant/Arriere (CROSS) ou Reduction d'écran (AUX)
                If ApplicationManager.Application.ActiveWindow.View.Magnifier Then
                    messageBoxContent.Message = resources.GetStringValue("General_Message_AQ")
                    messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxContent.Buttons = MessageBoxButtons.OK
                    messageBoxContent.Icon = MessageBoxIcon.Warning

                    TraceHelp.FinTrace("PreTest", "ViewIncorrect", "ShowDialogAndWaitForManualAction")
                    readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)
                    Exit Try
                End If

                '' AU IND - Role de Supprimer / Modifier le Diapo de AU JALRALOR
                If ApplicationManager.Application.ActiveWindow.Panes.Count <> 1 AndAlso ApplicationManager.Application.ActiveWindow.Document IsNot Nothing Then
                    ApplicationManager.Application.ActiveWindow.Document.Activate()
                End If

                '' Tous les AU -- Role de Supprimer / Modifier les Zones de Texte (Object) - MEP 09/2014
                If ApplicationManager.Application.ActiveWindow.View.Type <> WdViewType.wdPrintView Then
                    messageBoxContent.Message = resources.GetStringValue("General_Message_AN")
                    messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    messageBoxContent.Buttons = MessageBoxButtons.OK
                    messageBoxContent.Icon = MessageBoxIcon.Warning

                    TraceHelp.FinTrace("PreTest", "ViewIncorrect", "ShowDialogAndWaitForManualAction")
                    readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)
                    Exit Try
                End If

            End If

            TraceHelp.FinTrace("PreTest", "ViewIncorrect", "Ok")
            ' Also reached when no window exists, so Ok does not prove a print-layout window is
            ' present.
            readyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VÉRIFICATION DU MODE DU DOCUMENT
            TraceHelp.FinTrace("PreTest", "ViewIncorrect")
            ' View errors already numbered elsewhere pass through unchanged.
            Throw

        Catch ex As Exception
            'CRÉATION D'AU         - SI ERREUR LORS DE LA VÉRIFICATION DU MODE DU DOCUMENT
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de ViewIncorrect du pré-test d'une AU", ex)
            exception.ErrorNumber = CInt(enuExceptionNumber.PreTest_ViewIncorrect_Error)
            Trace.TraceError("Error : " & exception.ToString())
            TraceHelp.FinTrace("PreTest", "ViewIncorrect")
            Throw exception

        End Try

        Return readyState

    End Function

#End Region

    ''' <summary>
    ''' One member per check method, set as ErrorNumber when that method wraps an unexpected
    ''' exception, so each wrapped error can be traced back to the check that raised it.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        PreTest_hasAppWord_Error = 74522429
        PreTest_CommonTasks_Error = 74522430
        PreTest_GetDocument_Error = 74522431
        PreTest_IsDocumentActive_Error = 74522432
        PreTest_BookmarkExists_Error = 74522433
        PreTest_BookmarkTextOK_Error = 74522434
        PreTest_BookmarkLenght_Error = 74522435
        PreTest_BookmarkInOnlyOneParagraph_Error = 74522436
        PreTest_IsNumberparagraphOK_Error = 74522437
        PreTest_isCorrectTheme_Error = 74522438
        PreTest_structureTableOk_Error = 74522439
        PreTest_valuesTableOk_Error = 74522440
        PreTest_hasShapesOk_Error = 74522441
        PreTest_hasTemplate_Error = 74522442
        PreTest_hasDocument_Error = 74522443
        PreTest_CountSectionOk_Error = 74522444
        PreTest_CountTableOfContents_Error = 74522445
        PreTest_isMergedDocument_Error = 74522446
        PreTest_ViewIncorrect_Error = 74522447
    End Enum

End Class
End Namespace
