' Stand-in for Office's shared object model (Microsoft.Office.Core): SmartArt diagrams and the
' application's language settings.
Imports System.Globalization

Namespace Global.Microsoft.Office.Core

    Partial Public Class SmartArt
        Public ReadOnly Property Nodes As New SmartArtNodes()
        Public Property Layout As New SmartArtLayout()
        Public Property Color As New SmartArtColor()
        Public Property QuickStyle As New SmartArtQuickStyle()
    End Class

    Partial Public Class SmartArtNodes
        Implements IEnumerable

        Private ReadOnly items As New List(Of SmartArtNode)

        Default Public ReadOnly Property Item(Index As Object) As SmartArtNode
            Get
                Return items(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function Add() As SmartArtNode
            Dim node As New SmartArtNode()
            items.Add(node)
            Return node
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    ''' <summary>La disposition d'un SmartArt, par son identifiant (urn) et sa catégorie.</summary>
    Partial Public Class SmartArtLayout
        Public Property Id As String = ""
        Public Property Name As String = ""
        Public Property Category As String = ""
    End Class

    Partial Public Class SmartArtColor
        Public Property Id As String = ""
        Public Property Name As String = ""
    End Class

    Partial Public Class SmartArtQuickStyle
        Public Property Id As String = ""
        Public Property Name As String = ""
    End Class

    Partial Public Class SmartArtNode
        Public ReadOnly Property TextFrame2 As New TextFrame2()
    End Class

    ''' <summary>Les langues d'Office : par défaut celle de l'interface de la machine, l'anglais (1033) sous la culture invariante.</summary>
    Partial Public Class LanguageSettings
        Private ReadOnly ids As New Dictionary(Of MsoAppLanguageID, Integer)

        ''' <summary>
        ''' Unlike Office, where LanguageID is read-only, this stub accepts a value for each Id, and
        ''' an Id never set gives the same default whatever the Id.
        ''' </summary>
        Public Property LanguageID(Id As MsoAppLanguageID) As Integer
            Get
                Dim value As Integer
                If ids.TryGetValue(Id, value) Then Return value
                If CultureInfo.CurrentUICulture.Equals(CultureInfo.InvariantCulture) Then Return 1033
                Return CultureInfo.CurrentUICulture.LCID
            End Get
            Set(value As Integer)
                ids(Id) = value
            End Set
        End Property
    End Class

End Namespace
