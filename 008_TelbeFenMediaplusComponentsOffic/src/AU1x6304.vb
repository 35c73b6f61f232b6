' Drives one assigned unit through its lifecycle phases on a Microsoft Access database: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete, each overriding the AssignedUnitModel base
' and returning a ReadyState. PreInit empties the working folder and records user settings in
' userParameters. Init copies the source database into that folder and opens it, and InitComplete
' opens the form named by Var_Form in design view and snapshots the table's fields and the form's
' controls. PreTest compares against those snapshots before Test scores the form, and TestComplete
' closes files and restores the settings held in userParameters. Because these fields carry state
' from one phase to the next, the phases must run in this order on the same instance.
Imports Microsoft.VisualBasic
Imports System.Collections.Generic

Imports TelbeFen
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

Imports MsAccess = Microsoft.Office.Interop.Access

''' <summary>
''' Every public phase follows the same shape: trace entry, call helper steps in a fixed order,
''' return the first ReadyState that is not Ok, and otherwise fall through to the base
''' implementation. Unexpected exceptions are wrapped with the phase's own error number.
''' </summary>
Friend Class AU1x6304
    Inherits AssignedUnitModel

#Region " Accès à l'application "
    ' Paramètres utilisateur
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Provides emptyTheFolder, used by PreInit to clear the working folder, and getFields, used by
    ''' InitComplete to record the table's field names.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New DialogBox

#End Region

#Region " Enumération des exceptions "
    ''' <summary>
    ''' One error number per phase, set on the wrapping WindowsApplicationException so a caller can
    ''' tell which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6304_PreInit_Error = 44507029
        AU1x6304_Init_Error = 44507030
        AU1x6304_InitComplete_Error = 44507031
        AU1x6304_PreTest_Error = 44507032
        AU1x6304_Test_Error = 44507033
        AU1x6304_TestComplete_Error = 44507034
    End Enum
#End Region

    ''' <summary>
    ''' Field names of the Var_Table table, captured in InitComplete and compared by FieldTableOK in
    ''' PreTest to detect a table changed by the user.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' One two-element array per form control, holding {control name, type name}, captured in
    ''' InitComplete and compared by ControlFormOK in PreTest.
    ''' </summary>
    Private InitControlForm As New List(Of String())

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base Paths with the Access-specific Paths type, reading and writing pioPaths, so
    ''' members such as WorkingFolder, SourceFilePath and Item(key) are reachable without casts.
    ''' </summary>
    Protected Shadows Property Paths() As V2013.Access.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As V2013.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Checks and prepares the environment before any file is copied, and saves the user's registry
    ''' values and parameters into userParameters so TestComplete can put them back.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Declared inside the Try so it is not visible after End Try; the success path returns
            ' MyBase.PreInit instead.
            Dim ReadyState As AssignedUnit.ReadyState

            ' Initialisation de l'AU
            ReadyState = My.Component.PreInit.initAU(Resources)
            ' initAU must succeed before IsValidApplication runs; on any non-Ok state the phase
            ' stops at once and hands that state back unchanged, with the trace closed first.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            ' Only after the application is confirmed valid does the code go on to empty the
            ' working folder and save registry and user parameters, so a failed check leaves the
            ' folder and settings untouched.
            ReadyState = My.Component.PreInit.IsValidApplication
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            ' Vider le répertoire de travail
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Sauvegarder Reférénce - Modules
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Tache commune d'initialisation de la classe           
            My.Component.PreInit.CommonTasks()

            ' Sauvegarder param user
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Tache finale de l'initialisation de la classe
            My.Component.PreInit.FinalTasks(userParameters)


        Catch ExceptionWindowsApplication As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown with a bare
            ' Throw, keeping its original error number and stack rather than being wrapped a
            ' second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' On relance une WindowsApplicationException
            Throw
        Catch ErrorException As System.Exception
            ' Création d'un exception utilisable par le client
            Dim newEx As WindowsApplicationException

            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, which keeps the original cause available to the client.
            newEx = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ErrorException)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6304_PreInit_Error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            ' On relance une erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw newEx

        End Try

        ' Reached only when every step succeeded; the base class then decides the final
        ' ReadyState.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function


    ''' <summary>
    ''' Copies one database file from SourceFilePath into the working folder emptied by PreInit and
    ''' opens the copy in Access as the current database.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Declared outside the Try so the Finally block can clear both references on every exit
        ' path.
        Dim aioFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim aioFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Dim ResultRS As AssignedUnit.ReadyState
            ' Initialisation de l'AU
            ResultRS = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' CommonTasks receives the unit's resources; a non-Ok result skips the copy and the
            ' database open entirely.
            If ResultRS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return ResultRS
            End If

            ' Créer le répertoire de travail 
            aioFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from the source path to the working folder, so the user always works
            ' on a copy and never on the source file.
            aioFolderInfos.SourceFolder = Paths.SourceFilePath
            aioFolderInfos.DestinationFolder = Paths.WorkingFolder

            ' Créer le  Fichier de travail 
            aioFileInfos = _
                New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
                     My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                     My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            ' Only one file pair is registered, built from the resource keys File_SourceName_1 and
            ' File_DestinationName_1; the same destination key is used later to locate the copy
            ' through Paths.Item.
            aioFolderInfos.FileInfosList.Add(aioFileInfos)

            ' Copier les fichiers
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(aioFolderInfos, False)

            ' Ouverture base
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            ' Tache finale de l'initialisation de la classe
            My.Component.Init.FinalTasks()

        Catch ExceptionWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' On relance une WindowsApplicationException
            Throw
        Catch ErrorException As System.Exception
            ' Création d'un exception utilisable par le client
            Dim newEx As WindowsApplicationException

            newEx = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ErrorException)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6304_Init_Error
            Diagnostics.Trace.TraceError(String.Concat("Error : ", newEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' On relance une erreur
            Throw newEx
        Finally
            ' Both locals are cleared whether Init returns, fails or throws.
            aioFileInfos = Nothing
            aioFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Opens the exercise form in design view and records the baseline that PreTest checks against,
    ''' so it must run after Init has opened the database and before PreTest.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim aioControls As MsAccess.Control = Nothing
        Dim aioForm As MsAccess.Form = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim ResultRS As AssignedUnit.ReadyState
            Dim i As Integer

            ' If CommonTasks fails, no form is opened and no snapshot is taken, which leaves
            ' initFieldTable and InitControlForm as they were.
            ResultRS = My.Component.InitComplete.CommonTasks()
            If ResultRS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ResultRS
            End If

            ' Afficher la form en mode création
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(MsAccess.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            ' Both SelectObject and OpenForm use the form name from the Var_Form resource. The
            ' view argument is acDesign, and the data mode and window mode come from the form's
            ' own properties and a normal window.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), MsAccess.AcFormView.acDesign, , , MsAccess.AcFormOpenDataMode.acFormPropertySettings, MsAccess.AcWindowMode.acWindowNormal, )

            ' Obtenir la liste de champs de la table 6304 avant toute manipulation 
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)
            ' Obtenir la liste des controls de la form 6304 avant toute manipulation
            aioForm = My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            ' Walks the controls from index 0 to Count - 1; a form with no controls leaves the
            ' list unchanged. Entries are appended to whatever InitControlForm already holds.
            For i = 0 To aioForm.Controls.Count - 1 Step 1
                aioControls = aioForm.Controls.Item(i)
                InitControlForm.Add(New String() {aioControls.Name, aioControls.GetType.Name})
            Next i

            ' FinalTasks runs only after both snapshots exist, and its non-Ok state is returned
            ' like that of CommonTasks.
            ResultRS = My.Component.InitComplete.FinalTasks()
            If ResultRS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ResultRS
            End If
        Catch ExceptionWindowsApplication As WindowsApplicationException
            ' On relance une WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            ' The trace is closed before rethrowing here, in the same way as the other phases.
            Throw
        Catch ErrorException As System.Exception
            ' Création d'un exception utilisable par le client
            Dim newEx As WindowsApplicationException

            newEx = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ErrorException)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6304_InitComplete_Error
            Diagnostics.Trace.TraceError(String.Concat("Error : ", newEx.ToString))

            ' On relance une erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx

        Finally
            ' Both COM references are dropped in Finally, so they are cleared on the early returns
            ' as well.
            aioForm = Nothing
            aioControls = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a chain of environment checks before the test, in a fixed order; the first non-Ok
    ''' ReadyState is returned and the later checks do not run.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim ReadyState As AssignedUnit.ReadyState

            ' Common checks come first. Access is then brought to the foreground before the
            ' database and object checks, which depend on the application state.
            ReadyState = My.Component.PreTest.CommonTasks()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' ACTIVER ACCESS
            My.Component.ApplicationManager.Activate()

            ' Confirms that the working copy opened by Init, found through the
            ' File_DestinationName_1 key, is still the open database.
            ReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' La table 6304 n'existe pas
            ReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Existence is checked for the table and then for the form before checking whether the
            ' form is open and active. A missing object therefore stops the chain before the later
            ' checks can run on it.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' La form 6304 n'existe pas
            ReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' La form n'est pas ouverte 
            ReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' La form est en mode ouvfert edition (mode UI)
            ReadyState = My.Component.PreTest.IsInEditMode(False)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' La form est en mode huitre table 
            ReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            ' IsValidMode is applied to the form and then to the table, each with its own object
            ' type.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' La table est en mode huitre table 
            ReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Detecter si la form originelle a été ecrasée par l'utilisateur
            ReadyState = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SourceForm"))
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Détecter si la liste des champs de la table 6304 n'a pas été modifiée avant toute manip 
            ReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Détecter si la liste des control de la form 6304 n'a pas été modifiée avant toute manip 
            ReadyState = My.Component.PreTest.ControlFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), InitControlForm)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' FinalTasks runs only when every earlier check returned Ok.
            ReadyState = My.Component.PreTest.FinalTasks()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch ExceptionWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            ' On relance une WindowsApplicationException
            Throw
        Catch ErrorException As System.Exception
            ' Création d'un exception utilisable par le client
            Dim newEx As WindowsApplicationException

            newEx = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ErrorException)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6304_PreTest_Error
            Diagnostics.Trace.TraceError(String.Concat("Error : ", newEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            ' On relance une erreur
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' When every check passes, the base implementation supplies the returned state.
        Return MyBase.PreTest
    End Function


    ''' <summary>
    ''' 1. Verifier si un control est activé dans la form 6304
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' The result is replaced with a fresh Result before anything else, so the caller never
        ' sees data from an earlier run, even when an exception is thrown.
        Dim aioForm As MsAccess.Form = Nothing
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            Dim i As Integer
            aioForm = My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            ' Each control is cast to an Access TextBox to read Enabled. The first enabled control
            ' ends the test with the Html_Response_A message. Score is not set on that path, and
            ' the ReadyState is still Ok because the test itself completed.
            For i = 0 To aioForm.Controls.Count - 1 Step 1
                ' Vérifier si le controle n'est pas activé 
                If CType(aioForm.Controls.Item(i), MsAccess.TextBox).Enabled Then

                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If
            Next i

            ' Reached only when no control was enabled, including the case of a form with zero
            ' controls, which therefore also scores 100 with the well-done message.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone


        Catch ExceptionWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            ' On relance une WindowsApplicationException
            Throw
        Catch ErrorException As System.Exception
            ' Création d'un exception utilisable par le client
            Dim newEx As WindowsApplicationException

            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ErrorException)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6304_Test_Error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            ' On relance une erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            ' The form reference is cleared on the early return inside the loop as well as on
            ' normal completion.
            aioForm = Nothing
        End Try

        ' Test returns its own Ok state instead of calling the base Test.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' 1. Si l'utilisateur a modifié les objets accessoires de l'AU (paths, fichiers, documents, ...)
    ''' on rétablit ces objets et ensuite ou en parallèle on s'occupera des objets applicatifs de l'AU
    ''' traités en 02. et suivants
    '''  
    ''' ON RESTAURE LA FORM DE BASE (DESIGN ET DATA)
    ''' ON S'ASSURE QUE l'UTILISATEUR N'A PAS MODIFIE LA TABLE INIT.
    ''' ON FERME LA FORM DONC ON LA DESTROY
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Cleans up after the test: restores the database parameters, closes the working file and
        ' then the other files, restores the user's references and modules, and clears the working
        ' folder. The order matters because the working file has to be closed before the other
        ' files.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim ReadyState As AssignedUnit.ReadyState
            ReadyState = My.Component.TestComplete.CommonTasks()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing every file in the working
                ' folder. If that close fails its state is returned, otherwise the original None
                ' is returned. Any other non-Ok state is returned with no cleanup.
                If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseReadyState As AssignedUnit.ReadyState
                    CloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If CloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Traitement 2.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' Il faut fermer le fichier 6304 Avant.
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)
            ' Il faut fermer les autres fichiers(SYS, Access exe, etc..) 
            ReadyState = My.Component.TestComplete.CloseOtherFiles()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' RESTAURER L'ENV UTILISATEUR( REFERENCE & MODULES ) 
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Par precudence on vire tous le contenu du répertoire Jalralor Exercices 
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' FINAL TASKS
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ExceptionWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            ' On relance une WindowsApplicationException
            Throw
        Catch ErrorException As System.Exception
            ' Création d'un exception utilisable par le client
            Dim newEx As WindowsApplicationException

            newEx = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ErrorException)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6304_TestComplete_Error
            Diagnostics.Trace.TraceError(String.Concat("Error : ", newEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            ' On relance une erreur
            Throw newEx


        End Try

        ' On success the base TestComplete supplies the returned state, like the other lifecycle
        ' phases apart from Test.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

End Class
