' Declares the state shared by the lifecycle methods of AU7x8405: helper objects, the
' userParameters saved in PreInit and restored in TestComplete, and the mail body and EntryID
' recorded in InitComplete for Test and TestComplete.
Imports Microsoft.Office.Interop
Imports jalralorOutTrace = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports jalralorOutComm = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports jalralorComPRO = TelbeFen.Mediaplus.Components.Office.V2016.Outlook
Imports jalralorBase = TelbeFen.Common.Exceptions

Partial Friend Class AU7x8405
    Inherits AssignedUnitModel

    Private userParameters As Tools.UserParameters = New Tools.UserParameters
    Private jalralorManager As Tools.JalralorFolderManager = New Tools.JalralorFolderManager
    Private common As Tools.Common = New Tools.Common
    Private dialogBox As Tools.DialogBox = New Tools.DialogBox
    Private initBodyMail As String = String.Empty
    Private entryId As String


    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property


    ''' <summary>
    ''' Fait référence à la classe <see cref="jalralorComPRO.Component.Paths">Paths</see> du composant.
    ''' </summary>
    Protected Overloads Property Paths() As jalralorComPRO.Component.Paths
        Get
            ' DirectCast throws InvalidCastException when the base holds a Paths of another type;
            ' the setter writes straight to the base property.
            Return DirectCast(MyBase.Paths, jalralorComPRO.Component.Paths)
        End Get
        Set(ByVal value As jalralorComPRO.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

End Class
