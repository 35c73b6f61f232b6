' Grades an Access exercise in which a form must be bound to a given table and carry one control
' per field of that table. The host drives the lifecycle in order: PreInit, Init, InitComplete,
' PreTest, Test, TestComplete. PreInit clears the working folder and saves settings, and Init
' copies the exercise database there and opens it. InitComplete records the table's field names,
' PreTest checks the database is still usable, Test scores the form, and TestComplete restores
' settings and closes files. Each phase except Test stops at the first non-Ok ReadyState it gets
' and returns it, and every phase lets WindowsApplicationException through unchanged while
' wrapping any other exception with its own error number.
#Region " Imports "

Imports System.Runtime.InteropServices.Marshal

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access


Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Extensions
Imports TelbeFen.MediaPlus
Imports TelbeFen.MediaPlus.Client.Plugin.Base
Imports TelbeFen.MediaPlus.Client.Plugin.Base.Component
Imports TelbeFen.MediaPlus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.MediaPlus.Client.Plugin.Base.AssignedUnit.Extensions
Imports TelbeFen.MediaPlus.Components.Office.V2013.Access

Imports TelbeFen.MediaPlus.Components.Office.V2013.Access.AssignedUnits.Tools

#End Region

Friend Class AU1x6301
    Inherits AssignedUnitModel
#Region " Properties "
    ''' <summary>
    ''' Field names of the Var_Table table, filled in InitComplete and read in PreTest
    ''' (FieldTableOK) and Test, where each name must match a control on the form; while the list is
    ''' still empty, Test's control check finds nothing to reject.
    ''' </summary>
    Dim initFieldTable As New MyListOfString
    ''' <summary>
    ''' Settings captured in PreInit (SaveRegistryValues, SaveParamUser) and written back in
    ''' TestComplete (RestoreParamDatabase, RestoreParamUser); the same instance must live through
    ''' the whole lifecycle for the restore to see what was saved.
    ''' </summary>
    Dim userParameters As New UserParameters
    ''' <summary>
    ''' Shared helper used to empty the working folder in PreInit and to list the table's fields in
    ''' InitComplete.
    ''' </summary>
    Dim common As New AssignedUnits.Tools.Common
    Dim dialogbox As New AssignedUnits.Tools.DialogBox
#End Region

#Region " AssignedUnitModel "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Shadows the base Paths with the Access component's Paths type, read and written through
    ''' pioPaths, so code here reaches WorkingFolder, SourceFilePath and the indexer keyed by
    ''' resource name such as File_DestinationName_1.
    ''' </summary>
    Protected Shadows Property Paths() As MediaPlus.Components.Office.V2013.Access.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    'enumeration pour les messages d'erreurs ne pas dépasser les 400 car reserve pour messages d'erreur communs à toutes unités et interface utilisateur
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' The following members take consecutive values, so Init_Error is 44507011 and
        ''' TestComplete_Error is 44507015; each phase stamps its own value on the exception it
        ''' wraps.
        ''' </summary>
        AU1x6301_PreInit_Error = 44507010
        AU1x6301_Init_Error
        AU1x6301_InitComplete_Error
        AU1x6301_PreTest_Error
        AU1x6301_Test_Error
        AU1x6301_TestComplete_Error

    End Enum

#Region "Pre-Initialisation"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Prepares the machine: only if the unit's resources load and the host application is
        ' accepted does it clear the working folder and save registry and user settings, and the
        ' base PreInit runs only after all of that succeeds.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim pioState As AssignedUnit.ReadyState

            'initialisation de l'AU 
            pioState = My.Component.PreInit.initAU(Me.Resources)
            ' A non-Ok state is handed back as is, after closing the trace so DebutTrace and
            ' FinTrace stay paired on every exit.
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return pioState
            End If

            'vérification que l'application hôte soit une application valide
            pioState = My.Component.PreInit.IsValidApplication()
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return pioState
            End If
            'vider le dossier de travail
            Me.common.emptyTheFolder(Me.Paths.WorkingFolder)

            ' These calls fill userParameters with the values TestComplete later restores.
            My.Component.PreInit.SaveRegistryValues(Me.userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(Me.userParameters)
            My.Component.PreInit.FinalTasks(Me.userParameters)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception becomes a WindowsApplicationException with the original as inner
            ' exception and this phase's error number, and is logged before being thrown.
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU1x6301_PreInit_Error
            Trace.TraceError("Error : " & wex.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw wex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        'Appel de la pré-initialisation de la base
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Initialisation"
    'Initialisation
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Copies the exercise database from the source path into the working folder and opens the
        ' copy in Access, so the work happens on a fresh file and the source file is left as it
        ' was.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' ===== Déclaration
        Dim pioFolderInfos As FolderInfos
        Dim pioFileInfos As FileInfos

        Try
            Dim pioState As AssignedUnit.ReadyState

            ' A non-Ok state from the common tasks skips both the copy and the open.
            pioState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return pioState
            End If

            ' ===== Initialisation
            pioFolderInfos = New FolderInfos
            ' Source names resolve against SourceFilePath and destination names against
            ' WorkingFolder; the single FileInfos pairs the resource values File_SourceName_1 and
            ' File_DestinationName_1.
            pioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Me.Paths.WorkingFolder

            ' ===== Ajout des fichiers
            pioFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            ' ===== Copie
            FileSystem.FileCopy(pioFolderInfos, False)
            ' Paths is indexed by the resource key, so the file opened is the copy just made;
            ' OpenCurrentDatabase opens it non-exclusively with an empty password argument.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU1x6301_Init_Error
            Trace.TraceError("Error : " & wex.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw wex
        Finally
            pioFileInfos = Nothing
            pioFolderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function
#End Region

#Region "Initialisation complète"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Records the field names of Var_Table before any test runs; this list is the reference
        ' that PreTest and Test compare against.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim pioState As AssignedUnit.ReadyState

            pioState = My.Component.InitComplete.CommonTasks()
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return pioState
            End If
            ' The table selected in the database window comes from GetBaseStringValue with key
            ' var_TableSelected, a different lookup and key from the Var_Table value used on the
            ' next line.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetBaseStringValue("var_TableSelected"), True)
            ' getFields is asked for field names (paramField.name); the result replaces
            ' initFieldTable, so running InitComplete again refreshes the list.
            Me.initFieldTable = Me.common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AssignedUnits.Tools.Common.paramField.name, True)
            pioState = My.Component.InitComplete.FinalTasks()
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return pioState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU1x6301_InitComplete_Error
            Trace.TraceError("Error : " & wex.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw wex

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        'Appel de l'initialisation complète de la base
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Pré-test"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Runs a chain of gates before grading: common tasks, the working copy still being the
        ' open database, Var_Table existing, the edit-mode check, the table's mode, and the table
        ' still holding the fields recorded in InitComplete.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim pioState As AssignedUnit.ReadyState

            pioState = My.Component.PreTest.CommonTasks()
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pioState
            End If

            My.Component.ApplicationManager.Activate()
            ' Uses the same Paths key that Init used to open the copy.
            pioState = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pioState
            End If

            Dim test As String = My.Component.Resources.AuResources.GetStringValue("Var_Table")
            pioState = My.Component.PreTest.isObjectExist(test, AcObjectType.acTable)
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pioState
            End If

            pioState = My.Component.PreTest.IsInEditMode(False)
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pioState
            End If

            pioState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pioState
            End If
            '-----------------------------------------------------------------------------------

            pioState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Me.initFieldTable)
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pioState
            End If

            pioState = My.Component.PreTest.FinalTasks()
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return pioState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU1x6301_PreTest_Error
            Trace.TraceError("Error : " & wex.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw wex
        End Try

        ' ========== Pré-test
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As Global.TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState


        ' ========== Déclaration
        Dim poFormControls As Form = Nothing
        ' Grades the form named by Var_Form in four checks and stops at the first failure with its
        ' message: the form exists (A), its RecordSource is Var_Table (B), every recorded field
        ' has a control of that name (C), and its default view is acNormal (D); passing all four
        ' gives score 100.
        Dim olOriginalControls As New Tools.MyListOfString
        ' Starts True so the Finally block closes nothing unless this call opened the form itself;
        ' an exit before the open check, such as a missing form, leaves it True.
        Dim pbAccessAlreadyOpen As Boolean = True

        ' A new Result is made on each call; Score is set only on full success, so every failing
        ' branch fills only Message and still returns Ok.
        result = New Global.TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            Dim li As Integer
            Dim k As Integer
            '-----------------------------------------------------------------------------------
            ' Teste si le formulaire demandé existe
            If Tools.Common.getObjectInCurrentDb(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm) Is Nothing Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ===== Teste que le formulaire soit ouvert
            If CInt(My.Component.ApplicationManager.Application.SysCmd(AcSysCmdAction.acSysCmdGetObjectState, AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"))) = 0 Then
                pbAccessAlreadyOpen = False
                My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            End If

            ' ===== Charge les propriétés du formulaire
            poFormControls = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            ' ===== Teste que le RecordSource soit le bon
            If poFormControls.RecordSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Table").ToLower Then
                ' Reached when the names differ ignoring case: Clients against clients passes, but
                ' a RecordSource holding a query name or SQL text over the table does not.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ===== Compléte la collection des contrôles
            For li = 0 To My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form")).Controls.Count - 1
                ' Only control names are kept, so a field counts as present when any control on
                ' the form bears its name, whatever the control's type or binding.
                olOriginalControls.Add(CType(My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form")).Controls.Item(li), Microsoft.Office.Interop.Access.Control).Name)
            Next

            ' ===== Teste que les nouveaux contrôles sont présents
            For k = 0 To initFieldTable.Count - 1
                ' With fields ID and Name recorded, a form holding controls ID and Label1 fails on
                ' Name and gets message C.
                If olOriginalControls.Contains(initFieldTable.Item(k)) = False Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next
            ' The view check runs last, so a form that fails both C and D reports C.
            If poFormControls.DefaultView <> AcFormView.acNormal Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU1x6301_Test_Error
            Trace.TraceError("Error : " & wex.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw wex

        Finally
            'Fermeture après contrôle si le formulaire n'était pas ouvert avant test
            If Not pbAccessAlreadyOpen Then
                ' With acDefault and no object name, Access closes the active window; acSaveNo
                ' closes it without saving any change made while it was inspected.
                My.Component.ApplicationManager.Application.DoCmd.Close(AcObjectType.acDefault, , AcCloseSave.acSaveNo)
            End If
            poFormControls = Nothing
        End Try

        ' ========== Test
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "Test complet"
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' Undoes what the earlier phases set up: it restores database and user settings from
        ' userParameters, closes the working copy and other Access files, then runs the final
        ' tasks on the working folder, returning early on any non-Ok state.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim pioState As AssignedUnit.ReadyState

            pioState = My.Component.TestComplete.CommonTasks()
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files in the working
                ' folder; if that fails, its state is returned instead of the original one.
                If pioState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim pioCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If pioCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return pioCloseState
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return pioState
            End If

            ' ========== Restauration des valeurs de la base de registre
            My.Component.TestComplete.RestoreParamDatabase(Me.userParameters)

            ' The working copy is the database opened in Init under the same Paths key.
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            'fermer les fichiers access ouvert
            pioState = My.Component.TestComplete.CloseOtherFiles()
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return pioState
            End If

            ' ========== Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Me.userParameters)

            'fermer tous fichier access ouvert dans Media+ app
            pioState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If pioState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return pioState
            End If

            ' ========== Final Tasks
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU1x6301_TestComplete_Error
            Trace.TraceError("Error : " & wex.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw wex

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' The base TestComplete is reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
