Partial Class AU3x8310

    ''' <summary>
    ''' Private nested holder that keeps a registry value's name, kind and data together as one
    ''' record, with read-write properties and no logic of its own.
    ''' </summary>
    Private Class RegistryValue

        Private pieType As Microsoft.Win32.RegistryValueKind
        Private pisName As String
        Private pioValue As Object

        ''' <summary>
        ''' Assigns through the properties, so a Nothing name or value is stored as given and no
        ''' check is made.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal type As Microsoft.Win32.RegistryValueKind, ByVal value As Object)
            Me.Name = name
            Me.Type = type
            Me.Value = value
        End Sub

        Public Property Type() As Microsoft.Win32.RegistryValueKind
            Get
                Return Me.pieType
            End Get
            Set(ByVal Value As Microsoft.Win32.RegistryValueKind)
                Me.pieType = Value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return Me.pisName
            End Get
            Set(ByVal Value As String)
                Me.pisName = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored as Object, and nothing compares its runtime type with the Type property.
        ''' </summary>
        Public Property Value() As Object
            Get
                Return Me.pioValue
            End Get
            Set(ByVal Value As Object)
                Me.pioValue = Value
            End Set
        End Property
    End Class
End Class
