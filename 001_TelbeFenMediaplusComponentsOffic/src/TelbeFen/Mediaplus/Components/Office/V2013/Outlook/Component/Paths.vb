' Resolves Outlook-related folder paths on top of the inherited component paths. The working
' folder is the inherited personal folder joined with a folder name read from the assigned-unit
' resources. The template folder starts from the user's Office template setting in the
' current-user registry, and the resources' templates folder name is appended to it when that name
' is absent. Each property recomputes its value on every read.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component

    ''' <summary>
''' La Classe Paths contient tous les chemins utiles pour outlook
''' </summary>
    Public Class Paths
        Inherits Client.Plugin.Base.V1.Component.Paths

        Public ReadOnly Property Workingfolder() As String
            Get
                Return System.IO.Path.Combine(PersonalFolder, AssignedUnits.My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder"))
            End Get
        End Property

        Public ReadOnly Property TemplateFolder() As String
            Get
                ' This is a case-insensitive substring test. With a resource value of T, a
                ' registry path of D:\A\T is returned as is, while D:\A becomes D:\A\T. The name
                ' counts as present wherever it occurs in the path.
                If TemplateRegistryPath.ToLower.IndexOf(AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Templates_Folder").ToLower) = -1 Then
                    Return System.IO.Path.Combine(TemplateRegistryPath, AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Templates_Folder"))
                Else
                    Return TemplateRegistryPath
                End If
            End Get
        End Property

        Private Function TemplateRegistryPath() As String


            Dim RegKey As RegistryKey = Nothing
            Dim PathKey As String = String.Empty

            TraceHelp.DebutTrace("ApplicationManager", Reflection.MethodInfo.GetCurrentMethod().Name)
            ' The key is opened read-only. A missing key yields Nothing rather than an exception,
            ' and the test below handles that case.
            RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\General", False)

            Try
                ' A UserTemplates value takes priority. Otherwise the Templates value is joined
                ' under the roaming AppData Microsoft folder, or an empty string is used when the
                ' key is missing. With an empty value, Combine returns just that Microsoft folder.
                If RegKey Is Nothing OrElse RegKey.GetValue("UserTemplates") Is Nothing Then
                    If RegKey IsNot Nothing Then PathKey = RegKey.GetValue("Templates", String.Empty).ToString
                    Return IO.Path.Combine(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString, "Microsoft").ToString, PathKey).ToString
                Else
                    Return RegKey.GetValue("UserTemplates").ToString
                End If
            Finally
                ' Closes the key on both return paths, including the one taken when the registry
                ' lookup throws.
                If RegKey IsNot Nothing Then RegKey.Close()
            End Try

        End Function

    End Class
End Namespace
