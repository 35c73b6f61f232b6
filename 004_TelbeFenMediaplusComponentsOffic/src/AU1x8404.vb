' Grades one assessment item on a working copy of an Access database. It prepares the machine,
' opens the copy, checks a named form and table, and then inspects the form's single option group
' to score it. The host calls the overridden phases in lifecycle order: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Any helper that returns a non-Ok ReadyState ends
' its phase early and skips the rest of that phase. State passes between phases through fields:
' userParameters is saved in PreInit and restored in TestComplete, and the table's field list
' captured in InitComplete is compared in PreTest. Unexpected exceptions are wrapped into a
' WindowsApplicationException carrying a per-phase error number, while exceptions already of that
' type are rethrown unchanged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

''' <summary>
''' Every overridden phase traces its entry and each exit, including early returns and error paths.
''' Every phase except Test ends by returning the base class's result for that phase; Test always
''' builds its own Ok state.
''' </summary>
Friend Class AU1x8404
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase, so a logged failure points to
    ''' the phase that raised it. The values run consecutively from preinit to testcomplete.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8404_preinit_error = 74685449
        AU1x8404_init_error = 74685450
        AU1x8404_initcomplete_error = 74685451
        AU1x8404_pretest_error = 74685452
        AU1x8404_test_error = 74685453
        AU1x8404_testcomplete_error = 74685454
    End Enum


#Region "Var AssignedUnit"

    ' guid of information contained in config file
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ' Path object
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            ' The base field pioPaths is stored under a wider type. DirectCast expects it to hold
            ' the Access-specific Paths object and throws InvalidCastException otherwise. Paths is
            ' read from PreInit onward, after initAU, so the field must hold that type by then.
            Return DirectCast(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Sub AssignedUnit"

#Region "Pre - Init"

    ''' <summary>
    ''' Prepares the machine before the item runs. It sets up resources, checks the application
    ''' version and clears the working folder. It then saves registry values and Access user
    ''' settings into userParameters so TestComplete can put them back. The two checks can end the
    ''' phase with their own ReadyState; the later steps report problems only by throwing.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ' initialisation des donnees Resources et pioPaths
            Dim myReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state goes straight back to the host and nothing after it runs: the working
            ' folder is not emptied and no settings are saved.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myReadyState
            End If

            ' test version application
            myReadyState = My.Component.PreInit.IsValidApplication()
            ' The version check short-circuits the same way. The remaining steps return nothing,
            ' so they can fail only by exception, which the catch below turns into a preinit
            ' error.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myReadyState
            End If

            ' empty working folder
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            '
            ' -----------------------------------
            ' backup de la base des registres microsoft avant le déroulement de l'ue
            My.Component.PreInit.SaveRegistryValues(userParameters)

            '
            ' --------------------------------------
            ' réalisation des taches de sauvegardes avant le déroulement de chaque AU sans considération de chemin de base de registre
            My.Component.PreInit.CommonTasks()

            '
            ' --------------------------------
            ' sauvegarde des parametres de Microsoft Access
            My.Component.PreInit.SaveParamUser(userParameters)

            ' réalisation des taches finales de cette phase
            My.Component.PreInit.FinalTasks(userParameters)


        Catch ex As WindowsApplicationException
            ' Exceptions already of this type pass through with the error number their helper gave
            ' them; only the trace is closed.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the preinit number and logged before rethrow,
            ' keeping the original as the inner exception.
            Dim myException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString), ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8404_preinit_error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", myException.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step above completed without an early return or exception; the
        ' base class decides the final ReadyState.
        Return MyBase.PreInit()
    End Function

#End Region
#Region "Init"

    ''' <summary>
    ''' Runs restore tasks, then copies the source database from SourceFilePath into WorkingFolder
    ''' under its destination name and opens that copy in Access. Later phases therefore work on the
    ''' copy, not the source file.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear it on every path.
        Dim infosToOpenReader As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            ' réalisation des taches de restauration avant le déroulement de chaque AU
            Dim myReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' If the restore tasks fail, nothing is copied or opened, and later phases that expect
            ' an open database will report that through their own checks.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return myReadyState
            End If

            ' Aprés éxécution réalisation des tâches suivantes
            '-----------------------------------------------------------
            ' ouverture du fichier original

            Dim infosFolder As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath,
                                                                                                         .DestinationFolder = Me.Paths.WorkingFolder}

            ' Source and destination file names come from the item's resources under
            ' File_SourceName_1 and File_DestinationName_1. The FolderInfos built above supplies
            ' the folders they are paired with.
            infosToOpenReader = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                                                                                                  My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            infosFolder.FileInfosList.Add(infosToOpenReader)

            ' The copy must complete before the database is opened. OpenCurrentDatabase then opens
            ' the destination path resolved through Paths with the same resource key, with
            ' exclusive set to False and an empty password.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(infosFolder, False)

            ' ouverture fichier
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' réalisation des taches finales de cette phase
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString), ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8404_init_error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", myException.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw myException
        Finally
            ' Runs on success, early return and exception alike.
            infosToOpenReader = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region
#Region "Init Complete"

    ''' <summary>
    ''' Opens the configured form in Design view and records the table's field names in
    ''' initFieldTable for PreTest. Access's Forms collection holds only open forms, so Test's
    ''' lookup of the form by name depends on this step having opened it.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' réalisation des taches communes d'initialisation 
            Dim myReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            ' A failed CommonTasks stops the phase before the form is selected or opened.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return myReadyState
            End If

            '
            ' --------------------------------
            ' selectionne le formulaire
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)

            ' --------------------------------
            ' ouverture du formulaire en mode création
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acDesign)

            ' récupération des champs de la base
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' réalisation des taches finales de cette phase d'initialisation
            myReadyState = My.Component.InitComplete.FinalTasks()
            ' FinalTasks can still veto the phase after the form is already open; the form is left
            ' open in that case.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return myReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString), ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8404_initcomplete_error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", myException.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        ' Success path: the base class supplies the final state.
        Return MyBase.InitComplete()
    End Function

#End Region
#Region "Pre Test"

    ''' <summary>
    ''' Runs a chain of guards in fixed order and returns the first non-Ok result, so the host sees
    ''' only the earliest failing check. The database is checked first, then object existence, then
    ''' object state, so a later check is reached only once the earlier conditions hold.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            ' récupération de l'état de l'AU du système
            Dim myReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            ' CommonTasks reports the system state for the item; any non-Ok value stops the checks
            ' here.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' initialisation des variables de pré-test
            '-----------------------------------------
            ' activation de l'application
            My.Component.ApplicationManager.Activate()

            ' test de la base
            ' -----------------------
            ' test si la base est ouverte
            myReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' Checks that the copy opened in Init, resolved by the same File_DestinationName_1
            ' key, is the open database.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' test objets table, form, report
            ' -------------------------------
            ' test l'existence de l'objet table
            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Table existence is checked before the form, using the names stored under Var_Table
            ' and Var_Form.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If
            ' test l'existence de l'objet form
            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' fermeture form, report
            ' ---------------------------------
            ' test des objets form ouverts
            myReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' sélection des objets activés
            myReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' l'objet form n'est pas en mode edition
            myReadyState = My.Component.PreTest.IsInEditMode(False)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' fermeture objet en mode affichage
            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If
            ' View mode is checked for the form first, then for the table.
            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' Source RecordSource du form = table
            myReadyState = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' test des champs de la table
            myReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the table's current fields with the names captured in InitComplete on this
            ' same instance, so both phases must run on one object.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' réalisation des taches finales de cette phase
            myReadyState = My.Component.PreTest.FinalTasks()
            ' FinalTasks is the last veto before the base class result.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString), ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8404_pretest_error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", myException.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Reached only when every guard returned Ok.
        Return MyBase.PreTest()
    End Function

#End Region
#Region "Test"

    ''' <summary>
    ''' Scores the form's option group. Each failed rule sets its own Html_Response message and
    ''' returns Ok with Score left as constructed, so a wrong answer is a graded result, not an
    ''' error. The rules run in this order: exactly one option group, exactly three option buttons,
    ''' the three option labels present, each label mapped to its expected value, DefaultValue "1",
    ''' ControlSource equal to Var_StoredField ignoring case, and the group label present. Score
    ''' becomes 100 only after all of them pass.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim oOptionGroup As Microsoft.Office.Interop.Access.OptionGroup = Nothing
        Dim iCount As Integer = 0
        Dim currentControlLabel As String = String.Empty
        Dim currentControlValue As String = String.Empty
        Dim currentOptionButton As Microsoft.Office.Interop.Access.OptionButton = Nothing
        ' Maps each option button's label caption, lowercased, to its OptionValue as text.
        ' Hashtable.Add throws on a repeated caption, and that surfaces as a test_error exception.
        Dim optionValueLabelTable As New System.Collections.Hashtable
        ' Lowercased captions of labels found directly among the group's controls, used by the
        ' presence checks below.
        Dim informationLabelTable As New List(Of String)
        Dim iNumberOfOptionGroup As Integer = 0

        ' Result is replaced before the Try, so the caller receives a new object even when an
        ' exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' positionnement sur le formulaire
            oForm = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            ' on verifie qu'il n'y a qu'un seul optiongroup
            iNumberOfOptionGroup = countOptionGroup(oForm, oOptionGroup)

            ' countOptionGroup returns 0 both for a form without an option group and when
            ' enumerating its controls throws, so either case reports Html_Response_SRF.
            If iNumberOfOptionGroup = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' With several groups, oOptionGroup holds only the last one found and is not
            ' inspected; the answer is rejected instead.
            If iNumberOfOptionGroup > 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' The code casts controls of type 100 to Label and of type 105 to OptionButton; other
            ' types in the group are ignored.
            For iIndex As Integer = 0 To oOptionGroup.Controls.Count - 1
                If common.getControlType(oOptionGroup.Controls(iIndex)) = 100 Then
                    informationLabelTable.Add(DirectCast(oOptionGroup.Controls(iIndex), Microsoft.Office.Interop.Access.Label).Caption.ToLower)
                End If
                ' Each option button raises iCount and adds exactly one entry to
                ' optionValueLabelTable.
                If common.getControlType(oOptionGroup.Controls(iIndex)) = 105 Then
                    iCount += 1 ' on met a jour le nombre de OptionButtons

                    ' on affecte à la variable le controle en cours
                    currentOptionButton = DirectCast(oOptionGroup.Controls(iIndex), Microsoft.Office.Interop.Access.OptionButton)
                    ' valeur associée au bouton option
                    currentControlValue = DirectCast(oOptionGroup.Controls(iIndex), Microsoft.Office.Interop.Access.OptionButton).OptionValue.ToString

                    ' pareil pour le label
                    For indice As Integer = 0 To currentOptionButton.Controls.Count - 1
                        ' The caption comes from a Label among the button's own child controls; if
                        ' several are present, the last one wins.
                        If TypeOf currentOptionButton.Controls(indice) Is Microsoft.Office.Interop.Access.Label Then
                            currentControlLabel = DirectCast(currentOptionButton.Controls(indice), Microsoft.Office.Interop.Access.Label).Caption.ToLower
                        End If
                    Next
                    ' Example: a button whose label reads "Yes" with OptionValue 1 adds the key
                    ' "yes" with the value "1".
                    optionValueLabelTable.Add(currentControlLabel, currentControlValue)
                End If
            Next


            ' test si 3 OptionButtons
            If iCount <> 3 Then
                ' iCount counts only type-105 controls. For example, two option buttons plus their
                ' labels give iCount 2 and this message, and so do four buttons.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' test la presence des informations liees aux 3 OptionButtons = OK/AU
            If Not informationLabelTable.Contains(My.Component.Resources.AuResources.GetStringValue("Var_Option1Label").ToLower) _
                Or Not informationLabelTable.Contains(My.Component.Resources.AuResources.GetStringValue("Var_Option2Label").ToLower) _
                Or Not informationLabelTable.Contains(My.Component.Resources.AuResources.GetStringValue("Var_Option3Label").ToLower) Then
                ' Or does not short-circuit, so all three Contains calls run; any one missing
                ' label selects Html_Response_D.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' test les valeurs = OK/AU
            If optionValueLabelTable(My.Component.Resources.AuResources.GetStringValue("Var_Option1Label").ToLower).ToString <> Me.Resources.GetStringValue("Var_Option1Value") _
                Or optionValueLabelTable(My.Component.Resources.AuResources.GetStringValue("Var_Option2Label").ToLower).ToString <> Me.Resources.GetStringValue("Var_Option2Value") _
                Or optionValueLabelTable(My.Component.Resources.AuResources.GetStringValue("Var_Option3Label").ToLower).ToString <> Me.Resources.GetStringValue("Var_Option3Value") Then
                ' Expected values come from Me.Resources, while labels come from AuResources. Or
                ' evaluates all three lookups, so a label absent from optionValueLabelTable yields
                ' Nothing, and its ToString throws; that surfaces as a test_error rather than
                ' Html_Response_F. Example: captions map to "1", "2" and "3", and Var_Option2Value
                ' is "3": the second comparison differs and F is returned.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' test la valeur par défaut du groupe d'options
            If Not oOptionGroup.DefaultValue = "1" Then
                ' DefaultValue is compared as the exact string "1", so any other text, such as
                ' "=1", is rejected.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' test du champ lié au OptionGroup
            If Not oOptionGroup.ControlSource.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_StoredField").ToLower Then
                ' Case is ignored on both sides, so a ControlSource that differs from
                ' Var_StoredField only in letter case passes, while any other difference fails.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' test contenu label dans le OptionGroup
            If Not informationLabelTable.Contains(My.Component.Resources.AuResources.GetStringValue("Var_OptionGroupLabel").ToLower) Then
                ' The group's own label must be one of the captions collected from type-100
                ' controls inside the group.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' si la base est conforme on retourne le bon resultat
            result.Score = 100
            ' Reached only when every rule above passed.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            ' Failures such as a form missing from the open Forms collection, a duplicate caption
            ' or a missing lookup key end up here with the test error number.
            Dim myException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType().ToString), ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8404_test_error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", myException.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw myException
        Finally
            ' Clears the local references to the Access objects and collections on every exit
            ' path, including the early graded returns.
            oForm = Nothing
            currentOptionButton = Nothing
            oOptionGroup = Nothing
            informationLabelTable = Nothing
            optionValueLabelTable = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Success and every graded failure both report Ok; only Score and Message tell them apart.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Counts the form's controls of type 107, the type this code casts to OptionGroup, and returns
    ''' the last one found through oOptionGroup. On any exception it returns 0 and leaves
    ''' oOptionGroup as last assigned, which Test treats as no group.
    ''' </summary>
    Public Function countOptionGroup(ByVal oForm As Microsoft.Office.Interop.Access.Form, ByRef oOptionGroup As Microsoft.Office.Interop.Access.OptionGroup) As Integer
        Dim iReturn As Integer = 0
        ' A local Tools.Common instance is used here, separate from the class field of the same
        ' name.
        Dim common As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.Common

        Try
            Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "countOptionGroup")

            For iIndex As Integer = 0 To oForm.Controls.Count - 1
                If common.getControlType(oForm.Controls(iIndex)) = 107 Then
                    oOptionGroup = DirectCast(oForm.Controls(iIndex), Microsoft.Office.Interop.Access.OptionGroup)
                    iReturn += 1
                End If
            Next
        Catch ex As Exception
            Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "countOptionGroup", "0")
            ' Swallowing the exception turns any enumeration failure into the same answer as a
            ' form with no group.
            Return 0
        Finally
            common = Nothing
        End Try


        Components.Office.V2016.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "countOptionGroup", iReturn.ToString)
        ' Example: a form with one option group among ten controls returns 1 and sets oOptionGroup
        ' to that group.
        Return iReturn
    End Function

#End Region
#Region "Test Complete"

    ''' <summary>
    ''' Restores the environment after the item. It restores database labels from the registry,
    ''' closes the working file and other files, restores the Access user settings saved in PreInit,
    ''' then closes everything under the working folder and runs final tasks. Some restore steps
    ''' return nothing, so only CommonTasks and the close steps can end the phase early.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' réalisation des taches de restauration après le déroulement de chaque AU
            Dim myReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            ' A None state from CommonTasks, unlike other non-Ok states, triggers a best-effort
            ' close of the files in the working folder before returning. If that close also fails,
            ' its state is returned instead of the original.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' en cas de bug on essaye de fermer tous les fichiers
                If myReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeReadyState
                    End If
                End If
                ' sortie sur erreur
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' The restore steps below are skipped on this path, so the saved registry values
                ' and Access user settings are not put back.
                Return myReadyState
            End If

            '
            ' -----------------------------------------------------------------------------
            '
            ' restaure les étiquettes de la base depuis les registres
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' fermeture des autres fichiers
            myReadyState = My.Component.TestComplete.CloseOtherFiles()
            ' Stopping here leaves the Access user settings unrestored and the working folder's
            ' files unclosed.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If

            ' restaurer les parametres de Microsoft Access
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' fermeture de tous les fichiers accédés
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' finalTasks runs only once every file in the working folder is reported closed.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If

            ' réalisation des taches finales 
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString), ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8404_testcomplete_error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", myException.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Success path: the base class supplies the final state.
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Shared by PreInit, which saves registry values and Access user settings into it, and
    ''' TestComplete, which restores from it; both phases must run on the same instance.
    ''' </summary>
    Private userParameters As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Helper used by PreInit to empty the working folder, by InitComplete to read the table fields
    ''' and by Test to classify controls; countOptionGroup uses its own instance.
    ''' </summary>
    Private common As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.Common
    Private dialogbox As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' Baseline field names filled in InitComplete and checked against the table in PreTest.
    ''' </summary>
    Private initFieldTable As New AssignedUnits.Tools.MyListOfString

End Class
