' Stand-in for the client SDK's resource managers (TelbeFen.Mediaplus.Client.Plugin.Base.V1 and
' .V1.AssignedUnit): the client's localized strings, read from plain key/value XML files:
'   <Resources><String Key="File_SourceName_1">Exercise.docx</String>...</Resources>
' An assigned unit's strings are in <ResourceFolder>\<AU class name>.xml, the component's shared
' ones in <ResourceFolder>\Component.xml; the host sets ResourceFolder from its configuration.
Imports System.Reflection
Imports System.Xml.Linq

Namespace Global.TelbeFen.Mediaplus.Client.Plugin.Base.V1

    Public Class ResourceManager

        Public Const BaseTableName As String = "Component"

        ''' <summary>The folder holding the resource files (set by the client from its configuration).</summary>
        Public Shared Property ResourceFolder As String = ""

        Private ReadOnly pioTableName As String

        ''' <summary>The table named tableName; the files are the client's, not the assembly's.</summary>
        Public Sub New(ByVal tableName As String, ByVal resourceAssembly As Assembly)
            pioTableName = tableName
        End Sub

        ''' <summary>The string of this table for the key, or Nothing when the table has no such key.</summary>
        Public Function GetStringValue(ByVal key As String) As String
            Return ReadTable(pioTableName, key)
        End Function

        ''' <summary>The string of the component's shared table for the key, or Nothing.</summary>
        Public Function GetBaseStringValue(ByVal key As String) As String
            Return ReadTable(BaseTableName, key)
        End Function

        ''' <summary>This table's string for the key, else the shared table's.</summary>
        Protected Function GetStringOrBaseValue(ByVal key As String) As String
            Dim value As String = GetStringValue(key)
            If value Is Nothing Then value = GetBaseStringValue(key)
            Return value
        End Function

        Private Shared Function ReadTable(ByVal tableName As String, ByVal key As String) As String
            Dim file As String = Path.Combine(ResourceFolder, tableName & ".xml")
            If Not IO.File.Exists(file) Then Return Nothing
            For Each element As XElement In XDocument.Load(file).Root.Elements("String")
                If CStr(element.Attribute("Key")) = key Then Return element.Value
            Next
            Return Nothing
        End Function

    End Class

End Namespace

Namespace Global.TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

    ''' <summary>An assigned unit's strings, with the named strings the client gives every unit.</summary>
    Public Class ResourceManager
        Inherits V1.ResourceManager

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>The name of the Office program's process.</summary>
        Public ReadOnly Property ApplicationProcessName As String
            Get
                Return GetStringOrBaseValue("ApplicationProcessName")
            End Get
        End Property

        ''' <summary>The message of a successful test.</summary>
        Public ReadOnly Property HtmlWellDone As String
            Get
                Return GetStringOrBaseValue("HtmlWellDone")
            End Get
        End Property

        ''' <summary>The message shown with an unexpected error.</summary>
        Public ReadOnly Property HtmlUnhandledError As String
            Get
                Return GetStringOrBaseValue("HtmlUnhandledError")
            End Get
        End Property

        ''' <summary>The assigned unit's title.</summary>
        Public ReadOnly Property Title As String
            Get
                Return GetStringOrBaseValue("Title")
            End Get
        End Property

        ''' <summary>The question the client shows for the assigned unit.</summary>
        Public Overridable ReadOnly Property HtmlQuery As String
            Get
                Return GetStringOrBaseValue("HtmlQuery")
            End Get
        End Property

    End Class

End Namespace
