Option Strict On
Option Explicit On

Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions

Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao


''' ----------------------------------------------------------------------------------------
''' <summary>
''' Classe : AU1x6414
''' </summary>
''' ----------------------------------------------------------------------------------------
Friend Class AU1x6414
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Message d'exception pour cet AU (lié aux logs et à la trace)
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase tags the exceptions it wraps with its own code, so a logged error shows
        ''' which phase failed.
        ''' </summary>
        AU1x6414_PreInit_Error = 54507038
        AU1x6414_Init_Error = 54507039
        AU1x6414_InitComplete_Error = 54507040
        AU1x6414_PreTest_Error = 54507041
        AU1x6414_Test_Error = 54507042
        AU1x6414_TestComplete_Error = 54507043
    End Enum
    ''' <summary>
    ''' This instance is filled in PreInit and read back in TestComplete, so the same object
    ''' must live across all phases of this AU.
    ''' </summary>
    Dim userParameters As New UserParameters
    Dim commonTools As New Tools.Common
    Dim dialogbox As New DialogBox
    ''' <summary>
    ''' This list is filled in InitComplete and read in PreTest. Until then it is empty.
    ''' </summary>
    Dim initFieldTable As New MyListOfString
#Region "Déclaration des propriétés"
    ''' <summary> 
    ''' Guid de l'AU
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property
    ''' <summary> 
    ''' Accès à la variable globale pioPaths
    ''' </summary>
    Protected Shadows Property Paths() As Global.TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            ' This casts the base pioPaths to the Access component's Paths type. Shadows hides
            ' the base member, so callers typed as the base class do not see this property.
            Return CType(pioPaths, Global.TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
        Set(ByVal Value As Global.TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region
#Region "Les méthodes de l'AU"
    ''' <summary>
    ''' Effectue le pré-initialisation de l'AU : Initialisation/récupération des ressources ou propriétés nécessaires à tout traitement par l' AU.
    ''' </summary>
    ''' <returns>True si toutes les ressources sont récupérées</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            '-Init de l'AU
            Dim lclReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)

            '-Vérifier si l'AU est prête()
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lclReadyState
            End If

            '---------------------------------------------------------------
            '- 1er Contrôle : application Acces incompatible avec cet AU ?
            '---------------------------------------------------------------
            lclReadyState = My.Component.PreInit.IsValidApplication()
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lclReadyState
            End If

            '-Empty the working folder
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            ' Save the registry values
            My.Component.PreInit.SaveRegistryValues(userParameters)

            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)
        Catch appException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception is kept as the inner exception, so its details still
            ' appear in the trace.
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = CInt(enuExceptionNumber.AU1x6414_PreInit_Error)
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function
    ''' <summary>
    ''' Effectue l'initialisation de l'AU : préparation de ou des fichiers de travail.
    ''' </summary>
    ''' <returns>True si les fichiers sont crées ou que les fichiers existent déjà</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileinfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Try
            '---------------------------------------------------------------
            '- 2e Contrôle : documents ouverts dans un folder de travail
            '---------------------------------------------------------------
            Dim lclReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return lclReadyState
            End If

            folderInfos = New Client.Plugin.Base.Component.FolderInfos()
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder

            ' The source file is copied into the working folder and the copy is what gets
            ' opened, so the learner never edits the source file.
            fileinfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileinfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)
            ' On ouvre la base de données
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))
            'Tâches finales
            My.Component.Init.FinalTasks()
        Catch appException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = CInt(enuExceptionNumber.AU1x6414_Init_Error)
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appException
        Finally
            fileinfos = Nothing
            folderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
    ''' <summary>
    ''' Effectue la post-initialisation de l'AU : Post-initialisation de l'AU avec ouverture du report en mode création
    ''' </summary>
    ''' <returns>True si l'initialisation de l'item s'est déroulée sans erreur</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Tâches communes
            Dim lclReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return lclReadyState
            End If
            ' The report is selected in the navigation pane and then opened in design view,
            ' which is the view PreTest requires when it checks edit mode.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcView.acViewDesign, , , AcWindowMode.acWindowNormal)

            ' This snapshot of the table's field names is taken before the learner edits
            ' anything. PreTest compares the current fields against it, so it must be filled
            ' before PreTest runs.
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'Tâches finales
            lclReadyState = My.Component.InitComplete.FinalTasks()
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return lclReadyState
            End If
        Catch appException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = CInt(enuExceptionNumber.AU1x6414_InitComplete_Error)
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
    ''' <summary>
    ''' Effectue le pré-test de l'AU : Controle préalable à l'execution du test principal ( Test() ) 
    ''' </summary>
    ''' <returns>True si toutes les conditions sont vérifiées </returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '- 1er Résultat un pointu ?
            Dim lclReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If
            '- 2e Activer la bonne application ( Ajuster le titre et l'appellation de la variable suivant le module de votre AU)
            My.Component.ApplicationManager.Activate()

            '- 3e.a Control du fichier réponse: La bas de données sur laquelle a eu travaillé l'utilisateur est elle ouverte ?
            lclReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If
            '- 3e.b Control du fichier réponse: La table existe t'elle ? 
            lclReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If
            '- 3e.c Control du fichier réponse: Le report existe  ? 
            lclReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If
            '- 3e.d Control du fichier réponse: Le report est ouvert  ? 
            lclReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If
            '- 3e.e Control du fichier réponse: Le report est activé  ? 
            lclReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If

            ' -3e.f Contrôle du fichier réponse: le report est-il en mode création
            lclReadyState = My.Component.PreTest.IsInEditMode(False)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If

            ' -3e.g Contrôle du fichier réponse: la table est-elle dans un mode correct
            lclReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If
            ' -3e.h Contrôle du fichier réponse: le report est-il dans un mode correct
            lclReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If

            ' -3e.h Contrôle du fichier réponse: la source du report est-elle correcte
            lclReadyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If
            ' -3e.h Contrôle du fichier réponse: la section de report existe-t-elle
            lclReadyState = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acGroupLevel1Header)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If
            ' -3e.h Contrôle du fichier réponse: le contrôle existe-t-il
            lclReadyState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_TextBoxName"), AcControlType.acTextBox)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If
            ' -3e.k Contrôle du fichier réponse: les champs de la table existe-t-elle
            lclReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If
            ' 4e tâche finale
            lclReadyState = My.Component.PreTest.FinalTasks()
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lclReadyState
            End If
        Catch appException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = CInt(enuExceptionNumber.AU1x6414_PreTest_Error)
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
    ''' <summary>
    ''' Effectue le test de l'AU : Controle c'est utilisateur a atteind les objectifs pédagogiques .
    ''' </summary>
    ''' <returns>Score (0 pour zero) si les objectifs ne sont pas atteint , 100 si ils sont atteint </returns>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' These references are set to Nothing in Finally. This clears the variables but
        ' releases nothing by itself.
        Dim onereport As Report = Nothing
        Dim onesection As Section = Nothing
        Dim oneTextBox As Microsoft.Office.Interop.Access.TextBox = Nothing
        Dim maximumValue As Single = 0.0F
        ' A new Result is assigned before the Try, so the caller's reference never points at a
        ' result left over from an earlier attempt.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The Access Reports collection holds only open reports, so this lookup depends on
            ' PreTest having confirmed that the report is open, active and in design view.
            onereport = My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("Var_Report"))
            ' PreTest has already confirmed that the group level 1 header and the named text
            ' box exist, so these lookups are expected to succeed here.
            onesection = onereport.Section(AcSection.acGroupLevel1Header)
            oneTextBox = CType(onesection.Controls(My.Component.Resources.AuResources.GetStringValue("Var_TextBoxName")), Microsoft.Office.Interop.Access.TextBox)
            ' Access stores a control's Width in twips. The target is 3 cm on metric systems
            ' (3 × 567 = 1701 twips) and 1.25 in otherwise (1.25 × 1440 = 1800 twips). The
            ' system is chosen from the current Windows region, not from Access's own
            ' settings.
            If Globalization.RegionInfo.CurrentRegion.IsMetric Then
                maximumValue = 1701.0F
            Else
                maximumValue = 1800.0F
            End If
            ' The comparison is exact, so a width one twip off fails. When it fails, the
            ' wrong-answer message is set, Score is not set to 100, and the method still
            ' returns Ok. The ReadyState only says the test ran; the grade travels in result.
            If oneTextBox.Width <> maximumValue Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch appException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = CInt(enuExceptionNumber.AU1x6414_Test_Error)
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appException
        Finally
            onereport = Nothing
            onesection = Nothing
            oneTextBox = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Effectue le testcomplete de l'AU : Nettayage final (Fermeture des fichiers ouverts pour le stage ) . 
    ''' </summary> 
    ''' <returns>True si la ferméture des fichiers s'est déroulée correctement .</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' 1er Contrôles communs
            Dim lclReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' On Ko, the working-folder files are still closed so nothing stays locked. A
                ' failure to close takes precedence over the Ko state in what is returned.
                If lclReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim closeReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lclReadyState
            End If

            'restore data
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' Fermeture des autres fichiers ouverts
            lclReadyState = My.Component.TestComplete.CloseOtherFiles()
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lclReadyState
            End If

            'restore data
            My.Component.TestComplete.RestoreParamUser(userParameters)


            ' fermeture de tous  les fichiers  dans le folder de travail
            lclReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If lclReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lclReadyState
            End If

            ' The final tasks run last, after every file in the working folder has been
            ' closed.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch appException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim appException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = CInt(enuExceptionNumber.AU1x6414_TestComplete_Error)
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region
End Class
