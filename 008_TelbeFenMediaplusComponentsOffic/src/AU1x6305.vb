Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common.Exceptions
Imports TelbeFen
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component
Imports Microsoft.Office.Interop.Access
Imports i18n = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources

''' <summary>
''' Practice unit run in phase order PreInit, Init, InitComplete, PreTest, TestComplete. It works on
''' a copy of the template database, snapshots a table's fields and a form's controls before the
''' learner acts, compares against that snapshot in PreTest and restores the saved user settings in
''' TestComplete.
''' </summary>
Friend Class AU1x6305
    Inherits AssignedUnitModel

    Private userParameters As New UserParameters
    Private commonTools As New Tools.Common
    Private dialogbox As New DialogBox
    ''' <summary>
    ''' Field snapshot taken in InitComplete and read by FieldTableOK in PreTest. It stays empty if
    ''' InitComplete returns before reaching getFields.
    ''' </summary>
    Private initFieldTable As MyListOfString = New MyListOfString
    ''' <summary>
    ''' One entry per form control, in Controls index order, as a two-element array: control name,
    ''' then the runtime type name from GetType.
    ''' </summary>
    Private initControlForm As List(Of String()) = New List(Of String())

    ''' <summary>
    ''' Get the Guid identifier of the assigned unit
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the Path component.
    ''' </summary>
    ''' <value>The Path component.</value>
    ''' <remarks></remarks>
    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Pre traitement, avant lancement de l'unité de trav
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Order matters: registry values are saved into userParameters before CommonTasks and
        ' FinalTasks change them, so TestComplete can restore the originals.
        Try
            'init resources
            Dim reply As ReadyState = My.Component.PreInit.initAU(Resources)
            ' A ReadyState of 1 means carry on. Any other value is handed back unchanged and ends
            ' the phase, so the base PreInit is not reached.
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return reply
            End If

            'Check if Access is actived
            reply = My.Component.PreInit.IsValidApplication
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return reply
            End If

            'Empty the working folder from old files
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            'Save all registry values in a class
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'add coomon task
            My.Component.PreInit.CommonTasks()

            'all registry values are saved as soon as we changed it.
            My.Component.PreInit.SaveParamUser(userParameters)

            'modify regisrty parameters before opening Access
            'for avoid bug with  reference broken
            My.Component.PreInit.FinalTasks(userParameters)

        Catch myex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown as is so its error number survives. Only
            ' other exceptions are wrapped below with this unit's own number.
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x6305_PreInit_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base phase runs only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfos As FileInfos
        Dim folderFileInfos As FolderInfos
        Try
            'add coomon task
            Dim reply As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return reply
            End If

            'Copy template and rename it.
            folderFileInfos = New FolderInfos
            folderFileInfos.SourceFolder = Paths.SourceFilePath
            folderFileInfos.DestinationFolder = Paths.WorkingFolder
            ' The source and destination names come from resources. The destination key must stay
            ' the same as the one used with Paths.Item below.
            fileInfos = New FileInfos(i18n.AuResources.GetStringValue("File_SourceName_1"), i18n.AuResources.GetStringValue("File_DestinationName_1"))
            folderFileInfos.FileInfosList.Add(fileInfos)
            ' Runs after PreInit has emptied the working folder, so the copy starts from a clean
            ' folder.
            FileSystem.FileCopy(folderFileInfos, False)
            ' Opens the working copy non-exclusively with no password.
            ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            'add coomon final task
            My.Component.Init.FinalTasks()

        Catch myex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x6305_Init_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myex
        Finally
            ' Cleared on every exit, including early returns and thrown exceptions.
            fileInfos = Nothing
            folderFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Finalisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState
        Dim objForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim ctlControl As Microsoft.Office.Interop.Access.Control = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'add coomon task
            Dim reply As ReadyState = My.Component.InitComplete.CommonTasks()
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return reply
            End If

            'Open the application frmPrincipal with design option
            ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, i18n.AuResources.GetStringValue("Var_Form"), True)
            ApplicationManager.Application.DoCmd.OpenForm(i18n.AuResources.GetStringValue("Var_Form"), AcFormView.acDesign)

            'Get Fields of source table
            initFieldTable = commonTools.getFields(i18n.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            objForm = ApplicationManager.Application.Forms.Item(i18n.AuResources.GetStringValue("Var_Form"))

            ' A form with no controls leaves the snapshot empty.
            For iIndex As Integer = 0 To objForm.Controls.Count - 1
                ctlControl = objForm.Controls.Item(iIndex)
                initControlForm.Add(New String() {ctlControl.Name, ctlControl.GetType.Name})
            Next iIndex

            'add coomon final task
            reply = My.Component.InitComplete.FinalTasks()
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return reply
            End If
        Catch myex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x6305_InitComplete_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myex
        Finally
            ' Drops the references to the Access form and control objects on every exit path.
            objForm = Nothing
            ctlControl = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#If Config <> "NoTest" Then
    ''' <summary>
    ''' Pre traitement, avant lancement du test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        ' PreTest is compiled only when Config is not "NoTest".
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' Checks run in a fixed order and stop at the first failure. Each later check assumes the
        ' earlier ones passed, for example the form existing before its open state is tested.
        Try
            'add coomon task
            Dim reply As ReadyState = My.Component.PreTest.CommonTasks()
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If

            'Activate userform
            ApplicationManager.Activate()

            ''Check if the database is opened
            reply = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If

            'On vérifie l'existance des objets initialement crées
            'test de l'existance de la table
            reply = My.Component.PreTest.isObjectExist(i18n.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If

            'test de l'existance de la form
            reply = My.Component.PreTest.isObjectExist(i18n.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If

            'On vérifie l'ouverture des objets ayants été ouverts : Table et requêtes doivent être fermés, seule la form doit être ouverte.
            'test que la form est ouverte
            reply = My.Component.PreTest.isObjectOpened(i18n.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If

            'On vérifie que l'objet seul ayant été ouvert lors de l'application AU soit bien activé : Seule la form doit être activée
            'test que la form est activée
            reply = My.Component.PreTest.isObjectActivated(i18n.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If

            'On vérifie si la base est en mode édition
            'We check if the database is in edit mode
            reply = My.Component.PreTest.IsInEditMode(False)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If

            'On vérifie que les objets ont bien été ouverts en mode Design
            'Test Design View
            reply = My.Component.PreTest.IsValidMode(i18n.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If
            reply = My.Component.PreTest.IsValidMode(i18n.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If

            'On vérifie que les objets ouverts on bien été dupliqué : soit leur nom et le type Form ou Report.
            'Test Source
            'test des noms + types de form et report
            reply = My.Component.PreTest.SourceFormOK(i18n.AuResources.GetStringValue("Var_Form"), i18n.AuResources.GetStringValue("Var_SourceForm"))
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If

            'On vérifie que les champs de la table source sont conservés et que les nouveaux champs crées lors de l'application de l'AU soient les bons.
            'Test sources
            'teste des noms + types de champs de la table
            reply = My.Component.PreTest.FieldTableOK(i18n.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If

            ' Compares the current form controls with the name and type pairs recorded in
            ' InitComplete.
            reply = My.Component.PreTest.ControlFormOK(i18n.AuResources.GetStringValue("Var_Form"), initControlForm)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If

            'add coomon task
            reply = My.Component.PreTest.FinalTasks()
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return reply
            End If
        Catch myex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x6305_PreTest_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End If

    ''' <summary>
    ''' Affichage de la boite de dialogue de fin de test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'add coomon task
            Dim reply As ReadyState = My.Component.TestComplete.CommonTasks()

            ' When the common task result is not 1, a value of 0 still closes the files in the
            ' working folder before returning. Any other value returns at once.
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If reply.ReadyState = ReadyState.EnuReadyState.None Then
                   Dim closeResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                   If closeResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                      Return closeResult
                   End If
               End If
               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Return reply
           End If

            'restore paramdatabase and close  file
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' Database settings are restored while the working file is still open. The file is
            ' closed only afterwards.
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' If this fails, RestoreParamUser and the folder cleanup below are skipped.
            reply = My.Component.TestComplete.CloseOtherFiles()
            'autoclose result from  listbox or template file
           If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return reply
            End If

           'restore paramuser
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'close other file in the jalralor folder
           reply = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
           If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return reply
            End If

            'final task create in working,orcle Access automation has benn closed,or could lost document
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch myex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x6305_TestComplete_Error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' One fixed number per phase, set on the wrapped exception so a logged failure shows which
    ''' phase raised it.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6305_PreInit_Error = 44507035
        AU1x6305_Init_Error = 44507036
        AU1x6305_InitComplete_Error = 44507037
        AU1x6305_PreTest_Error = 44507038
        AU1x6305_Test_Error = 44507039
        AU1x6305_TestComplete_Error = 44507040
    End Enum


End Class
