' Drives one Access exercise through the plug-in lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each an override that returns the base implementation only when
' every step succeeds. PreInit prepares resources and user settings. Init copies the exercise
' database into the working folder and opens it. InitComplete opens the report in design view and
' records the table's field names. PreTest validates the environment before grading, Test compares
' the report header height with an expected value, and TestComplete restores the saved settings
' and closes files. The fields carry state from one phase to the next, so the phases must run in
' order.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports MsAccess = Microsoft.Office.Interop.Access
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Globalization
Imports System.Reflection

'''<summary>
'''Classe gérant les fonctionnalités d'initialisation et de test pour l'activité 1.6.4.12 (Invite d'exécution directe)
'''</summary>
Friend Class AU1x6412
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase has its own error number, set on the wrapping exception so that a logged failure
    ''' shows which lifecycle step threw.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6412_PreInit_Error = 44507129
        AU1x6412_Init_Error = 44507130
        AU1x6412_InitComplete_Error = 44507131
        AU1x6412_PreTest_Error = 44507132
        AU1x6412_Test_Error = 44507133
        AU1x6412_TestComplete_Error = 44507134
    End Enum

    ''' <summary>
    ''' Saved into the registry and user parameter store during PreInit, then read back by
    ''' TestComplete to restore the same settings, so this one instance must live across the whole
    ''' lifecycle.
    ''' </summary>
    Dim currentUserParameters As New UserParameters  'instance pour les parametres utilisateur
    Dim commonTools As New Tools.Common ' instance de la classe Common comprenant un certain nombre de fonctions utiles
    Dim dialogBoxHelper As New DialogBox  ' instance de la classe DialogBox comprenant des boîtes de dialogue
    ''' <summary>
    ''' Starts as an empty list and is filled only by InitComplete. PreTest passes it to
    ''' FieldTableOK, so the table's field names at grading time are compared with the names
    ''' captured before the user worked.
    ''' </summary>
    Dim initFieldTable As New MyListOfString

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get

    End Property
    ''' <summary>
    ''' Shadows the base property and exposes the inherited pioPaths store as Component.Paths, so
    ''' callers can use WorkingFolder, SourceFilePath and keyed Item lookups. If pioPaths holds
    ''' another type, CType throws InvalidCastException.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region


#Region "PreInit"

    ''' <summary>
    ''' Any step that returns a state other than Ok ends the phase early and hands that state back
    ''' unchanged. Only a run with no early return reaches MyBase.PreInit at the end.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            Dim rsReturn As AssignedUnit.ReadyState

            'Initialisation des variables CONSTANTES de l'UA
            rsReturn = My.Component.PreInit.initAU(Resources)          'initialisation de l'UA avec les ressources
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rsReturn
            End If

            ' Runs only after initAU succeeds, because the application check comes after the
            ' resources are loaded.
            rsReturn = My.Component.PreInit.IsValidApplication()            'verification de la version de l'application
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rsReturn
            End If

            'Emptying the working folder
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarde trace dans la base de registre les parametres du programme
            My.Component.PreInit.SaveRegistryValues(currentUserParameters)
            ' The registry values are saved before CommonTasks runs, and the user parameter file
            ' is written after it, so any restore in TestComplete uses the values read here.
            My.Component.PreInit.CommonTasks()
            'Sauvegarde trace dans fichier ini qui sera lu par le logiciel utilisateur ( JalralorFlash)
            My.Component.PreInit.SaveParamUser(currentUserParameters)

            My.Component.PreInit.FinalTasks(currentUserParameters)
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as it is, keeping its own error number.
            ' Only other exception types are wrapped below.
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Wraps the unexpected exception with the class name and keeps it as the inner
            ' exception. The PreInit error number and the trace log tell this failure apart from
            ' failures in the other phases.
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            erreur.ErrorNumber = enuExceptionNumber.AU1x6412_PreInit_Error
            Trace.TraceError("Error : " & erreur.ToString)

            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw erreur
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base result is returned only on the full success path. Every early return above
        ' skips it.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' The file and folder descriptors are declared outside the Try so the Finally block can
    ''' release them whether the copy succeeds or throws.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos

        Try
            Dim rsReturn As AssignedUnit.ReadyState

            ' Init runs with the component's AU resources. A non-Ok state from CommonTasks stops
            ' the phase before anything is copied.
            rsReturn = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return rsReturn
            End If

            'Copie du fichier source dans le dossier de travail
            oFolderInfos = New FolderInfos
            ' The copy goes from the source path to the working folder, which PreInit emptied. The
            ' file names come from resource keys File_SourceName_1 and File_DestinationName_1, so
            ' the exercise file can be renamed in the resources without code changes.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.WorkingFolder
            oFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos, False)

            ' Opens the copy, never the source file, so the user's changes go only to the working
            ' copy. The path is looked up under the same key as the destination file name.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))



            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            erreur.ErrorNumber = enuExceptionNumber.AU1x6412_Init_Error
            Trace.TraceError("Error : " & erreur.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw erreur
        Finally
            ' The descriptors are cleared on every exit path, including when the copy or the open
            ' throws.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region


#Region "InitComplete"

    ''' <summary>
    ''' Must follow Init, because it works on the database that Init opened.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            Dim rsReturn As AssignedUnit.ReadyState

            rsReturn = My.Component.InitComplete.CommonTasks()
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return rsReturn
            End If

            ' Selects the report in the database window first, then opens it in design view, so
            ' that the user starts the exercise with the report ready to edit.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(MsAccess.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            ' PreTest later checks that this report is open, active and in a valid view, so the
            ' state set here is what those checks expect.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcView.acViewDesign)

            'initialisation des variables contenant le nom des champs de la table
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' Unlike PreInit and Init, this phase also checks the state returned by FinalTasks,
            ' and a non-Ok result skips the base InitComplete.
            rsReturn = My.Component.InitComplete.FinalTasks()
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return rsReturn
            End If

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            erreur.ErrorNumber = enuExceptionNumber.AU1x6412_InitComplete_Error
            Trace.TraceError("Error : " & erreur.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw erreur
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs the checks in a fixed order, and the first non-Ok state is returned at once. A failed
    ''' check stops all later checks, and the base PreTest is reached only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim rsReturn As AssignedUnit.ReadyState

            rsReturn = My.Component.PreTest.CommonTasks()
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

            ' Brings the application forward before checking its database and objects.
            My.Component.ApplicationManager.Activate()

            'verification que la base de donnees est ouverte
            rsReturn = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            ' The database checked is the working copy opened in Init, found with the same
            ' File_DestinationName_1 key.
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

            'verification que la table existe
            rsReturn = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), MsAccess.AcObjectType.acTable)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

            'verification que le report existe
            rsReturn = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

            'verification que le report est ouvert
            rsReturn = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

            ' After confirming that the report exists and is open, this checks that the report is
            ' also the active object.
            rsReturn = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

            'verification que la table est fermeee
            rsReturn = My.Component.PreTest.IsInEditMode(False)
            ' Passes False, meaning the expected edit-mode state is off.
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

            'verifie  que la vue Conception est activee
            rsReturn = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), MsAccess.AcObjectType.acTable)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

            'verifie  que la vue Conception est activee
            rsReturn = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

            'verifie la source du report
            rsReturn = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

            ' Test reads the header section of this report directly. Checking here that the
            ' section exists lets a missing header come back as a ReadyState instead of an
            ' exception during Test.
            rsReturn = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcSection.acHeader)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

            'Verifie si les champs de la table n'ont pas changé de nom ou ont disparu
            rsReturn = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' The reference list comes from InitComplete. If InitComplete never ran,
            ' initFieldTable is still the empty list set at construction.
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

            ' FinalTasks is the last gate, so its non-Ok state is also returned before the base
            ' PreTest.
            rsReturn = My.Component.PreTest.FinalTasks()
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rsReturn
            End If

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            erreur.ErrorNumber = enuExceptionNumber.AU1x6412_PreTest_Error
            Trace.TraceError("Error : " & erreur.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw erreur
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' The result is replaced with a new instance on entry, so the caller never sees values left
    ''' from an earlier run. The exercise outcome goes in result, and the return value reports only
    ''' whether the run itself worked.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oReport As MsAccess.Report = Nothing
        Dim oSection As MsAccess.Section = Nothing
        Dim sectionDetailHeight As Single = 0

        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            'initialisation des variables
            oReport = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report"))
            ' The Reports collection holds only open reports, so this lookup relies on PreTest
            ' having confirmed that the report is open.
            oSection = oReport.Section(MsAccess.AcSection.acHeader)

            ' The expected header height depends on whether the current region uses the metric
            ' system. On a metric region it must be exactly 1134 in Access's twip units, and on
            ' any other region exactly 1152.
            If RegionInfo.CurrentRegion.IsMetric Then
                sectionDetailHeight = 1134
            Else
                sectionDetailHeight = 1152
            End If

            'test1 : verifie que l'agrandissement de la section a bien été fait
            If oSection.Height <> sectionDetailHeight Then
                ' An unequal height is a wrong answer, not a run failure. Only the message is set,
                ' Score is left as the new Result had it, and the state is still Ok. The
                ' comparison is exact, so on a metric region a height of 1133 fails.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the height matches exactly. A full score of 100 is given, and
            ' there is no partial credit.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone


        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            erreur.ErrorNumber = enuExceptionNumber.AU1x6412_Test_Error
            Trace.TraceError("Error : " & erreur.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw erreur
        Finally
            ' The COM references are released on every exit path, including the early return for a
            ' wrong answer.
            oReport = Nothing
            oSection = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region


#Region "TestComplete"

    ''' <summary>
    ''' Cleans up in a fixed order. The database parameters are restored, the working copy is
    ''' closed, other files are closed, the user parameters are restored, and the files in the
    ''' working folder are closed before the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim rsReturn As AssignedUnit.ReadyState

            rsReturn = My.Component.TestComplete.CommonTasks()
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The None state gets special handling. Files in the working folder are still
                ' closed, and if that fails, its state is returned instead of None. Otherwise, the
                ' original non-Ok state is returned.
                If rsReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeResult
                    End If
                End If
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rsReturn
            End If

            'Restauration des parametres de la base de donnees
            My.Component.TestComplete.RestoreParamDatabase(currentUserParameters)

            ' The same key used to open the working copy in Init is used here to close it.
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' Any other open files must close successfully. Otherwise the phase stops before the
            ' user parameters are restored.
            rsReturn = My.Component.TestComplete.CloseOtherFiles()
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rsReturn
            End If


            'restauration des parametres utilisateur ( JalralorFlash)
            My.Component.TestComplete.RestoreParamUser(currentUserParameters)

            ' Also runs in the None branch above, so the working folder files are closed on both
            ' the normal path and that early one.
            rsReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If rsReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rsReturn
            End If

            ' Runs only after every close step has succeeded, and it gets the same working folder
            ' that PreInit emptied and Init filled.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            erreur.ErrorNumber = enuExceptionNumber.AU1x6412_TestComplete_Error
            Trace.TraceError("Error : " & erreur.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw erreur
        End Try

        Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
