' Resolves the folders a PowerPoint assigned unit works with and recognises paths inside the
' user's SkyDrive folder. The working, theme and template folders combine resource strings with
' the personal folder or with Office folders read from the current user's registry. The custom
' template path is cached after its first lookup. The SkyDrive helpers read the local sync folder,
' then walk the Office identity registry keys to find the account's online URL, so
' formatLocalSkyDrivePath can map a URL under that account back to the local folder. Each SkyDrive
' check repeats these lookups and can wait about 5 seconds for the sync client.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits
Imports System.IO
Imports Microsoft.Win32
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base


Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
    Public Class Paths
        Inherits Client.Plugin.Base.V1.Component.Paths

#Region "Variables"
        ''' <summary>
        ''' Filled by ReturnAppDataTemplatePath each time AppDataTemplatePath is read.
        ''' </summary>
        Dim appDataTemplates As String = String.Empty
        ''' <summary>
        ''' Empty means not yet resolved; once set, the value is reused by TemplateFolder.
        ''' </summary>
        Dim _customTemplatesPath As String = String.Empty
        ''' <summary>
        ''' Set by TemplateFolder and read by the fallback in SetCustomTemplatesPath. If
        ''' CustomTemplatesPath is read before TemplateFolder has run, the fallback combines
        ''' PersonalFolder with an empty name, giving PersonalFolder itself.
        ''' </summary>
        Dim _customOfficeTemplatesFolderName As String = String.Empty
#End Region

#Region "Proprietes"
        ''' <summary>
        ''' The getter reruns the registry lookup on every read, so a value assigned through the
        ''' setter is replaced whenever the Office General key exists; if the key is missing, the
        ''' last value is kept.
        ''' </summary>
        Public Property AppDataTemplatePath() As String
            Get
                ReturnAppDataTemplatePath()
                Return appDataTemplates
            End Get
            Set(ByVal value As String)
                appDataTemplates = value
            End Set
        End Property

        ''' <summary>
        ''' Accesseur de lecture de la propriété "WorkingFolder" d'un objet Paths
        ''' On en a besoin pour afficher le nom du dossier de travail dans le noeud "html" de l'arborescence
        ''' du menu "Fichier" du client Abstract
        ''' </summary>
        ''' <remarks>Cette propriété n'existe pas dans la classe de base abstraite</remarks>
        Default Public Overloads ReadOnly Property WorkingFolder(ByVal resource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                ' Default property, so paths(resources) returns this folder. It is
                ' JalralorExercise_Folder placed under PersonalFolder. If that resource value is
                ' absolute, Path.Combine ignores PersonalFolder.
                Return System.IO.Path.GetFullPath(System.IO.Path.Combine(PersonalFolder, resource.GetStringValue("JalralorExercise_Folder")))
            End Get
        End Property

        ''' <summary>
        ''' Joins the working folder and fileName. An empty fileName returns the folder itself, and
        ''' an absolute fileName replaces the folder entirely.
        ''' </summary>
        Public Overloads ReadOnly Property WorkingFile(ByVal resource As Base.V1.AssignedUnit.ResourceManager, Optional ByVal fileName As String = "") As String
            Get
                Return System.IO.Path.Combine(Me.WorkingFolder(resource), fileName)
            End Get
        End Property


        ''' <summary>
        ''' Depends on AppDataTemplatePath, so every call repeats the registry read.
        ''' </summary>
        Public Overloads ReadOnly Property Themes(ByVal resource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                Return System.IO.Path.GetFullPath(System.IO.Path.Combine(AppDataTemplatePath, resource.GetStringValue("Themes_Folder")))
            End Get
        End Property

        ''' <summary>
        ''' Accesseur de lecture de la propriété "TemplatesFolder" d'un objet Paths
        ''' </summary>
        ''' <remarks>Cette propriété surcharge celle de la classe de base abstraite pour pointer
        ''' sur le dossier "Mes Documents" et non le dossier de l'application client</remarks>
        Public Overloads ReadOnly Property TemplateFolder(ByVal resource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                'récupération du nom du dossier Office Custom Template
                _customOfficeTemplatesFolderName = resource.GetBaseStringValue("Custom_Office_Templates")

                'Récupération du chemin du dossier "Template Custom Office"
                _customTemplatesPath = CustomTemplatesPath
                ' Both folder names come from GetBaseStringValue. Because the custom path is
                ' cached, later changes to the registry or to the resource name do not change the
                ' result.
                Return System.IO.Path.GetFullPath(System.IO.Path.Combine(_customTemplatesPath, resource.GetBaseStringValue("Templates_Folder")))
            End Get
        End Property

        ''' <summary>
        ''' Récupère le chemin du dossier Template Custom Office
        ''' </summary>
        Public Property CustomTemplatesPath As String
            Get
                ' An empty string is the "not resolved" marker; assigning an empty string through
                ' the setter forces a fresh lookup on the next read.
                If String.Empty.Equals(_customTemplatesPath) Then
                    SetCustomTemplatesPath()
                End If
                Return _customTemplatesPath
            End Get
            Set(value As String)
                _customTemplatesPath = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Obtient le chemin du dossier Template Custom Office
        ''' Provient soit de la base de registre, soit Document/Office Custom Templates
        ''' </summary>
        Private Sub SetCustomTemplatesPath()
            Dim regKey As RegistryKey = Nothing

            ' PowerPoint's PersonalTemplates registry value takes priority over the
            ' personal-folder fallback.
            regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\PowerPoint\Options", False)
            If Not regKey Is Nothing AndAlso Not regKey.GetValue("PersonalTemplates") Is Nothing Then
                ' Assigning through the property stores the value in the cache field.
                CustomTemplatesPath = regKey.GetValue("PersonalTemplates").ToString()
            Else
                ' Fallback when the key or value is absent: the personal folder plus the
                ' Custom_Office_Templates name captured by TemplateFolder.
                CustomTemplatesPath = Path.GetFullPath(Path.Combine(PersonalFolder, _customOfficeTemplatesFolderName))
            End If
            If Not regKey Is Nothing Then regKey.Close()
        End Sub

        ''' <summary>
        ''' Récupère le chemin de Templates Office
        ''' provient soit de la base de registre [AppData], soit du dossier Document/Office/Templates
        ''' </summary>
        Private Sub ReturnAppDataTemplatePath()
            Dim regKey As RegistryKey = Nothing
            Dim pathTemplates, userPath As String
            pathTemplates = ""
            userPath = ""
            'Récupération de la base de registre par rapport à l'application lancée
            Tools.Tracehelp.DebutTrace("Paths", "ReturnTemplatePath")
            ' If the General key is absent, appDataTemplates keeps its previous value.
            regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\General", False)
            If regKey Is Nothing Then
                Tools.Tracehelp.FinTrace("Paths", "ReturnTemplatePath")
                Exit Sub
            End If
            'recupere le dossier "Advanced personnalization templates"
            If regKey.GetValue("UserTemplates") Is Nothing Then
                ' The Templates value is relative to AppData\Microsoft. For example, "Templates"
                ' resolves to the Templates folder there. If Templates is also absent, the default
                ' 0 becomes a folder named "0".
                pathTemplates = regKey.GetValue("Templates", 0).ToString
                appDataTemplates = Path.GetFullPath(Path.Combine(Path.GetFullPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString, "Microsoft")).ToString, pathTemplates)).ToString
            Else
                ' UserTemplates is used as stored, without GetFullPath.
                appDataTemplates = regKey.GetValue("UserTemplates").ToString
            End If
            regKey.Close()
            Tools.Tracehelp.FinTrace("Paths", "ReturnTemplatePath")
        End Sub

        ' Vérifie si SkyDrive est utilisé
        Function isSkyDriveUsed(ByVal resources As Base.V1.AssignedUnit.ResourceManager) As Boolean
            'verification si SkyDrive est utilisé
            If isSkyDrivePath(Me.WorkingFolder(resources)) Or isSkyDrivePath(Me.TemplateFolder(resources)) Then
                ' Or does not short-circuit, so both folders are always checked and each check
                ' repeats the full SkyDrive lookup.
                Return True
            Else
                Return False
            End If
        End Function

        ' Vérifie si un chemin fait parti du chemin de SkyDrive
        Private Function isSkyDrivePath(ByVal inputPath As String) As Boolean
            ' Without an account URL the result is False, even if the input lies in the local sync
            ' folder. Matching is case-insensitive.
            Dim skyDrivePathComputer As String = pathSkyDrive()
            Dim skyDriveUrl As String = getSkyDriveUrl(skyDrivePathComputer)

            If Not skyDriveUrl Is Nothing Then
                If inputPath.ToLower.StartsWith(skyDriveUrl.ToLower) Then
                    Return True
                End If

                ' Contains rather than StartsWith, so the local sync path counts wherever it
                ' appears in the input.
                If inputPath.ToLower.Contains(skyDrivePathComputer.ToLower) Then
                    Return True
                End If

                Return False
            Else
                Return False
            End If
        End Function

        ' Encode le path
        Function encodePath(ByVal path As String) As String
            ' For http paths, %20 is decoded and then re-escaped, so "a%20b c" becomes
            ' "a%20b%20c". Other paths only have %20 replaced by a space.
            If path.ToLower.StartsWith("http") Then
                path = Uri.EscapeUriString(path.Replace("%20", " "))
            Else
                path = path.Replace("%20", " ")
            End If
            Return path
        End Function

        ' Format path
        Function formatLocalSkyDrivePath(ByVal path1 As String, ByVal resources As Base.V1.AssignedUnit.ResourceManager, Optional ByVal path2 As String = "") As String
            ' Every result is lower-cased. Local paths are joined with Path.Combine. SkyDrive URLs
            ' are turned into local paths when SkyDrive is in use, and other URLs are joined with
            ' UrlCombine.
            Dim skyDrivePathComputer As String = String.Empty
            Dim skyDriveUrl As String = String.Empty

            skyDrivePathComputer = pathSkyDrive()
            skyDriveUrl = getSkyDriveUrl(skyDrivePathComputer)

            If isSkyDrivePath(path1) Then

                ' A path is treated as a URL if "http" appears anywhere in it.
                If Not path1.ToLower.Contains("http") Then

                    If path2 = "" Then
                        Return path1.ToLower
                    Else
                        Return Path.Combine(path1, path2).ToLower
                    End If

                Else

                    If isSkyDriveUsed(resources) Then

                        If path2 = "" Then

                            Return path1.ToLower.Replace(skyDriveUrl.ToLower, skyDrivePathComputer.ToLower).Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar).Replace("%20", " ")

                        Else
                            ' path2 is converted the same way; if it converts to an absolute path,
                            ' Path.Combine returns it alone.
                            Return Path.Combine(path1.ToLower.Replace(skyDriveUrl.ToLower, skyDrivePathComputer.ToLower).Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar).Replace("%20", " "), path2.ToLower.Replace(skyDriveUrl.ToLower, skyDrivePathComputer.ToLower).Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar).Replace("%20", " "))
                        End If

                    Else

                        ' SkyDrive is not in use for the working or template folder, so the URL
                        ' stays a URL.
                        If path2 = "" Then
                            Return path1.ToLower
                        Else

                            Return UrlCombine(path1, path2).ToLower
                        End If

                    End If
                End If

            Else

                ' Not under SkyDrive: the same local-or-URL joining, without any mapping.
                If Not path1.ToLower.Contains("http") Then

                    If path2 = "" Then
                        Return path1.ToLower
                    Else
                        Return Path.Combine(path1, path2).ToLower
                    End If

                Else

                    If path2 = "" Then
                        Return path1.ToLower
                    Else
                        Return UrlCombine(path1, path2).ToLower
                    End If

                End If

            End If
        End Function


        ' Retourne l'URL de SkyDrive
        Private Function getSkyDriveUrl(ByVal pathSkyDrive As String) As String
            ' Three registry steps. First it takes the account id from the Identity key. Then it
            ' takes the ProviderId of the Identities subkey whose name starts with that id. Last,
            ' it takes the ConnectionUrl of the ServicesManagerCache entry whose ServiceUserId
            ' equals that ProviderId. A missing key or match at any step returns Nothing.
            Dim regkey As RegistryKey = Nothing
            Dim regkeyCID As RegistryKey = Nothing
            Dim regkeyConnectedAccounts As RegistryKey = Nothing
            Dim idCID As String = String.Empty
            Dim ServiceUserId As String = String.Empty

            ' pathSkyDrive reports "not found" by returning String.Empty itself, which this
            ' reference comparison recognises.
            If pathSkyDrive Is String.Empty Then
                Return Nothing
            End If

            ' Récupère le cid de la 'Connected Account' dans 'HKEY_CURRENT_USER\Software\Microsoft\Office\15.0\Common\Identity'
            regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Identity", False)
            If Not regkey Is Nothing Then

                ' SkyDriveClientIdentity is preferred over ConnectedAccountCID; if neither exists,
                ' idCID stays empty and the method returns Nothing.
                If Not regkey.GetValue("SkyDriveClientIdentity") Is Nothing Then
                    idCID = regkey.GetValue("SkyDriveClientIdentity").ToString
                ElseIf Not regkey.GetValue("ConnectedAccountCID") Is Nothing Then
                    idCID = regkey.GetValue("ConnectedAccountCID").ToString
                End If

                regkey.Close()
            Else
                Return Nothing
            End If

            ' Récupère le ServiceUserId dans 'HKEY_CURRENT_USER\Software\Microsoft\Office\15.0\Common\Identity\Identities' via le cid 
            If idCID IsNot String.Empty Then
                regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Identity\Identities", False)
                If Not regkey Is Nothing Then
                    Dim subkey As RegistryKey

                    ' The identity subkey named after the account id (the id, then Office's suffix)
                    ' gives the ProviderId; the other accounts' subkeys are passed over.
                    For Each subKeyName As String In regkey.GetSubKeyNames()

                        subkey = regkey.OpenSubKey(subKeyName, False)

                        If Not subkey Is Nothing AndAlso Not subkey.GetValue("ProviderId") Is Nothing AndAlso subKeyName.StartsWith(idCID, StringComparison.OrdinalIgnoreCase) Then
                            ServiceUserId = subkey.GetValue("ProviderId").ToString
                            subkey.Close()
                            Exit For
                        End If
                        ' Closes each subkey that did not match before moving on.
                        If Not subkey Is Nothing Then subkey.Close()

                    Next
                    regkey.Close()
                Else
                    Return Nothing
                End If

                ' An empty ServiceUserId means no identity subkey matched the account id.
                If ServiceUserId IsNot String.Empty Then
                    ' Récupère le ServiceUserId dans 'HKEY_CURRENT_USER\Software\Microsoft\Office\15.0\Common\ServicesManagerCache\Identities'
                    regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\ServicesManagerCache\Identities", False)
                    If Not regkey Is Nothing Then
                        Dim regkeyIdentity As RegistryKey
                        Dim subkey As RegistryKey

                        ' Two-level walk: each identity subkey, then each service registration
                        ' beneath it.
                        For Each subKeyName As String In regkey.GetSubKeyNames()
                            subkey = regkey.OpenSubKey(subKeyName, False)
                            If Not subkey Is Nothing Then
                                'Inscriptions
                                For Each subKeyNameService As String In subkey.GetSubKeyNames()
                                    regkeyIdentity = subkey.OpenSubKey(subKeyNameService)
                                    If Not regkeyIdentity Is Nothing Then
                                        ' Compares the stored ServiceUserId with the ProviderId,
                                        ' ignoring case.
                                        If Not regkeyIdentity.GetValue("ServiceUserId") Is Nothing AndAlso regkeyIdentity.GetValue("ServiceUserId").ToString.ToLower = ServiceUserId.ToLower Then

                                            If Not regkeyIdentity.GetValue("ConnectionUrl") Is Nothing Then
                                                Dim connectionUrl As String = regkeyIdentity.GetValue("ConnectionUrl").ToString
                                                ' Closes all three open keys before returning,
                                                ' because the early return skips the closes further
                                                ' down.
                                                regkeyIdentity.Close()
                                                subkey.Close()
                                                regkey.Close()
                                                Return connectionUrl
                                            End If

                                        End If
                                        regkeyIdentity.Close()
                                    End If
                                Next
                                subkey.Close()
                            End If

                        Next 'For Each subKeyName As String In regkey.GetSubKeyNames()

                        ' Every registration was searched without finding a ConnectionUrl for this
                        ' user.
                        Return Nothing
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Function

        ' Retourne le chemin de SkyDrive
        Private Function pathSkyDrive() As String
            ' Returns the local sync folder only when it is found in the registry and confirmed by
            ' the checks below; otherwise it returns String.Empty.
            Dim skyDrivePath As String = String.Empty
            Dim regkey As RegistryKey = Nothing

            ' Récupère le chemin de SkyDrive
            regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Internet", False)
            If Not regkey Is Nothing Then

                If Not regkey.GetValue("LocalSyncClientDiskLocation") Is Nothing Then 'nouveau SkyDrive
                    ' The value is read as a string array, and its first entry is the folder.
                    skyDrivePath = DirectCast(regkey.GetValue("LocalSyncClientDiskLocation"), String())(0).ToString
                    regkey.Close()

                Else
                    regkey.Close()

                    regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\SkyDrive", False)
                    ' Older location: returned directly, without the process and .lock checks
                    ' applied below.
                    If Not regkey Is Nothing AndAlso Not regkey.GetValue("UserFolder") Is Nothing Then 'anciens SkyDrive
                        skyDrivePath = regkey.GetValue("UserFolder").ToString

                        regkey.Close()
                        Return skyDrivePath
                    End If
                    If Not regkey Is Nothing Then regkey.Close()

                End If

                If skyDrivePath IsNot String.Empty Then

                    ' No running process named SkyDrive means the folder is treated as
                    ' unavailable.
                    If Not System.Diagnostics.Process.GetProcessesByName("SkyDrive").Length > 0 Then
                        Return String.Empty
                    Else
                        Dim infoReader As System.IO.FileInfo
                        Dim iWork As Integer

                        ' Vérifie que le SkyDrive est démarré
                        For iWork = 1 To 50
                            ' Polls up to 50 times at 100 ms, about 5 seconds, for the .lock file
                            ' in the folder.
                            infoReader = New System.IO.FileInfo(System.IO.Path.Combine(skyDrivePath, ".lock"))
                            If infoReader.Exists Then
                                Return skyDrivePath
                            Else
                                System.Threading.Thread.Sleep(100)
                            End If
                        Next

                        Return String.Empty
                    End If

                Else
                    Return String.Empty
                End If

            Else
                Return String.Empty
            End If

        End Function

        ' Concaténation d'urls
        Private Function UrlCombine(ByVal url1 As String, ByVal url2 As String) As String
            If url1.Length = 0 Then
                Return url2
            End If

            If url2.Length = 0 Then
                Return url1
            End If

            url1 = url1.TrimEnd("/"c)
            url2 = url2.TrimStart("/"c)
            Return String.Format("{0}/{1}", url1, url2)
        End Function

    End Class
End Namespace
