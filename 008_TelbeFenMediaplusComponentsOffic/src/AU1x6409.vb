' Drives one exercise through its lifecycle phases against an Access database: PreInit clears the
' working folder and saves user settings, Init copies a source database there and opens it, and
' InitComplete opens the configured form in design view and records the table's field names.
' PreTest then runs a chain of state checks, Test inspects the form's combo box and label and
' writes a scored message into the result, and TestComplete restores settings and closes files.
' Each phase stops at the first helper that returns a non-Ok ReadyState and returns that state.
' Other exceptions are wrapped with a phase-specific error number, while
' WindowsApplicationException is rethrown unchanged. The phases share state through fields, so
' they must run in order on one instance: userParams links PreInit to TestComplete, and
' initFieldTable links InitComplete to PreTest.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component
Friend Class AU1x6409
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by the PreInit save calls and read back by the TestComplete restore calls, so
    ''' TestComplete has to run on the same instance that ran PreInit.
    ''' </summary>
    Dim userParams As New UserParameters
    ''' <summary>
    ''' Shared helper used to empty the working folder, read table field names and classify form
    ''' controls in countComboBox.
    ''' </summary>
    Dim commonTools As New Tools.Common
    Dim dialogTool As New DialogBox
    ''' <summary>
    ''' Starts empty. InitComplete replaces it with the field names of the Var_Table table, and
    ''' PreTest passes it to FieldTableOK. If PreTest runs without a prior InitComplete,
    ''' FieldTableOK receives this empty list.
    ''' </summary>
    Dim initFieldTable As New MyListOfString

    ''' <summary>
    ''' One error number per phase. It is stamped only on exceptions that a phase wraps itself; a
    ''' WindowsApplicationException that is already raised keeps its own number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6409_PreInit_Error = 44507111
        AU1x6409_Init_Error = 44507112
        AU1x6409_InitComplete_Error = 44507113
        AU1x6409_PreTest_Error = 44507114
        AU1x6409_Test_Error = 44507115
        AU1x6409_TestComplete_Error = 44507116
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths field. The phases use its WorkingFolder, its SourceFilePath
    ''' and its indexer keyed by "File_DestinationName_1".
    ''' </summary>
    Protected Overloads Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#Region "Overriden Methods"
    ''' -------------------------------------------------------------------------------
    ''' <summary>
    ''' Cette methode doit être tronquée (ie: Overrides Function PreInit() As jalralor.Mediaplus.V1.AssignedUnit.ReadyState) et contenir trois parties :
    ''' <list type="bullet">
    ''' <item>Partie Client : Tâches possibles avant la livraison de la fiche au client</item>
    ''' <item>Partie Serveur : Tâches obligatoire qui est réalisées sur le site de Mediaplus</item>
    ''' <item>Partie Archive : Tâches possibles avant la livraison de la fiche au client</item>
    ''' </list>
    ''' </summary>
    ''' <remarks>Exemple d'appel pour traitement
    ''' </remarks>
    ''' <returns>StateEnum</returns>
    ''' -------------------------------------------------------------------------------
    Overrides Function PreInit() As ReadyState
        ' Every exit below, whether an early return, a rethrow or the normal end, calls FinTrace
        ' with the same method name, so each start trace is paired with an end trace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim stateRslt As ReadyState
            ' Each check returns a ReadyState. Anything other than Ok is handed back to the caller
            ' unchanged, and the later steps do not run.
            stateRslt = My.Component.PreInit.initAU(Resources)

            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return stateRslt
            End If

            stateRslt = My.Component.PreInit.IsValidApplication()
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return stateRslt
            End If

            ' Empties the working folder before Init copies the database into it, so Init starts
            ' from a folder without leftovers from earlier runs.
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            ' None of the next four calls return a value that is checked here, so they can only
            ' stop the phase by throwing.
            My.Component.PreInit.SaveRegistryValues(userParams)

            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(userParams)
            My.Component.PreInit.FinalTasks(userParams)
        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the original as inner
            ' exception, then given the PreInit error number before it is logged and thrown.
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x6409_PreInit_Error
            Trace.TraceError("Error : " & appException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The helpers' Ok states are not returned. After a full run the caller gets the base class
        ' result.
        Return MyBase.PreInit
    End Function

    ''' -------------------------------------------------------------------------------
    ''' <summary>
    ''' Cette methode doit être tronquée (ie: Overrides Function Init() As jalralor.Mediaplus.V1.AssignedUnit.ReadyState) et contenir
    ''' les actions a effectuer lors de l'Init (Phase apres le preinit)
    ''' </summary>
    ''' <remarks>Exemple d'appel pour traitement
    ''' </remarks>
    ''' <returns>StateEnum</returns>
    ''' -------------------------------------------------------------------------------
    Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear them on every exit path.
        Dim copiedFile As FileInfos
        Dim copyFolder As FolderInfos

        Try
            Dim stateRslt As ReadyState
            stateRslt = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return stateRslt
            End If

            ' Describes a copy from the source folder into the working folder. It holds one file
            ' whose source and destination names come from resource keys.
            copyFolder = New FolderInfos

            copyFolder.SourceFolder = Paths.SourceFilePath
            copyFolder.DestinationFolder = Paths.WorkingFolder

            copiedFile = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            copyFolder.FileInfosList.Add(copiedFile)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(copyFolder, False)

            ' Opens the database at the path that Paths gives for the same key that named the
            ' copied file. PreTest and TestComplete use that key again to check for and close this
            ' database.
            applicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))
            '--
            My.Component.Init.FinalTasks()

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x6409_Init_Error
            Trace.TraceError("Error : " & appException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appException
        Finally
            ' Runs after success, after an early return or after an exception, so the references
            ' are always released.
            copiedFile = Nothing
            copyFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' -------------------------------------------------------------------------------
    ''' <summary>
    ''' Cette methode doit être tronquée (ie: Overrides Function InitComplete() As jalralor.Mediaplus.V1.AssignedUnit.ReadyState)
    ''' Elle apparait une seule fois et ne doit pas être reprise dans les sous unités d'acitivité
    ''' </summary>
    ''' <remarks>Exemple d'appel pour traitement
    ''' </remarks>
    ''' <returns>StateEnum</returns>
    ''' -------------------------------------------------------------------------------
    Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim stateRslt As ReadyState
            ' The form and table steps below only run when the common tasks report Ok.
            stateRslt = My.Component.InitComplete.CommonTasks()
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return stateRslt
            End If
            '=========================
            'Pour ouvrir une form
            '=========================
            applicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            applicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acDesign)

            ' Records the table's field names at this point, before the user works on the
            ' database, and stores them in the field that PreTest hands to FieldTableOK.
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' Unlike the final step of PreInit, this result is checked, and a non-Ok state is
            ' returned as it is.
            stateRslt = My.Component.InitComplete.FinalTasks()
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return stateRslt
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x6409_InitComplete_Error
            Trace.TraceError("Error : " & appException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' -------------------------------------------------------------------------------
    ''' <summary>
    ''' Cette methode doit être tronquée (ie: Overrides Function PreTest() As jalralor.Mediaplus.V1.AssignedUnit.ReadyState) et contenir
    ''' les actions a effectuer lors du pré_test (Avant l'exécution du Test()).
    ''' </summary>
    ''' <remarks>Exemple d'appel pour traitement
    ''' </remarks>
    ''' <returns>StateEnum</returns>
    ''' -------------------------------------------------------------------------------
    Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim stateRslt As ReadyState
            ' Checks run in dependency order: common tasks, then the database is open, then the
            ' table and form exist, then the form is open and active, then the edit mode, then the
            ' valid modes, then the form source, then the fields. The first failure ends the
            ' phase.
            stateRslt = My.Component.PreTest.CommonTasks()
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateRslt
            End If

            ' Activates the application before the open and active checks, which then look at its
            ' current state.
            applicationManager.Activate()
            stateRslt = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateRslt
            End If

            stateRslt = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateRslt
            End If

            stateRslt = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateRslt
            End If

            stateRslt = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateRslt
            End If

            stateRslt = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateRslt
            End If

            ' The False argument is the expected edit-mode state that the check compares against.
            stateRslt = My.Component.PreTest.IsInEditMode(False)
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateRslt
            End If

            stateRslt = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateRslt
            End If

            stateRslt = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateRslt
            End If

            stateRslt = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateRslt
            End If

            ' Uses the field list captured in InitComplete. The phase order therefore matters
            ' here.
            stateRslt = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateRslt
            End If


            stateRslt = My.Component.PreTest.FinalTasks()
            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateRslt
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x6409_PreTest_Error
            Trace.TraceError("Error : " & appException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' -------------------------------------------------------------------------------
    ''' <summary>
    ''' Cette methode doit être tronquée (ie: Overrides Function Test(ByRef result As jalralor.Mediaplus.V1.AssignedUnit.Result) As jalralor.Mediaplus.V1.AssignedUnit.ReadyState)
    ''' Toute Unité d'Activité doit avoir le let match entre ce fichier en pseudocode et votre fichier réel.
    ''' Elle est exécutée que lorsque le client lance le Test.
    ''' </summary>
    ''' <remarks>Exemple d'appel pour traitement
    '''         Si (Pseudocode est différent)
    '''             Retounter Test.initResultat(...)
    '''         
    '''         Test.ControlerResultat(...)
    ''' </remarks>
    ''' <returns>Test.KO ou Test.OK</returns>
    ''' -------------------------------------------------------------------------------
    Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        ' ofield and labelIsTrue are filled by countComboBox through ByRef parameters. They start
        ' as Nothing and False.
        Dim oaccform As Microsoft.Office.Interop.Access.Form = Nothing
        Dim ofield As Microsoft.Office.Interop.Access.ComboBox = Nothing
        Dim labelIsTrue As Boolean = False
        Dim number_combobox As Integer = 0

        ' Assigned before the Try, so the caller's variable refers to a fresh Result even if the
        ' test throws. Only a full pass sets Score; every other path leaves it at its default.
        result = New Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")


        Try
            'The traitment to verify if form is ok
            oaccform = applicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            number_combobox = countComboBox(oaccform, ofield, labelIsTrue)

            ' Each failed criterion still returns an Ok ReadyState. The outcome is carried only by
            ' result.Message, which holds one response key from A to F.
            If (number_combobox = 0) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'verify if is one field
            If (number_combobox > 1) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Only "[" is removed before the case-sensitive search. For example, with table T,
            ' "SELECT [T].[F] FROM [T];" becomes "SELECT T].F] FROM T];", which contains "FROM T"
            ' and passes. A RowSource with a "FROM" but no space after it fails.
            If ofield.RowSource.Replace("[", "").IndexOf("FROM " & My.Component.Resources.AuResources.GetStringValue("Var_SourceListTable")) = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'verify is content is correct
            If ofield.RowSource.IndexOf("[" & My.Component.Resources.AuResources.GetStringValue("Var_SourceListTable") & "].[" & My.Component.Resources.AuResources.GetStringValue("Var_SourceListField") & "]") = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Compared case-insensitively through ToLower, but otherwise as an exact match, so
            ' extra spaces or brackets in ControlSource count as a mismatch.
            If (ofield.ControlSource.ToLower() <> My.Component.Resources.AuResources.GetStringValue("Var_StoredField").ToLower()) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The flag is True when any label in the scanned section has the expected caption. The
            ' label does not have to be attached to the combo box.
            If Not labelIsTrue Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all six criteria pass. It is the only path that sets a score.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x6409_Test_Error
            Trace.TraceError("Error : " & appException.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appException
        Finally
            ' Releases the Access object references on every exit, including the early returns.
            oaccform = Nothing
            ofield = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' -------------------------------------------------------------------------------
    ''' <summary>
    ''' Cette methode doit être tronquée (ie: Overrides Function TestComplete() As jalralor.Mediaplus.V1.AssignedUnit.ReadyState)
    ''' TestComplete est une fonction par défaut avec 3 options obligatoires. Ne pas la tronquer sans l'avis d'un programmeur senior
    ''' Elle est exécutée lorsque le client lance la correction et à la fermeture du module.
    ''' Le dossier working existe toujours à la fin du testcomplete.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <returns>StateEnum</returns>
    ''' -------------------------------------------------------------------------------
    Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim stateRslt As ReadyState
            ' When CommonTasks is not Ok, the phase stops. If the state is exactly None, files in
            ' the working folder are still closed first, and a failed close is returned in place
            ' of the None state. Any other non-Ok state returns without closing.
            stateRslt = My.Component.TestComplete.CommonTasks()

            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If stateRslt.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim stateRsltClose As ReadyState
                    stateRsltClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If stateRsltClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return stateRsltClose
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return stateRslt
            End If

            ' Database settings saved in PreInit are restored before the working database is
            ' closed.
            My.Component.TestComplete.RestoreParamDatabase(userParams)


            ' The result of closing the working file is not checked. Only the closing of other
            ' files can stop the phase here, and that stop skips RestoreParamUser.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            stateRslt = My.Component.TestComplete.CloseOtherFiles()

            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return stateRslt
            End If
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' Runs after the user settings are restored. A non-Ok result skips finalTasks on the
            ' working folder.
            stateRslt = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

            If stateRslt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return stateRslt
            End If
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x6409_TestComplete_Error
            Trace.TraceError("Error : " & appException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' As in the other phases, the caller gets the base class result after a full run.
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Counts the controls of type code 111 in section 0 only and returns that count. Each one is
    ''' stored into listCombo, so the last one found wins. For example, two combo boxes and one
    ''' label with the expected caption give 2, the second combo box, and True.
    ''' </summary>
    Function countComboBox(ByVal form As Microsoft.Office.Interop.Access.Form, ByRef listCombo As Microsoft.Office.Interop.Access.ComboBox, ByRef hasLabelCorrect As Boolean) As Integer
        Dim i As Integer = 0

        Try
            ' Reset first so that a True value passed in by the caller cannot survive a scan that
            ' finds no matching label.
            hasLabelCorrect = False
            'The traitment to verify if form is ok
            TraceHelp.DebutTrace(Me.GetType.ToString, "countComboBox")


            For n As Integer = 0 To form.Section(0).Controls.Count - 1
                ' Type code 111 controls are stored into the ComboBox reference. Type code 100
                ' controls are cast to Label below. Controls of any other type are ignored.
                If commonTools.getControlType(form.Section(0).Controls(n)) = 111 Then
                    listCombo = form.Section(0).Controls(n)
                    i += 1
                End If
                If commonTools.getControlType(form.Section(0).Controls(n)) = 100 Then
                    ' The caption is compared with the Var_LabelList resource case-insensitively
                    ' through ToLower.
                    If CType(form.Section(0).Controls(n), Microsoft.Office.Interop.Access.Label).Caption.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_LabelList").ToLower Then
                        hasLabelCorrect = True
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any error ends the scan and returns 0, which Test reports as response A instead of
            ' an exception. listCombo and hasLabelCorrect keep whatever the loop had already set.
            TraceHelp.FinTrace(Me.GetType.ToString, "countComboBox", "0")

            Return 0
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "countComboBox", i.ToString)

        Return i
    End Function
#End Region

End Class
