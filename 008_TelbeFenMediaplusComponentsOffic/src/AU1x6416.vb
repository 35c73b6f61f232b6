''' <summary>
''' Runs one graded Microsoft Access exercise through the framework's lifecycle phases, in this
''' order: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit empties the working
''' folder and saves parameters into userParameters, which TestComplete later passes back to restore
''' them. Init copies the source file into the working folder and opens the copy in Access.
''' InitComplete opens the report in design view and stores the table's field names in
''' initFieldTable, which PreTest compares against. Test scores 100 only when the report's header
''' label has no leading space and a TextAlign of 2; every phase stops at the first non-Ok
''' ReadyState from a helper and wraps unexpected exceptions with a phase-specific error number.
''' </summary>
Friend Class AU1x6416
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' One error number per lifecycle phase, numbered consecutively. Each phase's generic catch
    ''' sets its own value on the WindowsApplicationException it builds, so the logged number shows
    ''' which phase failed. Exceptions that are already WindowsApplicationException are rethrown
    ''' unchanged and keep their own number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6416_PreInit_Error = 44507147
        AU1x6416_Init_Error = 44507148
        AU1x6416_InitComplete_Error = 44507149
        AU1x6416_PreTest_Error = 44507150
        AU1x6416_Test_Error = 44507151
        AU1x6416_TestComplete_Error = 44507152
    End Enum

#End Region

#Region "Attributes"

    ''' <summary>
    ''' Shared state across phases. PreInit fills this instance through SaveRegistryValues,
    ''' SaveParamUser and FinalTasks, and TestComplete reads it back through RestoreParamDatabase
    ''' and RestoreParamUser. Restoring therefore only works if the same object lives from PreInit
    ''' to TestComplete.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Helper used by PreInit to empty the working folder and by InitComplete to read the table's
    ''' field names.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Starts as an empty list. InitComplete replaces it with the field names of the Var_Table
    ''' table, and PreTest hands it to FieldTableOK. If PreTest runs without InitComplete having run
    ''' first, FieldTableOK receives this empty list.
    ''' </summary>
    Dim initFieldTable As New Tools.MyListOfString

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Declared Overloads with the Component.Paths type. Both the getter and the setter go straight
    ''' to pioPaths, so every working-folder and file lookup in the phases below reads that one
    ''' object.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Initializes the component from Resources and checks the application before changing anything
    ''' on disk. It then empties the working folder and saves the parameters. Each helper result is
    ''' checked in turn, and the first non-Ok result is returned as is.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            '****************************************************************************************************************
            '*                 APPELER LES MODULES STANDARD DE LIRE LES INFORMATIONS STANDARD DE L'UNITE ACTIVE             
            '**************************************************************************************************************** 
            'Initialiser le composant
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' Returns a failed result without calling MyBase.PreInit. FinTrace is called before
            ' every return so that each DebutTrace has its matching FinTrace.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            '****************************************************************************************************************
            '*                 APPELER LES MODULES STANDARD DE CONTROLER QUE L'UNITE EST SUR LA BONNE APPLICATION             
            '**************************************************************************************************************** 
            'Vérifier que l'application est une application ACCESS
            result = My.Component.PreInit.IsValidApplication
            ' A failed application check also returns before emptyTheFolder, so the working folder
            ' is left untouched when the application is not the expected one.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            '****************************************************************************************************************
            '*                       DEBUT DE L'ECRITURE DE VOTRE CODE POUR LA PRE-INITIALISATION                                                 
            '**************************************************************************************************************** 

            'Vider un dossier
            common.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarder les paramètres
            My.Component.PreInit.SaveRegistryValues(userParameters)
            ' These calls run after emptyTheFolder and SaveRegistryValues. SaveParamUser and
            ' FinalTasks receive the same userParameters instance, and TestComplete later restores
            ' from it. Their return values are not checked, so only an exception stops PreInit
            ' here.
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Already-wrapped errors are rethrown with a bare Throw, which keeps their stack and
            ' ErrorNumber. Only the trace is closed here.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the original exception as
            ' inner. It is then tagged with the PreInit error number and logged through
            ' Trace.TraceError before being thrown.
            Dim myDeveloppedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myDeveloppedException.ErrorNumber = enuExceptionNumber.AU1x6416_PreInit_Error

            Trace.TraceError("Error : " & myDeveloppedException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myDeveloppedException
        End Try

        'FIN DE L'INITALISATION - RETOURNER LE RESULTAT :
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok and nothing threw, so the base implementation
        ' decides the final PreInit state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Prepares the working copy of the exercise file. After the common tasks succeed, it copies
    ''' one file from the source folder to the working folder, opens the copy as the current Access
    ''' database, and then runs the final tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear them on every exit path.
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim filesInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Try

            '****************************************************************************************************************
            '*                 APPELER LES MODULES STANDARD DE PRE-INITIALISER L'APPLICATION             
            '**************************************************************************************************************** 
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            '****************************************************************************************************************
            '*                 DEBUT DE L'ECRITURE DE VOTRE CODE POUR L'INITIALISATION                
            '**************************************************************************************************************** 

            'Copier le fichier
            filesInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The copy reads from Paths.SourceFilePath and writes into Paths.WorkingFolder, which
            ' is the same folder PreInit emptied.
            filesInfos.SourceFolder = Paths.SourceFilePath
            filesInfos.DestinationFolder = Paths.WorkingFolder

            ' The source and destination file names come from the File_SourceName_1 and
            ' File_DestinationName_1 resource keys. The single FileInfos added to the list is the
            ' only file FileCopy handles.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            filesInfos.FileInfosList.Add(fileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(filesInfos, False)

            ' Opens the copied database through Paths.Item with the key File_DestinationName_1.
            ' PreTest and TestComplete look up the same key, so all three calls point at the same
            ' file.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            'Initialisation des paramètres de l'unité active
            My.Component.Init.FinalTasks()

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myDeveloppedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myDeveloppedException.ErrorNumber = enuExceptionNumber.AU1x6416_Init_Error

            Trace.TraceError("Error : " & myDeveloppedException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myDeveloppedException
        Finally
            ' Runs on success, on early return and on throw, dropping both file-description
            ' objects.
            fileInfos = Nothing
            filesInfos = Nothing
        End Try

        'FIN DE L'INITALISATION - RETOURNER LE RESULTAT :
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' After the common post-initialization tasks, this opens the exercise report and records the
    ''' table's fields for later comparison. The final tasks result is then checked like the first
    ''' one.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            '****************************************************************************************************************
            '*                 APPELER LES MODULES STANDARD DE POST-INITIALISER L'UNITE                                
            '**************************************************************************************************************** 
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

            '****************************************************************************************************************
            '*                  PARAMETRES DE LANCEMENT DE L'UNITE 
            '**************************************************************************************************************** 
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            ' Selects the Var_Report report and opens it in acViewDesign. The next step reads the
            ' field names of Var_Table into initFieldTable, and that list is the reference
            ' FieldTableOK uses in PreTest.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign)
            'Récupérer la liste des champs et l'enrgistrer dans une liste globalle de l'unité active
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            '****************************************************************************************************************
            '*                      FIN POST INITIALISATION DE L'UNITE                                
            '**************************************************************************************************************** 
            result = My.Component.InitComplete.FinalTasks()
            ' A non-Ok FinalTasks result is returned directly, skipping MyBase.InitComplete, just
            ' as a failed CommonTasks is.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myDeveloppedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myDeveloppedException.ErrorNumber = enuExceptionNumber.AU1x6416_InitComplete_Error

            Trace.TraceError("Error : " & myDeveloppedException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myDeveloppedException
        End Try

        'FIN DE L'INITALISATION - RETOURNER LE RESULTAT :
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks on the opened database and returns the first one that is not
    ''' Ok. The order matters: existence checks come before the open, activated, mode and content
    ''' checks that rely on those objects.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            '****************************************************************************************************************
            '*                 APPELER LES MODULES STANDARD POUR EFFECTUER LES TESTS DE PRE-TEST DE L'UNITE            
            '**************************************************************************************************************** 
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            ' When CommonTasks fails, the Access window is never activated and none of the
            ' database checks run.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Activer l'application dans la fenêtre de Windows
            My.Component.ApplicationManager.Activate()

            '****************************************************************************************************************
            '*                 VERIFIE QUE LA BASE DE DONNEES STANDARD EST BIEN OUVERTE
            '**************************************************************************************************************** 
            result = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            ' Runs after ApplicationManager.Activate and confirms that the file opened in Init,
            ' found through the same File_DestinationName_1 key, is still the open database.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '****************************************************************************************************************
            '*                 VERIFIER QUE LES OBJETS STANDARD EST BIEN PRESENT
            '**************************************************************************************************************** 
            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The table is checked here and the report on the next call. Both must exist before
            ' the later checks use them by name.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '****************************************************************************************************************
            '*      VERIFIER QUE LES OBJETS SONT OUVERTS ET ACTIVE                   
            '**************************************************************************************************************** 
            result = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            ' Checks that the report is opened and then that it is activated. Both use the
            ' Var_Report name that InitComplete opened in design view.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '****************************************************************************************************************
            '*       VERIFIER QUE LES OBJETS NE SONT PAS EN MODE CONCEPTION                   
            '**************************************************************************************************************** 
            result = My.Component.PreTest.IsInEditMode(False)
            ' IsInEditMode is called with False. Like every check in this chain, any non-Ok result
            ' ends PreTest.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '****************************************************************************************************************
            '*                 VERIFIER QUE LES OBJETS SONT EN MODE DEMANDE PAR L'UNITE ACTIVE                 
            '**************************************************************************************************************** 
            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' IsValidMode runs for the table and then for the report, each with its own object
            ' type.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '****************************************************************************************************************
            '*                 VERIFIER QUE LES OBJETS STANDARD SONT IDENTIQUE A CEUX CONTENU DANS L'OBJET ACCESS                   
            '**************************************************************************************************************** 
            'Vérifier que la propriété propriétées des objets sont OK
            result = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            ' Checks the report against the table, using the Var_Report and Var_Table names from
            ' the resources.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Test sur le Label
            result = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acHeader)
            ' Test later reads the acHeader section and then the Var_LabelName control by name
            ' without checking either. This check and the next one make sure both exist before
            ' Test runs.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acHeader, My.Component.Resources.AuResources.GetStringValue("Var_LabelName"), Microsoft.Office.Interop.Access.AcControlType.acLabel)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Compares the header label's text with the Var_LabelText resource.
            result = My.Component.PreTest.TextLabelOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), 1, My.Component.Resources.AuResources.GetStringValue("Var_LabelName"), My.Component.Resources.AuResources.GetStringValue("Var_LabelText"))
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Verifier si les champs décris existent ou si ceux qui ne le doivent pas soientt présents
            result = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the table's current fields with the snapshot taken in InitComplete.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '****************************************************************************************************************
            '*                  FIN DU PRE-TEST                  
            '**************************************************************************************************************** 
            result = My.Component.PreTest.FinalTasks()
            ' Only a fully passing chain reaches MyBase.PreTest.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myDeveloppedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myDeveloppedException.ErrorNumber = enuExceptionNumber.AU1x6416_PreTest_Error

            Trace.TraceError("Error : " & myDeveloppedException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myDeveloppedException
        End Try

        'FIN DE L'INITALISATION - RETOURNER LE RESULTAT :
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the exercise by reading the report's header label. The grade goes into the ByRef
    ''' result: Score and Message. The returned ReadyState is Ok whether the answer is right or
    ''' wrong; only an exception signals a failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Set to Nothing before the Try so that the Finally block can clear them even if a lookup
        ' throws.
        Dim myLabel As Microsoft.Office.Interop.Access.Label = Nothing
        Dim myReport As Microsoft.Office.Interop.Access.Report = Nothing
        Dim mySection As Microsoft.Office.Interop.Access.Section = Nothing

        'Initialisation du résultat du test retourné par l'unité active
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' The caller's result is replaced with a new Result before any work, so it never carries a
        ' previous score or message.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            'Récupérer l'objet rapport
            myReport = My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("Var_Report"))

            'Récupérer la Section En-tête du Rapport
            mySection = myReport.Section(Microsoft.Office.Interop.Access.AcSection.acHeader)

            'Récupérer le CaptionLabel
            myLabel = mySection.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_LabelName"))


            'Verifier que le label ne démarre pas par un espace
            If myLabel.Caption.StartsWith(" ") Then
                ' This check wins over the TextAlign check. A caption of " Title" with TextAlign 1
                ' gets only Html_Response_A, and Score stays as the new Result left it.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verifier que la propriété TextAlign est sur 2
            If myLabel.TextAlign <> 2 Then
                ' Reached only when the caption has no leading space. For example, "Title" with
                ' TextAlign 1 gets Html_Response_B, while "Title" with TextAlign 2 goes on to full
                ' marks.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Mettre le résultats à 100%
            result.Score = 100
            ' Reached only when both checks pass. The message is then the common HtmlWellDone
            ' text.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myDeveloppedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myDeveloppedException.ErrorNumber = enuExceptionNumber.AU1x6416_Test_Error

            Trace.TraceError("Error : " & myDeveloppedException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myDeveloppedException
        Finally
            ' Drops the Access object references on every exit path, including the early grading
            ' returns.
            myReport = Nothing
            mySection = Nothing
            myLabel = Nothing
        End Try

        'FIN DE L'INITALISATION - RETOURNER LE RESULTAT :
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test returns a new Ok state directly and does not call
        ' MyBase.Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores what PreInit saved and closes the files the unit opened. When the common tasks fail
    ''' with None, it first closes the working-folder files before returning.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            '****************************************************************************************************************
            '*                 APPELER LES MODULES STANDARD ET COMMUN POUR LA POST INITIALISATION DE L'UNITE             
            '**************************************************************************************************************** 
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers the cleanup. If that close itself fails, its result
                ' is returned instead of the original one; any other non-Ok state is returned
                ' without cleanup.
                If result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            '****************************************************************************************************************
            '*                  RESTAURER LA CONFIGURATION                
            '**************************************************************************************************************** 
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' The order is: restore database parameters, close the copied file under
            ' File_DestinationName_1, then close any other files. A failed CloseOtherFiles returns
            ' before the user parameters are restored.
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)
            result = My.Component.TestComplete.CloseOtherFiles()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
            ' User parameters are restored from the same userParameters object PreInit filled.
            ' After that, every file in the working folder is closed, and a failure there returns
            ' before finalTasks.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
            ' finalTasks gets the working folder, and its return value is not checked.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myDeveloppedException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myDeveloppedException.ErrorNumber = enuExceptionNumber.AU1x6416_TestComplete_Error

            Trace.TraceError("Error : " & myDeveloppedException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myDeveloppedException
        End Try

        'FIN DE L'INITALISATION - RETOURNER LE RESULTAT :
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when no step returned early or threw; the base implementation then gives
        ' the final state.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
