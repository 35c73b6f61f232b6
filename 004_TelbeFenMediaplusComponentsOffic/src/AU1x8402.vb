' Runs one Access exercise unit through the lifecycle phases PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, each overriding the AssignedUnitModel base and delegating most work to
' the matching My.Component helper group. PreInit saves settings into userParameters and empties
' the working folder, and TestComplete restores those settings and closes files there. Init copies
' the exercise database into the working folder and opens it. InitComplete opens the configured
' form, records the table's field names in initFieldTable and tags the configured label so that
' Test can later detect it. PreTest validates the database state before Test sets result.Message,
' and result.Score only on full success.
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Class AU1x8402
    Inherits AssignedUnitModel

#Region " Variable declaration "
    ''' <summary>
    ''' Shared between phases: PreInit hands this instance to SaveRegistryValues, SaveParamUser and
    ''' FinalTasks, and TestComplete hands it to RestoreParamDatabase and RestoreParamUser, so both
    ''' phases must run on the same object.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Helper used for emptying the working folder in PreInit and for reading the table's field
    ''' names in InitComplete.
    ''' </summary>
    Private common As New Tools.Common
    Dim dialogbox As New DialogBox
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete by the field names of Var_Table;
    ''' PreTest passes it to FieldTableOK, so InitComplete has to run first or the check gets the
    ''' empty list.
    ''' </summary>
    Dim initFieldTable As New MyListOfString
#End Region

#Region "Exceptions"
    ''' <summary>
    ''' One code per phase; each phase's generic catch stores its own member in ErrorNumber of the
    ''' wrapping exception, so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        ' Gestion des erreurs bloquantes
        AU1x8402_preinit_error = 74685437
        AU1x8402_init_error = 74685438
        AU1x8402_initcomplete_error = 74685439
        AU1x8402_pretest_error = 74685440
        AU1x8402_test_error = 74685441
        AU1x8402_testcomplete_error = 74685442
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths value; the getter's CType throws if pioPaths holds an
    ''' object that is not a Component.Paths.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "PreInit"
    ''' <summary>
    ''' Prepares the environment before Init: it checks resources and the application, clears the
    ''' working folder, then saves database and user settings so TestComplete can put them back.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Debut
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        ' The steps run in a fixed order: the two checks can end the phase early with their non-Ok
        ' state, and only after both pass is the working folder emptied and are the settings
        ' saved, so a failed check changes nothing on disk.
        Try
            ' Initialisation des resources
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state is returned as is, which also skips MyBase.PreInit; FinTrace is
            ' called first so every DebutTrace gets its matching end trace on every exit path.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyState
            End If
            ' Verification de la version de l'application ainsi que la version du runtime
            readyState = My.Component.PreInit.IsValidApplication()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyState
            End If
            ' Vider le repertoire - tache commune 
            common.emptyTheFolder(Paths.WorkingFolder)
            ' Sauvegarde des parametres de la base dans un tableau 
            My.Component.PreInit.SaveRegistryValues(userParameters)
            ' Taches commune au PreInit et à la base du catalogue 
            My.Component.PreInit.CommonTasks()
            ' Sauvegarde des parametres user 
            My.Component.PreInit.SaveParamUser(userParameters)
            ' Taches finales 
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As Exceptions.WindowsApplicationException
            ' Exceptions already of the unit's own type are rethrown unchanged with Throw, which
            ' keeps their original stack trace and error number.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and kept as the inner exception,
            ' so callers only ever see WindowsApplicationException from this phase.
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8402_preinit_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw newEx
        End Try
        ' Fin
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base implementation is reached only when every step succeeded; its state becomes the
        ' phase result.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the exercise file into the working folder emptied by PreInit and opens the copy as
    ''' Access's current database.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim file As FileInfos
        Dim folder As FolderInfos
        Try
            ' Taches commune a l'init et l'init complete 
            Dim readyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return readyState
            End If
            'Copie de fichier 
            folder = New FolderInfos
            ' One FolderInfos describes a single copy job: files listed in FileInfosList go from
            ' SourceFilePath into WorkingFolder.
            folder.SourceFolder = Paths.SourceFilePath
            folder.DestinationFolder = Paths.WorkingFolder
            ' Source and destination names both come from the resource set, so the copy can be
            ' renamed on the way without code changes.
            file = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folder.FileInfosList.Add(file)
            ' The copy has to finish before OpenCurrentDatabase, which opens the path Paths
            ' returns for the key File_DestinationName_1, the same key whose resource value named
            ' the copied file.
            FileSystem.FileCopy(folder, False)

            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))

            ' Reached only when the copy and the open both succeeded; an exception in either skips
            ' it.
            My.Component.Init.FinalTasks()
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8402_init_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw newEx
        Finally
            ' Only the file reference is cleared here; the folder object goes out of scope at the
            ' end of the method.
            file = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        ' As in PreInit, the base Init runs only on the success path.
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Opens the exercise form, captures the table's starting field list and marks the configured
    ''' label with a tag that Test looks for.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Declared outside Try and set to Nothing so the Finally block can release the COM form
        ' reference whether or not an error occurred.
        Dim myForm As Microsoft.Office.Interop.Access.Form = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            ' Taches commune a l'init et l'init complete 
            Dim readyState As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return readyState
            End If

            ' Selectionner le form
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            ' Ouvrir ce catalogue
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acNormal, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)
            ' Field names are taken here, before the learner works on the database, so PreTest can
            ' compare the table against this snapshot.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'Alimentation de la solution 
            myForm = My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            ' Walks controls by index from 0 to Count - 1; a form with no controls skips the loop
            ' and no tag is set.
            Dim myCount As Integer
            For myCount = 0 To myForm.Controls.Count - 1
                ' TypeOf is checked before the cast so non-label controls are never cast; names
                ' are lowered on both sides, so for example a label named LblTitle matches a
                ' resource value lbltitle.
                If TypeOf (myForm.Controls.Item(myCount)) Is Microsoft.Office.Interop.Access.Label AndAlso CType(myForm.Controls.Item(myCount), Microsoft.Office.Interop.Access.Label).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_LabelName").ToLower Then
                    ' Every label matching the name gets this tag; Test reads the same tag back to
                    ' tell whether that label is still present.
                    CType(myForm.Controls.Item(myCount), Microsoft.Office.Interop.Access.Label).Tag = "JALRALOR"
                End If
            Next
            ' Taches finales 
            readyState = My.Component.InitComplete.FinalTasks()
            ' A non-Ok state from FinalTasks ends the phase without calling MyBase.InitComplete.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return readyState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8402_initcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw newEx
        Finally
            myForm = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs a chain of checks on the opened database and stops at the first one that is not Ok,
    ''' returning that state so the caller knows which condition failed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Debut
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            ' Taches commune a la phase du PreTest 
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If
            ' Access is brought to the front before the database and object checks that follow.
            My.Component.ApplicationManager.Activate()
            ' Verifier si le fichier est ouvert 
            readyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' Confirms the database open in Access is the working copy whose path Paths gives for
            ' File_DestinationName_1.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If
            ' Les objets et modules 
            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The table is checked before the form; both must exist before the open, activation
            ' and mode checks on the form make sense.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' The form opened in InitComplete must still be open, and then active, for the
            ' remaining form checks.
            readyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' verifier si le form est en mode edit 
            readyState = My.Component.PreTest.IsInEditMode(False)
            ' IsInEditMode is called with False; a non-Ok result stops the phase like the other
            ' checks.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' Verifier le mode des objets Form et Table 
            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            ' Form and table are each checked with IsValidMode, the form first.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' SourceFormOK receives both the form and table names.
            readyState = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' Uses the field list captured in InitComplete; if InitComplete did not run on this
            ' instance, the list passed is the initial empty one.
            readyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' Taches finales 
            readyState = My.Component.PreTest.FinalTasks
            ' Only after FinalTasks returns Ok does the phase fall through to MyBase.PreTest.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8402_pretest_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw newEx
        End Try
        ' Fin 
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' The base PreTest state is returned only when every check passed.
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Grades the form and writes the outcome into result; every branch that finishes without an
    ''' exception returns an Ok state, so the grade lives only in result and not in the returned
    ''' state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim myForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim myControl As New MyForm
        ' The caller's result is replaced at once, so any value passed in is discarded even when
        ' the method later throws.
        result = New AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            ' The form is fetched by the same resource name used in InitComplete; if it is not in
            ' the Forms collection, the lookup throws and the generic catch wraps it with the test
            ' error number.
            myForm = My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            ' The label was tagged "JALRALOR" in InitComplete. If a control with that name
            ' still carries the tag, the learner left that label in place, and the unit
            ' answers Html_Response_SRF with no score. AndAlso matters here: Controls.Item is
            ' only reached once FindControlName has found the name, so a missing label never
            ' raises an error.
            If myControl.FindControlName(myForm, My.Component.Resources.AuResources.GetStringValue("Var_LabelName")) AndAlso CType(myForm.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_LabelName")), Microsoft.Office.Interop.Access.Label).Tag = "JALRALOR" Then
                ' This branch is checked first, so a remaining tagged label decides the message
                ' even when the field control is present; if the control found under Var_LabelName
                ' is not a Label, the cast throws and is wrapped as a test error.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not myControl.FindControlName(myForm, My.Component.Resources.AuResources.GetStringValue("Var_FieldName")) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf myForm.Controls.Count < 14 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' The only branch that sets a score; the early-return branches leave Score as the
                ' new Result instance left it.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8402_test_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw newEx
        Finally
            ' Both references are released on every exit path, including the early returns inside
            ' Try.
            myForm = Nothing
            myControl = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Unlike the other phases, Test ends with its own Ok state rather than the base Test
        ' result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cette methode et le point d'entrée de la phase TestComplete
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            ' When CommonTasks reports None, the files in the working folder are still closed
            ' before returning, and a failure to close replaces the None state as the returned
            ' result.
            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                ' Any non-Ok state from CommonTasks, None included, ends the phase here without
                ' restoring settings.
                Return readyState
            End If

            ' Restauration des paramètres de la base 
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' Fermer le fichier 
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            ' Fermer les autres fichiers 
            readyState = My.Component.TestComplete.CloseOtherFiles()
            ' The database settings are restored and the working file is closed before this step;
            ' a non-Ok result from CloseOtherFiles stops the phase before user settings are
            ' restored.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If
            ' Restoration des parametres user 
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' Fermer les fichiers ouverts dans les dossiers JALRALOR 
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' User settings are restored before this last close, so a failure here still leaves
            ' them restored; finalTasks then runs on the working folder only if every close
            ' succeeded.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If
            ' Taches finales 
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8402_testcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' The base TestComplete runs only after every cleanup step succeeded.
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
