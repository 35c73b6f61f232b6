' Holds a set of user parameters in memory as plain get/set properties: a tooltip setting stored
' as text, one Tools.Common.regState value and four integer margins. No property validates,
' converts or persists its value. Each getter returns its backing field and each setter replaces
' it, so callers fill and read the object directly.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits
Namespace Global.TelbeFen.Mediaplus.Components.Office.V2016.Access
Namespace AssignedUnits
Namespace Tools
Public Class UserParameters

    ''' <summary>
    ''' Starts empty, so ShowToolTips returns an empty string until it is set.
    ''' </summary>
    Private pisShowToolTips As String = String.Empty
    Private pisRegTrustedPath_KeyName As Tools.Common.regState ' trusted locations in office
    ''' <summary>
    ''' The four margin fields start at 0 and accept any Integer, negatives included.
    ''' </summary>
    Private pilregCustomRightMargin As Integer
    Private pilregCustomLeftMargin As Integer
    Private pilregCustomTopMargin As Integer
    Private pilregCustomBottomMargin As Integer

    'region "Usr Parameters"
    Public Property ShowToolTips() As String
        Get
            Return pisShowToolTips
        End Get
        Set(ByVal Value As String)
            pisShowToolTips = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes pisRegTrustedPath_KeyName; the property and field names differ but they
    ''' hold one value.
    ''' </summary>
    Public Property regTrustedBar_Value() As Tools.Common.regState
        Get
            Return pisRegTrustedPath_KeyName
        End Get
        Set(ByVal Value As Tools.Common.regState)
            pisRegTrustedPath_KeyName = Value
        End Set
    End Property
    Public Property regCustomLeftMargin_Value() As Integer
        Get
            Return pilregCustomLeftMargin
        End Get
        Set(ByVal Value As Integer)
            pilregCustomLeftMargin = Value
        End Set
    End Property
    Public Property regCustomRightMargin_Value() As Integer
        Get
            Return pilregCustomRightMargin
        End Get
        Set(ByVal Value As Integer)
            pilregCustomRightMargin = Value
        End Set
    End Property
    Public Property regCustomTopMargin_Value() As Integer
        Get
            Return pilregCustomTopMargin
        End Get
        Set(ByVal Value As Integer)
            pilregCustomTopMargin = Value
        End Set
    End Property
    Public Property regCustomBottomMargin_Value() As Integer
        Get
            Return pilregCustomBottomMargin
        End Get
        Set(ByVal Value As Integer)
            pilregCustomBottomMargin = Value
        End Set
    End Property

    'end region

End Class
End Namespace
End Namespace
End Namespace
