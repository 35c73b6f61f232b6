Imports System.IO
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
    ''' <summary>
    ''' Chemins du composant Excel 2016 : dossier de travail (sous "Mes documents"), fichiers de
    ''' travail, dossiers des modèles et des thèmes d'Office, et passage entre le dossier SkyDrive
    ''' local et son adresse en ligne.
    ''' </summary>
    Public Class Paths
        Inherits Client.Plugin.Base.V1.Component.Paths

        Private Const OfficeKey As String = "Software\Microsoft\Office\16.0\"

        ''' <summary>
        ''' Dossier de travail : JalralorExercise_Folder sous le dossier "Mes documents".
        ''' Propriété par défaut : Paths(resources).
        ''' </summary>
        Default Public ReadOnly Property WorkingFolder(ByVal resource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                Return Path.GetFullPath(Path.Combine(PersonalFolder, resource.GetStringValue("JalralorExercise_Folder")))
            End Get
        End Property

        ''' <summary>Chemin d'un fichier du dossier de travail.</summary>
        Public ReadOnly Property WorkingFile(ByVal resource As Base.V1.AssignedUnit.ResourceManager, ByVal fileName As String) As String
            Get
                Return Path.Combine(Me.WorkingFolder(resource), fileName)
            End Get
        End Property

        ''' <summary>
        ''' Dossier des modèles de l'exercice, sous le dossier des modèles personnels d'Office
        ''' (clé PersonalTemplates d'Excel, sinon "Mes documents\Custom_Office_Templates").
        ''' </summary>
        Public ReadOnly Property TemplateFolder(ByVal resource As Base.V1.AssignedUnit.ResourceManager) As String
            Get
                Dim personalTemplates As String = Nothing
                Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeKey & "Excel\Options", False)
                    If regKey IsNot Nothing Then personalTemplates = CStr(regKey.GetValue("PersonalTemplates"))
                End Using
                If personalTemplates Is Nothing Then
                    personalTemplates = Path.Combine(PersonalFolder, If(resource.GetBaseStringValue("Custom_Office_Templates"), ""))
                End If
                Return Path.GetFullPath(Path.Combine(personalTemplates, If(resource.GetBaseStringValue("Templates_Folder"), "")))
            End Get
        End Property

        ''' <summary>
        ''' Dossier des modèles d'Office dans AppData : UserTemplates, sinon Templates (relatif à
        ''' AppData\Microsoft) de la clé Common\General, "Templates" tant qu'Office ne l'a pas écrite.
        ''' </summary>
        Public ReadOnly Property AppDataTemplatePath() As String
            Get
                TraceHelp.DebutTrace("Paths", "AppDataTemplatePath")
                Dim result As String
                Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeKey & "Common\General", False)
                    If regKey Is Nothing OrElse regKey.GetValue("UserTemplates") Is Nothing Then
                        result = Path.GetFullPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", If(regKey Is Nothing, "Templates", regKey.GetValue("Templates", "").ToString)))
                    Else
                        result = regKey.GetValue("UserTemplates").ToString
                    End If
                End Using
                TraceHelp.FinTrace("Paths", "AppDataTemplatePath")
                Return result
            End Get
        End Property

        ''' <summary>Dossier des thèmes Office de l'utilisateur.</summary>
        Public ReadOnly Property ThemePath() As String
            Get
                Return Path.Combine(AppDataTemplatePath, "Document Themes")
            End Get
        End Property

        ''' <summary>Encode une adresse http ; un chemin local garde ses espaces.</summary>
        Public Function encodePath(ByVal path As String) As String
            If path.ToLower.StartsWith("http") Then
                Return Uri.EscapeUriString(path.Replace("%20", " "))
            End If
            Return path.Replace("%20", " ")
        End Function

        ''' <summary>
        ''' Ramène une adresse SkyDrive au dossier local synchronisé quand le dossier de travail est
        ''' dans SkyDrive ; joint path2 à path1. Le résultat est en minuscules.
        ''' </summary>
        Public Function formatLocalSkyDrivePath(ByVal path1 As String, ByVal resources As Base.V1.AssignedUnit.ResourceManager, Optional ByVal path2 As String = "") As String
            Dim skyDrivePathComputer As String = pathSkyDrive()
            Dim skyDriveUrl As String = getSkyDriveUrl(skyDrivePathComputer)
            If path1.ToLower.Contains("http") AndAlso isSkyDrivePath(path1) AndAlso isSkyDrivePath(Me.WorkingFolder(resources)) Then
                Dim local As Func(Of String, String) = Function(p) p.ToLower.Replace(skyDriveUrl.ToLower, skyDrivePathComputer.ToLower).Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar).Replace("%20", " ")
                If path2 = "" Then Return local(path1)
                Return Path.Combine(local(path1), local(path2))
            End If
            If path2 = "" Then Return path1.ToLower
            If path1.ToLower.Contains("http") Then Return (path1.TrimEnd("/"c) & "/" & path2.TrimStart("/"c)).ToLower
            Return Path.Combine(path1, path2).ToLower
        End Function

        Private Function isSkyDrivePath(ByVal inputPath As String) As Boolean
            Dim skyDrivePathComputer As String = pathSkyDrive()
            Dim skyDriveUrl As String = getSkyDriveUrl(skyDrivePathComputer)
            If skyDriveUrl Is Nothing Then Return False
            Return inputPath.ToLower.StartsWith(skyDriveUrl.ToLower) OrElse inputPath.ToLower.Contains(skyDrivePathComputer.ToLower)
        End Function

        ''' <summary>
        ''' Adresse en ligne de SkyDrive : identité du compte (Common\Identity), son ProviderId, puis
        ''' la ConnectionUrl du service de même ServiceUserId (Common\ServicesManagerCache).
        ''' </summary>
        Private Function getSkyDriveUrl(ByVal skyDrivePath As String) As String
            If String.IsNullOrEmpty(skyDrivePath) Then Return Nothing
            Dim providerId As String = Nothing
            Using identity As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeKey & "Common\Identity", False)
                If identity Is Nothing Then Return Nothing
                Dim account As String = CStr(If(identity.GetValue("SkyDriveClientIdentity"), identity.GetValue("ConnectedAccountCID")))
                If account Is Nothing Then Return Nothing
                Using identities As RegistryKey = identity.OpenSubKey("Identities", False)
                    If identities Is Nothing Then Return Nothing
                    For Each name As String In identities.GetSubKeyNames()
                        ' Only the identity named after the account id (the id, then Office's suffix).
                        If Not name.StartsWith(account, StringComparison.OrdinalIgnoreCase) Then Continue For
                        providerId = CStr(identities.OpenSubKey(name, False).GetValue("ProviderId"))
                        If providerId IsNot Nothing Then Exit For
                    Next
                End Using
            End Using
            If providerId Is Nothing Then Return Nothing
            Using cache As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeKey & "Common\ServicesManagerCache\Identities", False)
                If cache Is Nothing Then Return Nothing
                For Each name As String In cache.GetSubKeyNames()
                    Dim identityKey As RegistryKey = cache.OpenSubKey(name, False)
                    For Each service As String In identityKey.GetSubKeyNames()
                        Dim serviceKey As RegistryKey = identityKey.OpenSubKey(service, False)
                        If CStr(serviceKey.GetValue("ServiceUserId", "")).ToLower = providerId AndAlso serviceKey.GetValue("ConnectionUrl") IsNot Nothing Then
                            Return serviceKey.GetValue("ConnectionUrl").ToString
                        End If
                    Next
                Next
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Dossier local de SkyDrive (Common\Internet LocalSyncClientDiskLocation tant que le
        ''' processus SkyDrive tourne et a posé son ".lock", sinon l'ancien UserFolder).
        ''' </summary>
        Private Function pathSkyDrive() As String
            Using internet As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeKey & "Common\Internet", False)
                If internet Is Nothing Then Return String.Empty
                If internet.GetValue("LocalSyncClientDiskLocation") Is Nothing Then
                    Using oldKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\SkyDrive", False)
                        If oldKey IsNot Nothing AndAlso oldKey.GetValue("UserFolder") IsNot Nothing Then Return oldKey.GetValue("UserFolder").ToString
                    End Using
                    Return String.Empty
                End If
                Dim skyDrivePath As String = DirectCast(internet.GetValue("LocalSyncClientDiskLocation"), String())(0)
                If Process.GetProcessesByName("SkyDrive").Length = 0 Then Return String.Empty
                For iWork As Integer = 1 To 50
                    If File.Exists(Path.Combine(skyDrivePath, ".lock")) Then Return skyDrivePath
                    Threading.Thread.Sleep(100)
                Next
                Return String.Empty
            End Using
        End Function

    End Class
End Namespace
