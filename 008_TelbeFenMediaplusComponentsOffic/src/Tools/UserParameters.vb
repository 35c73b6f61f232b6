Imports System.Windows.Forms
Imports TelbeFen.Common


Namespace Tools
    ''' <summary>
    ''' Holds user preferences as plain values. No setter validates or saves anything, so ranges and
    ''' persistence are up to the caller. Margins start at 0 and ShowToolTips at an empty string.
    ''' </summary>
    Public Class UserParameters
        ''' <summary>
        ''' Kept as text rather than a Boolean, so any string passes through; assigning Nothing
        ''' replaces the empty default, and the getter then returns Nothing.
        ''' </summary>
        Private pisShowToolTips As String = String.Empty

        ''' <summary>
        ''' Has no initializer, so until regTrustedBar_Value is assigned it holds the default value
        ''' of Common.regState.
        ''' </summary>
        Private pisRegTrustedPath_KeyName As Common.regState

        ''' <summary>
        ''' The four margin fields are independent: setting one never adjusts another, and no
        ''' combined value such as left plus right is checked.
        ''' </summary>
        Private pilregCustomRightMargin As Integer
        Private pilregCustomLeftMargin As Integer
        Private pilregCustomTopMargin As Integer
        Private pilregCustomBottomMargin As Integer

        Public Property ShowToolTips As String
            Get
                Return Me.pisShowToolTips
            End Get
            Set(value As String)
                Me.pisShowToolTips = value
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes the field pisRegTrustedPath_KeyName.
        ''' </summary>
        Public Property regTrustedBar_Value() As Common.regState
            Get
                Return Me.pisRegTrustedPath_KeyName
            End Get

            Set(ByVal Value As Common.regState)
                Me.pisRegTrustedPath_KeyName = Value

            End Set

        End Property

        ''' <summary>
        ''' The getter returns exactly what the setter stored, so a value of -5 written here is read
        ''' back as -5.
        ''' </summary>
        Public Property regCustomLeftMargin_Value As Integer
            Get
                Return pilregCustomLeftMargin
            End Get

            Set(ByVal value As Integer)
                pilregCustomLeftMargin = value

            End Set
        End Property

        ''' <summary>
        ''' Same pass-through pattern as the left margin, backed by its own field.
        ''' </summary>
        Public Property regCustomRightMargin_Value As Integer
            Get
                Return pilregCustomRightMargin
            End Get

            Set(ByVal value As Integer)
                pilregCustomRightMargin = value

            End Set
        End Property


        ''' <summary>
        ''' Writes only the top margin field; the bottom margin is unaffected.
        ''' </summary>
        Public Property regCustomTopMargin_Value As Integer
            Get
                Return pilregCustomTopMargin
            End Get

            Set(ByVal value As Integer)
                pilregCustomTopMargin = value

            End Set
        End Property

        ''' <summary>
        ''' Last of the four margin properties; like the others it keeps no record of whether it was
        ''' ever set.
        ''' </summary>
        Public Property regCustomBottomMargin_Value As Integer
            Get
                Return pilregCustomBottomMargin
            End Get

            Set(ByVal value As Integer)
                pilregCustomBottomMargin = value

            End Set
        End Property


    End Class
End Namespace
