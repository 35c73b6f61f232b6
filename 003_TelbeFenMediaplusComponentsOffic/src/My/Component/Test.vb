Namespace My.Component
Friend NotInheritable Class Test
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Permet d'encoder le code html.
    ''' </summary>
    ''' <param name="text">Texte à encoder.</param>
    ''' <returns>Le texte encodé.</returns>
    Friend Shared Function HtmlEncode(ByVal text As String) As String

        Dim m_Result = New System.Text.StringBuilder()

        Dim i As Integer = 0
        Do While i < text.Length
            Dim _char As Char = text(i)
            ' A surrogate pair gives a single entity for its code point; &, <, >, " and '
            ' become entities too, so an item's name can't break the message's markup.
            If Char.IsSurrogatePair(text, i) Then
                m_Result.Append(String.Format("&#{0};", Char.ConvertToUtf32(text, i)))
                i += 1
            ElseIf Convert.ToInt32(_char) > 127 Then
                m_Result.Append(String.Format("&#{0};", Convert.ToInt32(_char)))
            Else
                m_Result.Append(System.Net.WebUtility.HtmlEncode(_char.ToString))
            End If
            i += 1
        Loop

        Return m_Result.ToString()
    End Function
    Friend Shared Function CreateMESItems(ByVal Message As String, ByVal List As String) As String
        Dim tmp As String = ""
        Dim i As Integer

        ' "a*b*c" becomes "a, b, c"; an empty list yields "".
        Dim MessageParts() As String = List.Split("*"c)

        For i = 0 To MessageParts.Length - 1
            If (i = 0) Then
                tmp = tmp + MessageParts(i)
            Else
                tmp = tmp + ", " + MessageParts(i)
            End If
        Next

        ' Message needs {0}; literal braces must be doubled.
        Return String.Format(Message, tmp)
    End Function

End Class
End Namespace
