' Holds the class identity and shared plumbing: a Guid override, a typed view of the base path
' object that Init, Test and TestComplete use to find working and template folders, and the error
' numbers each phase wraps into its exceptions.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.My
Imports Microsoft.Office.Interop.Excel

Partial Friend Class AU4x8108
    Inherits AssignedUnitModel

#Region "Variables Privées"

#End Region

#Region " Propriétés "
#Region "Property Guid"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region


    Protected Property Paths As Component.Paths
        Get
            ' The cast runs on every read, so a non-Paths object stored in pioPaths through the
            ' base class fails here with InvalidCastException.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#End Region


#Region " Méthodes "

#Region "Fonctions privées"
#End Region

#End Region


#Region " Enumérations "
#End Region


#Region "Gestions des Exceptions"
    'N° des exceptions gérées par cette classe
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each matching phase's generic catch, and GetWorkBook108's, passes its value through CInt
        ''' into the ErrorNumber of the WindowsApplicationException it throws.
        ''' </summary>
        AU4x8108_PreInit_Error = 64509681
        AU4x8108_Init_Error = 64509682
        AU4x8108_InitComplete_Error = 64509683
        AU4x8108_PreTest_Error = 64509684
        AU4x8108_Test_Error = 64509685
        AU4x8108_TestComplete_Error = 64509686
        AU4x8108_GetWorkBook108_Error = 64509687
    End Enum
#End Region

End Class
