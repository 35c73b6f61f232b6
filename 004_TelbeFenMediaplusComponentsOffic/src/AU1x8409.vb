Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access
Imports System.Runtime.InteropServices
Imports System.IO

Friend Class AU1x8409
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The same instance is filled in PreInit and read back in TestComplete to restore the
    ''' learner's settings. Replacing it between phases would lose those settings.
    ''' </summary>
    Dim userParameters As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.UserParameters
    Dim commonTools As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.Common
    Dim dialogbox As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' Holds the table's field names, captured in InitComplete before the learner works.
    ''' PreTest passes it to FieldTableOK. Until InitComplete runs, it is an empty list.
    ''' </summary>
    Dim initFieldTable As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.MyListOfString

    ' GUID de l'assigned unit
    Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Chemins systèmes utilises par l'unité technique
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overloads Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            ' The paths are stored in the base field, so this typed property and the base
            ' class always share the same object.
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
    ''' <summary>
    ''' There is one consecutive number per phase, from PreInit through TestComplete.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8409_preinit_error = 74685480 'Erreur durant la phase de préinit
        AU1x8409_init_error = 74685481 'Erreur durant la phase d'init
        AU1x8409_initcomplete_error = 74685482 'Erreur durant la phase d'initcomplete
        AU1x8409_pretest_error = 74685483 'Erreur durant la phase de pretest
        AU1x8409_test_error = 74685484 'Erreur durant la phase de test
        AU1x8409_testcomplete_error = 74685485 'Erreur durant la phase de testcomplete
    End Enum
    ' Methode PreInit
    ' Les erreurs de type AssignedUnitPreInitException auront pour numéro de base 1835264 (1 B6000)
    ' Le numéro pouvant être défini par code est compris entre 1 et 999
    Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Chargement des ressources de l'unit technique
            readyState = My.Component.PreInit.initAU(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyState
            End If

            'Teste si l'application en cours peut accepter l'UT
            readyState = My.Component.PreInit.IsValidApplication()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyState
            End If

            'supprimer tout fichier cpt de jalralor dans repertoire "temp"
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            ' Sauvegarde des paramètres de la base utilisateur dans une variable globale
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Tâches communes à tous les unités techniques
            My.Component.PreInit.CommonTasks()

            'Sauvegarde des parametres de la base utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)

            'Tâches communes de finalisation
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type are rethrown unchanged, so they keep their own
            ' error number. Any other exception is wrapped with this phase's number.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Gestion du try catch dans une application windows
            Dim wapEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            ' The number identifies the phase that failed. Each phase in the enum has its own
            ' value.
            wapEx.ErrorNumber = enuExceptionNumber.AU1x8409_preinit_error
            Trace.TraceError("Error : " + wapEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw wapEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base phase runs only after every step above has completed without an exception.
        Return MyBase.PreInit()
    End Function
    ' Methode Init
    ' Les erreurs de type AssignedUnitInitException auront pour numéro de base 1835520 (1 B6100)
    ' Le numéro pouvant être défini par code est compris entre 1 et 999
    Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim fichierSource As Client.Plugin.Base.Component.FileInfos

        Try

            'Actions préalables
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            readyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return readyState
            End If

            ' Copy the working file
            Dim dossierSource As New Client.Plugin.Base.Component.FolderInfos
            dossierSource.SourceFolder = Paths.SourceFilePath
            dossierSource.DestinationFolder = Paths.WorkingFolder

            ' The source and destination names come from resources. The destination key is
            ' used again, through Paths, to open the database in Init and to close it in
            ' TestComplete.
            fichierSource = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            dossierSource.FileInfosList.Add(fichierSource)
            ' The working copy must exist before it is opened. Init opens it right after this,
            ' non-exclusively and with an empty password.
            FileSystem.FileCopy(dossierSource, False)

            'Open the working file
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' Tâches effectuées en fin de phase Init
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            ' Gestion du try catch dans une application windows
            Dim wapEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU1x8409_init_error
            Trace.TraceError("Error : " + wapEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw wapEx
        Finally
            ' Cleared on every exit, including failures.
            fichierSource = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function
    ' Methode InitComplete
    ' Les erreurs de type AssignedUnitInitCompleteException auront pour numéro de base 1835776 (1 B6200)
    ' Le numéro pouvant être défini par code est compris entre 1 et 999
    Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Tâches principales préalables
            readyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return readyState
            End If

            ' The form is selected in the database window before it is opened in design view
            ' for the learner.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)

            'Open the form (design view)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcFormView.acDesign, , , AcFormOpenDataMode.acFormPropertySettings, AcWindowMode.acWindowNormal)

            'init field table
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' Tâches effectuées avant la livraison de l'UT à l'apprenant
            readyState = My.Component.InitComplete.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' Gestion du try catch dans une application windows
            Dim wapEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU1x8409_initcomplete_error
            Trace.TraceError("Error : " + wapEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw wapEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ' Methode PreTest
    ' Les erreurs de type AssignedUnitPreTestException auront pour numéro de base (1836032) (1 B6300)
    ' Le numéro pouvant être défini par code est compris entre 1 et 999
    Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Tâches principales préalables
            readyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'Activation de l'application en cours
            My.Component.ApplicationManager.Activate()

            ' Each check returns on its first failure, so later checks can assume the
            ' database, table and form exist and the form is open and active. The learner sees
            ' only the first failing condition.
            readyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'check the existence of the table
            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'check the existence of the form
            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'Vérifie l'ouverture du form dans l'application
            readyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'Vérifie que le form est activé
            readyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'Vérifie si l'application fonctionne correctement
            readyState = My.Component.PreTest.IsInEditMode(False)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If


            'check the path
            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'check the path
            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'check the validity of the source form
            readyState = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'check the validity of the field table
            readyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            ' Tâches effectuées en fin de phase PreTest
            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' Gestion du try catch dans une application windows
            Dim wapEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU1x8409_pretest_error
            Trace.TraceError("Error : " + wapEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw wapEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ' Methode Test
    ' Les erreurs de type AssignedUnitTestException auront pour numéro de base 1836288 (1 B6400)
    ' Le numéro pouvant être défini par code est compris entre 1 et 999
    Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim myForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim myCombo As Microsoft.Office.Interop.Access.ComboBox = Nothing
        Dim labelOK As Boolean = False
        Dim count As Integer = 0
        result = New AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try

            ' The Access Forms collection holds only open forms. This lookup depends on
            ' PreTest having confirmed the form is open and active.
            myForm = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            count = countComboBox(myForm, myCombo, labelOK)

            ' Each failed check still returns Ok, because grading did run. The learner sees
            ' the failure through the message, and the score is left untouched.
            If count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Two or more lists fail the exercise before any property is read, since only one
            ' list can be graded.
            If count > 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Brackets are stripped before searching, so the row source passes whether the
            ' learner's SQL writes the lookup table bracketed or not. IndexOf is
            ' case-sensitive, so the text must read "FROM" in upper case, followed by one
            ' space and the table name. This line is reached only when exactly one list was
            ' found, so myCombo is set.
            If myCombo.RowSource.Replace("[", "").IndexOf("FROM " + My.Component.Resources.AuResources.GetStringValue("Var_SourceListTable")) = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Unlike the table check, brackets are kept here, so the field must appear in the
            ' fully bracketed form [table].[field]. A bare or half-bracketed field name fails
            ' this check.
            If myCombo.RowSource.IndexOf("[" + My.Component.Resources.AuResources.GetStringValue("Var_SourceListTable") + "].[" + My.Component.Resources.AuResources.GetStringValue("Var_SourceListField") + "]") = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The whole control source must equal the expected field name, ignoring case only.
            ' Any extra text around the name fails.
            If myCombo.ControlSource.ToLower() <> My.Component.Resources.AuResources.GetStringValue("Var_StoredField").ToLower() Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The caption is checked last, so its message appears only when the list itself is
            ' fully correct. The flag reports any matching label in the detail section, not
            ' one tied to the list.
            If labelOK = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Si tous les tests ont été validés, le score est automatiquement a 100%
            result.Score = 100
            ' The score is set to 100 only on this path, after every check has passed.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            ' Gestion du try catch dans une application windows
            Dim wapEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU1x8409_test_error
            Trace.TraceError("Error : " + wapEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw wapEx
        Finally
            ' The interop references are released on every path out of Test.
            myForm = Nothing
            myCombo = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    'method check set up
    Function countComboBox(ByVal form As Microsoft.Office.Interop.Access.Form, ByRef listCombo As Microsoft.Office.Interop.Access.ComboBox, ByRef hasLabelCorrect As Boolean) As Integer
        Dim i As Integer = 0
        Try
            ' Reset first so that a value passed in by the caller never survives the scan.
            hasLabelCorrect = False
            TraceHelp.DebutTrace(Me.GetType().ToString, "countComboBox")
            For index As Integer = 0 To form.Section(AcSection.acDetail).Controls.Count - 1
                ' Controls with type code 111 are counted and kept as the list. The count
                ' covers the detail section only, so lists in other sections are ignored.
                If commonTools.getControlType(form.Section(AcSection.acDetail).Controls(index)) = 111 Then
                    ' Holds the last matching control. Test reads it only when the count is
                    ' exactly 1, so which one is kept never matters.
                    listCombo = form.Section(AcSection.acDetail).Controls(index)
                    i = i + 1
                End If
                ' Controls with type code 100 are cast to Label. Their caption must equal
                ' Var_LabelList, compared ignoring case.
                If commonTools.getControlType(form.Section(AcSection.acDetail).Controls(index)) = 100 AndAlso CType(form.Section(AcSection.acDetail).Controls(index), Microsoft.Office.Interop.Access.Label).Caption.ToLower() = My.Component.Resources.AuResources.GetStringValue("Var_LabelList").ToLower() Then
                    hasLabelCorrect = True
                End If
            Next
        Catch ex As Exception
            ' Any exception during the scan returns 0, which Test reports with the same
            ' message as a form with no list.
            TraceHelp.FinTrace(Me.GetType().ToString, "countComboBox", "0")
            Return 0
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "countComboBox", i.ToString)
        Return i
    End Function

    ' Methode TestComplete
    ' Les erreurs de type AssignedUnitTestCompleteException auront pour numéro de base 1836544 (1 B6500)
    ' Le numéro pouvant être défini par code est compris entre 1 et 999
    Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Tâches principales préalables
            readyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Working-folder files are closed only for a Stop state. Any other non-Ok
                ' state returns at once and leaves them open.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Fermeture de toutes les instances des fichiers JALRALOR (uniquement effectué si le test à été effectué jusqu'à la fin)
                    Dim state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return state
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            'Tâches communes à tous les unités techniques
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)


            'close another file
            readyState = My.Component.TestComplete.CloseOtherFiles()
            ' A failure here returns before user settings are restored and before the
            ' working-folder files are closed.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            ' Tâches communes à tous les unités techniques
            My.Component.TestComplete.RestoreParamUser(userParameters)


            ' Fermeture de toutes les instances des fichiers JALRALOR (uniquement effectué si le test a été effectué jusqu'à la fin)
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' finalTasks runs only after every file in the working folder has closed
            ' successfully.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            'Tâches communes de finalisation
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Gestion du try catch dans une application windows
            Dim wapEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU1x8409_testcomplete_error
            Trace.TraceError("Error : " + wapEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw wapEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
