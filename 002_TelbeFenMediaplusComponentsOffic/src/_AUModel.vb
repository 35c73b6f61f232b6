Imports System.Diagnostics.Trace

''' <summary>
''' Runs one assigned unit through the platform phases in order: PreInit, Init, InitComplete,
''' PreTest, Test, TestComplete. Every phase traces its entry and exit with indentation. It
''' rethrows WindowsApplicationException as it is and wraps any other exception.
''' </summary>
Friend Class _AUModel
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' PreInit fills this instance and TestComplete hands it back to RestoreParamUser, so it
    ''' must stay the same object for the whole life of the unit.
    ''' </summary>
    Private savedUserParameters As New AssignedUnits.Tools.UserParameters
    Private jalralorManager As New AssignedUnits.Tools.JalralorFolderManager()
    Private commonTools As New AssignedUnits.Tools.Common()


    ' Return the guid identifing the assigned unit model
    ' If the guid is the same, the assigned unit is the same independently of the forder
    Public Overrides ReadOnly Property Guid() As System.Guid

        Get
        End Get
    End Property

    ' MANDATORY !!
    ' Do not touch this method
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.Paths
        End Get

        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ' First method which will be called before any initialisation
    ' During this moment, you should start to check the pre-requisite checks (folders path, file path, ...)
    '
    ' Called by each AU
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        Try
            ' When the dialog check is not Ready, the method returns here before any registry
            ' value is saved.
            Dim tmpState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsDialogBoxClosed()
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            ' Start a commun source code throught the shared component
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)

            ' By this point the registry values have already been saved. A non-Ready state
            ' still returns before FinalTasks and SaveParamUser run.
            tmpState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)

            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState
            ' End a commun source code throught the shared component
            My.Component.PreInit.FinalTasks()
            ' This fills the same object that TestComplete restores, so both calls must keep
            ' using savedUserParameters.
            My.Component.PreInit.SaveParamUser(savedUserParameters)
            ' Do not touch these lines -- BEGIN --
        Catch ex As Common.Exceptions.WindowsApplicationException
            ' An exception that is already of the platform type is rethrown unchanged, keeping
            ' its stack and avoiding a second wrap.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and kept as the inner
            ' exception, then traced and thrown.
            Dim ex2 As _
           New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            TraceError("Error : " & ex2.ToString)
            Throw ex2
        Finally
            ' Finally also runs on the early Return inside Try, so the trace indentation stays
            ' balanced; those early returns skip the base call.
            Unindent()
            WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try
        ' Do not touch these lines -- END --
        Return MyBase.PreInit()
    End Function

    ' Open the file in the right application
    ' Called prior to opening the file
    '
    ' Called by each AU
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()
        Try
            Dim folderInfos = New Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.Workingfolder

            ' Outlook's ActiveExplorer returns Nothing when no explorer window is open;
            ' reading CurrentFolder then throws, and the handler below wraps that error.
            commonTools.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            ' End a commun source code throught the shared component
            My.Component.Init.FinalTasks()
            ' Do not touch these lines -- BEGIN --
        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim ex2 As _
           New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            TraceError("Error : " & ex2.ToString)
            Throw ex2
        Finally
            Unindent()
            WriteLine("FIN function " & Me.GetType.ToString & ".Init")
        End Try
        ' Do not touch these lines -- END --
        Return MyBase.Init
    End Function

    ' Called by the first AU
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Do not touch these lines -- BEGIN --
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()
        ' The Try block is empty, so this phase only traces and defers to the base class.
        Try

        Finally
            Unindent()
            WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try
        ' Do not touch these lines -- END --
        Return MyBase.InitComplete

    End Function

    ' Called just before TEST 
    '
    ' Called by each AU
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()
        Try
            ' The common checks run first, then the explorer check. Either one failing returns
            ' before the application is activated.
            Dim tmpState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            tmpState = My.Component.PreTest.hasExplorer()
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            ' The application is brought forward only after both checks have returned Ready.
            My.Component.ApplicationManager.Activate(True)

            ' End a commun source code throught the shared component
            ' Do not touch these lines -- BEGIN --
        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim ex2 As _
           New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            TraceError("Error : " & ex2.ToString)
            Throw ex2
        Finally
            Unindent()
            WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try
        ' Do not touch these lines -- END --
        Return MyBase.PreTest
    End Function

    ' Called during TEST 
    '
    ' Called by each AU
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()
        ' The result is assigned before Try, so the ByRef argument is never Nothing once this
        ' line has run.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        Try
            ' The score is always 100 with the well-done message. This phase returns Ready
            ' itself and does not call the base Test.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

            ' Do not touch these lines -- BEGIN --
        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim ex2 As _
           New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            TraceError("Error : " & ex2.ToString)
            Throw ex2
        Finally
            Unindent()
            WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try
        ' Do not touch these lines -- END --
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ' Called after the test phase
    '
    ' Called by each AU
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()
        Try
            Dim tmpState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            ' On a non-Ready state the saved user settings are not restored on this path.
            If tmpState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpState

            ' Do not touch these lines -- BEGIN --
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)

            ' FinalTasks runs after the restore and receives this component's paths.
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim ex2 As _
           New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            TraceError("Error : " & ex2.ToString)
            Throw ex2
        Finally
            Unindent()
            WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try
        ' Do not touch these lines -- END --
        Return MyBase.TestComplete
    End Function

End Class
