' Runs one Excel exercise through the plugin phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. PreInit saves the user's parameters, and InitComplete saves Excel's AutoRecover
' settings before forcing them to a known starting point. Test scores whether the user turned
' AutoRecover on with an interval of 8, and TestComplete closes workbooks and restores both saved
' states. Test and TestComplete read the autoRecover field, so InitComplete must run first;
' otherwise autoRecover is Nothing and the resulting exception is wrapped as that phase's error.
' Each phase rethrows WindowsApplicationException unchanged, wraps any other exception with a
' phase-specific number, and closes the trace it opened.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports ExcelInterop = Microsoft.Office.Interop.Excel


Friend Class AU4x8820
    Inherits AssignedUnitModel

#Region "Load User Parameters"

    ''' <summary>
    ''' Snapshot returned by SaveUserParameters in PreInit and handed back unchanged to
    ''' RestoreUserParameters in TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Excel's AutoRecover object, captured in InitComplete; Test reads the user's current settings
    ''' through it and TestComplete writes the saved values back through it.
    ''' </summary>
    Private autoRecover As ExcelInterop.AutoRecover
    ''' <summary>
    ''' The user's original AutoRecover Enabled flag, read in InitComplete before that method
    ''' overwrites it.
    ''' </summary>
    Private isEnableAutoRecover As Boolean
    ''' <summary>
    ''' The user's original AutoRecover interval, read in InitComplete before that method sets it to
    ''' 10, and restored in TestComplete.
    ''' </summary>
    Private time As Integer

#End Region

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Backed by pioPaths; Init and TestComplete pass Paths(Me.Resources) and
    ''' Paths.TemplateFolder(Me.Resources) to the shared folder-handling tasks.
    ''' </summary>
    Protected Property Paths() As Excel.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Excel.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' Stops at the first failed validity check, so common tasks and the parameter save only run
    ''' for a valid application; in that case userParameters stays Nothing.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            '- On vérifie que l’application est valide
            Dim enuReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than Ok ends pre-initialisation here, and the trace is closed
            ' because the closing call at the end of the method is skipped.
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            '- Tâches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Nothing)

            '- Tâches spécifiques à l'Unité Affectée
            'Mise en sauvegarde des paramètres de l'utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch wae As WindowsApplicationException
            'L'Unité Affectée n'a pas été complètement pré-initialisée
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already a WindowsApplicationException, so it is rethrown as is to keep its own error
            ' number instead of being wrapped a second time.
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped so callers receive one exception type carrying the
            ' PreInit-specific number from enuExceptionNumber.
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8820_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        '- Si on est arrivé jusqu'ici, c'est que l'Unité Affectée a été complètement pré-initialisée
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the final ready state then comes from the base
        ' class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Opens a fresh blank workbook, makes it active and maximises its window so the exercise
    ''' starts in a new workbook, then runs the shared final tasks with the unit's paths.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'Création d'un nouveau classeur
            Dim oWB As ExcelInterop.Workbook = My.Component.ApplicationManager.Application.Workbooks.Add

            'On met le classeur actif
            DirectCast(oWB, ExcelInterop._Workbook).Activate()

            'Affichage de la fenêtre
            If oWB IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            'Tâches restantes communes à toutes les Unités Affectées
            My.Component.Init.FinalTasks(Paths(Me.Resources))

        Catch wae As WindowsApplicationException
            'L'Unité Affectée n'a pas été complètement initialisée
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8820_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
        End Try

        '- Si on est arrivé jusqu'ici, c'est que l'Unité Affectée a été complètement initialisée
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Mise en sauvegarde des paramètres de l'utilisateur
            autoRecover = My.Component.ApplicationManager.Application.AutoRecover
            isEnableAutoRecover = autoRecover.Enabled
            time = autoRecover.Time
            autoRecover.Enabled = True
            autoRecover.Time = 10
            autoRecover.Enabled = False


        Catch wae As WindowsApplicationException
            'L'Unité Affectée n'a pas été complètement initialisée
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8820_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try

        '- Si on est arrivé jusqu'ici, c'est que l'Unité Affectée a été complètement initialisée
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Tâches communes à toutes les Unités Affectées
            Dim enuReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            '1 - Haut de la fenêtre application
            'Activation de la fenêtre
            My.Component.ApplicationManager.Activate()

            '2 - Zone "État"
            'Vérification que l'Unité Affectée soit en mode saisie
            enuReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            '3 - Classeurs
            'Vérification que le classeur principal soit masqué
            enuReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, "")
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

        Catch wae As WindowsApplicationException
            'L'Unité Affectée n'a pas été complètement pré-testée
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8820_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try

        '- Si on est arrivé jusqu'ici, c'est que l'Unité Affectée a été complètement pré-testée
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The result is always replaced with a new object first, so whatever the caller passed in
        ' by reference is discarded.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' First check: with AutoRecover still disabled the score is 0 and the
            ' Html_Response_SRF message is given. The ready state stays Ok because the test itself
            ' ran, and the failure is carried by the score.
            If autoRecover.Enabled = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Second check, reached only when AutoRecover is enabled: any interval other than 8
            ' scores 0 with the Html_Response_B message. For example, Enabled True with the
            ' starting interval of 10 lands here, while Enabled True with 8 falls through to a
            ' score of 100.
            If autoRecover.Time <> 8 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Full marks only when both conditions hold.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            'L'Unité Affectée n'a pas été complètement testée
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8820_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try

        '- Si on est arrivé jusqu'ici, c'est que l'Unité Affectée a été complètement testée
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Tâches communes à toutes les Unités Affectées
            Dim enuReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If enuReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If that cleanup is itself not Ok, its state is returned instead of None.
                    Dim closeReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            '1 - Zone "État"
            'Vérification que l'Unité Affectée soit en mode saisie
            enuReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            '2a - Classeurs - Création de nouveaux classeurs
            'Fermeture de tous les nouveaux classeurs
            My.Component.TestComplete.CloseNewFiles()

            '2b - Classeurs - Fermeture des autres classeurs
            'Fermeture de tous les autres classeurs
            enuReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            'Restauration des paramètres de l'utilisateur
            autoRecover.Enabled = isEnableAutoRecover
            autoRecover.Time = time
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture des classeurs dans les dossiers Jalralor
            enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

        Catch wae As WindowsApplicationException
            'L'Unité Affectée n'a pas été complètement testcomplete
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim newEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8820_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        '- Si on est arrivé jusqu'ici, c'est que l'Unité Affectée a été complètement testcomplete
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#Region "Enumeration"

    ''' <summary>
    ''' Each phase has its own number, consecutive in lifecycle order, which is set on the wrapping
    ''' exception so the failing phase can be identified from the number alone.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8820_PreInit_Error = 64510900
        AU4x8820_Init_Error = 64510901
        AU4x8820_InitComplete_Error = 64510902
        AU4x8820_PreTest_Error = 64510903
        AU4x8820_Test_Error = 64510904
        AU4x8820_TestComplete_Error = 64510905
    End Enum

#End Region

End Class
