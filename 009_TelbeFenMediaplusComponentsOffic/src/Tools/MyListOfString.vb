Namespace Tools
''' <summary>
''' Classe permettant de créer une liste de string overridant la fonction Equals sans être
''' obligé de parcourir toute la liste à tester.
''' </summary>
Public Class MyListOfString
    Inherits List(Of String)

    ''' <summary>
    ''' Permet de tester l'égalité entre 2 listes
    ''' </summary>
    ''' <returns>(True/False)</returns>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean

        Dim nbEquals As Integer = 0

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Equals")

        ' Any List(Of String) is accepted, including this class, so a plain list can be compared
        ' directly.
        If obj Is Nothing OrElse Not TypeOf (obj) Is List(Of String) Then

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")

            Return False

        End If

        Dim otherList As List(Of String) = CType(obj, List(Of String))

        If Me.Count <> otherList.Count Then

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")

            Return False

        Else

            ' This comparison is order-sensitive: the same strings in a different order make the
            ' lists unequal.
            For i As Integer = 0 To otherList.Count - 1
                If Me(i) <> otherList(i) Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Equals")
                    Return False
                End If
            Next

        End If

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")

        Return True

    End Function

    Public Overloads Function Equals(ByVal obj As Object, ByVal isSort As Boolean) As Boolean

        Dim otherList As List(Of String)
        Dim nbEquals As Integer = 0

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Equals")

        If obj Is Nothing OrElse Not TypeOf (obj) Is List(Of String) Then

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")

            Return False

        End If

        otherList = CType(obj, List(Of String))

        If Me.Count <> otherList.Count Then

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")

            Return False

        Else

            ' With isSort True, the lists are compared position by position, exactly as the
            ' one-argument Equals does.
            If isSort = True Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")
                Return Me.Equals(obj)
            Else

                ' Order is ignored here. Each element of this list adds one when it matches an
                ' element of the other list not yet matched, and the lists are equal when that count matches the
                ' other list's size. For example, {a,b} against {b,a} gives 2 of 2.
                Dim used(otherList.Count - 1) As Boolean
                For i As Integer = 0 To Me.Count - 1

                    For j As Integer = 0 To otherList.Count - 1

                        If Not used(j) AndAlso Me(i) = otherList(j) Then

                            used(j) = True
                            nbEquals = nbEquals + 1
                            Exit For

                        End If
                    Next

                Next

                If nbEquals <> otherList.Count Then

                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")

                    Return False

                End If
            End If

        End If

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Equals")

        Return True

    End Function

    ''' <summary>
    ''' Retourne une copie triée de la liste courante
    ''' </summary>
    Public Function copyAndSort() As List(Of String)

        ' GetRange copies into a new list, so sorting the copy leaves this list's order unchanged.
        ' An empty list gives an empty copy.
        Dim myNewList As List(Of String) = Me.GetRange(0, Me.Count)

        TraceHelp.DebutTrace(Me.[GetType].ToString(), "copyAndSort")

        myNewList.Sort()

        TraceHelp.FinTrace(Me.[GetType].ToString(), "copyAndSort")

        Return myNewList

    End Function

End Class
End Namespace
