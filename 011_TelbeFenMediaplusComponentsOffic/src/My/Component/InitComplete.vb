' Finishes initialising a PowerPoint assigned unit. It tags slides and shapes through one shared
' Tools.Tag instance. A media check that failed becomes a warning dialog with an immediate exit.
' Temporary files are deleted from the working and template folders, and the active window is
' moved to a given slide. All members are shared, so the Tag instance and the testSave flag are
' common to every caller in the process. Error handling follows Init: WindowsApplicationException
' passes through, and other exceptions are wrapped with an enum error number.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Namespace My.Component
    Friend NotInheritable Class InitComplete

        ''' <summary>
        ''' Single Tag instance used by both CommonTasks and TagShapes.
        ''' </summary>
        Private Shared tag As New Tools.Tag
        Private Shared _testsave As Boolean

        ''' <summary>
        ''' testSave is set before tagging, so it is True even if tagging throws; the integer
        ''' returned is whatever TagPresentationSlides reports.
        ''' </summary>
        Friend Shared Function CommonTasks(ByRef presentation As Presentation) As Integer
            testSave = True
            Return tag.TagPresentationSlides(presentation)
        End Function

        Friend Enum enuExceptionNumber
            InitComplete_FinalTasks_Error = 22493338
            InitComplete_isCorrectMedia_Error = 32492606
        End Enum

        ''' <summary>
        ''' A False result gives ShowDialogAndImmediateExit with a warning message built from
        ''' resource strings; True gives Ok. The method itself shows nothing.
        ''' </summary>
        Friend Shared Function isCorrectMedia(ByVal result As Boolean, ByVal resources As Base.V1.ResourceManager) As AssignedUnit.ReadyState
            Dim oMessage As MessageBoxContent = Nothing
            Tools.Tracehelp.DebutTrace("PreInit", "isApplicationInstalled")
            Dim regKey As Microsoft.Win32.RegistryKey = Nothing

            Try
                If Not result Then
                    oMessage = New MessageBoxContent
                    With oMessage
                        .Message = resources.GetStringValue("General_Message_O")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tools.Tracehelp.FinTrace("PreInit", "isApplicationInstalled", "ShowDialogAndImmediateExit")
                    ' The message travels inside the ReadyState, so the caller is the one that
                    ' displays it before exiting.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, oMessage)
                End If
                Tools.Tracehelp.FinTrace("PreInit", "isApplicationInstalled", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                Tools.Tracehelp.FinTrace("PreInit", "isApplicationInstalled")
                Throw
            Catch ex As Exception
                Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isApplicationInstalled de préinitialisation d'une AU", ex)
                Trace.TraceError("Error : " & ex1.ToString())
                ex1.ErrorNumber = enuExceptionNumber.InitComplete_isCorrectMedia_Error
                Tools.Tracehelp.FinTrace("PreInit", "isApplicationInstalled")
                Throw ex1
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Cleans the working folder first, then the template folder; if the first deletion throws,
        ''' the second does not run and the error is wrapped with the FinalTasks number.
        ''' </summary>
        Friend Shared Function FinalTasks(ByVal resources As Base.V1.AssignedUnit.ResourceManager, ByVal paths As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths) As AssignedUnit.ReadyState
            Tools.Tracehelp.DebutTrace("InitComplete", "FinalTasks")

            Try
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.deleteJALRALORTempFile(paths(resources))
                ' TemplateFolder is resolved from the registry or the personal folder and cached
                ' by Paths on first use.
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.deleteJALRALORTempFile(paths.TemplateFolder(resources))

                Tools.Tracehelp.FinTrace("InitComplete", "FinalTasks", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tools.Tracehelp.FinTrace("InitComplete", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation de l'initcomplete de la question", ex)
                ex1.ErrorNumber = enuExceptionNumber.InitComplete_FinalTasks_Error
                Trace.TraceError("Error : " & ex1.ToString())
                Tools.Tracehelp.FinTrace("InitComplete", "FinalTasks")
                Throw ex1
            End Try
        End Function

        ''' <summary>
        ''' Delegates to the shared Tag instance; bGroup is passed through unchanged.
        ''' </summary>
        Friend Shared Sub TagShapes(ByVal presentation As Presentation, ByVal iNumSlide As Integer, ByVal bGroup As Boolean)
            tag.TagShape(presentation, iNumSlide, bGroup)
        End Sub

        ''' <summary>
        ''' No Try block: an error from the active window propagates unwrapped and the exit trace is
        ''' not written. The view type is set before GotoSlide, and ZoomToFit is applied only when
        ''' bZoom is True.
        ''' </summary>
        Friend Shared Sub ActiveSlide(ByVal iView As PpViewType, ByVal iNumActiveSlide As Integer, Optional ByVal bZoom As Boolean = False)
            Tools.Tracehelp.DebutTrace("Initcomplete", "ActiveSlide")
            Dim docWin As DocumentWindow
            docWin = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow

            With docWin
                .ViewType = iView
                .View.GotoSlide(iNumActiveSlide)
                If bZoom Then .View.ZoomToFit = MsoTriState.msoTrue
            End With
            docWin = Nothing
            Tools.Tracehelp.FinTrace("Initcomplete", "ActiveSlide")
        End Sub

        ''' <summary>
        ''' Shared flag set to True by CommonTasks; the class does not read it elsewhere.
        ''' </summary>
        Friend Shared Property testSave As Boolean
            Get
                Return _testsave
            End Get
            Set(value As Boolean)
                _testsave = value
            End Set
        End Property

    End Class

End Namespace
