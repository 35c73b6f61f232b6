' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): the values an object's further
' members hold (Members.vb), by member and arguments.
Namespace Global.Microsoft.Office.Interop.Excel

    Friend Class StandInState
        Private ReadOnly pioValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Private Shared Function Key(ByVal name As String, ByVal args As Object()) As String
            Return name & "|" & String.Join("|", args.Select(Function(a) If(a Is Nothing OrElse TypeOf a Is System.Reflection.Missing, "", Convert.ToString(a, Globalization.CultureInfo.InvariantCulture))))
        End Function

        ''' <summary>The value set for these arguments, else a new one (created once) or Nothing.</summary>
        Public Function GetValue(ByVal name As String, ByVal create As Func(Of Object), ParamArray args As Object()) As Object
            Dim k As String = Key(name, args)
            Dim value As Object = Nothing
            If Not pioValues.TryGetValue(k, value) AndAlso create IsNot Nothing Then
                value = create()
                pioValues(k) = value
            End If
            Return value
        End Function

        Public Sub SetValue(ByVal name As String, ByVal value As Object, ParamArray args As Object())
            pioValues(Key(name, args)) = value
        End Sub
    End Class

End Namespace
