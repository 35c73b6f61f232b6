' Holds the class-wide pieces of the unit that its partial files share: the error numbers used
' when wrapping exceptions, the constructor, the Guid and a typed view of the base pioPaths.
Imports Microsoft.Office.Interop
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My
Imports System

Partial Friend Class AU2x6414
    Inherits AssignedUnitModel

#Region "Enumerations"
    ''' <summary>
    ''' One consecutive number for each lifecycle method plus IsOrganigram; each catch block sets
    ''' the matching value as ErrorNumber.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6414_PreInit_Error = 22492878
        AU2x6414_Init_Error = 22492879
        AU2x6414_InitComplete_Error = 22492880
        AU2x6414_PreTest_Error = 22492881
        AU2x6414_Test_Error = 22492882
        AU2x6414_TestComplete_Error = 22492883
        AU2x6414_IsOrganigram_Error = 22492884
    End Enum
#End Region

#Region "Constructor"
    Public Sub New()

    End Sub
#End Region

#Region "Properties"

    'Identifiant Unique
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim myGuid As System.Guid
            Return myGuid
        End Get
    End Property

#End Region

#Region "Methods"

#Region "Protected"

    ''' <summary>
    ''' The getter casts the base pioPaths with CType, so a value of another type there raises
    ''' InvalidCastException; the setter writes that same base field.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
    End Property

#End Region

#End Region

End Class
