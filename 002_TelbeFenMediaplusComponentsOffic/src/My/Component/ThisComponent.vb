Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus

Namespace My.Component

    Friend NotInheritable Class Resources
        ''' <summary>
        ''' One holder is shared by all exercises; it is Nothing until something sets it, so readers
        ''' must expect Nothing.
        ''' </summary>
        Private Shared getAuResources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager = Nothing

        Public Shared Property AuResources() As Client.Plugin.Base.V1.AssignedUnit.ResourceManager
            Get
                Return getAuResources
            End Get
            Set(ByVal Value As Client.Plugin.Base.V1.AssignedUnit.ResourceManager)
                getAuResources = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Hooks run once the exercise has finished starting; each phase traces its end and reports
    ''' ready.
    ''' </summary>
    Friend NotInheritable Class InitComplete
        ''' <summary>
        ''' These numbers and those in Init form one range, 74541683 to 74541686; keep each value
        ''' unique so a logged error names its class and phase.
        ''' </summary>
        Enum enuExceptionNumber
            InitComplete_CommonTasks_Error = 74541685
            InitComplete_FinalTasks_Error = 74541686
        End Enum
        'InitComplete displayer Tasks

        Private Sub New()
        End Sub

        'lance l initialisation des taches communes
        'Cette fonction est appelee apres toutes les initialisations faites au temps 0 de la popup
        Friend Shared Function CommonTasks() As Client.Plugin.Base.AssignedUnit.ReadyState
            Tools.TraceHelp.DebutTrace("InitComplete", "CommonTasks")
            Try
                'initialisation du ReturnValue avant de retourner un ReadyState
                Tools.TraceHelp.FinTrace("InitComplete", "CommonTasks", "Ok")
                'toujours par défaut true lors de l'initialisation
                Dim returnValue As New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Return returnValue
            Catch ex As WindowsApplicationException
                Tools.TraceHelp.FinTrace("InitComplete", "CommonTasks")
                Throw
            Catch ex As Exception
                ' The original exception is kept as the inner exception, so its message and stack
                ' stay in the logged text.
                Dim exTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel du CommonTasks du Initcomplete d'une AU", ex)
                exTemp.ErrorNumber = enuExceptionNumber.InitComplete_CommonTasks_Error
                Trace.TraceError("Error : " & exTemp.ToString())
                Tools.TraceHelp.FinTrace("InitComplete", "CommonTasks")
                Throw exTemp
            End Try
        End Function


        'Initialisation des taches qui sont lancées apres le chargement de la page
        Friend Shared Function FinalTasks(Optional ByVal cleanAllDirectories As Boolean = True) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim folderManager As New Tools.JalralorFolderManager
            Tools.TraceHelp.DebutTrace("InitComplete", "FinalTasks")
            Try
                ' Cleaning is on by default, so every call without False removes the working
                ' folders before the ready state is returned.
                If cleanAllDirectories Then
                    folderManager.cleanDirectories()
                End If

                'initialisation du ReturnValue avant de retourner un ReadyState
                Tools.TraceHelp.FinTrace("InitComplete", "FinalTasks", "Ok")
                'toujours par défaut true lors de l'initialisation
                Dim returnValue As New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Return returnValue
            Catch ex As WindowsApplicationException
                Tools.TraceHelp.FinTrace("InitComplete", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim exTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel FinalTasks du InitComplete de chaque question", ex)
                Trace.TraceError("Error : " & exTemp.ToString())
                Tools.TraceHelp.FinTrace("InitComplete", "FinalTasks")
                exTemp.ErrorNumber = enuExceptionNumber.InitComplete_FinalTasks_Error
                Throw exTemp
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Hooks run at the start of the exercise; only CommonTasks wraps unexpected errors with a
    ''' fixed number.
    ''' </summary>
    Friend NotInheritable Class Init
        Enum enuExceptionNumber
            Init_FinalTasks_Error = 74541683
            Init_CommonTasks_Error = 74541684

        End Enum
        Private Shared dialogBox As New TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.DialogBox

        'lance l initialisation des taches communes
        'Cette fonction est appelee apres toutes les initialisations faites au temps 0 de la popup
        Friend Shared Function CommonTasks() As Client.Plugin.Base.AssignedUnit.ReadyState
            Tools.TraceHelp.DebutTrace("Init", "CommonTasks")
            Try
                'initialisation du ReturnValue avant de retourner un ReadyState
                Tools.TraceHelp.FinTrace("Init", "CommonTasks", "Ok")
                'toujours par défaut true lors de l'initialisation
                Dim returnValue As New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Return returnValue
            Catch ex As WindowsApplicationException
                Tools.TraceHelp.FinTrace("Init", "CommonTasks")
                Throw
            Catch ex As Exception
                Dim exTemp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de l'initialisation d'une AU", ex)
                exTemp.ErrorNumber = enuExceptionNumber.Init_CommonTasks_Error
                Trace.TraceError("Error : " & exTemp.ToString())
                Tools.TraceHelp.FinTrace("Init", "CommonTasks")
                Throw exTemp
            End Try
        End Function

        'Initialisation des taches qui sont lancées apres le chargement de la page
        Friend Shared Sub FinalTasks()

            ' This method has no handler, so any error here reaches the caller unwrapped.
            Tools.TraceHelp.DebutTrace("Init", "FinalTasks")
            Tools.TraceHelp.FinTrace("Init", "FinalTasks")
        End Sub
    End Class

End Namespace
