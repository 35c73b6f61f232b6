' Adds value comparison to a List(Of String) against any List(Of String): an ordered item-by-item
' Equals override, an overload that can ignore order, and a sorted-copy helper. Both comparisons
' return False for Nothing, for a non-list argument or for a different count before they look at
' any item. The traced part of each comparison is wrapped in TraceHelp begin and end calls.
Namespace Tools
Public Class MyListOfString
    Inherits List(Of String)

    ''' <summary>
    ''' Compares position by position, so {"a","b"} equals {"a","b"} but not {"b","a"}, and two
    ''' empty lists are equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not TypeOf obj Is List(Of String) Then
            Return False
        End If

        Dim MyListOfString_Compare As List(Of String) = CType(obj, List(Of String))
        TraceHelp.DebutTrace(Me.GetType.ToString, "Equals")
        If Me.Count <> MyListOfString_Compare.Count Then
            TraceHelp.FinTrace(Me.GetType.ToString, "Equals")
            Return False
        Else
            For i As Integer = 0 To MyListOfString_Compare.Count - 1
                If Me.Item(i) <> MyListOfString_Compare.Item(i) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "Equals")
                    Return False
                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "Equals")
            Return True
        End If

    End Function

    ''' <summary>
    ''' Sort = True means order matters and defers to Equals(obj). False counts the items of this
    ''' list that occur in obj, each item of obj matched at most once.
    ''' </summary>
    Public Overloads Function Equals(ByVal obj As Object, ByVal Sort As Boolean) As Boolean
        Dim CountEquals As Integer = 0
        If obj Is Nothing OrElse Not TypeOf obj Is List(Of String) Then
            Return False
        End If
        Dim MyListOfString_Compare As List(Of String) = CType(obj, List(Of String))
        TraceHelp.DebutTrace(Me.GetType.ToString, "Equals")
        If Me.Count <> MyListOfString_Compare.Count Then
            TraceHelp.FinTrace(Me.GetType.ToString, "Equals")
            Return False
        Else
            If Sort Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Equals")
                Return Equals(obj)
            Else
                ' Matching removes items from a copy, so the caller's list is never modified.
                Dim rest As New List(Of String)(MyListOfString_Compare)
                For i As Integer = 0 To Me.Count - 1
                    For j As Integer = 0 To rest.Count - 1
                        If Me.Item(i) = rest.Item(j) Then
                            CountEquals += 1
                            ' Each item of obj is matched once: {"a","a"} against {"a","b"}
                            ' gives 1 and returns False.
                            rest.RemoveAt(j)
                            Exit For
                        End If
                    Next
                Next

                ' The counts are already equal, so CountEquals reaches the count only if every
                ' item found its own partner: {"a","b"} against {"b","a"} gives 2 and returns
                ' True.
                If CountEquals <> MyListOfString_Compare.Count Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "Equals")
                    Return False
                End If
            End If
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "Equals")
        Return True
    End Function

    Public Function copyAndSort() As List(Of String)
        ' GetRange builds a new list that Sort then orders in place, so this list keeps its order;
        ' an empty list yields an empty copy.
        copyAndSort = Me.GetRange(0, Me.Count)
        copyAndSort.Sort()
    End Function
End Class
End Namespace
