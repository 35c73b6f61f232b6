' Builds pieces of message text with two independent shared functions: one makes a string
' HTML-safe by turning every character above 127 into a numeric entity, and the other joins a
' star-separated list with commas and places it in the message's {0} slot.
Imports System.Text
Imports System.Web.HttpUtility
Imports System.Web

Namespace My.Component
Friend NotInheritable Class Test
    Private Sub New()
    End Sub
    Friend Shared Function HtmlEncode(ByVal text As String) As String
        Dim sb As New StringBuilder()
        For Each ch As Char In text
            If Convert.ToInt32(ch) > 127 Then
                ' Writes the UTF-16 code unit, so "é" becomes "&#233;".
                sb.Append(String.Format("&#{0};", Convert.ToInt32(ch)))
            Else
                ' &, <, >, " and ' become entities too, so an item's name can't break the message's markup.
                sb.Append(System.Net.WebUtility.HtmlEncode(ch.ToString))
            End If
        Next
        Return sb.ToString()
    End Function
    Friend Shared Function CreateMESItems(ByVal Message As String, ByVal List As String) As String
        Dim strItems As String = ""
        ' For example, "a*b*c" gives "a, b, c", and an empty List still yields one empty item, so
        ' the slot is filled with "".
        Dim Liste() As String = List.Split("*"c)
        For i As Integer = 0 To Liste.Length - 1
            If i = 0 Then
                strItems += Liste(i)
            Else
                strItems += ", " & Liste(i)
            End If
        Next
        ' Message is used as a format string, so stray braces in it raise a FormatException.
        Return String.Format(Message, strItems)
    End Function
End Class
End Namespace
