' Runs one graded Access exercise through the plugin lifecycle PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each delegating most work to the My.Component stage helpers.
' PreInit checks resources and the Access instance, empties the working folder and stores registry
' and user settings in userParameters. Init copies the exercise database into the working folder
' and opens that copy. InitComplete opens the configured form and records the table's field names
' and the form's controls, which PreTest later checks the live objects against. Test grades the
' form's RecordSource, and TestComplete restores the settings saved in PreInit and closes the
' files. Every stage returns the first non-Ok ReadyState at once, rethrows
' WindowsApplicationException, and wraps any other exception with the stage's own error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports System.Reflection
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Interop

Class AU1x6303
    Inherits AssignedUnitModel


    '
    ' Attributes
    '
#Region " Attributes "

    ''' <summary>
    ''' Shared across stages: PreInit fills it through SaveRegistryValues and SaveParamUser, and
    ''' TestComplete reads it back through RestoreParamDatabase and RestoreParamUser, so the same
    ''' instance must live from PreInit to TestComplete.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Helper used to empty the working folder in PreInit and to read the table's field names in
    ''' InitComplete.
    ''' </summary>
    Private common As New Tools.Common
    ''' <summary>
    ''' Declared and created with the instance but not called anywhere in this class.
    ''' </summary>
    Private dialogbox As New DialogBox

    ' - initFieldTable correspond à une liste des champs de la table, définie lors de la phase de Init
    Private initFieldTable As New MyListOfString

    ' - initControlForm correspond à une liste des contrôles de la form paramétrée, et leur type. Parmètres définis dans le fichier de strings. Entrés dans cette liste lors de la phase de InitComplete
    Dim initControlForm As New List(Of String())
#End Region

    '
    ' Enumerations
    '
#Region " Enumerations "

    ''' <summary>
    ''' Each value becomes the ErrorNumber of the WindowsApplicationException that wraps an
    ''' unexpected error in one stage, so a logged number shows which stage failed; exceptions that
    ''' are already WindowsApplicationException keep their own number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6303_PreInit_Error = 44507023
        AU1x6303_Init_Error = 44507024
        AU1x6303_InitComplete_Error = 44507025
        AU1x6303_PreTest_Error = 44507026
        AU1x6303_Test_Error = 44507027
        AU1x6303_TestComplete_Error = 44507028
    End Enum

#End Region

    '
    ' Properties
    '
#Region " Properties "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Dim lioGuid As Guid
            Return lioGuid
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member, so only calls made through an AU1x6303 reference reach this
    ''' property; it is read both as an object (WorkingFolder, SourceFilePath) and indexed by the
    ''' resource key "File_DestinationName_1".
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

    '
    ' Public Methods
    '
#Region " Public Methods "

    ''' <summary>
    ''' Steps run in a fixed order: resource check, Access check, emptying the working folder,
    ''' saving registry values, shared tasks, saving user parameters, final tasks; the two checks
    ''' can end the stage early, while the later steps return nothing that is tested here.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lioReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' *****************************************************************
            ' *** Verification de la presence de tous les élements nécessaires
            ' *** avant la lecture du document
            ' *****************************************************************

            lioReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' A non-Ok state is passed back unchanged so the caller sees the helper's own reason;
            ' the trace is closed first because this path leaves before the closing call at the
            ' end of the method.
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lioReadyState
            End If


            ' *****************************************************************
            ' *** Verifie que Access est lance et ouvre une application valide
            ' *****************************************************************

            lioReadyState = My.Component.PreInit.IsValidApplication()
            ' Runs only after the resources are confirmed, and must pass before the working folder
            ' is emptied or any settings are saved.
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lioReadyState
            End If


            ' *****************************************************************
            ' *** Vide le dossier de travail
            ' *****************************************************************

            common.emptyTheFolder(Me.Paths.WorkingFolder)


            ' *****************************************************************
            ' *** Sauvegarder les valeurs de registre dans l'instance
            ' *****************************************************************

            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' *****************************************************************
            ' *** traitements communs propres à l'AU
            ' *****************************************************************

            My.Component.PreInit.CommonTasks()

            ' *****************************************************************
            ' *** sauvegarder parametres utilisateur
            ' *****************************************************************

            My.Component.PreInit.SaveParamUser(userParameters)

            ' *****************************************************************
            ' *** traitements communs à toutes les AU
            ' *****************************************************************
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' Throw without an argument keeps the original stack and error number; only the trace
            ' is closed here.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other error is wrapped with the class name in the message and the PreInit number
            ' from enuExceptionNumber, then logged through Trace before it is thrown.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6303_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the local ReadyState is discarded and the base class result is returned, so
        ' the local value only matters on the early exits.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, then makes Access open it, so the user
    ''' always works on a fresh copy that PreInit cleared room for.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lioReadyState As AssignedUnit.ReadyState
        Dim lioFileinfos As FileInfos
        Dim lioFolderInfos As FolderInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' *****************************************************************
            ' *** traitements communs  propres à l'AU
            ' *****************************************************************
            lioReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' Stops before any file is copied if the shared tasks report a non-Ok state.
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return lioReadyState
            End If

            lioFolderInfos = New FolderInfos()
            lioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            lioFolderInfos.DestinationFolder = Me.Paths.WorkingFolder

            ' Both file names come from the resource strings, so the same code serves any exercise
            ' that defines the keys File_SourceName_1 and File_DestinationName_1.
            lioFileinfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            lioFolderInfos.FileInfosList.Add(lioFileinfos)

            ' The copy must finish before the database is opened just below, since that call opens
            ' the path looked up with the same key "File_DestinationName_1"; the second argument
            ' is passed as False.
            Client.Plugin.Base.Component.FileSystem.FileCopy(lioFolderInfos, False)
            ' *****************************************************************
            ' *** Oblige le chargement de la base de donnée
            ' *****************************************************************
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False, "")
            ' *****************************************************************
            ' *** traitements communs à toutes les AU
            ' *****************************************************************
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6303_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Finally also runs on the early return above, so the locals are released on every
            ' path out of the Try.
            lioFileinfos = Nothing
            lioFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Opens the exercise form and records the starting shape of the table and the form. PreTest
    ''' compares the live objects against these two lists, so this stage must run before PreTest.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lioReadyState As AssignedUnit.ReadyState
        Dim liofrm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim liocontrol As Microsoft.Office.Interop.Access.Control = Nothing
        Dim i As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' *****************************************************************
            ' *** traitements communs  propres à l'AU
            ' *****************************************************************

            lioReadyState = My.Component.InitComplete.CommonTasks()
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return lioReadyState
            End If

            ' *****************************************************************
            ' *** Remet la form en mode creation d'enregistrement
            ' *****************************************************************
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            ' The form is opened before it is looked up in Application.Forms, because in Access
            ' that collection holds only open forms; SelectObject with True selects it in the
            ' navigation pane first.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            ' *****************************************************************
            ' *** Etape 2.7 : Prepare le stockage des schémas de la table et de la form
            ' *****************************************************************

            ' - stockage du schema de la table
            Me.initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' - stockage du schema de la form
            liofrm = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            ' Adds one two-element array per control, holding the control name and the .NET type
            ' name of the interop object; a form with 3 controls adds 3 entries, indexed 0 to 2.
            For i = 0 To liofrm.Controls.Count - 1
                liocontrol = liofrm.Controls.Item(i)
                initControlForm.Add(New String() {liocontrol.Name, liocontrol.GetType().Name})
            Next

            ' *****************************************************************
            ' *** traitements communs à toutes les AU
            ' *****************************************************************

            lioReadyState = My.Component.InitComplete.FinalTasks()
            ' A non-Ok state from the final tasks is still returned even though both lists have
            ' already been filled.
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return lioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6303_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            ' Drops the references to the Access form and control on every path out, including the
            ' early returns.
            liofrm = Nothing
            liocontrol = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs the checks in an order where each one relies on the earlier ones: Access active,
    ''' database open, table, form and end query present, form open and active, no record being
    ''' edited, form and table in a valid mode, and finally the structure compared with the
    ''' InitComplete lists. The first failure is returned and the rest are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lioReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            lioReadyState = My.Component.PreTest.CommonTasks()
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' Access is brought to the front before the checks that look at the open and active
            ' objects.
            My.Component.ApplicationManager.Activate()

            ' La base de donnée est ouverte
            lioReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' objet
            lioReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            lioReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' Var_EndSourceForm is the only RecordSource that Test scores as success, so this
            ' check confirms that the target query exists before the user is graded.
            lioReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_EndSourceForm"), AcObjectType.acQuery)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' Ouverture
            lioReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' Activation
            lioReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' BD et form pas en mode creation d'enregistrement
            lioReadyState = My.Component.PreTest.IsInEditMode(False)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' La form est bien en lecture modifiable
            lioReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' La table est bien en lecture modifiable
            lioReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' Si table ok, creation
            lioReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the current table with initFieldTable captured in InitComplete; if
            ' InitComplete has not run, the list is still the empty one created with the instance.
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If


            ' ControlFormOK
            lioReadyState = My.Component.PreTest.ControlFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), initControlForm)
            ' Compares the form with the name and type pairs in initControlForm recorded in
            ' InitComplete.
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            lioReadyState = My.Component.PreTest.FinalTasks()
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6303_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the exercise only by the form's RecordSource; the result object is created before the
    ''' Try, so the caller's variable holds a new Result even when the test throws.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim liofrm As Microsoft.Office.Interop.Access.Form = Nothing

        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' *****************************************************************
            ' *** Vérifie que le user a bien vidé la source de la form
            ' *****************************************************************

            liofrm = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            ' There are three outcomes, and names are compared after ToLower so case is
            ' ignored ("Orders" matches "orders"). A RecordSource still equal to the table
            ' name gives Html_Response_A. Any other name except the end query gives
            ' Html_Response_B. Only the end query name reaches the score of 100. Both failing
            ' branches still return ReadyState Ok: the test ran, result.Message carries the
            ' outcome, and Score is not set here.
            If liofrm.RecordSource.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Table").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf liofrm.RecordSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_EndSourceForm").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                ' The third trace argument records which outcome was reached, and the exit below
                ' uses "Ok" for the same purpose.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' *****************************************************************
            ' *** Le test s'est correctement déroulé
            ' *****************************************************************

            result.Score = 100
            ' Only this path sets Score; the success message comes from the HtmlWellDone property
            ' rather than from a GetStringValue key.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6303_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            ' Runs on the two early returns in the grading branches as well as on the normal exit.
            liofrm = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' A fresh Ok state is returned instead of the base class result, unlike the other stages.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Puts the machine back as PreInit found it: restores the database settings, closes the
    ''' working file and the other files, restores the user settings, closes the files in the
    ''' working folder, then runs the final tasks on that folder. Restoring relies on userParameters
    ''' filled in PreInit.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lioReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' *****************************************************************
            ' *** traitements communs
            ' *****************************************************************
            lioReadyState = My.Component.TestComplete.CommonTasks()
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the shared tasks still closes the files in the working folder
                ' before None is returned; if that closing fails, its own state is returned
                ' instead, and any other non-Ok state is returned with no cleanup.
                If lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lioReadyState2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If lioReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lioReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If

            ' *****************************************************************
            ' *** Restore les parametres de la bdd
            ' *****************************************************************
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' The working file is closed by the same key "File_DestinationName_1" that Init used
            ' to open it, and after the database settings have been restored.
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            lioReadyState = My.Component.TestComplete.CloseOtherFiles()
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If
            ' *****************************************************************
            ' *** Restore les parametres user
            ' *****************************************************************
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' Runs after the user settings are restored, so a failure here leaves those settings
            ' already restored.
            lioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If

            ' *****************************************************************
            ' *** traitements communs à toutes les AU
            ' *****************************************************************
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6303_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' On success the base class result is returned; the local state only matters on the early
        ' exits.
        Return MyBase.TestComplete()
    End Function

#End Region
End Class
