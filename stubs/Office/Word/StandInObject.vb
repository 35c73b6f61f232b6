' Stand-in for Word's object model (Microsoft.Office.Interop.Word): the property bag that the
' stand-in's objects keep their state in, and that SaveAs writes to the document's file.
Imports System.Xml.Linq

Namespace Global.Microsoft.Office.Interop.Word

    ''' <summary>Named values of one object (a paragraph's format, a shape, a font…).</summary>
    Public Class PropertyBag
        Inherits Dictionary(Of String, Object)

        Public Function GetValue(Of T)(ByVal name As String, ByVal defaultValue As T) As T
            Dim value As Object = Nothing
            If TryGetValue(name, value) Then Return CType(value, T)
            Return defaultValue
        End Function

        Public Function ToXml(ByVal name As String) As XElement
            Dim element As New XElement(name)
            For Each pair As KeyValuePair(Of String, Object) In Me
                If pair.Value IsNot Nothing Then
                    element.Add(New XElement("V", New XAttribute("n", pair.Key), New XAttribute("t", pair.Value.GetType().FullName), Convert.ToString(pair.Value, Globalization.CultureInfo.InvariantCulture)))
                End If
            Next
            Return element
        End Function

        Public Sub FromXml(ByVal element As XElement)
            Clear()
            If element Is Nothing Then Return
            For Each value As XElement In element.Elements("V")
                Dim type As Type = If(GetType(PropertyBag).Assembly.GetType(value.@t), System.Type.GetType(value.@t))
                If type.IsEnum Then
                    Me(value.@n) = [Enum].Parse(type, value.Value)
                Else
                    Me(value.@n) = Convert.ChangeType(value.Value, type, Globalization.CultureInfo.InvariantCulture)
                End If
            Next
        End Sub
    End Class

    Friend Module Arguments
        ''' <summary>Whether an optional argument was given (not left out, Nothing or Type.Missing).</summary>
        Friend Function Given(ByVal value As Object) As Boolean
            Return value IsNot Nothing AndAlso Not TypeOf value Is System.Reflection.Missing
        End Function
    End Module

    ''' <summary>An object of the stand-in whose state is a property bag.</summary>
    Public MustInherit Class StandInObject
        Friend ReadOnly Values As New PropertyBag

        Protected Function GetValue(Of T)(ByVal name As String, ByVal defaultValue As T) As T
            Return Values.GetValue(name, defaultValue)
        End Function

        Protected Sub SetValue(ByVal name As String, ByVal value As Object)
            Values(name) = value
        End Sub
    End Class

End Namespace
