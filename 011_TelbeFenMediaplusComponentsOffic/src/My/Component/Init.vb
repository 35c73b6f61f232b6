' Prepares a PowerPoint assigned unit's working environment before use. CommonTasks creates the
' working folder if it is missing. FinalTasks writes that folder into PowerPoint's recent-folder
' registry key and resets the tooltip preference. Both get the folder by indexing the Paths object
' with the resource manager, which calls its default WorkingFolder property. FinalTasks only
' records the path and does not create the folder. Each method traces entry and exit, lets
' WindowsApplicationException pass through unchanged, and wraps any other exception in one
' carrying an error number from the enum.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Namespace My.Component
    Friend NotInheritable Class Init
        ''' <summary>
        ''' Private constructor, so the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Error numbers set on wrapped exceptions so a caller can tell which step failed.
        ''' </summary>
        Friend Enum enuExceptionNumber
            Init_FinalTasks_Error = 22493271
            Init_CommonTasks_Error = 22493337
            Init_SaveParamPresentation_Error = 22493272
        End Enum

        ''' <summary>
        ''' Returns an Ok ready state whether the folder already existed, was just created, or paths
        ''' is Nothing, in which case nothing is created.
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal resources As Base.V1.AssignedUnit.ResourceManager, ByVal paths As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths) As AssignedUnit.ReadyState
            Tools.Tracehelp.DebutTrace("Init", "CommonTasks")

            Dim iWork As Integer
            Try
                If Not paths Is Nothing Then
                    'création du dossier de travail si celui-ci n'existe pas
                    Dim dirPath As New System.IO.DirectoryInfo(paths(resources))
                    If Not dirPath.Exists Then
                        dirPath.Create()
                        ' Polls up to 50 times at 100 ms, about 5 seconds, and stops early once
                        ' Exists is true; if it never is, the method still returns Ok.
                        For iWork = 1 To 50
                            If dirPath.Exists Then Exit For
                            System.Threading.Thread.Sleep(100)
                        Next
                    End If
                End If

                Tools.Tracehelp.FinTrace("Init", "CommonTasks", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tools.Tracehelp.FinTrace("Init", "CommonTasks")
                Throw
            Catch ex As Exception
                Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de l'initialisation d'une AU", ex)
                ex1.ErrorNumber = enuExceptionNumber.Init_CommonTasks_Error
                Trace.TraceError("Error : " & ex1.ToString())
                Tools.Tracehelp.FinTrace("Init", "CommonTasks")
                Throw ex1
            End Try
        End Function

        ''' <summary>
        ''' Only writes registry values; it returns nothing and reports failure only by throwing.
        ''' </summary>
        Friend Shared Sub FinalTasks(ByVal resources As Base.V1.AssignedUnit.ResourceManager,
                             ByVal path As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths,
                         ByVal userParameters As Tools.UserParameters)
            Dim regkey As Microsoft.Win32.RegistryKey = Nothing
            Tools.Tracehelp.DebutTrace("Init", "FinalTasks")

            Try
                'le dossier de travail apparaisse à l'ouverture des boites de dialogue
                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Powerpoint\RecentFolderList", True)
                ' If the key is absent the whole block is skipped. Inside it, each media directory
                ' value is overwritten only when the matching old path in userParameters is
                ' non-empty, so an empty old path leaves PowerPoint's own value as it is.
                If Not regkey Is Nothing Then
                    regkey.SetValue("Default", path(resources))
                    ' force Presentation à toujours chercher le media dans PathParamPresentation
                    If userParameters.OldMultimediaPath <> "" Then
                        regkey.SetValue("MultimediaDir", path(resources))
                    End If
                    If userParameters.OldSoundPath <> "" Then
                        ' SoundDir is the one value written as an expandable string; the others
                        ' use the default kind for a String value.
                        regkey.SetValue("SoundDir", path(resources), Microsoft.Win32.RegistryValueKind.ExpandString)
                    End If
                    If userParameters.OldPicturePath <> "" Then
                        regkey.SetValue("PictureDir", path(resources))
                    End If
                    If userParameters.OldTemplatePath <> "" Then
                        regkey.SetValue("TemplateDir", path(resources))
                    End If
                    regkey.Close()
                End If

                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars", True)
                ' The tooltip setting is reset to DWord 0 only if the value already exists; a
                ' missing key or value leaves the registry untouched.
                If Not regkey Is Nothing AndAlso Not regkey.GetValue("ScreenTipScheme") Is Nothing Then
                    'Ini Preference option Infobulle aux fonctions
                    regkey.SetValue("ScreenTipScheme", 0, Microsoft.Win32.RegistryValueKind.DWord)
                    regkey.Close()
                End If

                Tools.Tracehelp.FinTrace("Init", "FinalTasks")
            Catch ex As WindowsApplicationException
                Tools.Tracehelp.FinTrace("Init", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation de l'init de la question", ex)
                ex1.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error
                Trace.TraceError("Error : " & ex1.ToString())
                Tools.Tracehelp.FinTrace("Init", "FinalTasks")
                Throw ex1
            Finally
                ' Closes whichever key was opened last, which also covers an exception thrown
                ' between opening a key and its explicit Close.
                If regkey IsNot Nothing Then regkey.Close()
                regkey = Nothing
            End Try
        End Sub
        ''' <summary>
        ''' Any non-WindowsApplicationException raised here is wrapped with the save-parameter error
        ''' number; unlike the other methods, it is not logged through Trace.TraceError.
        ''' </summary>
        Friend Shared Sub SaveParamPresentation(ByVal userparameters As Tools.UserParameters)
            Try
                Tools.Tracehelp.DebutTrace("Init", "SaveParamPresentation")
            Catch ex As WindowsApplicationException
                Tools.Tracehelp.FinTrace("Init", "SaveParamPresentation")
                Throw
            Catch ex As Exception
                Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés au Presentation", ex)
                ex1.ErrorNumber = enuExceptionNumber.Init_SaveParamPresentation_Error
                Tools.Tracehelp.FinTrace("Init", "SaveParamPresentation")
                Throw ex1
            End Try
        End Sub
    End Class
End Namespace
