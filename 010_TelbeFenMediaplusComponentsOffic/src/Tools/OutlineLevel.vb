' Inspects the row grouping of an Excel worksheet and reports whether it differs from one expected
' layout. The constructor runs testLevel at once. testLevel reads the outline level of rows 3 to
' 22 as text and hands each level to one of six TestCase methods, chosen by row number. Each
' TestCase raises shared counters, one for each candidate layout, when the row's level matches
' what that layout expects for that row. isModifiedOutline then compares one counter with 20, so
' its answer describes the sheet as it was when the object was built.
Option Explicit On
Option Strict On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Resources

Namespace Tools

    Public Class OutlineLevel

        ''' <summary>
        ''' Each counter tallies the rows whose level fits one layout, so a full match gives 20, one
        ''' for each of rows 3 to 22. listA_NoChange expects rows 3 and 22 at level 1, rows 9, 15
        ''' and 21 at level 2, and every other row at level 3.
        ''' </summary>
        Dim listA_NoChange As Integer = 0
        ''' <summary>
        ''' listB_NoChange expects rows 3 and 4 at level 1, rows 5, 11 and 17 at level 2, and every
        ''' other row at level 3.
        ''' </summary>
        Dim listB_NoChange As Integer = 0

        ''' <summary>
        ''' isModifiedOutline compares this counter with 20; the levels it expects are listed there.
        ''' </summary>
        Dim listA_Correct As Integer = 0
        ''' <summary>
        ''' listB_Correct expects rows 3, 4, 5, 11 and 17 at level 1 and the other fifteen rows at
        ''' level 2.
        ''' </summary>
        Dim listB_Correct As Integer = 0

        ''' <summary>
        ''' Every TestCase adds to this counter on level 1, so it counts level-1 rows wherever they
        ''' are and reaches 20 only when all rows sit at level 1.
        ''' </summary>
        Dim noList As Integer = 0

        ''' <summary>
        ''' All counting happens here, so the sheet must already hold its final grouping when the
        ''' object is built. A WindowsApplicationException from testLevel passes up unchanged, and
        ''' any other error is wrapped with the New error number.
        ''' </summary>
        Public Sub New(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet)
            Try

                testLevel(sheet)

            Catch ex As WindowsApplicationException
                Throw
            Catch ex As Exception
                Throw New WindowsApplicationException("Une erreur est survenue dans la procédure New du module OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_New_Error}
            End Try
        End Sub

        ''' <summary>
        ''' Each method wraps unexpected errors with its own number, so a caller can tell from
        ''' ErrorNumber which step failed.
        ''' </summary>
        Private Enum enuExceptionNumber
            OutlineLevel_New_Error = 64510063
            OutlineLevel_testLevel_Error = 64510064
            OutlineLevel_TestCase1_Error = 64510065
            OutlineLevel_TestCase2_Error = 64510069
            OutlineLevel_TestCase3_Error = 64510072
            OutlineLevel_TestCase4_Error = 64510073
            OutlineLevel_TestCase5_Error = 64510074
            OutlineLevel_TestCase6_Error = 64510076
            OutlineLevel_isModifiedOutline_Error = 64510080
        End Enum

        ''' <summary>
        ''' Rows are read one at a time, and the level is passed as text, so only "1", "2" and "3"
        ''' can move a counter; a row at level 4 or deeper fits no layout.
        ''' </summary>
        Private Sub testLevel(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet)
            Dim i As Integer = 0
            TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Try

                For i = 3 To 22 Step 1

                    ' The row number selects the expectations for that row. For example, row 11
                    ' goes to TestCase3 together with rows 5 and 17, while row 12 appears in no
                    ' case and falls to TestCase4, like ten other unlisted rows.
                    Select Case i
                        Case 3
                            TestCase1(CType(sheet.Rows(i), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString)
                        Case 4
                            TestCase2(CType(sheet.Rows(i), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString)
                        Case 5, 11, 17
                            TestCase3(CType(sheet.Rows(i), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString)
                        Case 9, 15, 21
                            TestCase5(CType(sheet.Rows(i), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString)
                        Case 22
                            TestCase6(CType(sheet.Rows(i), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString)
                        Case Else
                            TestCase4(CType(sheet.Rows(i), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString)
                    End Select
                Next
                ' FinTrace runs once on each exit path to match the single DebutTrace, so trace
                ' indentation stays balanced even when an error is rethrown.
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Catch wae As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue dans la procédure " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " du module OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_testLevel_Error}
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw appEx
            End Try
        End Sub

        ''' <summary>
        ''' Row 3: all five layouts expect level 1, so level 1 raises every counter. At any other
        ''' level no counter can reach 20, and the outline is reported as modified.
        ''' </summary>
        Private Sub TestCase1(ByVal level As String)
            TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Try

                If level = "1" Then
                    listA_NoChange += 1
                    listB_NoChange += 1

                    listA_Correct += 1
                    listB_Correct += 1

                    noList += 1
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Catch wae As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue dans la procédure " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " du module OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase1_Error}
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw appEx
            End Try
        End Sub

        ''' <summary>
        ''' Row 4: level 1 matches the B layouts and noList, level 2 matches only listA_Correct, and
        ''' level 3 matches only listA_NoChange.
        ''' </summary>
        Private Sub TestCase2(ByVal level As String)
            TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Try

                If level = "1" Then
                    listB_NoChange += 1
                    listB_Correct += 1
                    noList += 1
                End If

                If level = "2" Then
                    listA_Correct += 1
                End If

                If level = "3" Then
                    listA_NoChange += 1
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Catch wae As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue dans la procédure " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " du module OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase2_Error}
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw appEx
            End Try
        End Sub

        ''' <summary>
        ''' Rows 5, 11 and 17: the A and B roles here are swapped compared with TestCase5, so these
        ''' rows are where the two layout families differ.
        ''' </summary>
        Private Sub TestCase3(ByVal level As String)
            TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Try

                If level = "1" Then
                    listB_Correct += 1
                    noList += 1
                End If

                If level = "2" Then
                    listB_NoChange += 1
                    listA_Correct += 1
                End If

                If level = "3" Then
                    listA_NoChange += 1
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Catch wae As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue dans la procédure " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " du module OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase3_Error}
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw appEx
            End Try
        End Sub

        ''' <summary>
        ''' Eleven rows come here, so this method decides most of each total: level 2 serves both
        ''' Correct counters and level 3 serves both NoChange counters.
        ''' </summary>
        Private Sub TestCase4(ByVal level As String)
            TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Try

                If level = "1" Then
                    noList += 1
                End If

                If level = "2" Then
                    listA_Correct += 1
                    listB_Correct += 1
                End If

                If level = "3" Then
                    listA_NoChange += 1
                    listB_NoChange += 1
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Catch wae As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue dans la procédure " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " du module OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase4_Error}
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw appEx
            End Try
        End Sub

        ''' <summary>
        ''' Rows 9, 15 and 21: the same pattern as TestCase3 with A and B exchanged, for example
        ''' level 2 adds to listA_NoChange here and to listB_NoChange there.
        ''' </summary>
        Private Sub TestCase5(ByVal level As String)
            TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Try

                If level = "1" Then
                    listA_Correct += 1
                    noList += 1
                End If

                If level = "2" Then
                    listA_NoChange += 1
                    listB_Correct += 1
                End If

                If level = "3" Then
                    listB_NoChange += 1
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Catch wae As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue dans la procédure " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " du module OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase5_Error}
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw appEx
            End Try
        End Sub

        ''' <summary>
        ''' Row 22: the same pattern as TestCase2 with A and B exchanged, so level 1 here adds to
        ''' listA_NoChange and listA_Correct instead of the B counters.
        ''' </summary>
        Private Sub TestCase6(ByVal level As String)
            TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Try

                If level = "1" Then
                    listA_NoChange += 1
                    listA_Correct += 1
                    noList += 1
                End If

                If level = "2" Then
                    listB_Correct += 1
                End If

                If level = "3" Then
                    listB_NoChange += 1
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Catch wae As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue dans la procédure " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " du module OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase6_Error}
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw appEx
            End Try
        End Sub

        ''' <summary>
        ''' Reads only counters filled by the constructor, so repeated calls give the same answer
        ''' and ignore edits made to the sheet later.
        ''' </summary>
        Public Function isModifiedOutline() As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Try

                ' The grouping counts as unchanged only when all 20 rows add to listA_Correct,
                ' that is rows 3, 9, 15, 21 and 22 at level 1 and the other rows at level 2. Any
                ' row at another level leaves the count short, so the outline is reported modified.
                If listA_Correct <> 20 Then
                    ' For example, if only row 6 is at level 3, TestCase4 adds to the NoChange
                    ' counters instead of listA_Correct, the count stops at 19, and the result is
                    ' True.
                    isModifiedOutline = True
                    TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                    Return isModifiedOutline
                Else
                    isModifiedOutline = False
                    TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                    Return isModifiedOutline
                End If

            Catch wae As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue dans la fonction " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " du module OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_isModifiedOutline_Error}
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Throw appEx
            End Try
        End Function

    End Class
End Namespace
