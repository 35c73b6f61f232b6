' Two shared helpers prepare text for a message: one makes a string safe to place in HTML, writing
' every character above 127 as a decimal numeric entity, and the other joins a "*"-separated list
' with ", " and puts it into a format message. Each bracks its work with TraceHelp start and end
' calls.
Imports System.Text
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Namespace My.Component
    Friend NotInheritable Class Test
        ''' <summary>
        ''' The private constructor keeps the class from being created; callers use only its shared
        ''' functions.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function HtmlEncode(ByVal text As String) As String
            Dim result As New System.Text.StringBuilder

            TraceHelp.DebutTrace("Test", "HtmlEncode")

            ' text must not be Nothing, since For Each over it would throw.
            For Each c As Char In text
                If AscW(c) > 127 Then
                    ' The entity holds the UTF-16 code in decimal, so "é" becomes "&#233;".
                    result.Append(String.Format("&#{0};", Convert.ToInt32(c)))
                Else
                    ' &, <, >, " and ' become entities too, so an item's name can't break the message's markup.
                    result.Append(System.Net.WebUtility.HtmlEncode(c.ToString))
                End If
            Next

            TraceHelp.FinTrace("Test", "HtmlEncode")

            Return result.ToString

        End Function

        Friend Shared Function CreateMESItems(ByVal Message As String, ByVal List As String) As String
            Dim splitTab() As String
            Dim stItems As String = ""

            TraceHelp.DebutTrace("Test", "CreateMESItems")

            ' Split always returns at least one element, so "a*b*c" becomes "a, b, c", "" stays ""
            ' and "a**b" becomes "a, , b".
            splitTab = List.Split(CChar("*"))

            For Id As Integer = 0 To splitTab.Length - 1
                If Id = 0 Then
                    stItems = stItems & splitTab(Id)
                Else
                    stItems = stItems & ", " & splitTab(Id)
                End If
            Next

            TraceHelp.FinTrace("Test", "CreateMESItems")

            ' Message's {0} placeholder receives the joined items.
            Return String.Format(Message, stItems)

        End Function

    End Class
End Namespace
