' Loads the class's localized strings through a nested resource manager, which also remembers the
' kind of mail account found at run time and picks the query text from it. PreInit and PreTest
' cast pioResources to this nested type, so it must have been created by SetResource. The
' enumeration lists the error numbers attached to the exceptions that each method wraps.
Imports System.Reflection
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports jalralorEi = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports jalralorIBase = TelbeFen.Mediaplus.Client.Plugin.Base
Imports jalralorTrace = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.TraceHelp
Imports jalralorComTRACE = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports jalralorBase = TelbeFen.Common.Exceptions
Imports jalralorComPRO = TelbeFen.Mediaplus.Components.Office.V2016.Outlook

Friend Partial Class AU7x8405
    Inherits AssignedUnitModel

    Public Overrides Sub SetResource(ByVal resourceAssembly As Assembly)

        ' Resources are looked up under the runtime class name, Me.GetType.Name, in the given
        ' assembly.
        pioResources = New AU7x8405.ResourceManager(Me.GetType.Name, resourceAssembly)

    End Sub

    Public Class ResourceManager
        Inherits Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        ''' <summary>
        ''' Starts as Exchange, so HtmlQuery returns the "Html_Query" text until PreInit or PreTest
        ''' stores the account type actually found.
        ''' </summary>
        Dim stateAccount As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.Common.enuAccountType = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.Common.enuAccountType.Exchange

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As Assembly)

            MyBase.New(typeName, resourceAssembly)

        End Sub

        Public Overrides ReadOnly Property HtmlQuery As String
            Get
                ' Only the None account type switches to "Html_Query_NotAccount"; Exchange and
                ' every other value use "Html_Query".
                Select Case Me.DefaultStoreType
                    Case Tools.Common.enuAccountType.None
                        Return Me.GetStringValue("Html_Query_NotAccount")
                    Case Else
                        Return Me.GetStringValue("Html_Query")
                End Select

            End Get
        End Property

        Public Property DefaultStoreType() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.Common.enuAccountType
            Get
                Return stateAccount
            End Get
            Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.Common.enuAccountType)
                stateAccount = value
            End Set
        End Property


    End Class


    ''' <summary>
    ''' Each value becomes the ErrorNumber of the WindowsApplicationException that the method of the
    ''' same name throws when it wraps an unexpected exception.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU7x8405_PreInit_Error = 74541995
        AU7x8405_Init_Error = 74541997
        AU7x8405_InitComplete_Error = 74541998
        AU7x8405_PreTest_Error = 74541999
        AU7x8405_Test_Error = 74542000
        AU7x8405_TestComplete_Error = 74542001
        AU7x8405_getListHwndInspectors_Error = 74542002
        AU7x8405_getListHwndMail_Error = 74542003
        AU7x8405_getMailModified_Error = 74542004

    End Enum

End Class
