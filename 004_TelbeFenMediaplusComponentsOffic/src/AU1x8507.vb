' Runs one Access assessment unit through the host's lifecycle. PreInit snapshots the environment
' and the registry margin settings, Init copies the source database into the working folder and
' opens it, and InitComplete opens the report in design view and records the table's fields.
' PreTest checks that the user's environment still matches, Test compares bytes of the report's
' PrtMip margins with resource values, and TestComplete restores everything. State passes between
' phases through the userParameters snapshot and the initFieldTable list, so the phases must run
' in that order. Each phase traces its entry and exit, returns the first non-Ok ReadyState it
' meets, rethrows WindowsApplicationException unchanged and wraps any other exception with its own
' error number.
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports Microsoft.VisualBasic.FileIO
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.Common
Imports microsoft.Win32
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.DialogBox

Friend Class AU1x8507
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per lifecycle phase. Only the first member has
    ''' an explicit value, so each later member is one above the member before it; inserting a
    ''' member in the middle renumbers every member after it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8507_preinit_error = 74685606
        AU1x8507_init_error
        AU1x8507_initcomplete_error
        AU1x8507_pretest_error
        AU1x8507_test_error
        AU1x8507_testcomplete_error
    End Enum

#Region " Private fields "
    ''' <summary>
    ''' Snapshot of user and registry settings taken in PreInit, including the four custom margin
    ''' values, and read back in TestComplete to put the machine back as it was. It is shared across
    ''' phases, so it must not be replaced between PreInit and TestComplete.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Field names of the clients table captured in InitComplete, before the user works, and
    ''' compared by FieldTableOK in PreTest. Until InitComplete runs it is the empty list created
    ''' with the instance.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString
#End Region

#Region " Override properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
#End Region

#Region " Override methods "

    ''' <summary>
    ''' Wraps the inherited pioPaths. Every phase reads WorkingFolder, SourceFilePath or
    ''' Item("File_DestinationName_1") through it, so it must be set before PreInit runs.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Prepares the machine before the database is touched. Resource loading, the application check
    ''' and the printer check can end the phase early. Everything after the printer check changes
    ''' state that TestComplete must undo.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            ' Initialisation des ressources
            Dim readyState As ReadyState = My.Component.PreInit.initAU(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If
            'Vérifie la cohérence du système
            readyState = My.Component.PreInit.IsValidApplication()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If
            'Vide le working Folder
            common.emptyTheFolder(Paths.WorkingFolder)

            'sauvegarde des valeurs de la base de registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Cette fonction contient les taches à effectuer pour toutes les AUs
            My.Component.PreInit.CommonTasks()


            'Vérifie l'existance d'une imprimante
            readyState = My.Component.ApplicationManager.IsPrinterExist(resources) 'dans preinit
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            'sauvegarde des paramètres utilisateurs
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Each call returns the stored integer, or -1 when the key or value is absent or
            ' unreadable. InitComplete and TestComplete use that -1 to tell "was absent" from "had
            ' a value".
            userParameters.regCustomLeftMargin_Value = getCustomMarginValue("CustomLeftMargin")
            userParameters.regCustomRightMargin_Value = getCustomMarginValue("CustomRightMargin")
            userParameters.regCustomTopMargin_Value = getCustomMarginValue("CustomTopMargin")
            userParameters.regCustomBottomMargin_Value = getCustomMarginValue("CustomBottomMargin")

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' A partir de maintenant, les taches effectuées par preinit sont susceptibles de provoquer un effet indésirable sur les Unians suivantes
            ' Il convient désormais de garantir l'intégrité du système à la sortie du test
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            'Cette fonction contient les taches secondaires à effectuer , ces taches doivent être déclarées dans l'objet finalTask puis appelées dans la fonction prevue à cet effet
            My.Component.PreInit.FinalTasks(userParameters)

        Catch exp As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch exp As Exception
            ' Any other exception is wrapped once, given this phase's error number and logged
            ' before it is thrown, so callers only ever see WindowsApplicationException.
            Dim exs As New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                   & Me.GetType().ToString, exp)
            exs.ErrorNumber = enuExceptionNumber.AU1x8507_preinit_error
            Trace.TraceError("Error : " & exs.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exs
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded; the base class then decides the final
        ' ReadyState.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Copies the source database to the working folder and opens the copy, so the user never edits
    ''' the file named in SourceFilePath.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Declared outside the Try so the Finally block can clear it on every path.
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            ' Appel des tâches communes à l'initialisation de l'AU
            Dim readyState As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return readyState
            End If

            ' Création des répertoires de travail
            Dim folderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder

            ' Ajout du fichier source et du fichier destination au FolderInfos
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                                                My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            ' Copie du fichier source dans le répertoire de travail
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            ' Ouverture de la base de données uniquement en mode exclusif
            My.Component.ApplicationManager.Application _
                                .OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False)

            ' Runs only when the copy and the open both succeeded; a failure in either goes to the
            ' catch blocks instead.
            My.Component.Init.FinalTasks()
        Catch exS As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch exp As Exception
            Dim exs As New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                    & Me.GetType().ToString(), exp)
            exs.ErrorNumber = enuExceptionNumber.AU1x8507_init_error
            Trace.TraceError("Error : " & exs.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exs
        Finally
            fileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Puts the report on screen in design view and records the table's fields before the user
    ''' works. It then adjusts two registry margins and runs the shared final tasks.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            ' Appel des tâches communes à l'initialisation de l'AU
            Dim readyState As ReadyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return readyState
            End If

            'Ouverture du rapport et changement de mode
            My.Component.ApplicationManager.Application _
                            .DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport,
                            My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), True)
            'ouvrir le rapport en mode design
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)
            My.Component.ApplicationManager.Application _
                .DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcView.acViewDesign, , , AcWindowMode.acWindowNormal)

            'value<> -1 it indicates that the key already exists  , if it is equal to one of the value below we disable customMargin 
            If userParameters.regCustomLeftMargin_Value <> -1 Then
                If userParameters.regCustomLeftMargin_Value = 1080135 Then
                    ' when it is equal to this value it's an indicator that the key didn't exist in regeditexists->  we set the value to the default one
                    setCustomMarginValue("CustomLeftMargin", 720090)
                End If
            End If
            ' The saved right-margin value is tested here, and the write below targets
            ' CustomRightMargin.
            If userParameters.regCustomRightMargin_Value <> -1 Then
                ' Same rule for the right margin with its own trigger value of 360045. Only these
                ' two margins are adjusted; top and bottom are left as PreInit found them.
                If userParameters.regCustomRightMargin_Value = 360045 Then
                    ' when it is equal to this value it's an indicator that the key didn't exist in regeditexists->  we set the value to the default one
                    setCustomMarginValue("CustomRightMargin", 720090)
                End If
            End If

            'Cette fonction contient les taches à effectuer pour toutes les AUs
            readyState = My.Component.InitComplete.FinalTasks()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return readyState
            End If

            ' Le test ne s'effectue pas ici

        Catch exS As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch exp As Exception
            Dim exs As New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                     & Me.GetType().ToString(), exp)
            exs.ErrorNumber = enuExceptionNumber.AU1x8507_initcomplete_error
            Trace.TraceError("Error : " & exs.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exs
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks, in a fixed order, that the environment is as InitComplete left it. The first failing
    ''' check's ReadyState is returned unchanged, so the caller learns which condition failed. No
    ''' state is changed apart from bringing the host window forward.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Tâche de pré-test
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim readyState As ReadyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok _
            Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            ' Remise au premier plan de l'application hôte
            My.Component.ApplicationManager.Activate()
            'Vérifie l'existance d'une imprimante
            readyState = My.Component.ApplicationManager.IsPrinterExist(Resources)

            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            ' Vérifie que la base de données est ouverte
            readyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Me.Paths)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            ' Vérifie que la table existe
            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            ' Vérifie que le report existe
            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            ' Vérifie que le report est ouvert
            readyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            ' Vérifie que le report est activé
            readyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            ' Vérifie que l'on n´est pas en mode saisie 
            readyState = My.Component.PreTest.IsInEditMode(False)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            ' Vérifie que nous sommes en mode Feuille de données pour la table
            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            ' Vérifie que nous sommes en mode Propriétés (design) pour le report
            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"), AcObjectType.acReport)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            ' Vérifie que la table possède les champs nécessaires 
            readyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            ' Vérifie que le report s´appuie bien sur la table initiale
            readyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"),
                                                              My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            'Cette fonction contient les taches secondaires à effectuer , ces taches doivent être déclarées dans l'objet finalTask puis appelées dans la fonction prevue à cet effet
            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
        Catch exS As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch exp As Exception
            Dim exs As New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " &
                Me.GetType().ToString(), exp)
            exs.ErrorNumber = enuExceptionNumber.AU1x8507_pretest_error
            Trace.TraceError("Error : " & exs.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exs

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function




    ''' <summary>
    ''' Grades the report's page margins. The returned ReadyState is Ok whether the user passed or
    ''' not; the verdict travels in result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Assigned before the Try, so the caller's ByRef result is a fresh object even when an
        ' exception is thrown.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' The Reports collection holds only open reports, so a closed report throws here and
            ' ends as a test_error.
            Dim activeReport As Microsoft.Office.Interop.Access.Report = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("var_ReportClientsDep_Name"))
            Dim Var_TopMargin1 As Integer
            Dim Var_TopMargin2 As Integer
            Dim Var_BottomMargin1 As Integer
            Dim Var_BottomMargin2 As Integer
            ' use different margins to verify if the user configured Use localized Paper size setting
            If System.Globalization.RegionInfo.CurrentRegion.IsMetric = True Then

                ' The resource strings are converted to Integer implicitly. A non-numeric entry
                ' throws InvalidCastException, which the general catch wraps as a test_error.
                Var_TopMargin1 = My.Component.Resources.AuResources.GetStringValue("Var_LeftMargin1Cm")
                Var_TopMargin2 = My.Component.Resources.AuResources.GetStringValue("Var_LeftMargin2Cm")
                Var_BottomMargin1 = My.Component.Resources.AuResources.GetStringValue("Var_RightMargin1Cm")
                Var_BottomMargin2 = My.Component.Resources.AuResources.GetStringValue("Var_RightMargin2Cm")
            Else
                Var_TopMargin1 = My.Component.Resources.AuResources.GetStringValue("Var_LeftMargin1P")
                Var_TopMargin2 = My.Component.Resources.AuResources.GetStringValue("Var_LeftMargin2P")
                Var_BottomMargin1 = My.Component.Resources.AuResources.GetStringValue("Var_RightMargin1P")
                Var_BottomMargin2 = My.Component.Resources.AuResources.GetStringValue("Var_RightMargin2P")
            End If

            ' PrtMip is the report's printer margin structure: the left margin starts at offset 0
            ' and the right margin at offset 8. Only the two low-order bytes of each are compared
            ' with the resource values. Or does not short-circuit, so both bytes are always read.
            If Not CType(activeReport.PrtMip, Byte())(0) = Var_TopMargin1 Or Not CType(activeReport.PrtMip, Byte())(1) = Var_TopMargin2 Then
                ' A left-side mismatch returns at once with Score left at its default, so the
                ' right side is not graded.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not CType(activeReport.PrtMip, Byte())(8) = Var_BottomMargin1 Or Not CType(activeReport.PrtMip, Byte())(9) = Var_BottomMargin2 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'the Action is successful 

            result.Score = 100
            ' Score 100 is set only when all four bytes match.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch exS As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch exp As Exception
            Dim exs As New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du test de la classe : " &
                Me.GetType().ToString(), exp)
            exs.ErrorNumber = enuExceptionNumber.AU1x8507_test_error
            Trace.TraceError("Error : " & exs.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exs

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up after the test: shared cleanup first, then the database and user settings are
    ''' restored, the working file and other files are closed, the registry margins are put back,
    ''' and the working folder is closed.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            ' Tâches effectuant le nettoyage final
            Dim readyState As ReadyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from the shared cleanup still triggers closing the files in the
                ' working folder. A failure there is returned instead of None; otherwise the
                ' original None state is returned.
                If readyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState

                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState

            End If
            'Restaurer les parametres Database
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            'Close other Files
            readyState = My.Component.TestComplete.CloseOtherFiles()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            'Restaurer les parametres user
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' First pass: a margin key that PreInit found absent (-1) but that exists now was
            ' created during the run, so it is deleted. Afterwards it reads -1 again, which
            ' matches the snapshot, so the second pass leaves it alone. Reversing the two passes
            ' would try to write -1 instead.
            If userParameters.regCustomLeftMargin_Value = -1 And getCustomMarginValue("CustomLeftMargin") <> -1 Then

                deleteCustomMarginKey("CustomLeftMargin")
            End If
            If userParameters.regCustomRightMargin_Value = -1 And getCustomMarginValue("CustomRightMargin") <> -1 Then

                deleteCustomMarginKey("CustomRightMargin")
            End If
            If userParameters.regCustomTopMargin_Value = -1 And getCustomMarginValue("CustomTopMargin") <> -1 Then

                deleteCustomMarginKey("CustomTopMargin")
            End If
            If userParameters.regCustomBottomMargin_Value = -1 And getCustomMarginValue("CustomBottomMargin") <> -1 Then

                deleteCustomMarginKey("CustomBottomMargin")
            End If

            ' Second pass: any margin whose current value differs from the snapshot gets the
            ' snapshot back. Example: PreInit saw 1080135, InitComplete wrote 720090, so 720090
            ' differs from 1080135 and 1080135 is written back. A value equal to the snapshot is
            ' not rewritten.
            If userParameters.regCustomLeftMargin_Value <> getCustomMarginValue("CustomLeftMargin") Then

                setCustomMarginValue("CustomLeftMargin", userParameters.regCustomLeftMargin_Value)
            End If
            If userParameters.regCustomRightMargin_Value <> getCustomMarginValue("CustomRightMargin") Then

                setCustomMarginValue("CustomRightMargin", userParameters.regCustomRightMargin_Value)
            End If
            If userParameters.regCustomTopMargin_Value <> getCustomMarginValue("CustomTopMargin") Then

                setCustomMarginValue("CustomTopMargin", userParameters.regCustomTopMargin_Value)
            End If
            If userParameters.regCustomBottomMargin_Value <> getCustomMarginValue("CustomBottomMargin") Then

                setCustomMarginValue("CustomBottomMargin", userParameters.regCustomBottomMargin_Value)
            End If
            ' Runs after the registry restore, and its result is checked, so finalTasks runs only
            ' when the files in the working folder were closed.
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState

            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch exS As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch exp As Exception
            Dim exs As New TelbeFen.Common.Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                & Me.GetType().ToString(), exp)
            exs.ErrorNumber = enuExceptionNumber.AU1x8507_testcomplete_error
            Trace.TraceError("Error : " & exs.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exs
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region


    ''' <summary>
    ''' Reads Section(0) through Section(8) in turn. If all nine reads succeed, the loop exits with
    ''' i = 9 and 9 is returned. If Section(k) throws, the exception is swallowed and k is returned.
    ''' Example: reads 0 to 4 succeed and 5 throws, so the result is 5.
    ''' </summary>
    Private Function countSections(ByVal nameReport As String) As Integer
        TraceHelp.DebutTrace(Me.GetType().ToString, "countSections")
        Dim i As Integer
        Dim section As Microsoft.Office.Interop.Access.Section
        Try
            Dim activeReport As Microsoft.Office.Interop.Access.Report = My.Component.ApplicationManager.Application.Reports(nameReport)
            For i = 0 To 8
                section = activeReport.Section(i)
            Next i

            TraceHelp.FinTrace(Me.GetType().ToString, "countSections")
            Return i

        Catch exp As Exception

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "countSections")
        Return i
    End Function
    ''' <summary>
    ''' Reads one value under the current user's Access settings key, opened read-only. The result
    ''' is -1 when the key is missing, the value is missing or any error occurs. A value actually
    ''' stored as -1 reads the same as an absent one.
    ''' </summary>
    Public Function getCustomMarginValue(ByVal nameCustomMargin As String) As Integer
        Dim reg As RegistryKey = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "getCustomMarginValue")
        Try
            reg = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Settings", False)
            If Not reg Is Nothing Then
                If Not reg.GetValue(nameCustomMargin) Is Nothing Then

                    TraceHelp.FinTrace(Me.GetType().ToString, "getCustomMarginValue")
                    ' The value is turned into a string and converted implicitly to the Integer
                    ' return type. A non-numeric value throws inside the Try and ends as -1.
                    Return reg.GetValue(nameCustomMargin).ToString
                Else
                    TraceHelp.FinTrace(Me.GetType().ToString, "getCustomMarginValue")
                    Return -1
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString, "getCustomMarginValue")
                Return -1
            End If
        Catch e As Exception
            TraceHelp.FinTrace(Me.GetType().ToString, "getCustomMarginValue")
            Return -1
        Finally
            ' Runs on every return path, including the early returns inside the Try, so the key
            ' handle is always released.
            If Not reg Is Nothing Then
                reg.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Opens the settings key writable and stores the value as a DWORD, so getCustomMarginValue
    ''' reads it back as a number. When the key does not exist, nothing is written and the key is
    ''' not created. It has no Try, so registry errors reach the calling phase's catch.
    ''' </summary>
    Public Sub setCustomMarginValue(ByVal nameCustomMargin As String, ByVal value As Integer)
        Dim reg As RegistryKey = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "setCustomMarginValue")
        reg = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Settings", True)
        If Not reg Is Nothing Then
            reg.SetValue(nameCustomMargin, value, Microsoft.Win32.RegistryValueKind.DWord)
            reg.Close()
        End If
        TraceHelp.FinTrace(Me.GetType().ToString, "setCustomMarginValue")
    End Sub
    ''' <summary>
    ''' DeleteValue throws when the named value is absent. TestComplete calls this only after
    ''' getCustomMarginValue returned something other than -1, so the value is present then. Like
    ''' the setter, it does nothing when the key itself is missing.
    ''' </summary>
    Public Sub deleteCustomMarginKey(ByVal nameCustomMargin As String)
        Dim reg As RegistryKey = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "deleteCustomMarginKey")
        reg = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Settings", True)
        If Not reg Is Nothing Then
            reg.DeleteValue(nameCustomMargin)
            reg.Close()
        End If
        TraceHelp.FinTrace(Me.GetType().ToString, "deleteCustomMarginKey")
    End Sub


End Class
