' Pre-checks run before a Word operation starts: they look at the Word process, its open
' documents, and the target document's bookmarks, tables, sections, table of contents, theme,
' mail-merge type and view. Each function returns an AssignedUnit.ReadyState: Ok with no message,
' or a warning MessageBoxContent built from resource keys with one of two outcomes.
' ShowDialogAndStartAgain marks a state that needs a restart, and ShowDialogAndWaitForManualAction
' marks one the user can correct. GetDocument fills a ByRef document that the document checks then
' read, so callers resolve it first. Every function brackets its work with DebutTrace/FinTrace and
' wraps unexpected exceptions with its own error number from the private enum.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports Tools = TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports System.IO

Namespace My.Component
    ''' <summary>
    ''' Holds only shared functions and has a private constructor, so it is never instantiated;
    ''' callers chain the checks and stop at the first state that is not Ok.
    ''' </summary>
    Friend NotInheritable Class PreTest

        ''' <summary>
        ''' When a function wraps an unexpected exception, it stores its own member of this enum in
        ''' ErrorNumber, so a logged number shows which check failed.
        ''' </summary>
        Private Enum enuExceptionNumber
            PreTest_hasAppWord_Error = 22382232
            PreTest_CommonTasks_Error = 22382233
            PreTest_GetDocument_Error = 22382234
            PreTest_IsDocumentActive_Error = 22382235
            PreTest_BookmarkExists_Error = 22382236
            PreTest_BookmarkTextOK_Error = 22382237
            PreTest_BookmarkLenght_Error = 22382238
            PreTest_BookmarkInOnlyOneParagraph_Error = 22372522
            PreTest_IsNumberparagraphOK_Error = 22372524
            PreTest_isCorrectTheme_Error = 22372528
            PreTest_structureTableOk_Error = 22372529
            PreTest_valuesTableOk_Error = 22372530
            PreTest_hasShapesOk_Error = 22372531
            PreTest_hasTemplate_Error = 22372532
            PreTest_hasDocument_Error = 22372533
            PreTest_CountSectionOk_Error = 22372534
            PreTest_CountTableOfContents_Error = 22372535
            PreTest_isMergedDocument_Error = 22372548
            PreTest_ViewIncorrect_Error = 22372552
        End Enum

        ''' <summary>
        ''' Private so the class can only be used through its shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        '*************************************************************************************
        'function hasAppWord( ) --> ReadyState
        'Check if the application is still running and is the only instance
        '*************************************************************************************
        Friend Shared Function hasAppWord(ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState

            ' Left as Nothing on the Ok path, because the Ok ReadyState is built without a
            ' message.
            Dim msgInfo As V1.Forms.MessageBoxContent = Nothing

            ' Each DebutTrace is matched by a FinTrace on every return and catch path below; any
            ' new exit path needs its own FinTrace to keep the trace paired.
            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(hasAppWord))
            Try

                ' The exited test runs before the instance count, so a dead tracked process gives
                ' StartAgain with General_Message_AM rather than the instance-count warning.
                If ApplicationManager.getProcess.HasExited Then

                    msgInfo = New V1.Forms.MessageBoxContent With
                        {
                            .Message = resources.GetStringValue("General_Message_AM"),
                            .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                            .Buttons = MessageBoxButtons.OK,
                            .Icon = MessageBoxIcon.Exclamation
                        }

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasAppWord), "ShowDialogAndStartAgain")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)

                End If
                ' GetProcessesByName counts every process with that image name on the machine, so
                ' both zero and two or more fail. For example, two separate Word processes give
                ' Length 2, which returns the manual-action state.
                If Process.GetProcessesByName("WINWORD").Length <> 1 Then

                    msgInfo = New V1.Forms.MessageBoxContent With
                        {
                            .Message = resources.GetStringValue("General_Message_J"),
                            .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                            .Buttons = MessageBoxButtons.OK,
                            .Icon = MessageBoxIcon.Exclamation
                        }
                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasAppWord), "ShowDialogAndWaitForManualAction")

                    ' Returns the wait state rather than a restart, because the extra instances
                    ' have to be closed by the user before the check can pass.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgInfo)
                End If

                TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasAppWord), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                ' A WindowsApplicationException already carries its error number, so it is
                ' rethrown with a bare Throw, which keeps its stack trace and number unchanged.
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasAppWord))
                Throw
            Catch ex2 As Exception
                ' Any other exception becomes InnerException of a new WindowsApplicationException,
                ' so the caller only ever sees that exception type from this function.
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de hasAppWord du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_hasAppWord_Error
                ' The wrapped error is written to the trace before the rethrow, so the failure is
                ' recorded at the point where it happened.
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasAppWord))
                Throw ApplicationException
            End Try

        End Function

        '*************************************************************************************
        'function CommonTasks( ) --> ReadyState
        'Check if the application is not busy
        '*************************************************************************************
        Friend Shared Function CommonTasks(ByVal resources As V1.ResourceManager, Optional ByVal is101AU As Boolean = False) As AssignedUnit.ReadyState

            Dim applicationState As ApplicationManager.EnuApplicationSate
            Dim msgInfo As V1.Forms.MessageBoxContent = Nothing

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(CommonTasks))
            Try
                ' IsApplicationAlive gives one state value, and the Select below maps it to a
                ' ReadyState.
                applicationState = ApplicationManager.IsApplicationAlive
                Select Case applicationState
                    ' Ok does nothing here and falls through to the Ok return after the Select.
                    Case ApplicationManager.EnuApplicationSate.Ok

                    ' The busy state is treated as one the user can clear, so it asks them to wait
                    ' and act rather than restart.
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        msgInfo = New V1.Forms.MessageBoxContent With
                            {
                                .Message = resources.GetStringValue("General_Message_AL"),
                                .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                                .Buttons = MessageBoxButtons.OK,
                                .Icon = MessageBoxIcon.Exclamation
                            }
                        TraceHelp.FinTrace(NameOf(PreTest), NameOf(CommonTasks), "ShowDialogAndWaitForManualAction")

                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgInfo)
                    Case Else
                        ' Every remaining state leads to a restart, except one case. For example,
                        ' is101AU = True with NotVisible leaves the Select and returns Ok; is101AU
                        ' = False with NotVisible returns StartAgain; any other state returns
                        ' StartAgain whatever the flag.
                        If Not (is101AU And applicationState = ApplicationManager.EnuApplicationSate.NotVisible) Then

                            msgInfo = New V1.Forms.MessageBoxContent With
                                {
                                    .Message = resources.GetStringValue("General_Message_AM"),
                                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                                    .Buttons = MessageBoxButtons.OK,
                                    .Icon = MessageBoxIcon.Exclamation
                                }
                            TraceHelp.FinTrace(NameOf(PreTest), NameOf(CommonTasks), "ShowDialogAndStartAgain")

                            ' This restart path uses the same General_Message_AM key that
                            ' hasAppWord uses for an exited process.
                            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                        End If
                End Select

                TraceHelp.FinTrace(NameOf(PreTest), NameOf(CommonTasks), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(CommonTasks))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de CommonTasks du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(CommonTasks))
                Throw ApplicationException
            End Try

        End Function

        ''' <summary>
        ''' Searches Word's open documents for one whose normalised full name equals documentName,
        ''' ignoring case, and hands it back through the ByRef document. Only the document side is
        ''' normalised through path, so documentName must already be in that encoded form. resources
        ''' is the AssignedUnit resource manager, which is cast to V1.ResourceManager only to read
        ''' message strings.
        ''' </summary>
        Friend Shared Function GetDocument(ByVal resources As V1.AssignedUnit.ResourceManager, ByRef document As Microsoft.Office.Interop.Word.Document, ByVal documentName As String, ByVal path As TelbeFen.Mediaplus.Components.Office.V2013.Word.Component.Paths) As AssignedUnit.ReadyState

            Dim msgInfo As New V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(GetDocument))
            Try

                ' With no documents open, document is cleared explicitly, since the ByRef argument
                ' may still hold the caller's earlier reference.
                If ApplicationManager.Application.Documents.Count = 0 Then
                    document = Nothing
                Else

                    With ApplicationManager.Application
                        ' The ByRef parameter itself is the loop variable, so Exit For leaves it
                        ' pointing at the matching document.
                        For Each document In .Documents
                            ' The full name goes through formatLocalSkyDrivePath, then encodePath,
                            ' then ToLower, and is compared with documentName.ToLower. Two names
                            ' that differ only in case therefore match.
                            If path.encodePath(path.formatLocalSkyDrivePath(document.FullName, resources, "")).ToLower = documentName.ToLower Then
                                Exit For
                            End If
                            ' After a loop finishes, a For Each variable still holds the last
                            ' element. Clearing it after each mismatch makes a search with no
                            ' match end with Nothing instead of the last open document.
                            document = Nothing
                        Next
                    End With

                End If

                If document Is Nothing Then

                    With msgInfo
                        ' Both casts must succeed; if resources cannot be converted, the exception
                        ' is wrapped with the GetDocument error number.
                        .Message = CType(resources, V1.ResourceManager).GetStringValue("General_Message_C")
                        .Title = CType(resources, V1.ResourceManager).GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(GetDocument), "ShowDialogAndStartAgain")

                    ' General_Message_C and a restart are returned both when Word has no documents
                    ' and when none of them matches.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End If

                ' Reaching Ok guarantees that document refers to the matched open document.
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(GetDocument), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(GetDocument))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de GetDocument du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_GetDocument_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(GetDocument))
                Throw ApplicationException
            End Try

        End Function

        ''' <summary>
        ''' Checks that the given document is Word's ActiveDocument; a mismatch asks the user to
        ''' switch documents rather than restart.
        ''' </summary>
        Friend Shared Function IsDocumentActive(ByVal resources As V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState

            Dim msgInfo As New V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(IsDocumentActive))
            Try
                ' A Nothing document, or reading ActiveDocument while Word has no document open,
                ' raises an exception that is wrapped below rather than returning a state.
                If Not document.Equals(ApplicationManager.Application.ActiveDocument) Then

                    msgInfo = New V1.Forms.MessageBoxContent With
                        {
                            .Message = resources.GetStringValue("General_Message_A"),
                            .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                            .Buttons = MessageBoxButtons.OK,
                            .Icon = MessageBoxIcon.Exclamation
                        }

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(IsDocumentActive), "ShowDialogAndWaitForManualAction")

                    ' General_Message_A goes with the wait state, so the user can activate the
                    ' right document and retry.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgInfo)
                End If

                TraceHelp.FinTrace(NameOf(PreTest), NameOf(IsDocumentActive), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(IsDocumentActive))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de IsDocumentActive du pré-test d'une AU", ex2)
                Trace.TraceError("Error : " & ApplicationException.ToString())
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_IsDocumentActive_Error
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(IsDocumentActive))
                Throw ApplicationException
            End Try

        End Function

        ''' <summary>
        ''' Checks that every named bookmark exists in the document, taking any number of names. An
        ''' empty argument list returns Ok.
        ''' </summary>
        Friend Shared Function BookmarkExists(ByVal resources As V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document, ByVal ParamArray bookmarks As String()) As AssignedUnit.ReadyState

            Dim msgInfo As New V1.Forms.MessageBoxContent
            Dim listBookmark As New List(Of String)

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(BookmarkExists))
            Try

                ' The names are copied into a list and checked in the order given.
                listBookmark.AddRange(bookmarks)

                For Each sBookmarkName As String In listBookmark
                    If Not document.Bookmarks.Exists(sBookmarkName) Then

                        msgInfo = New V1.Forms.MessageBoxContent With
                            {
                                .Message = resources.GetStringValue("General_Message_D"),
                                .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                                .Buttons = MessageBoxButtons.OK,
                                .Icon = MessageBoxIcon.Exclamation
                            }

                        TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkExists), "ShowDialogAndStartAgain")

                        ' The first missing name returns at once, so later names are not checked.
                        ' With ("A", "B", "C") and B missing, C is never tested.
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)

                    End If
                Next

                TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkExists), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkExists))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de BookmarkExists du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_BookmarkExists_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkExists))
                Throw ApplicationException
            Finally
                ' Runs on every path, including the early returns, and drops the local list
                ' reference.
                listBookmark = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Compares the bookmark's range text with textBookmark, ignoring case. When listChar is
        ''' given, every occurrence of each of its characters is first removed from the bookmark
        ''' text, but not from textBookmark.
        ''' </summary>
        Friend Shared Function BookmarkTextOK(ByVal resources As V1.ResourceManager, ByVal bookmark As Microsoft.Office.Interop.Word.Bookmark, ByVal textBookmark As String, Optional ByVal listChar As List(Of Char) = Nothing) As AssignedUnit.ReadyState

            Dim msgInfo As New V1.Forms.MessageBoxContent
            Dim actualTextBookmark As String = String.Empty

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(BookmarkTextOK))
            Try
                ' A Nothing listChar takes the direct comparison below. An empty list leaves the
                ' text untouched, so it gives the same result.
                If listChar IsNot Nothing Then

                    ' The text is lowercased before any character is removed, so listChar entries
                    ' have to be in lowercase to match letters.
                    actualTextBookmark = bookmark.Range.Text.ToLower

                    For Each [cChar] As Char In listChar
                        ' Each pass finds the first occurrence and removes one character. For
                        ' example, "x-y-z" with '-' becomes "xy-z", then "xyz", then IndexOf
                        ' returns -1 and the loop ends.
                        While (actualTextBookmark.IndexOf([cChar]) <> -1)
                            actualTextBookmark = actualTextBookmark.Remove(actualTextBookmark.IndexOf([cChar]), 1)
                        End While
                    Next

                    ' Only the bookmark side was stripped, so textBookmark must already leave out
                    ' the characters in listChar for a match.
                    If Not actualTextBookmark = textBookmark.ToLower Then

                        msgInfo = New V1.Forms.MessageBoxContent With
                            {
                                .Message = resources.GetStringValue("General_Message_D"),
                                .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                                .Buttons = MessageBoxButtons.OK,
                                .Icon = MessageBoxIcon.Exclamation
                            }

                        TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkTextOK), "ShowDialogAndStartAgain")

                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)

                    End If

                Else
                    ' Without stripping, the whole range text, including any trailing paragraph
                    ' mark it contains, must equal textBookmark apart from case.
                    If Not bookmark.Range.Text.ToLower = textBookmark.ToLower Then

                        msgInfo = New V1.Forms.MessageBoxContent With
                            {
                                .Message = resources.GetStringValue("General_Message_D"),
                                .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                                .Buttons = MessageBoxButtons.OK,
                                .Icon = MessageBoxIcon.Exclamation
                            }

                        TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkTextOK), "ShowDialogAndStartAgain")

                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)

                    End If
                End If

                TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkTextOK), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkTextOK))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de BookmarkTextOK du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_BookmarkTextOK_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkTextOK))
                Throw ApplicationException
            End Try

        End Function

        ''' <summary>
        ''' Fails when the bookmark text, after trimming, is shorter than minLenght. A minLenght of
        ''' zero or less always returns Ok.
        ''' </summary>
        Friend Shared Function BookmarkLenght(ByVal resources As V1.ResourceManager, ByVal bookmark As Microsoft.Office.Interop.Word.Bookmark, ByVal minLenght As Integer) As AssignedUnit.ReadyState

            Dim msgInfo As New V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(BookmarkLenght))
            Try

                ' Trim removes leading and trailing white space, including carriage returns. For
                ' example, "  ab " followed by a carriage return trims to "ab", length 2, so
                ' minLenght 3 fails and minLenght 2 passes.
                If bookmark.Range.Text.Trim().Length() < minLenght Then

                    msgInfo = New V1.Forms.MessageBoxContent With
                        {
                            .Message = resources.GetStringValue("General_Message_D"),
                            .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                            .Buttons = MessageBoxButtons.OK,
                            .Icon = MessageBoxIcon.Exclamation
                        }

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkLenght), "ShowDialogAndStartAgain")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End If

                TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkLenght), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkLenght))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de BookmarkLenght du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_BookmarkLenght_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkLenght))
                Throw ApplicationException
            End Try

        End Function

        ''' <summary>
        ''' Requires the bookmark to be in paragraph numParagraph (a one-based Word index) and
        ''' absent from the paragraphs directly before and after it. A numParagraph outside the
        ''' document makes Item raise an error, which is wrapped rather than returned as a state.
        ''' </summary>
        Friend Shared Function BookmarkInOnlyOneParagraph(ByVal resources As V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document, ByVal numParagraph As Integer, ByVal nameBookmark As String) As AssignedUnit.ReadyState

            Dim msgInfo As New V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(BookmarkInOnlyOneParagraph))
            Try

                ' The message is built once before the checks, because all three failure paths
                ' share General_Message_D.
                With msgInfo
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                ' Paragraph numParagraph must contain the bookmark at all before its neighbours
                ' are examined.
                If Not document.Paragraphs.Item(numParagraph).Range.Bookmarks.Exists(nameBookmark) Then
                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkInOnlyOneParagraph), "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End If

                ' The first paragraph has no Previous; AndAlso stops Range from being called on
                ' Nothing. Each Paragraphs.Item call fetches the paragraph again from Word.
                If document.Paragraphs.Item(numParagraph).Previous IsNot Nothing AndAlso document.Paragraphs.Item(numParagraph).Previous().Range.Bookmarks.Exists(nameBookmark) Then
                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkInOnlyOneParagraph), "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End If

                ' The same guard for the last paragraph, whose Next is Nothing.
                If document.Paragraphs.Item(numParagraph).Next IsNot Nothing AndAlso document.Paragraphs.Item(numParagraph).Next().Range.Bookmarks.Exists(nameBookmark) Then
                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkInOnlyOneParagraph), "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End If

                TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkInOnlyOneParagraph), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkInOnlyOneParagraph))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de BookmarkInOnlyOneParagraph du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_BookmarkInOnlyOneParagraph_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(BookmarkInOnlyOneParagraph))
                Throw ApplicationException
            End Try

        End Function

        ''' <summary>
        ''' Compares the document's current paragraph count with the count held by documentManager.
        ''' Any difference returns a restart with General_Message_B.
        ''' </summary>
        Friend Shared Function IsNumberparagraphOK(ByVal resources As V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document, ByVal documentManager As Tools.DocumentManager) As AssignedUnit.ReadyState

            Dim msgInfo As New V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(IsNumberparagraphOK))
            Try
                ' The test is for equality. For example, 40 paragraphs against an expected 41
                ' fails, and so does 42.
                If document.Paragraphs.Count <> documentManager.ParagraphsCount Then
                    msgInfo = New V1.Forms.MessageBoxContent With {.Message = resources.GetStringValue("General_Message_B"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation}
                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(IsNumberparagraphOK), "ShowDialogAndStartAgain")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End If
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(IsNumberparagraphOK), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(IsNumberparagraphOK))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de IsNumberparagraphOK du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_IsNumberparagraphOK_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(IsNumberparagraphOK))
                Throw ApplicationException
            End Try
        End Function

        ''' <summary>
        ''' Indexes a new Tools.OfficeTheme helper with themeCompare and uses
        ''' isEqualArrayPropertiesTheme to compare the result with themeInit. A mismatch returns a
        ''' restart with General_Message_F.
        ''' </summary>
        Friend Shared Function isCorrectTheme(ByVal resources As V1.ResourceManager, ByVal themeInit As Array, ByVal themeCompare As Microsoft.Office.Core.OfficeTheme) As AssignedUnit.ReadyState

            Dim theme As Tools.OfficeTheme = New Tools.OfficeTheme()
            Dim msgInfo As New V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(isCorrectTheme))
            Try
                ' themeInit is compared as given, so it must have the form the helper produces for
                ' themeCompare.
                If Not theme.isEqualArrayPropertiesTheme(theme(themeCompare), themeInit) Then
                    msgInfo = New V1.Forms.MessageBoxContent With
                        {
                           .Message = resources.GetStringValue("General_Message_F"),
                           .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                           .Buttons = MessageBoxButtons.OK,
                           .Icon = MessageBoxIcon.Exclamation
                        }

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(isCorrectTheme), "ShowDialogAndStartAgain")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End If
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(isCorrectTheme), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(isCorrectTheme))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de isCorrectTheme du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_isCorrectTheme_Error
                Trace.TraceError(String.Concat("Error : ", ApplicationException.ToString()))
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(isCorrectTheme))
                Throw ApplicationException
            End Try
        End Function

        ''' <summary>
        ''' Checks the document's tables in three stages: the total count must equal countTable; the
        ''' table at one-based indexTable must have exactly countColumn columns, countRow rows and
        ''' countCell cells; and each of its columns 1 to countColumn must be fetchable on its own.
        ''' </summary>
        Friend Shared Function structureTableOk(ByVal resources As V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document, ByVal countTable As Integer, ByVal indexTable As Integer, ByVal countColumn As Integer, ByVal countRow As Integer, ByVal countCell As Integer) As AssignedUnit.ReadyState

            Dim msgInfo As New V1.Forms.MessageBoxContent
            Dim Column As Microsoft.Office.Interop.Word.Column = Nothing

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(structureTableOk))
            Try
                ' The message is set up once, because all three stages share General_Message_D.
                With msgInfo
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                ' The total must match exactly, so a document with one table more or fewer fails
                ' before the chosen table is looked at.
                If document.Tables.Count() <> countTable Then

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(structureTableOk), "ShowDialogAndStartAgain")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End If

                ' Or evaluates all three counts. For a regular 3-row, 4-column table,
                ' Range.Cells.Count is 12, so merged or split cells change the cell count even
                ' when rows and columns match. An indexTable above the table count makes Item
                ' raise an error, which reaches the outer catch and is rethrown.
                If document.Tables.Item(indexTable).Columns.Count() <> countColumn Or document.Tables.Item(indexTable).Rows.Count() <> countRow Or document.Tables.Item(indexTable).Range.Cells.Count() <> countCell Then

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(structureTableOk), "ShowDialogAndStartAgain")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End If

                ' Word raises an error when Columns.Item is used on a table whose rows have
                ' different cell widths. This inner catch turns that error into a restart instead
                ' of an exception.
                Try
                    For numColumn As Integer = 1 To countColumn
                        ' The column is fetched only to trigger that error; its value is never
                        ' read.
                        Column = document.Tables.Item(indexTable).Columns.Item(numColumn)
                    Next
                Catch ex As Exception
                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(structureTableOk), "ShowDialogAndStartAgain")
                    ' This inner Catch returns before the outer catches are reached, so a
                    ' column-access failure is never wrapped or logged as an error.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End Try
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(structureTableOk), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(structureTableOk))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de structureTableOk du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_structureTableOk_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(structureTableOk))
                Throw ApplicationException
            Finally
                ' Runs on every path and drops the last column reference.
                Column = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Passes both value lists and the sort flag to Tools.Common.ListEquals; if ListEquals
        ''' reports a difference, this returns a restart with General_Message_D.
        ''' </summary>
        Friend Shared Function valuesTableOk(ByVal resources As V1.ResourceManager, ByVal initialValues As List(Of String), ByVal finalValues As List(Of String), ByVal sort As Boolean) As AssignedUnit.ReadyState
            Dim msgInfo As New V1.Forms.MessageBoxContent
            Dim Common As New Tools.Common

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(valuesTableOk))
            Try

                ' How the lists are compared, including what sort changes, is decided entirely
                ' inside ListEquals.
                If Not Common.ListEquals(initialValues, finalValues, sort) Then

                    msgInfo = New V1.Forms.MessageBoxContent With
                        {
                           .Message = resources.GetStringValue("General_Message_D"),
                           .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                           .Buttons = MessageBoxButtons.OK,
                           .Icon = MessageBoxIcon.Exclamation
                        }

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(valuesTableOk), "ShowDialogAndStartAgain")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)

                End If
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(valuesTableOk), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(valuesTableOk))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de valuesTableOk du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_valuesTableOk_Error
                Trace.TraceError("Error : " & ApplicationException.ToString)
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(valuesTableOk))
                Throw ApplicationException
            Finally
                ' The Tools.Common instance is released on every exit path, including the early
                ' return.
                Common = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Checks that the template file exists on disk. Unlike most checks, it takes resources as
        ''' its last parameter.
        ''' </summary>
        Friend Shared Function hasTemplate(ByVal templatePath As String, ByVal sTemplateFile As String, ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState

            Dim msgInfo As V1.Forms.MessageBoxContent = Nothing

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(hasTemplate))

            Try
                ' Path.Combine("C:\T", "a.dotx") gives "C:\T\a.dotx". If sTemplateFile is rooted,
                ' templatePath is ignored, and GetFullPath resolves a relative result against the
                ' current directory. File.Exists returns False for a directory or an inaccessible
                ' path, which leads to a restart; a null or invalid path makes Combine or
                ' GetFullPath throw, and that is wrapped below.
                If Not File.Exists(Path.GetFullPath(Path.Combine(templatePath, sTemplateFile))) Then

                    msgInfo = New V1.Forms.MessageBoxContent With
                        {
                            .Message = resources.GetStringValue("General_Message_D"),
                            .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                            .Buttons = MessageBoxButtons.OK,
                            .Icon = MessageBoxIcon.Exclamation
                        }

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasTemplate), "ShowDialogAndStartAgain")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)

                End If

                TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasTemplate), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasTemplate))
                Throw
            Catch ex As Exception
                ' Here the general catch reuses the name ex, which is allowed because each Catch
                ' variable is scoped to its own block.
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de hasTemplate du pré-test d'une AU", ex)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_hasTemplate_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasTemplate))
                Throw ApplicationException
            End Try

        End Function

        ''' <summary>
        ''' Checks that a document file exists on disk, with the same path handling as hasTemplate.
        ''' </summary>
        Friend Shared Function hasDocument(ByVal documentPath As String, ByVal documentFile As String, ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState

            Dim msgInfo As V1.Forms.MessageBoxContent = Nothing

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(hasDocument))

            Try
                ' Combine, then GetFullPath, then File.Exists, as in hasTemplate: a rooted
                ' documentFile overrides documentPath, and a missing file returns a restart.
                If Not File.Exists(Path.GetFullPath(Path.Combine(documentPath, documentFile))) Then

                    msgInfo = New V1.Forms.MessageBoxContent With
                        {
                            .Message = resources.GetStringValue("General_Message_D"),
                            .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                            .Buttons = MessageBoxButtons.OK,
                            .Icon = MessageBoxIcon.Exclamation
                        }

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasDocument), "ShowDialogAndStartAgain")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)

                End If

                TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasDocument), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasDocument))
                Throw
            Catch ex As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de hasDocument du pré-test d'une AU", ex)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_hasDocument_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(hasDocument))
                Throw ApplicationException
            End Try

        End Function

        ''' <summary>
        ''' Requires the document's section count to equal countSection exactly; one section more or
        ''' fewer returns a restart.
        ''' </summary>
        Friend Shared Function CountSectionOk(ByVal resources As V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document, ByVal countSection As Integer) As AssignedUnit.ReadyState

            Dim msgInfo As New V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(CountSectionOk))
            Try
                If document.Sections.Count() <> countSection Then
                    msgInfo = New V1.Forms.MessageBoxContent With
                        {
                           .Message = resources.GetStringValue("General_Message_D"),
                           .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                           .Buttons = MessageBoxButtons.OK,
                           .Icon = MessageBoxIcon.Exclamation
                        }

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(CountSectionOk), "ShowDialogAndStartAgain")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End If
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(CountSectionOk), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(CountSectionOk))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de CountSectionOk du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_CountSectionOk_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(CountSectionOk))
                Throw ApplicationException
            End Try
        End Function

        ''' <summary>
        ''' Requires exactly one table of contents: a document with none, or with two, returns a
        ''' restart.
        ''' </summary>
        Friend Shared Function CountTableOfContents(ByVal resources As V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState

            Dim msgInfo As New V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(CountTableOfContents))
            Try
                If document.TablesOfContents.Count() <> 1 Then
                    msgInfo = New V1.Forms.MessageBoxContent With
                        {
                           .Message = resources.GetStringValue("General_Message_D"),
                           .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                           .Buttons = MessageBoxButtons.OK,
                           .Icon = MessageBoxIcon.Exclamation
                        }

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(CountTableOfContents), "ShowDialogAndStartAgain")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End If

                TraceHelp.FinTrace(NameOf(PreTest), NameOf(CountTableOfContents), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(CountTableOfContents))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de CountTableOfContents du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_CountTableOfContents_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(CountTableOfContents))
                Throw ApplicationException
            End Try

        End Function

        ''' <summary>
        ''' Passes only when the document is set up as a mail-merge main document. A plain document,
        ''' whose MainDocumentType is wdNotAMergeDocument, returns a restart with General_Message_D.
        ''' </summary>
        Friend Shared Function isMergedDocument(ByVal resources As V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState

            Dim msgInfo As New V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(isMergedDocument))
            Try
                ' Any main-document type other than wdNotAMergeDocument passes, whatever kind of
                ' merge it is.
                If document.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument Then
                    msgInfo = New V1.Forms.MessageBoxContent With
                        {
                           .Message = resources.GetStringValue("General_Message_D"),
                           .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                           .Buttons = MessageBoxButtons.OK,
                           .Icon = MessageBoxIcon.Exclamation
                        }

                    TraceHelp.FinTrace(NameOf(PreTest), NameOf(isMergedDocument), "ShowDialogAndStartAgain")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgInfo)
                End If

                TraceHelp.FinTrace(NameOf(PreTest), NameOf(isMergedDocument), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(isMergedDocument))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de isMergedDocument du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_isMergedDocument_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(isMergedDocument))
                Throw ApplicationException
            End Try

        End Function

        ''' <summary>
        ''' Checks the active window's view and is the only check here that changes Word's state.
        ''' When no window is open, it returns Ok without checking anything.
        ''' </summary>
        Friend Shared Function ViewIncorrect(ByVal resources As V1.ResourceManager) As AssignedUnit.ReadyState
            Dim msgInfo As New V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace(NameOf(PreTest), NameOf(ViewIncorrect))
            Try
                ' ActiveWindow is read only when at least one window exists, because Word raises
                ' an error on ActiveWindow when there are none.
                If ApplicationManager.Application.Windows.Count > 0 Then
                    ' The Magnifier test comes first, so when both problems are present the user
                    ' sees General_Message_AQ before the view-type message.
                    If ApplicationManager.Application.ActiveWindow.View.Magnifier Then

                        msgInfo = New V1.Forms.MessageBoxContent With
                            {
                             .Message = resources.GetStringValue("General_Message_AQ"),
                             .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                             .Buttons = MessageBoxButtons.OK,
                             .Icon = MessageBoxIcon.Exclamation
                            }
                        TraceHelp.FinTrace(NameOf(PreTest), NameOf(ViewIncorrect), "ShowDialogAndWaitForManualAction")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgInfo)
                    End If
                    ' With more than one pane, the window's document is activated, and the view
                    ' test below then runs without any message for this case. The Nothing test
                    ' keeps Activate from being called on a missing document.
                    If ApplicationManager.Application.ActiveWindow.Panes.Count <> 1 AndAlso ApplicationManager.Application.ActiveWindow.Document IsNot Nothing Then
                        ApplicationManager.Application.ActiveWindow.Document.Activate()
                    End If
                    ' Every view type other than print layout fails, so draft, web and outline
                    ' views all return the wait state with General_Message_AN.
                    If ApplicationManager.Application.ActiveWindow.View.Type <> Microsoft.Office.Interop.Word.WdViewType.wdPrintView Then
                        msgInfo = New V1.Forms.MessageBoxContent With
                            {
                             .Message = resources.GetStringValue("General_Message_AN"),
                             .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                             .Buttons = MessageBoxButtons.OK,
                             .Icon = MessageBoxIcon.Exclamation
                            }
                        TraceHelp.FinTrace(NameOf(PreTest), NameOf(ViewIncorrect), "ShowDialogAndWaitForManualAction")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgInfo)
                    End If
                End If
                ' Ok is reached either with no windows open or when the magnifier is off and the
                ' view is print layout.
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(ViewIncorrect), "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(ViewIncorrect))
                Throw
            Catch ex2 As Exception
                Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de ViewIncorrect du pré-test d'une AU", ex2)
                ApplicationException.ErrorNumber = enuExceptionNumber.PreTest_ViewIncorrect_Error
                Trace.TraceError("Error : " & ApplicationException.ToString())
                TraceHelp.FinTrace(NameOf(PreTest), NameOf(ViewIncorrect))
                Throw ApplicationException
            End Try

        End Function
    End Class
End Namespace
