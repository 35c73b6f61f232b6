Imports System.IO
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Client.Plugin

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Word.Component
    ''' <summary>
    ''' Dossiers de travail de Word 2013 : dossier d'exercice (Mes Documents), dossier des modèles
    ''' JALRALOR, dossiers Office des thèmes, styles rapides et galeries (clés 15.0), et conversion
    ''' des chemins entre le dossier SkyDrive local et son adresse en ligne.
    ''' </summary>
    Public Class Paths
        Inherits Client.Plugin.Base.V1.Component.Paths

        ''' <summary>Version d'Office dont les clés de registre sont lues.</summary>
        Protected Const OfficeVersion As String = "15.0"

#Region "Proprietes"
        ''' <summary>
        ''' Dossier d'exercice : JalralorExercise_Folder (table du composant) sous "Mes Documents" ;
        ''' backup : sa copie de sauvegarde.
        ''' </summary>
        Public ReadOnly Property WorkingFolder(ByVal resource As Base.V1.ResourceManager, Optional ByVal backup As Boolean = False) As String
            Get
                Return BackupOf(Path.GetFullPath(Path.Combine(PersonalFolder, resource.GetBaseStringValue("JalralorExercise_Folder"))), backup)
            End Get
        End Property

        Public ReadOnly Property WorkingFile(ByVal resource As Base.V1.ResourceManager, ByVal fileName As String) As String
            Get
                Return Path.Combine(Me.WorkingFolder(resource), fileName)
            End Get
        End Property

        ''' <summary>
        ''' Dossier des modèles JALRALOR (Templates_Folder) dans le dossier des modèles personnels de
        ''' Word (option PersonalTemplates, sinon Custom_Office_Templates sous "Mes Documents") ;
        ''' backup : sa copie de sauvegarde.
        ''' </summary>
        Default Public ReadOnly Property SourceFolder(ByVal resource As Base.V1.ResourceManager, Optional ByVal backup As Boolean = False) As String
            Get
                Dim personalTemplates As String = RegistryValue("Word\Options", "PersonalTemplates")
                If personalTemplates Is Nothing Then
                    personalTemplates = Path.Combine(PersonalFolder, resource.GetBaseStringValue("Custom_Office_Templates"))
                End If
                Return BackupOf(Path.GetFullPath(Path.Combine(personalTemplates, resource.GetBaseStringValue("Templates_Folder"))), backup)
            End Get
        End Property

        ''' <summary>Dossier des thèmes d'Office (Document Themes sous les modèles Office).</summary>
        Public ReadOnly Property FullThemesPath(ByVal resource As Base.V1.ResourceManager) As String
            Get
                Return Path.Combine(OfficeTemplatesFolder, "Document Themes")
            End Get
        End Property

        ''' <summary>
        ''' Dossier des modèles Office : UserTemplates, sinon Templates sous AppData\Microsoft
        ''' (Common\General, écrit par Office à son premier lancement).
        ''' </summary>
        Private ReadOnly Property OfficeTemplatesFolder As String
            Get
                Dim userTemplates As String = RegistryValue("Common\General", "UserTemplates")
                If userTemplates IsNot Nothing Then Return userTemplates
                Return Path.GetFullPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", RegistryValue("Common\General", "Templates")))
            End Get
        End Property
#End Region

        ''' <summary>La copie de sauvegarde d'un dossier Office, sous le dossier des données JALRALOR.</summary>
        Private Shared Function BackupOf(ByVal folder As String, ByVal backup As Boolean) As String
            If Not backup Then Return folder
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "JALRALOR", "Backup", Path.GetFileName(folder.TrimEnd(Path.DirectorySeparatorChar)))
        End Function

        ''' <summary>Valeur d'une clé Office 15.0 de l'utilisateur, Nothing si elle manque.</summary>
        Private Shared Function RegistryValue(ByVal subKey As String, ByVal name As String) As String
            Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & OfficeVersion & "\" & subKey, False)
                If regKey Is Nothing OrElse regKey.GetValue(name) Is Nothing Then Return Nothing
                Return regKey.GetValue(name).ToString()
            End Using
        End Function

        ' Encode le path
        Function encodePath(ByVal path As String) As String
            If path.ToLower.StartsWith("http") Then
                path = Uri.EscapeUriString(path.Replace("%20", " "))
            Else
                path = path.Replace("%20", " ")
            End If
            Return path
        End Function

        ''' <summary>
        ''' Un chemin du dossier SkyDrive en ligne ramené au dossier local quand celui-ci est
        ''' synchronisé (Common\Internet LocalSyncClientDiskLocation), sinon tel quel ; path2 y est
        ''' ajouté. Le résultat est en minuscules.
        ''' </summary>
        Function formatLocalSkyDrivePath(ByVal path1 As String, ByVal resources As Base.V1.ResourceManager, Optional ByVal path2 As String = "") As String
            Dim skyDrivePathComputer As String = String.Empty
            Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & OfficeVersion & "\Common\Internet", False)
                If regKey IsNot Nothing AndAlso TypeOf regKey.GetValue("LocalSyncClientDiskLocation") Is String() Then
                    skyDrivePathComputer = DirectCast(regKey.GetValue("LocalSyncClientDiskLocation"), String())(0)
                End If
            End Using
            If path1.ToLower.StartsWith("http") Then
                If skyDrivePathComputer = String.Empty Then
                    If path2 = "" Then Return path1.ToLower
                    Return (path1.TrimEnd("/"c) & "/" & path2.TrimStart("/"c)).ToLower
                End If
                ' https://d.docs.live.net/<cid>/chemin -> <dossier local>\chemin
                Dim parts As String() = New Uri(path1).AbsolutePath.Trim("/"c).Split("/"c)
                path1 = Path.Combine(skyDrivePathComputer, String.Join(Path.DirectorySeparatorChar, parts, 1, parts.Length - 1).Replace("%20", " "))
            End If
            If path2 = "" Then Return path1.ToLower
            Return Path.Combine(path1, path2).ToLower
        End Function

    End Class
End Namespace
