' Drives one assigned unit through the plug-in host's lifecycle (PreInit, Init, InitComplete,
' PreTest, Test, TestComplete) by delegating each phase to helpers under My.Component and then to
' the base Manager. A phase that reports a ReadyState other than Ok returns that state at once and
' skips the remaining steps and the base call. The userParams field is the shared state: PreInit
' fills it and TestComplete passes the same instance back to restore it. Every phase follows the
' same trace and exception pattern, and a second abstract base class picks how the unit is shown
' or hidden from its Type.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Friend Class _AUModel : Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
    'Décla
    Private userParams As UserParameters = New UserParameters
    Private jalralorManager As JalralorFolderManager = New JalralorFolderManager
    Private commonTools As Tools.Common = New Tools.Common
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the component's own Paths type. The getter uses DirectCast, so
    ''' it throws InvalidCastException if the base holds any other Paths type. The setter writes
    ''' straight to the base.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return DirectCast(MyBase.Paths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim result As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        ' Step order matters: the dialog check runs first, registry values are saved before
        ' CommonTasks changes anything, and user parameters are saved last.
        Try
            result = My.Component.PreInit.IsDialogBoxClosed()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Returning from inside Try still runs Finally, so the trace is unindented and the
                ' FIN line is written even on an early exit.
                Return result
            End If

            ' On sauvegarde les valeurs de base de la base de registre
            My.Component.PreInit.SaveRegistryValues(userParams)

            Dim processName As String = My.Component.Resources.AuResources.ApplicationProcessName
            ' CommonTasks gets the process name from the resources and the typed Paths. A non-Ok
            ' result stops PreInit before FinalTasks and SaveParamUser run.
            result = My.Component.PreInit.CommonTasks(processName, Paths)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If


            My.Component.PreInit.FinalTasks()


            My.Component.PreInit.SaveParamUser(userParams)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so it is not wrapped twice. Any
            ' other exception is wrapped with the class name and logged before being thrown.
            Throw
        Catch ex As Exception
            Dim WAE As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & WAE.ToString)
            Throw WAE
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try
        ' Reached only when every step reported Ok and nothing threw.
        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorMAPIFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim subFolderInfos As Client.Plugin.Base.Component.FolderInfos
        ' Builds folder infos from the source and working paths, then displays the active
        ' explorer's current folder before Init.FinalTasks runs.
        Try
            folderInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' répertoire de départ
            folderInfos.SourceFolder = Paths.SourceFilePath
            ' répertoire de travail
            folderInfos.DestinationFolder = Paths.Workingfolder
            '-------------------------------------------------------------'
            '------- Avec gestion de fichier par sous-répertoire ---------'
            '-------------------------------------------------------------'

            commonTools.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)


            '------ Prise en compte fermeture ---------

            ' Et on arrete le composant si le fichier est déja fermé !
            My.Component.Init.FinalTasks()
        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim WAE As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & WAE.ToString)
            Throw WAE
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
            ' The locals are cleared in Finally, so this happens on both the normal and the
            ' exception path.
            folderInfos = Nothing
            fileInfos = Nothing
            subFolderInfos = Nothing
        End Try
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Does no work of its own and only adds the shared trace and exception pattern around the base
    ''' InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()
        Try


        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim WAE As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & WAE.ToString)
            Throw WAE
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorSubfolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim jalralorMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()
        Try
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Each check can stop the phase: CommonTasks runs first, then hasExplorer. The
            ' application is activated only when both return Ok.
            result = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreTest.hasExplorer()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Runs only after both checks pass, just before the base PreTest.
            My.Component.ApplicationManager.Activate(True)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim WAE As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & WAE.ToString)
            Throw WAE
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()
        ' The ByRef result is replaced before the Try, so the caller receives a new Result object
        ' even if a later step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        Try

            ' Le test est parfait pour cette unité !
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim WAE As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & WAE.ToString)
            Throw WAE
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try
        ' Returns an Ok state built here instead of calling the base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()
        Try
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok result from CommonTasks returns early, which skips both restoring the user
            ' parameters and the final tasks.
            result = My.Component.TestComplete.CommonTasks
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Hands back the userParams instance that PreInit filled, so the saved registry and
            ' user values are put back before FinalTasks receives the typed Paths.
            My.Component.TestComplete.RestoreParamUser(userParams)

            My.Component.TestComplete.FinalTasks(Paths)
        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim WAE As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & WAE.ToString)
            Throw WAE
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try
        Return MyBase.TestComplete()
    End Function

End Class

''' <summary>
''' Abstract base for units whose show and hide behaviour depends on Type. Each subclass must supply
''' its own Guid.
''' </summary>
Friend MustInherit Class AssignedUnitModel : Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    Public MustOverride Overrides ReadOnly Property Guid As System.Guid

    Public Overrides Sub ShowApplication()
        ' An Interactive unit shows the real application window. Every other Type value, including
        ' Html, falls to the Else branch and shows the HTML container.
        If Type = enuAuType.Interactive Then
            My.Component.ApplicationManager.ShowApplication()
        Else
            My.Component.ApplicationManager.ShowHtmlContainer()
        End If
    End Sub

    Public Overrides Sub HideApplication()
        ' Mirrors ShowApplication, so a unit is hidden through the same surface it was shown with.
        If Type = enuAuType.Interactive Then
            My.Component.ApplicationManager.HideApplication()
        Else
            My.Component.ApplicationManager.HideHtmlContainer()
        End If
    End Sub

    Public Enum enuAuType As Integer
        Interactive = 1
        Html = 2
    End Enum

    ''' <summary>
    ''' Defaults to Interactive. A subclass overrides this to switch both ShowApplication and
    ''' HideApplication to the HTML container.
    ''' </summary>
    Public Overridable ReadOnly Property Type As enuAuType
        Get
            Return enuAuType.Interactive
        End Get
    End Property
End Class
