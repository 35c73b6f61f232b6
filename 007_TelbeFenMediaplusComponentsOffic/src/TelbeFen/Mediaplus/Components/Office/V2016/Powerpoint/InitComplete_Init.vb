' Holds the shared helpers for the PowerPoint assigned unit at initialization and at its
' completion. Init.CommonTasks creates the working directory, and Init.FinalTasks points
' PowerPoint's recent-folder registry entries at that directory. Init.openFile opens the copied
' working file, retrying on failure. InitComplete tags slides and shapes through one shared Tag
' instance and moves the active window to a slide. Its FinalTasks deletes temporary files in the
' working and template folders and hides the HTML container. Each task method returns an Ok
' ReadyState. Any other exception is wrapped in a WindowsApplicationException carrying a
' class-specific error number, except ones that already are that type.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits
Imports System.Threading
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports System.IO
Imports O = TelbeFen.Mediaplus.Client.Plugin.Base.Outliners.Outliner
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports System.Web.HttpUtility
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base.ComponentTemplates.Template
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.My.Component

    Friend NotInheritable Class InitComplete
        ''' <summary>
        ''' One Tag instance serves both CommonTasks and TagShapes, so any state it keeps is shared
        ''' across calls and presentations.
        ''' </summary>
        Private Shared tag As New AssignedUnits.Tools.Tag

#Region "Enums"
        Friend Enum enuExceptionNumber As Integer
            InitComplete_finaltasks_error = 74532299
            InitComplete_iscorrectmedia_error = 74532300
        End Enum
#End Region

#Region "Private propriétés"
        ''' <summary>
        ''' Set to True by CommonTasks before tagging runs, so it is already True even if the
        ''' tagging then throws; nothing in this class resets it.
        ''' </summary>
        Friend Shared Property testSave As Boolean

#End Region

#Region "Methodes communes"
        ''' <summary>
        ''' Returns whatever integer TagPresentationSlides returns for the presentation; this method
        ''' adds no tracing or exception wrapping of its own.
        ''' </summary>
        Friend Shared Function CommonTasks(ByRef presentation As Presentation) As Integer
            testSave = True
            Return tag.TagPresentationSlides(presentation)
        End Function

        Friend Shared Function FinalTasks(ByVal resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal paths As Global.TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths) As Client.Plugin.Base.AssignedUnit.ReadyState
            Tracehelp.DebutTrace("InitComplete", "FinalTasks")

            Try

                ' The Paths default indexer gives the folder built from resources, the same one
                ' Init.CommonTasks creates. Temp files are cleared from it and from the template
                ' folder before the HTML container is hidden.
                ApplicationManager.deleteJALRALORTempFile(paths(resources))
                ApplicationManager.deleteJALRALORTempFile(paths.TemplateFolder(resources))
                ApplicationManager.HideHtmlContainer()

                Tracehelp.FinTrace("InitComplete", "FinalTasks", "Ok")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch jalralorEx As WindowsApplicationException
                Tracehelp.FinTrace("InitComplete", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim jalralorNEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation de l'initcomplete de la question", ex)
                jalralorNEx.ErrorNumber = enuExceptionNumber.InitComplete_finaltasks_error
                Trace.TraceError("Error : " & jalralorNEx.ToString)
                Tracehelp.FinTrace("InitComplete", "FinalTasks")
                Throw jalralorNEx
            End Try
        End Function
#End Region

#Region "Public Shared sub"
        Friend Shared Sub TagShapes(ByVal presentation As Presentation, ByVal iNumSlide As Integer, ByVal bGroup As Boolean)
            tag.TagShape(presentation, iNumSlide, bGroup)
        End Sub

        ''' <summary>
        ''' The view type is set first so that GotoSlide moves within the requested view.
        ''' Zoom-to-fit is applied only when bZoom is True; otherwise the window keeps its current
        ''' zoom.
        ''' </summary>
        Friend Shared Sub ActiveSlide(ByVal iView As PpViewType, ByVal iNumActiveSlide As Integer, Optional ByVal bZoom As Boolean = False)

            Tracehelp.DebutTrace("Initcomplete", "ActiveSlide")

            Dim activeWindow As DocumentWindow = (ApplicationManager.Application).ActiveWindow
            activeWindow.ViewType = iView
            activeWindow.View.GotoSlide(iNumActiveSlide)
            If bZoom Then
                'Positionnement du mode de zoom sur le mode de page entière
                activeWindow.View.ZoomToFit = MsoTriState.msoTrue
            End If

            activeWindow = Nothing

            Tracehelp.FinTrace("Initcomplete", "ActiveSlide")
        End Sub
#End Region


    End Class

    ''' <summary>
    ''' The private constructor stops instances from being created; every member is Shared.
    ''' </summary>
    Friend NotInheritable Class Init
        Private Sub New()

        End Sub

#Region "Enums"
        Friend Enum enuExceptionNumber As Integer
            Init_finaltasks_error = 74532296
            Init_commontasks_error = 74532297
            Init_saveparampresentation_error = 74532298
        End Enum
#End Region

#Region "Méthodes Communes"

        Friend Shared Function CommonTasks(ByVal resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal paths As Global.TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths) As Client.Plugin.Base.AssignedUnit.ReadyState
            Tracehelp.DebutTrace("Init", "CommonTasks")

            Try
                ' Création du WorkingFile
                If paths IsNot Nothing Then
                    Dim wDir As New DirectoryInfo(paths(resources))
                    If Not wDir.Exists() Then
                        wDir.Create()
                        ' Checks up to 50 times with a 100 ms pause between checks, about 5
                        ' seconds at most. The method returns Ok after the loop whether or not the
                        ' directory was reported as existing.
                        For i As Integer = 1 To 50
                            If wDir.Exists() Then
                                Exit For
                            End If
                            Thread.Sleep(100)
                        Next
                    End If
                End If

                Tracehelp.FinTrace("Init", "CommonTasks", "Ok")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch jalralorEx As WindowsApplicationException
                Tracehelp.FinTrace("Init", "CommonTasks")
                Throw
            Catch ex As Exception
                Dim jalralorNEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de l'initialisation d'une AU", ex)
                jalralorNEx.ErrorNumber = enuExceptionNumber.Init_commontasks_error
                Trace.TraceError("Error : " & jalralorNEx.ToString)
                Tracehelp.FinTrace("Init", "CommonTasks")
                Throw jalralorNEx
            End Try
        End Function

        Friend Shared Function FinalTasks(ByVal resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal path As Global.TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths, ByVal userParameters As AssignedUnits.Tools.UserParameters) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim registre As RegistryKey = Nothing
            Tracehelp.DebutTrace("Init", "FinalTasks")

            Try
                'Initialisation de Powerpoint pour la partie des répertoires pour éviter l'affichage de la boite de dialogue
                registre = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Powerpoint\RecentFolderList", True)
                If registre IsNot Nothing Then
                    ' "Default" is always redirected to the working folder. The other entries are
                    ' only overwritten when the user parameters hold a non-empty old path; for
                    ' example, an empty OldSoundPath leaves SoundDir untouched.
                    registre.SetValue("Default", path(resources))
                    If userParameters.OldMultimediaPath <> "" Then
                        registre.SetValue("MultimediaDir", path(resources))
                    End If
                    If userParameters.OldSoundPath <> "" Then
                        ' Only SoundDir is written as ExpandString; the other string values take
                        ' the kind SetValue infers for a String.
                        registre.SetValue("SoundDir", path(resources), RegistryValueKind.ExpandString)
                    End If
                    If userParameters.OldPicturePath <> "" Then
                        registre.SetValue("PictureDir", path(resources))
                    End If
                    If userParameters.OldTemplatePath <> "" Then
                        registre.SetValue("TemplateDir", path(resources))
                    End If
                    ' Closed before the variable is reused for the Toolbars key, because the
                    ' Finally block can only close the key the variable holds last.
                    registre.Close()
                End If

                registre = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Toolbars", True)
                ' The scheme is reset to a DWord 0 only when the value already exists, so no new
                ' value is created for users who never had one.
                If registre IsNot Nothing AndAlso registre.GetValue("ScreenTipScheme") IsNot Nothing Then
                    registre.SetValue("ScreenTipScheme", 0, RegistryValueKind.DWord)
                    registre.Close()
                End If
                Tracehelp.FinTrace("Init", "FinalTasks", "Ok")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch jalralorEx As WindowsApplicationException
                Tracehelp.FinTrace("Init", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim jalralorNEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation de l'init de la question", ex)
                jalralorNEx.ErrorNumber = enuExceptionNumber.Init_finaltasks_error
                Trace.TraceError("Error : " & jalralorNEx.ToString)
                Tracehelp.FinTrace("Init", "FinalTasks")
                Throw jalralorNEx
            Finally
                ' Closes whichever key the variable still holds, including one left open when an
                ' exception skipped the Close calls above.
                If registre IsNot Nothing Then registre.Close()
                registre = Nothing

            End Try
        End Function
#End Region

#Region "Méthodes spécifiques"

        ''' <summary>
        ''' Only writes the start and end traces and returns Ok; the user parameters argument is not
        ''' read.
        ''' </summary>
        Friend Shared Function SaveParamPresentation(ByVal userparameters As AssignedUnits.Tools.UserParameters) As Client.Plugin.Base.AssignedUnit.ReadyState

            Try
                Tracehelp.DebutTrace("Init", "SaveParamPresentation")
                Tracehelp.FinTrace("Init", "SaveParamPresentation", "Ok")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch jalralorEx As WindowsApplicationException
                Tracehelp.FinTrace("Init", "SaveParamPresentation")
                Throw
            Catch ex As Exception
                Dim jalralorNEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés au Presentation", ex)
                jalralorNEx.ErrorNumber = enuExceptionNumber.Init_saveparampresentation_error
                Tracehelp.FinTrace("Init", "SaveParamPresentation")
                Throw jalralorNEx
            End Try
        End Function

#End Region

#Region "Méthodes internes"
        ''' <summary>
        ''' Opens the working file named by the File_DestinationName_1 resource, not read-only, not
        ''' untitled and in a window. Up to 50 attempts are made with a 100 ms pause after each
        ''' failure. Exceptions are swallowed, so Nothing is returned if every attempt fails.
        ''' </summary>
        Public Shared Function openFile(ByVal file As String, ByVal resources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal paths As Global.TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths) As Presentation
            ' on ouvre le fichier copié
            Dim myPresentation As Presentation = Nothing
            For i As Integer = 1 To 50
                Try
                    myPresentation = (ApplicationManager.Application).Presentations.Open(paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                Catch ex As Exception
                    Threading.Thread.Sleep(100)
                    Continue For
                End Try
                ' Reached only when Open succeeded, which ends the retry loop with the opened
                ' presentation.
                Exit For
            Next
            Return myPresentation
        End Function
#End Region

    End Class

End Namespace
