' Resolves the paths a component works with: a working folder under the personal folder, named by
' a resource, and resource files inside it. The private helpers read the current user's registry
' for two things. pathSkyDrive finds the local sync folder and waits for its process and lock
' file. getSkyDriveUrl finds the web address that folder mirrors. isSkyDrivePath and
' isSkyDriveUsed compare paths against both. formatLocalSkyDrivePath uses them to turn such
' addresses into lower-cased local paths, or else to join paths or URLs. Nothing is cached, so
' every check rereads the registry.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits
Imports Microsoft.Win32
Imports System.IO
Imports System.Threading
Imports sysIO = System.IO

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
''' <summary>
''' PersonalFolder, used to build WorkingFolder, comes from the base Paths class.
''' </summary>
Public Class Paths
    Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.Paths

    ''' <summary>
    ''' Chemin d'acces du dossier de travail
    ''' </summary>
    ''' <returns>Chemin d'acces du dossier de travail</returns>
    Public ReadOnly Property WorkingFolder() As String
        Get
            ' GetFullPath normalises the combined path. If the resource value is rooted,
            ' Path.Combine returns it alone and PersonalFolder is dropped.
            Return Path.GetFullPath(Path.Combine(Me.PersonalFolder, My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder")))
        End Get
    End Property

    ''' <summary>
    ''' Chemin d'acces d'un fichier 
    ''' </summary>
    ''' <param name="resourceFileName">Nom d'un fichier parmi les resources</param>
    ''' <returns>Chemin d'acces d'un fichier </returns>
    Default Public ReadOnly Property Item(ByVal resourceFileName As String) As String
        Get
            ' The resource value is joined under WorkingFolder. removeURLPrefix strips that prefix
            ' again.
            Return Path.Combine(WorkingFolder, My.Component.Resources.AuResources.GetStringValue(resourceFileName))
        End Get
    End Property

    ''' <summary>
    ''' True when the working folder lies inside the local sync folder or under its web address.
    ''' </summary>
    Public Function isSkyDriveUsed() As Boolean
        If isSkyDrivePath(Me.WorkingFolder) Then
            Return True
        End If
        Return False
    End Function

    Private Function isSkyDrivePath(ByVal inputPath As String) As Boolean
        ' Both lookups run on every call. pathSkyDrive may wait up to about five seconds for the
        ' lock file.
        Dim skyDrivePath As String = Me.pathSkyDrive
        Dim urlSkyDrive As String = Me.getSkyDriveUrl(skyDrivePath)

        ' With no web address found, the result is False even when inputPath contains the local
        ' folder.
        If (urlSkyDrive IsNot Nothing) Then
            ' Both sides are lower-cased, so the prefix match ignores case. The local folder only
            ' has to appear anywhere in the path, not at its start.
            If Not inputPath.ToLower.StartsWith(urlSkyDrive.ToLower) Then
                If Not inputPath.ToLower.Contains(skyDrivePath.ToLower) Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        End If

        Return False
    End Function

    Public Function encodePath(ByVal path As String) As String
        If path.ToLower.StartsWith("http") Then
            Return Uri.EscapeUriString(path.Replace("%20", " "))
        Else
            Return path.Replace("%20", " ")
        End If
    End Function

    ''' <summary>
    ''' Retire le préfixe que Item met devant la valeur d'une ressource (le dossier de travail) :
    ''' une adresse web revient telle que les ressources l'écrivent, le dossier de travail lui-même
    ''' donne "". Un chemin hors du dossier de travail revient tel quel.
    ''' </summary>
    Public Function removeURLPrefix(ByVal inputPath As String) As String
        ' The comparison ignores case, so a path lower-cased by formatLocalSkyDrivePath still
        ' matches the working folder.
        If inputPath.StartsWith(Me.WorkingFolder, StringComparison.OrdinalIgnoreCase) Then
            Return inputPath.Substring(Me.WorkingFolder.Length).TrimStart(sysIO.Path.DirectorySeparatorChar, sysIO.Path.AltDirectorySeparatorChar)
        End If
        Return inputPath
    End Function

    Public Function formatLocalSkyDrivePath(ByVal path1 As String, Optional ByVal path2 As String = "") As String
        Dim skyDrivePath As String = String.Empty
        Dim urlSkyDrive As String = String.Empty

        skyDrivePath = Me.pathSkyDrive
        urlSkyDrive = Me.getSkyDriveUrl(skyDrivePath)

        ' Every branch lower-cases its result. Only a web address under the sync URL, while the
        ' working folder is itself synced, is rewritten to a local path.
        If (Me.isSkyDrivePath(path1)) Then
            If Not path1.ToLower.Contains("http") Then
                If path2 = "" Then
                    Return path1.ToLower
                Else
                    Return Path.Combine(path1, path2).ToLower()
                End If
            Else
                If Me.isSkyDriveUsed Then
                    If path2 = "" Then
                        ' The URL prefix is swapped for the local folder, '/' becomes the
                        ' directory separator and "%20" becomes a space. For example, url +
                        ' "/Docs/My%20File" with folder "C:\Sync" gives "c:\sync\docs\my file".
                        Return path1.ToLower.Replace(urlSkyDrive.ToLower, skyDrivePath.ToLower).Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar).Replace("%20", " ")
                    Else
                        ' path2 gets the same rewrite before the two are joined, so a relative
                        ' path2 with '/' separators is converted too.
                        Return Path.Combine(path1.ToLower.Replace(urlSkyDrive.ToLower, skyDrivePath.ToLower).Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar).Replace("%20", " "), path2.ToLower.Replace(urlSkyDrive.ToLower, skyDrivePath.ToLower).Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar).Replace("%20", " "))
                    End If
                Else
                    If path2 = "" Then
                        Return path1.ToLower
                    Else
                        ' With an unsynced working folder, the address stays a URL and is joined
                        ' with '/' rather than Path.Combine.
                        Return UrlCombine(path1, path2).ToLower()
                    End If
                End If
            End If
        Else
            If Not path1.ToLower.Contains("http") Then
                If path2 = "" Then
                    Return path1.ToLower
                Else
                    Return Path.Combine(path1, path2).ToLower()
                End If
            Else
                If path2 = "" Then
                    Return path1.ToLower
                Else
                    Return UrlCombine(path1, path2).ToLower()
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Follows a chain of lookups: account id, then the ProviderId of that account's identity, then the
    ''' ConnectionUrl of the cached service entry whose ServiceUserId matches. Returns Nothing if
    ''' any step is missing.
    ''' </summary>
    Private Function getSkyDriveUrl(ByVal pathSkyDrive As String) As String
        Dim actualKey As RegistryKey = Nothing
        Dim subKey As RegistryKey = Nothing
        Dim skyDriveValue As String = String.Empty
        Dim providerId As String = String.Empty

        ' An empty folder from pathSkyDrive means no sync client is available, and the registry is
        ' not read.
        If pathSkyDrive Is String.Empty Then
            Return Nothing
        End If

        'Récupérer le SkyDriveClientIdentity (Identité du Compte) de la clé "HKEY_CURRENT_USER\Software\Microsoft\Office\15.0\Common\Identity"
        actualKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Identity", False)
        If Not actualKey Is Nothing Then
            ' SkyDriveClientIdentity is preferred. ConnectedAccountCID is read only when it is
            ' absent.
            If Not actualKey.GetValue("SkyDriveClientIdentity") Is Nothing Then
                skyDriveValue = actualKey.GetValue("SkyDriveClientIdentity").ToString
            ElseIf Not actualKey.GetValue("ConnectedAccountCID") Is Nothing Then
                skyDriveValue = actualKey.GetValue("ConnectedAccountCID").ToString
            End If
            actualKey.Close()
        Else
            Return Nothing
        End If

        'Récupérer ProviderId de la clé "HKEY_CURRENT_USER\Software\Microsoft\Office\15.0\Common\Identity\Identities\<SkyDriveClientIdentity> (compte)"
        If skyDriveValue IsNot String.Empty Then
            ' The Identities key is opened only when an account id was found. Otherwise the outer
            ' Else returns Nothing.
            actualKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Identity\Identities", False)
            If Not actualKey Is Nothing Then
                ' The identity key named after the account id (the id, then Office's suffix) gives
                ' the ProviderId; the other accounts' keys are passed over.
                For Each keyName In actualKey.GetSubKeyNames
                    subKey = actualKey.OpenSubKey(keyName, False)
                    If Not subKey Is Nothing Then
                        If Not subKey.GetValue("ProviderId") Is Nothing AndAlso keyName.StartsWith(skyDriveValue, StringComparison.OrdinalIgnoreCase) Then
                            providerId = subKey.GetValue("ProviderId").ToString
                            subKey.Close()
                            Exit For
                        End If
                        subKey.Close()
                    End If
                Next
                actualKey.Close()
            Else
                Return Nothing
            End If

            'Récupérer la KEY "ConnectionUrl" via la clé "HKEY_CURRENT_USER\Software\Microsoft\Office\15.0\Common\ServicesManagerCache\Identities\
            '<KEY>\AAD\Resources\<KEY>\Partners\ <KEY>" 
            If providerId IsNot String.Empty Then
                Dim parentSubKey As RegistryKey = Nothing


                ' Each cached identity has one more level of subkeys. The first entry whose
                ' ServiceUserId matches the ProviderId and that holds a ConnectionUrl is returned,
                ' after all three open keys are closed.
                actualKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\ServicesManagerCache\Identities", False)
                If Not actualKey Is Nothing Then
                    For Each keyName In actualKey.GetSubKeyNames
                        parentSubKey = actualKey.OpenSubKey(keyName, False)
                        If Not parentSubKey Is Nothing Then
                            For Each parentKeyName In parentSubKey.GetSubKeyNames
                                subKey = parentSubKey.OpenSubKey(parentKeyName)
                                If Not subKey Is Nothing Then
                                    'Si l'ID de ProviderId est une donnée du Registry
                                    If Not subKey.GetValue("ServiceUserId") Is Nothing Then
                                        ' Both values are lower-cased, so the match ignores case.
                                        If subKey.GetValue("ServiceUserId").ToString.ToLower = providerId.ToLower Then
                                            'Si la clé ConnectionUrl est une donnée du Registry
                                            If Not subKey.GetValue("ConnectionUrl") Is Nothing Then
                                                Dim connectionUrl As String = subKey.GetValue("ConnectionUrl").ToString
                                                subKey.Close()
                                                parentSubKey.Close()
                                                actualKey.Close()
                                                Return connectionUrl
                                            End If
                                        End If
                                    End If
                                    subKey.Close()
                                End If
                            Next

                            parentSubKey.Close()
                        End If
                    Next

                    actualKey.Close()
                    ' The whole cache was scanned without a matching entry that has a
                    ' ConnectionUrl.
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

    Private Function pathSkyDrive() As String
        Dim result As String = String.Empty
        ' The folder comes from LocalSyncClientDiskLocation, or else from UserFolder under the
        ' sync client's own key. Without the first key, the result is String.Empty.
        Dim tmpKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Internet", False)

        If Not tmpKey Is Nothing Then
            If Not tmpKey.GetValue("LocalSyncClientDiskLocation") Is Nothing Then
                ' The value is read as a multi-string, and its first entry is taken as the folder.
                result = CType(tmpKey.GetValue("LocalSyncClientDiskLocation"), String())(0).ToString
                tmpKey.Close()
            Else
                tmpKey.Close()

                tmpKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\SkyDrive", False)

                If Not tmpKey Is Nothing Then
                    If Not tmpKey.GetValue("UserFolder") Is Nothing Then
                        ' The UserFolder fallback is returned at once, without the process and
                        ' lock-file wait below.
                        result = tmpKey.GetValue("UserFolder").ToString
                        tmpKey.Close()
                        Return result
                    End If
                    tmpKey.Close()
                End If
            End If

            If result IsNot String.Empty Then
                'Vérifier si le processus skyDrive est opérationnel
                Dim nbretry As Integer = 1
                ' The folder from LocalSyncClientDiskLocation is accepted only while a process
                ' named "SkyDrive" runs and a ".lock" file appears in the folder.
                Dim process As Process() = System.Diagnostics.Process.GetProcessesByName("SkyDrive")

                If process.Length > 0 Then
                    ' The check is made up to 50 times, with 100 ms between checks. If the lock
                    ' never appears, about 5 seconds pass before String.Empty is returned.
                    Do While nbretry <= 50
                        If (New FileInfo(sysIO.Path.Combine(result, ".lock"))).Exists Then
                            Return result
                        End If
                        Thread.Sleep(100)
                        nbretry = nbretry + 1
                    Loop
                    Return String.Empty
                Else
                    Return String.Empty
                End If
            Else
                Return String.Empty
            End If
        Else
            Return String.Empty
        End If
    End Function

    Private Function UrlCombine(ByVal url1 As String, ByVal url2 As String) As String
        If (url1.Length = 0) Then
            Return url2
        End If

        If (url2.Length = 0) Then
            Return url1
        End If

        url1 = url1.TrimEnd("/"c)
        url2 = url2.TrimStart("/"c)

        Return String.Format("{0}/{1}", url1, url2)
    End Function
End Class
End Namespace
