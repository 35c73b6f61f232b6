' Runs one Access exercise against a working copy of a database, in six overridden phases:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit empties the working folder
' and records settings, and Init copies the source file there and opens it. InitComplete opens the
' start form in design view and keeps a snapshot of the table's field names. PreTest checks the
' database and its objects against that snapshot, Test scores where the combo box sits relative to
' its label, and TestComplete restores the settings that PreInit saved. In each phase, a non-Ok
' ReadyState ends the phase early, and other exceptions are wrapped with that phase's error
' number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports Accesstool = TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component

Friend Class AU1x8410
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers put on the wrapping WindowsApplicationException, one per phase, so a logged
    ''' failure shows which phase raised it. The values are consecutive, in phase order from PreInit
    ''' to TestComplete.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8410_preinit_error = 74685486
        AU1x8410_init_error = 74685487
        AU1x8410_initcomplete_error = 74685488
        AU1x8410_pretest_error = 74685489
        AU1x8410_test_error = 74685490
        AU1x8410_testcomplete_error = 74685491
    End Enum

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read back in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser, so the same instance must live across all phases.
    ''' </summary>
    Private userParameters As Accesstool.UserParameters = New Accesstool.UserParameters
    ''' <summary>
    ''' Helper used to empty the working folder in PreInit and to list the table's fields in
    ''' InitComplete.
    ''' </summary>
    Private common As Accesstool.Common = New Accesstool.Common
    Private dialogbox As Accesstool.DialogBox = New Accesstool.DialogBox
    ''' <summary>
    ''' Baseline list of the table's field names, taken in InitComplete before the exercise is done.
    ''' PreTest passes it to FieldTableOK, so PreTest relies on InitComplete having run first, or it
    ''' compares against an empty list.
    ''' </summary>
    Private initFieldTable As Accesstool.MyListOfString = New Accesstool.MyListOfString

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    'objet de type Paths
    'Utilisez Paths.Item("NOMCLE") pour obtenir le chemin d'un fichier que vous avez ajouté.
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region "Méthodes principales (Mise en guillemets)"

    Public Overrides Function [PreInit]() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim result As AssignedUnit.ReadyState

            ' Runs first because it receives the unit's resources, which later steps read. A
            ' non-Ok state here is handed back to the caller unchanged.
            result = My.Component.PreInit.initAU(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreInit.IsValidApplication
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Clears the working folder before Init copies the source file into it, so files left
            ' from a previous run cannot be opened instead of the fresh copy.
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Both saves write into userParameters, with registry values first and then user
            ' parameters. TestComplete restores the database parameters first and the user
            ' parameters later.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception

            ' Any other exception is wrapped with the PreInit error number and kept as the inner
            ' exception, then logged before it is thrown.
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = AU1x8410.enuExceptionNumber.AU1x8410_preinit_error}
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exception

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'executer uniquement si vous dépendez de classes internes
        Return MyBase.PreInit

    End Function

    Public Overrides Function [Init]() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim FileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            Dim result As AssignedUnit.ReadyState

            ' Gets the unit's resources, from which the file names below are read. If it is not
            ' Ok, nothing is copied or opened.
            result = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            Dim FolderInfos As Client.Plugin.Base.Component.FolderInfos

            FolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from the source path into the working folder that PreInit emptied, so
            ' the exercise always runs on a fresh copy and never on the source file.
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths.WorkingFolder

            'création du premier objet FileInfos
            FileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            'et ajout à la liste.
            FolderInfos.FileInfosList.Add(FileInfos)

            'Copie du fichier
            Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos, False)

            'ouvrir le fichier de travail
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False)


            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = AU1x8410.enuExceptionNumber.AU1x8410_init_error}
            Trace.TraceError("Error : {0}", exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exception

        Finally

            ' Cleared in Finally, so the local is released on success, on an early return and on
            ' an exception.
            FileInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        'executer uniquement si vous dépendez de classes internes
        Return MyBase.Init

    End Function

    Public Overrides Function [InitComplete]() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")


        Try


            Dim result As AssignedUnit.ReadyState

            ' Must succeed before the form is touched. On failure, the form stays closed and
            ' initFieldTable keeps its earlier value.
            result = My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

            '1. Sélectionner le formulaire de départ
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)


            '2. Ouvrir le formulaire de départ
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acDesign)

            '3. Lister les champs de la table dans la collection initFieldTable.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Accesstool.Common.paramField.name, True)


            result = My.Component.InitComplete.FinalTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = AU1x8410.enuExceptionNumber.AU1x8410_initcomplete_error}
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exception

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'executer uniquement si vous dépendez de classes internes
        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim result As AssignedUnit.ReadyState

            ' The checks below run in dependency order, and the first non-Ok state is returned.
            ' The database must be open before its objects are looked up, an object must exist
            ' before it is checked as opened or active, and the controls are checked last.
            result = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If


            '1. Vérifier si l'application est active
            My.Component.ApplicationManager.Activate()

            '2. Vérifier qu'une base est ouverte
            result = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '3. Vérifier si la table et le formulaire existent :
            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '4. Vérifier que le formulaire de départ est ouvert et qu'il est actif
            result = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' After checking that the form is open, this step also requires it to be the active
            ' object, so a form that is open but in the background fails here.
            result = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '5. Vérifier que la base n'est pas en edition
            result = My.Component.PreTest.IsInEditMode(False)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If


            '6. Ajouter un contrôle sur les modes de vue des objets (objet en conceptiopn)
            'Sur la table
            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '7. Sur le formulaire
            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '8. Vérifier que le formulaire de départ n'a pas été modifié
            result = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '10. vérifier les champs de la table
            result = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifier que le formulaire de départ comporte bien une zone de liste:
            result = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_ComboBoxName"), Microsoft.Office.Interop.Access.AcControlType.acComboBox)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifier que le formulaire de départ comporte bien une étiquette:
            result = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_LabelName"), Microsoft.Office.Interop.Access.AcControlType.acLabel)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = AU1x8410.enuExceptionNumber.AU1x8410_pretest_error}
            Trace.TraceError("Error : {0}", exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exception

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'executer uniquement si vous dépendez de classes internes
        Return MyBase.PreTest


    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' A new Result is assigned before anything else, so the caller gets an object even if an
        ' exception follows.
        result = New Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Dim oForm As Microsoft.Office.Interop.Access.Form
        Dim combo As Microsoft.Office.Interop.Access.ComboBox = Nothing
        Dim lblCombo As Microsoft.Office.Interop.Access.Label = Nothing
        Try
            'récupération du formulaire, du label et du combo.
            oForm = My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            ' The cast is a CType on the item found by name. A control of another type with that
            ' name would throw here and be wrapped with the test error number.
            combo = CType(oForm.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ComboBoxName")), Microsoft.Office.Interop.Access.ComboBox)

            lblCombo = CType(oForm.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_LabelName")), Microsoft.Office.Interop.Access.Label)

            'si le combo n'est pas physiquement à droite du label
            'ou si le label et le combo ne sont pas à la même hauteur
            If combo.Left <= lblCombo.Left + lblCombo.Width Or combo.Top >= lblCombo.Top + lblCombo.Height Or lblCombo.Top >= combo.Top + combo.Height Then

                ' An incorrect layout still returns an Ok ReadyState, because the outcome is
                ' reported only through the result message. Score is not set on this path.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Both tests passed, so the full score and the success message are set. The Ok state
            ' is returned after the Try block.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = AU1x8410.enuExceptionNumber.AU1x8410_test_error}
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exception

        Finally

            ' Both control references are cleared on every exit path, including the early return
            ' for a wrong layout.
            combo = Nothing
            lblCombo = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim result As AssignedUnit.ReadyState

            ' When CommonTasks returns None rather than Ok, the working folder is still checked
            ' for open files before returning, so the unit does not leave its files open. If that
            ' check fails, its state is returned instead of CommonTasks's state. Any other non-Ok
            ' state returns at once, without cleanup.
            result = My.Component.TestComplete.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'restauration des paramètres de la base
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            result = My.Component.TestComplete.CloseOtherFiles()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' User parameters are restored only after the working file and other files are closed,
            ' and only if CloseOtherFiles succeeded.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'vérification que tous les fichiers sont fermés
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
            ' Runs last, after every close check has passed.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            ' An unexpected failure during cleanup is wrapped with the TestComplete error number.
            ' Any restore step that comes after the failure does not run.
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = AU1x8410.enuExceptionNumber.AU1x8410_testcomplete_error}
            Trace.TraceError("Error : {0}", exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exception

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'executer uniquement si vous dépendez de classes internes
        Return MyBase.TestComplete

    End Function

#End Region

End Class
