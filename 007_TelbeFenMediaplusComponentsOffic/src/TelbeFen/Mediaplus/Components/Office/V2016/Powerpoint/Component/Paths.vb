Imports System.IO
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
    ''' <summary>
    ''' Dossiers de travail, des modèles et des thèmes des exercices PowerPoint 2016 (clés 16.0), et
    ''' conversion des chemins entre le dossier local OneDrive/SkyDrive et son adresse en ligne.
    ''' </summary>
    Public Class Paths
        Inherits Client.Plugin.Base.V1.Component.Paths

        ''' <summary>
        ''' Every registry path read in this class starts with this prefix, and the trailing
        ''' backslash lets a sub-key such as "PowerPoint\Options" be appended directly.
        ''' </summary>
        Private Const OfficeKey As String = "Software\Microsoft\Office\16.0\"
        ''' <summary>
        ''' An empty string means "not resolved yet", so the CustomTemplatesPath getter looks the
        ''' folder up again on each read while the field is still empty.
        ''' </summary>
        Private _customTemplatesPath As String = String.Empty
        ''' <summary>
        ''' Only TemplateFolder fills this field. If CustomTemplatesPath is read first, the fallback
        ''' combines Documents with an empty name, which gives the Documents folder itself, and that
        ''' result is then kept.
        ''' </summary>
        Private _customOfficeTemplatesFolderName As String = String.Empty

        ''' <summary>
        ''' Dossier de travail de l'exercice : JalralorExercise_Folder sous le dossier Documents
        ''' (propriété par défaut : paths(resources)).
        ''' </summary>
        Default Public ReadOnly Property WorkingFolder(ByVal resource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' If the resource value is a rooted path, Path.Combine returns it unchanged and
                ' PersonalFolder is ignored. GetFullPath then resolves any ".." segments.
                Return Path.GetFullPath(Path.Combine(PersonalFolder, resource.GetStringValue("JalralorExercise_Folder")))
            End Get
        End Property

        Public ReadOnly Property WorkingFile(ByVal resource As Base.V1.AssignedUnit.ResourceManager, Optional ByVal fileName As String = "") As String
            Get
                ' With the default empty fileName, Path.Combine returns the folder itself, so
                ' WorkingFile(resource) equals WorkingFolder(resource).
                Return Path.Combine(WorkingFolder(resource), fileName)
            End Get
        End Property

        ''' <summary>Dossier des thèmes, sous le dossier des modèles Office de l'utilisateur.</summary>
        Public ReadOnly Property Themes(ByVal resource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' When AppDataTemplatePath is empty because the Common\General key is missing, the
                ' combination is just the Themes value, and GetFullPath resolves it against the
                ' current directory.
                Return Path.GetFullPath(Path.Combine(AppDataTemplatePath, resource.GetStringValue("Themes_Folder")))
            End Get
        End Property

        ''' <summary>Dossier des modèles de l'exercice, sous le dossier "Modèles Office personnalisés".</summary>
        Public ReadOnly Property TemplateFolder(ByVal resource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' This must run before CustomTemplatesPath is read on the next line, because its
                ' fallback uses the field. Once a path has been kept, later values set here change
                ' nothing.
                _customOfficeTemplatesFolderName = resource.GetBaseStringValue("Custom_Office_Templates")
                Return Path.GetFullPath(Path.Combine(CustomTemplatesPath, resource.GetBaseStringValue("Templates_Folder")))
            End Get
        End Property

        ''' <summary>
        ''' Dossier "Modèles Office personnalisés" : l'option PersonalTemplates de PowerPoint 2016,
        ''' sinon Documents\Custom_Office_Templates. Gardé une fois trouvé.
        ''' </summary>
        Public Property CustomTemplatesPath As String
            Get
                ' Only the empty string triggers a lookup. String.Empty.Equals(Nothing) is False,
                ' so after the setter stores Nothing the getter returns Nothing without reading
                ' the registry.
                If String.Empty.Equals(_customTemplatesPath) Then
                    Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeKey & "PowerPoint\Options", False)
                        If regKey IsNot Nothing AndAlso regKey.GetValue("PersonalTemplates") IsNot Nothing Then
                            ' The registry value is kept exactly as stored, without GetFullPath,
                            ' unlike the fallback on the next branch.
                            _customTemplatesPath = regKey.GetValue("PersonalTemplates").ToString()
                        Else
                            _customTemplatesPath = Path.GetFullPath(Path.Combine(PersonalFolder, _customOfficeTemplatesFolderName))
                        End If
                    End Using
                End If
                Return _customTemplatesPath
            End Get
            Set(value As String)
                ' Storing an empty string makes the next read resolve the folder again from the
                ' registry.
                _customTemplatesPath = value
            End Set
        End Property

        ''' <summary>
        ''' Dossier des modèles Office : UserTemplates, sinon Templates (Common\General) sous
        ''' AppData\Microsoft.
        ''' </summary>
        Public ReadOnly Property AppDataTemplatePath() As String
            Get
                ' Each exit path of this getter calls FinTrace, including the early return, so the
                ' traces stay paired.
                Tracehelp.DebutTrace("Paths", "AppDataTemplatePath")
                Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeKey & "Common\General", False)
                    Dim result As String = String.Empty
                    ' Nothing is cached here, so the registry is read again on every access.
                    If regKey Is Nothing Then Tracehelp.FinTrace("Paths", "AppDataTemplatePath") : Return result
                    If regKey.GetValue("UserTemplates") Is Nothing Then
                        ' The default 0 means a missing Templates value turns into the folder name
                        ' "0". With a Templates value of "Templates", the result is
                        ' ApplicationData\Microsoft\Templates.
                        result = Path.GetFullPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", regKey.GetValue("Templates", 0).ToString))
                    Else
                        result = regKey.GetValue("UserTemplates").ToString
                    End If
                    Tracehelp.FinTrace("Paths", "AppDataTemplatePath")
                    Return result
                End Using
            End Get
        End Property

        ''' <summary>Vrai quand le dossier de travail ou des modèles est dans le dossier synchronisé.</summary>
        Function isSkyDriveUsed(ByVal resources As Base.V1.AssignedUnit.ResourceManager) As Boolean
            ' OrElse stops at the first True, so TemplateFolder, which also sets
            ' _customOfficeTemplatesFolderName, runs only when the working folder is not in the
            ' synced folder.
            Return isSkyDrivePath(WorkingFolder(resources)) OrElse isSkyDrivePath(TemplateFolder(resources))
        End Function

        Private Function isSkyDrivePath(ByVal inputPath As String) As Boolean
            ' The registry and the process list are read again on every call.
            Dim local As String = pathSkyDrive()
            Dim url As String = getSkyDriveUrl(local)
            ' Without an online address the answer is False, even when a local synced folder
            ' exists.
            If url Is Nothing Then Return False
            ' Both tests ignore case. The address must be a prefix, while the local folder may
            ' appear anywhere in the path.
            Return inputPath.ToLower.StartsWith(url.ToLower) OrElse inputPath.ToLower.Contains(local.ToLower)
        End Function

        ' Encode le path
        Function encodePath(ByVal path As String) As String
            ' The prefix test ignores case and also covers https. Turning %20 into spaces first
            ' keeps EscapeUriString from encoding it twice, so "a%20b" comes back as "a%20b"
            ' rather than "a%2520b".
            If path.ToLower.StartsWith("http") Then
                Return Uri.EscapeUriString(path.Replace("%20", " "))
            End If
            Return path.Replace("%20", " ")
        End Function

        ''' <summary>
        ''' Chemin en minuscules de path1 (joint à path2) : une adresse en ligne du dossier
        ''' synchronisé devient son chemin local quand l'exercice travaille dans ce dossier.
        ''' </summary>
        Function formatLocalSkyDrivePath(ByVal path1 As String, ByVal resources As Base.V1.AssignedUnit.ResourceManager, Optional ByVal path2 As String = "") As String
            ' This matches "http" anywhere in the string, not only at the start.
            Dim isUrl As Boolean = path1.ToLower.Contains("http")
            If isUrl AndAlso isSkyDrivePath(path1) AndAlso isSkyDriveUsed(resources) Then
                Dim local As String = pathSkyDrive()
                Dim url As String = getSkyDriveUrl(local)
                ' With address "u" and local folder "c:\od", the text "u/docs/a%20b.pptx" becomes
                ' "c:\od\docs\a b.pptx". It is lowercased, the prefix is swapped, slashes become
                ' backslashes and %20 becomes a space.
                Dim toLocal = Function(p As String) p.ToLower.Replace(url.ToLower, local.ToLower).Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar).Replace("%20", " ")
                ' path2 goes through the same conversion, so a relative part only gets lowercased,
                ' its slashes turned into backslashes and its %20 decoded.
                Return If(path2 = "", toLocal(path1), Path.Combine(toLocal(path1), toLocal(path2)))
            End If
            If path2 = "" Then Return path1.ToLower
            ' Trimming both sides leaves exactly one slash at the join: "a/" and "/b" give "a/b".
            If isUrl Then Return (path1.TrimEnd("/"c) & "/" & path2.TrimStart("/"c)).ToLower
            Return Path.Combine(path1, path2).ToLower
        End Function

        ''' <summary>Adresse en ligne du dossier synchronisé (compte connecté d'Office 2016), Nothing sans compte.</summary>
        Private Function getSkyDriveUrl(ByVal pathSkyDrive As String) As String
            ' An empty local folder, which means no sync client is running or no folder is set,
            ' gives no address.
            If pathSkyDrive = String.Empty Then Return Nothing
            Dim idCID As String = Nothing
            Using regkey As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeKey & "Common\Identity", False)
                If regkey Is Nothing Then Return Nothing
                ' SkyDriveClientIdentity wins when present; ConnectedAccountCID is read only as
                ' the fallback.
                idCID = CStr(If(regkey.GetValue("SkyDriveClientIdentity"), regkey.GetValue("ConnectedAccountCID")))
            End Using
            If String.IsNullOrEmpty(idCID) Then Return Nothing
            Dim serviceUserId As String = Nothing
            Using regkey As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeKey & "Common\Identity\Identities", False)
                If regkey Is Nothing Then Return Nothing
                For Each name As String In regkey.GetSubKeyNames()
                    Using subkey As RegistryKey = regkey.OpenSubKey(name, False)
                        ' Sub-key names are matched by prefix, ignoring case, and the first one
                        ' that has a ProviderId wins.
                        If subkey IsNot Nothing AndAlso subkey.GetValue("ProviderId") IsNot Nothing AndAlso name.StartsWith(idCID, StringComparison.OrdinalIgnoreCase) Then
                            serviceUserId = subkey.GetValue("ProviderId").ToString
                            Exit For
                        End If
                    End Using
                Next
            End Using
            If String.IsNullOrEmpty(serviceUserId) Then Return Nothing
            Using regkey As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeKey & "Common\ServicesManagerCache\Identities", False)
                If regkey Is Nothing Then Return Nothing
                For Each name As String In regkey.GetSubKeyNames()
                    Using subkey As RegistryKey = regkey.OpenSubKey(name, False)
                        For Each service As String In subkey.GetSubKeyNames()
                            Using identity As RegistryKey = subkey.OpenSubKey(service)
                                ' A missing ServiceUserId reads as "", which never equals the
                                ' non-empty serviceUserId checked earlier.
                                If identity IsNot Nothing AndAlso CStr(identity.GetValue("ServiceUserId", "")).ToLower = serviceUserId.ToLower AndAlso identity.GetValue("ConnectionUrl") IsNot Nothing Then
                                    ' Returning from inside the nested Using blocks still disposes
                                    ' every open key.
                                    Return identity.GetValue("ConnectionUrl").ToString
                                End If
                            End Using
                        Next
                    End Using
                Next
            End Using
            Return Nothing
        End Function

        ''' <summary>Dossier local synchronisé, vide quand le client de synchronisation ne tourne pas.</summary>
        Private Function pathSkyDrive() As String
            Dim skyDrivePath As String = String.Empty
            Using regkey As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeKey & "Common\Internet", False)
                If regkey Is Nothing OrElse regkey.GetValue("LocalSyncClientDiskLocation") Is Nothing Then Return String.Empty
                ' The value is read as a multi-string array, and only its first entry is used.
                skyDrivePath = DirectCast(regkey.GetValue("LocalSyncClientDiskLocation"), String())(0)
            End Using
            ' A process named either OneDrive or SkyDrive is enough; without one, the registry
            ' folder is discarded.
            If Process.GetProcessesByName("OneDrive").Length = 0 AndAlso Process.GetProcessesByName("SkyDrive").Length = 0 Then Return String.Empty
            Return skyDrivePath
        End Function

    End Class
End Namespace
