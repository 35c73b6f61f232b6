Imports System.Globalization

Namespace Tools

    ''' <summary>
    ''' Culture d'un identifiant de paramètres régionaux (LCID), qui donne aussi le masque de saisie
    ''' « Date, abrégé » qu'Access propose pour ces paramètres.
    ''' </summary>
    Public Class MyCultureInfo
        Inherits CultureInfo

        Public Sub New(ByVal culture As Integer)
            MyBase.New(culture)
        End Sub

        ''' <summary>
        ''' Le masque de saisie de la date abrégée : 99 pour le jour et le mois, 0000 pour l'année,
        ''' dans l'ordre et avec le séparateur de la culture (ex. "99/99/0000;0;_").
        ''' </summary>
        Public Function GetLocaleMask() As String
            Dim separator As String = Me.DateTimeFormat.DateSeparator
            Dim parts As New List(Of String)
            For Each part As String In Me.DateTimeFormat.ShortDatePattern.Split(New String() {separator, "/"}, StringSplitOptions.RemoveEmptyEntries)
                parts.Add(If(part.Trim.StartsWith("y"), "0000", "99"))
            Next
            Return String.Join(separator, parts) & ";0;_"
        End Function

    End Class

End Namespace
