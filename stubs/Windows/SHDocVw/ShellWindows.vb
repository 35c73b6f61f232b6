' Stand-in for the Shell's window list (SHDocVw.ShellWindows, InternetExplorer): there is no desktop
' shell here, so the list holds no Explorer or browser window.
Namespace Global.SHDocVw

    ''' <summary>Les fenêtres ouvertes du Shell (Explorateur et navigateur).</summary>
    Public Class ShellWindows
        Implements IEnumerable

        Protected ReadOnly Windows As New List(Of InternetExplorer)

        Public ReadOnly Property Count As Integer
            Get
                Return Windows.Count
            End Get
        End Property

        Public Function Item(Optional index As Object = Nothing) As Object
            Return Windows(CInt(index))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Windows.ToArray().GetEnumerator()
        End Function

    End Class

    Public Class ShellWindowsClass
        Inherits ShellWindows
    End Class

    ''' <summary>Une fenêtre du Shell : chemin de son programme, adresse affichée.</summary>
    Public Class InternetExplorer

        Public Property FullName As String = ""
        Public Property LocationURL As String = ""

        Public Sub Quit()
        End Sub

    End Class

End Namespace
