' Carries one registry value as its name, a number, a RegistryValueKind and the data to store, all
' settable through properties.
Imports Microsoft.Win32

Namespace My.Component

#Region "Assistant"
Public Class RegistryValue

    Private _type As RegistryValueKind
    Private _name As String
    Private _value As Object
    Private _number As Integer
    Private _fullName As String

    Public Property Type() As RegistryValueKind
        Get
            Return _type
        End Get
        Set(ByVal value As RegistryValueKind)
            _type = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property Value() As Object
        Get
            Return _value
        End Get
        Set(ByVal value As Object)
            _value = value
        End Set
    End Property

    Public Property Number() As Integer
        Get
            Return _number
        End Get
        Set(ByVal value As Integer)
            _number = value
        End Set
    End Property

    Public ReadOnly Property FullName() As String
        Get
            ' Concatenates without a separator, so a Name of "Item" and a Number of 3 give
            ' "Item3", and a Nothing Name gives just "3".
            Return Name & Number
        End Get
    End Property

    ''' <summary>
    ''' Assigns through the properties, so each argument lands in its backing field unchanged.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal num As Integer, ByVal type As RegistryValueKind, ByVal value As Object)
        Me.Name = name
        Me.Number = num
        Me.Type = type
        Me.Value = value
    End Sub

End Class

#End Region

End Namespace
