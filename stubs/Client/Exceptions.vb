' Stand-in for the client SDK's TelbeFen.Common.Exceptions: the exception types the parts throw and catch.
Namespace Global.TelbeFen.Common.Exceptions

    ''' <summary>Base of the client's exceptions: an Exception that carries an error number.</summary>
    Public Class BaseException
        Inherits Exception

        Public Property ErrorNumber As Long

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        Public Overrides Function ToString() As String
            Return "[" & ErrorNumber & "] " & MyBase.ToString()
        End Function
    End Class

    ''' <summary>The wrapper the plug-ins throw for any error of theirs.</summary>
    Public Class WindowsApplicationException
        Inherits BaseException

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        ''' <summary>Names the source of the error before the inner exception and the message.</summary>
        Public Sub New(ByVal source As String, ByVal innerException As Exception, ByVal message As String)
            MyBase.New(message, innerException)
            Me.Source = source
        End Sub
    End Class

End Namespace
