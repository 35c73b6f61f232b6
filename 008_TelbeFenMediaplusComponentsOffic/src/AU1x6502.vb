' Runs one assigned unit through its lifecycle phases against Microsoft Access: it copies a
' database into an emptied working folder and opens it, opens the clients report in layout view,
' grades whether that report has been put into print preview, and then restores settings and
' closes the files. Each phase override wraps its work in DebutTrace and FinTrace. It stops at the
' first helper whose ReadyState is not Ok and returns that state unchanged, and otherwise returns
' the base-class result. The fields carry state between phases: userParameters is filled in
' PreInit and read back in TestComplete, initFieldTable is filled in InitComplete and checked in
' PreTest, and the working folder emptied in PreInit is filled in Init and closed in TestComplete.
' Exceptions other than WindowsApplicationException are wrapped in one that carries the phase's
' error number and are logged with Trace.TraceError, while WindowsApplicationException passes
' through untouched.
#Region " Import "
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.Common
#End Region

''' <summary>
''' Description de la classe : affichage de l'état des clients en aperçu avant impression
''' </summary>
''' <remarks></remarks>
Friend Class AU1x6502
    Inherits AssignedUnitModel

#Region " Déclaration des variables de mémoire "
    '-------------------------------------------
    'Regroupement des variables privées globales
    '-------------------------------------------

    ''' <summary>
    ''' Description of the private member : recuperation of the user parameters
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As New AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Description of the private member : instance object module de tools manip
    ''' </summary>
    ''' <remarks></remarks>
    Private commonTools As New AssignedUnits.Tools.Common

    ''' <summary>
    ''' Description of the private member : instance object module de boite de dialog
    ''' </summary>
    ''' <remarks></remarks>
    Private dialogbox As New AssignedUnits.Tools.DialogBox

    ''' <summary>
    ''' Description of the private member :variable locale pour initialisation de la table des champs attendu 
    ''' </summary>
    ''' <remarks></remarks>
    Private initFieldTable As New AssignedUnits.Tools.MyListOfString

    ''' <summary>
    ''' Gives action unique identifier
    ''' </summary>        
    ''' <value>The unique identifier</value>        
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Liste des chemins utilisés dans l'unité affectée
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            ' The base field pioPaths is read through the Access-specific Paths type, so
            ' WorkingFolder, SourceFilePath and the string-keyed default property used with
            ' "File_DestinationName_1" are available. CType throws InvalidCastException if the
            ' base field holds an object of another type. Inside a phase, that exception is
            ' wrapped with the phase's error number.
            Return CType(MyBase.pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            ' The setter writes to the base field pioPaths, so reads through this property and
            ' reads through the base class see the same stored value.
            MyBase.pioPaths = value
        End Set
    End Property

#End Region
#Region " Déclaration des énumérations "

    ''' <summary>
    ''' Enumération des exceptions à lever
    ''' </summary>                
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' There is one error number per phase. A phase's catch block puts its number on the
        ''' WindowsApplicationException it creates around an unexpected exception, so a logged
        ''' number tells which phase failed. The numbers run consecutively from PreInit to
        ''' TestComplete.
        ''' </summary>
        AU1x6502_PreInit_Error = 44507195
        AU1x6502_Init_Error = 44507196
        AU1x6502_InitComplete_Error = 44507197
        AU1x6502_PreTest_Error = 44507198
        AU1x6502_Test_Error = 44507199
        AU1x6502_TestComplete_Error = 44507200
    End Enum

#End Region
#Region " FUNCTIONS & SUBS "

#Region " PUBLIC "
#Region "PreInit"
    ''' <summary>
    ''' PreInit task
    ''' </summary>      
    ''' <returns>Operation status</returns>        
    Public Overrides Function PreInit() As ReadyState
        ' Every return and throw below first calls FinTrace with the same method name, so each
        ' DebutTrace entry is closed however PreInit ends.
        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            '--------------------------------------------------------------------------
            'Initialisation : Ressources, Propriétés ...
            '--------------------------------------------------------------------------            
            Dim rValue As ReadyState = My.Component.PreInit.initAU(Resources)
            ' initAU runs first, on the resources. If its state is not Ok, that state goes back to
            ' the caller as is, and none of the folder, registry or user-parameter work below is
            ' done.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rValue
            End If

            'test si l'application courante est compatible avec l'unité affectée
            rValue = My.Component.PreInit.IsValidApplication()
            ' The application compatibility check is the second gate. Passing it leads into
            ' emptying the working folder, saving registry values and user parameters into
            ' userParameters, and running the common and final tasks. TestComplete later passes
            ' that same userParameters object to RestoreParamDatabase and RestoreParamUser.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rValue
            End If


            '--------------------------------------------------------------------------
            'Vidage du dossier "working" 
            '--------------------------------------------------------------------------
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            '--------------------------------------------------------------------------
            'sauvegarde de certains paramétres de microsoft office ACCESS 
            '--------------------------------------------------------------------------
            Call My.Component.PreInit.SaveRegistryValues(userParameters)

            '--------------------------------------------------------------------------
            'tache commune à toutes les Au
            '--------------------------------------------------------------------------
            Call My.Component.PreInit.CommonTasks()

            '--------------------------------------------------------------------------
            'Sauvegarde des parametres utilisateurs
            '--------------------------------------------------------------------------
            Call My.Component.PreInit.SaveParamUser(userParameters)

            '--------------------------------------------------------------------------
            'actions spécifique à cette AU
            '--------------------------------------------------------------------------
            Call My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException from a helper is rethrown with a bare Throw. This
            ' keeps its stack trace and any error number already set on it, rather than replacing
            ' them with this phase's number.
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged AU1x6502_PreInit_Error. It is logged with Trace.TraceError before being
            ' thrown, so the log entry exists whatever the caller does with the exception.
            Dim caughtException As WindowsApplicationException
            caughtException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            caughtException.ErrorNumber = enuExceptionNumber.AU1x6502_PreInit_Error
            Trace.TraceError("Error : " + caughtException.ToString)
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw caughtException
        End Try
        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded. The state returned is the base PreInit
        ' result, not the Ok values from the helpers.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Init task
    ''' </summary> 
    ''' <returns>Operation status</returns>              
    Public Overrides Function Init() As ReadyState
        ' Init works in the working folder that PreInit emptied. As in every phase, DebutTrace is
        ' paired with FinTrace on each exit.
        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' myfile and folder are declared outside the Try so the Finally block can reach them.
        ' Finally also runs on the early Return below, when both are still Nothing.
        Dim myfile As FileInfos
        Dim folder As FolderInfos
        Try
            '--------------------------------------------------------------------------
            'tache commune à toutes les Au
            '--------------------------------------------------------------------------
            Dim rValue As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' If the shared init tasks are not Ok, the file copy and the database opening are both
            ' skipped and that state is returned.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return rValue
            End If

            '--------------------------------------------------------------------------
            'déclaration objet folders et copie des fichiers sources
            '--------------------------------------------------------------------------
            folder = New FolderInfos()
            ' The copy goes from the source path into the working folder. The database opened
            ' afterwards is the one located through the File_DestinationName_1 key.
            folder.SourceFolder = Paths.SourceFilePath
            folder.DestinationFolder = Paths.WorkingFolder

            ' Both file names come from the unit's resources. The destination key,
            ' File_DestinationName_1, is the same key later passed to Paths to open, check and
            ' close the database, so renaming it in one place alone breaks those later steps.
            myfile = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folder.FileInfosList.Add(myfile)
            ' The copy must finish before OpenCurrentDatabase runs on the next step, because that
            ' call opens the path stored under File_DestinationName_1. A copy failure that is not
            ' a WindowsApplicationException is wrapped with AU1x6502_Init_Error.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folder, False)

            '--------------------------------------------------------------------------
            'ouverture de la base qui sera utilisée par l'application ACCESS
            '--------------------------------------------------------------------------
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))

            '--------------------------------------------------------------------------
            'tache commune à toutes les Au
            '--------------------------------------------------------------------------
            Call My.Component.Init.FinalTasks()

      
        Catch ex As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim caughtException As WindowsApplicationException
            caughtException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            caughtException.ErrorNumber = enuExceptionNumber.AU1x6502_Init_Error
            Trace.TraceError("Error : " & caughtException.ToString)
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw caughtException
        Finally
            ' Clearing the locals only drops this method's references. It runs on success, on the
            ' early return and after either catch block.
            myfile = Nothing
            folder = Nothing
        End Try

        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' On success, the base Init result is returned.
        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' InitComplete task
    ''' </summary>     
    ''' <returns>Operation status</returns>              
    Public Overrides Function InitComplete() As ReadyState
        ' InitComplete prepares the scene the learner works on and records the table's field names
        ' for PreTest.
        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            '--------------------------------------------------------------------------
            'tache commune à toutes les Au
            '--------------------------------------------------------------------------
            Dim rValue As ReadyState = My.Component.InitComplete.CommonTasks()
            ' When the shared tasks are not Ok, the report is neither selected nor opened, and
            ' initFieldTable keeps the instance created with the field. PreTest's FieldTableOK
            ' later compares against whatever this list then holds.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rValue
            End If

            '--------------------------------------------------------------------------
            'selection de l'objet report et demarage des ses sources.
            '--------------------------------------------------------------------------
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"), True)

            '--- recuperation des champs de la table clients
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AssignedUnits.Tools.Common.paramField.name, True)

            '--- ouverture de l'etat clients
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"), Microsoft.Office.Interop.Access.AcView.acViewLayout)

            '--------------------------------------------------------------------------
            'tache commune à toutes les Au
            '--------------------------------------------------------------------------
            rValue = My.Component.InitComplete.FinalTasks()
            ' Between the two gates, three steps run. The report named by var_reportClients_Name
            ' is selected, the field names of the table named by var_tableClients_Name are stored
            ' in initFieldTable, and the report is opened in layout view. Test only gives a score
            ' of 100 once the report has been moved from this view into print preview. Here the
            ' FinalTasks state is checked, and a non-Ok state is returned.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rValue
            End If

        Catch ex As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim caughtException As WindowsApplicationException
            ' This message uses the same wording as Init's, so the error number
            ' AU1x6502_InitComplete_Error is what identifies this phase in the log.
            caughtException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            caughtException.ErrorNumber = enuExceptionNumber.AU1x6502_InitComplete_Error
            Trace.TraceError("Error : " + caughtException.ToString)
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw caughtException
        End Try

        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Reached only after both gates return Ok; the base InitComplete result is returned.
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' PreTest task
    ''' </summary>        
    ''' <returns>Operation status</returns>             
    Public Overrides Function PreTest() As ReadyState
        ' PreTest runs a fixed chain of checks on the Access state. The first check that is not Ok
        ' is returned and the rest do not run, so the order decides which problem is reported when
        ' several are present at once.
        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The shared pre-test tasks run before Access is brought to the front with Activate.
            Dim rValue As ReadyState = My.Component.PreTest.CommonTasks()
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If

            '--- Activation de l'application ACCESS
            My.Component.ApplicationManager.Activate()


            '--- verif si la base ciblé pas l'AU  est bien ouverte
            rValue = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' Checks that the database opened in Init is still open, locating it through the
            ' File_DestinationName_1 entry and passing the whole Paths object along with that
            ' path.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If

            '--- verif si objet existe
            rValue = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The clients table must exist before any report check. The field, record-count and
            ' report-source checks further down all read this table by the same resource name.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If
            ' The report's existence is checked before its open and activation checks, so a
            ' missing report is reported as missing rather than as closed.
            rValue = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If


            '--- verif si objet Open
            rValue = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            ' The report has to be open here, as InitComplete left it. Test later looks at this
            ' same report's view.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If


            '--- verif  activation de objet
            rValue = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            ' The report must also be the activated object before the mode and table checks run.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If

            '--- verif si on est en EditMode off
            rValue = My.Component.PreTest.IsInEditMode(False)
            ' IsInEditMode is called with False; a state that is not Ok stops the chain here,
            ' before the table and report modes are examined.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If

            '--- verif si on est en odbcmode (ou pas)
            rValue = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' IsValidMode runs once for the table with acTable and, just below, once for the
            ' report with acReport, each reading its name from resources.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If

            rValue = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If
            '--- tester si les champs de la table clients est est ok
            rValue = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            ' Compares the table's current fields with the names InitComplete stored in
            ' initFieldTable. This check therefore depends on InitComplete having reached its
            ' field step in the same instance.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If

            '--- verif du nombre d'enregistrement (Count)
            rValue = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), 51)
            ' The literal 51 is passed to CountRecord along with the table name. A state that is
            ' not Ok stops the chain before the report source check.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If

            '--- verif si la Source de lobjet report existe
            rValue = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            ' Checks the report against the table name, with both names taken from resources.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If

            '--------------------------------------------------------------------------
            'tache commune à toutes les Au
            '--------------------------------------------------------------------------
            rValue = My.Component.PreTest.FinalTasks()
            ' Only when the final shared tasks also return Ok does PreTest fall through to the
            ' base PreTest.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rValue
            End If

        Catch ex As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim caughtException As WindowsApplicationException
            caughtException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            caughtException.ErrorNumber = enuExceptionNumber.AU1x6502_PreTest_Error
            Trace.TraceError("Error : " & caughtException.ToString)
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw caughtException
        End Try

        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest result is returned after every check has passed.
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Test task
    ''' </summary>  
    ''' <returns>Operation status</returns>      
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' result is replaced with a new Result before tracing or any check, so the caller's
        ' variable refers to this fresh object on every exit, including when an exception is
        ' thrown.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            '--- verif si l'etat clients est ouvert
            If CType(My.Component.ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name")), Integer) = 0 Then
                ' SysCmd with acSysCmdGetObjectState returns 0 when the report is not open. In
                ' that case the message is set to Html_Response_A, and Score is left as the new
                ' Result set it. The phase still returns an Ok ReadyState, because a failed
                ' exercise is reported through result, not as a phase error.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '--- verif si l'etat clients est en aperçu avant impression
            If My.Component.ApplicationManager.Application.Reports.Item((My.Component.Resources.AuResources.GetStringValue("var_reportClients_Name"))).CurrentView <> Microsoft.Office.Interop.Access.AcCurrentView.acCurViewPreview Then
                ' If the report is open but its CurrentView is not acCurViewPreview, the same
                ' Html_Response_A message and Ok state are returned. An example is the report
                ' still being in the layout view that InitComplete opened. Both failure exits
                ' trace the response key instead of "Ok".
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score 100 and the well-done message are reached only when the report is open and its
            ' current view is print preview.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim caughtException As WindowsApplicationException
            caughtException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            caughtException.ErrorNumber = enuExceptionNumber.AU1x6502_Test_Error
            Trace.TraceError("Error : " + caughtException.ToString)
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw caughtException
        End Try

        ' Tracing "Ok" here tells a passing run apart from the two Html_Response_A exits in the
        ' trace.
        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' TestComplete task
    ''' </summary>      
    ''' <returns>Operation status</returns>            
    Public Overrides Function TestComplete() As ReadyState
        ' TestComplete undoes the setup in a fixed order. It restores the database parameters,
        ' closes the working file, closes other files, restores the user parameters, then closes
        ' everything in the working folder and runs the final tasks.
        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim rValue As ReadyState = My.Component.TestComplete.CommonTasks()
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When the shared tasks return None rather than Ok, the files in the working
                ' folder are still closed before returning, and a failed close replaces None with
                ' the close state. Any other non-Ok state is returned without closing anything.
                If rValue.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeValue As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeValue
                    End If
                End If
                ' Returns the CommonTasks state, which on the None path is still None once the
                ' close above has succeeded.
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rValue
            End If

            '--------------------------------------------------------------------------
            'Tache locale à cette Au
            '--------------------------------------------------------------------------
            Call My.Component.TestComplete.RestoreParamDatabase(userParameters)

            '--------------------------------------------------------------------------
            'Fermeture du fichier de travail
            '--------------------------------------------------------------------------
            Call My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            '--------------------------------------------------------------------------
            'Tache locale à cette Au : Fermeture des autres Fichiers 
            '--------------------------------------------------------------------------
            rValue = My.Component.TestComplete.CloseOtherFiles()
            ' RestoreParamDatabase and CloseWorkingFile above are called without their results
            ' being inspected, whereas CloseOtherFiles is checked. A non-Ok state here returns
            ' before RestoreParamUser, so the user parameters saved in PreInit are not restored on
            ' that path.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rValue
            End If

            '--------------------------------------------------------------------------
            'Restauration des paramétres utlisateurs ayant été enregistré en début de phase
            '--------------------------------------------------------------------------
            Call My.Component.TestComplete.RestoreParamUser(userParameters)

            '--------------------------------------------------------------------------
            'Tache commune à toutes les Au
            '- fermeture des fichiers du dossier de travail
            '--------------------------------------------------------------------------
            rValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' The working folder is closed only after the user parameters are restored. finalTasks
            ' then receives the same folder.
            If rValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rValue
            End If
            '--------------------------------------------------------------------------
            'Tache commune à toutes les Au
            '--------------------------------------------------------------------------
            Call My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim caughtException As WindowsApplicationException
            ' Unexpected failures during cleanup are wrapped with AU1x6502_TestComplete_Error and
            ' logged before being thrown; any steps after the failing one do not run.
            caughtException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            caughtException.ErrorNumber = enuExceptionNumber.AU1x6502_TestComplete_Error
            Trace.TraceError("Error : " + caughtException.ToString)
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw caughtException
        End Try

        TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every cleanup step has run; the base TestComplete result is returned.
        Return MyBase.TestComplete
    End Function

#End Region
#End Region
#End Region
End Class
