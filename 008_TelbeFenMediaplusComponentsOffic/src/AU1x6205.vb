' Runs one graded Access exercise through the phases the base model defines: PreInit saves
' settings and empties the working folder, Init copies the source database there and opens it,
' InitComplete records the table's field names and opens the table in design view, PreTest checks
' that the environment is still as prepared, Test grades the input mask of a date field, and
' TestComplete restores the settings and closes files. Fields carry state between phases:
' userParameters goes from PreInit to TestComplete, and initFieldTable goes from InitComplete to
' PreTest. Each phase returns the first ReadyState that is not Ok and closes its trace on every
' exit. It rethrows WindowsApplicationException as is and wraps any other exception with a
' phase-specific number. Every phase except Test ends by calling the base implementation once its
' own steps succeed.
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop.Access.Dao
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports System.Reflection
Imports System.Globalization

Friend Class AU1x6205 : Inherits AssignedUnitModel

#Region "Paths"

    ''' <summary>
    ''' PreInit fills this object through SaveRegistryValues, SaveParamUser and FinalTasks, and
    ''' TestComplete hands the same instance to RestoreParamDatabase and RestoreParamUser, so the
    ''' settings captured before the exercise are restored from it afterwards.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Shared helper used to empty the working folder, list field names, read the user locale and
    ''' cut single characters out of the mask.
    ''' </summary>
    Private common As New Tools.Common

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim myGuid As System.Guid
            Return myGuid
        End Get
    End Property

    ''' <summary>
    ''' PreInit already reads WorkingFolder through this property, so it has to be set before the
    ''' first phase runs. The later phases also read SourceFilePath and the indexer keyed by
    ''' File_DestinationName_1 from it.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region "PreInit"
    ''' <summary>
    ''' One code per phase, placed in ErrorNumber only when a foreign exception is wrapped, so a
    ''' logged error shows which phase failed.
    ''' </summary>
    Private enum enuExceptionNumber
        AU1x6205_PreInit_Error = 44506969
        AU1x6205_Init_Error = 44506970
        AU1x6205_InitComplete_Error = 44506971
        AU1x6205_PreTest_Error = 44506972
        AU1x6205_Test_Error = 44506973
        AU1x6205_TestComplete_Error = 44506974
    End enum


    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim myreadystate As AssignedUnit.ReadyState
            ' Resources are loaded first, and both checks here return before anything is touched
            ' on disk or in the registry.
            myReadyState = My.Component.PreInit.initAU(Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myReadyState
            End If

            myReadyState = My.Component.PreInit.IsValidApplication()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myReadyState
            End If

            ' This is reached only after both checks pass, so a rejected run leaves the working
            ' folder as it was. Emptying it here keeps leftovers out of the copy that Init makes.
            common.emptyTheFolder(Me.paths.WorkingFolder)

            ' Current settings are captured into userParameters before the common and final tasks
            ' run. TestComplete restores them from this same object.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim error1 As WindowsApplicationException
            error1 = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            error1.ErrorNumber = enuExceptionNumber.AU1x6205_PreInit_Error
            Trace.TraceError("Error : " + error1.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw error1
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' This is reached only when every step succeeded. An early non-Ok return skips the base
        ' implementation.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim FileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim InitFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            Dim myreadystate As AssignedUnit.ReadyState
            ' A non-Ok state from the common tasks stops the phase before any file is copied.
            myReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return myReadyState
            End If

            ' Builds a one-file copy job from SourceFilePath into WorkingFolder. The source and
            ' destination file names come from the File_SourceName_1 and File_DestinationName_1
            ' resource strings.
            InitFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            InitFileInfos.SourceFolder = Me.Paths.SourceFilePath
            InitFileInfos.DestinationFolder = Me.Paths.WorkingFolder

            FileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            InitFileInfos.FileInfosList.Add(FileInfos)

            ' The copy finishes before the database is opened below. That file is opened
            ' non-exclusively and is looked up under the same File_DestinationName_1 key that
            ' names the copy's destination.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(InitFileInfos, False)

            'Lance et ouvre la base de données
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim error1 As WindowsApplicationException
            error1 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            error1.ErrorNumber = enuExceptionNumber.AU1x6205_Init_Error
            Trace.TraceError("Error : " + error1.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw error1
        Finally
            ' Runs on success, early return and exception alike, so the copy job is released in
            ' every outcome.
            FileInfos = Nothing
            InitFileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    Private dialogbox As New DialogBox()
    ''' <summary>
    ''' Filled in InitComplete and read by PreTest through FieldTableOK. It therefore describes the
    ''' table as it stood before the learner changed anything.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            Dim myreadystate As AssignedUnit.ReadyState
            myReadyState = My.Component.InitComplete.CommonTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return myReadyState
            End If
            ' Selects the exercise table in the navigation pane, because the third argument is
            ' True.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), True)

            ' The field names are captured before the table opens in design view. Moving this call
            ' after OpenTable, or into another phase, changes which field list PreTest accepts as
            ' unchanged.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Tools.Common.paramField.name, True)

            ' Opening the table in design view and edit mode sets up the state that PreTest later
            ' checks with isObjectOpened, isObjectActivated and IsValidMode.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            myReadyState = My.Component.InitComplete.FinalTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return myReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim error1 As WindowsApplicationException
            error1 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            error1.ErrorNumber = enuExceptionNumber.AU1x6205_InitComplete_Error
            Trace.TraceError("Error : " + error1.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw error1
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function


#End Region

#Region "PreTest"

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first one that is not Ok. Each later check
    ''' relies on the earlier ones: the database must be open before the table can exist, and the
    ''' table must exist before it can be opened or active.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim myreadystate As AssignedUnit.ReadyState

            myReadyState = My.Component.PreTest.CommonTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' Access is brought to the foreground before any state is inspected.
            My.Component.ApplicationManager.Activate()

            ' Uses the same Paths key that Init opened, so this detects whether the copied
            ' database is still the current one.
            myReadyState = My.Component.PreTest.IsDatabaseOpened(Me.paths("File_DestinationName_1"), Me.paths)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If


            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' The edit-mode check comes before the mode and field checks, so those are not run
            ' while this check fails.
            myReadyState = My.Component.PreTest.IsInEditMode(False)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' Compares the table with the field list captured in InitComplete. A field that was
            ' added, removed or renamed stops the run before grading.
            myReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), initFieldTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.FinalTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim error1 As WindowsApplicationException
            error1 = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            error1.ErrorNumber = enuExceptionNumber.AU1x6205_PreTest_Error
            Trace.TraceError("Error : " + error1.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw error1
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"

    ''' <summary>
    ''' Grading moves through three failure outcomes in order: field type (response B), input-mask
    ''' property present (response A), and mask text (response C). Each failure still returns Ok and
    ''' only sets result.Message. Score is set, to 100, only when all three pass.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim tableDest As TableDef        'Déclaration de la variable table
        Dim myField As Field             'Déclaration de la variable champ
        Dim index As Integer             'Index correspondant à l'index du champ
        Dim inputMask As Boolean = False 'La propriété masque de saisie sert-elle ?
        Dim responseWrong As String = String.Empty ' Valeur de la réponse testée
        Dim responseOK As String = String.Empty  ' Valeur de la réponse bonne
        ' The caller's result is replaced at once, so even a thrown exception leaves the caller
        ' holding this new object.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Dim loMyCultureInfo As MyCultureInfo
        Try
            'Déclaration de notre table
            tableDest = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"))

            'Déclaration de notre champ
            myField = tableDest.Fields(My.Component.Resources.AuResources.GetStringValue("var_FieldDateCom_Name"))

            'Si le type du champ n'est pas type date
            If CInt(myField.Type) <> DataTypeEnum.dbDate Then
                'Renvoyer 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Parcourir tout le champ
            For i As Integer = 0 To myField.Properties.Count - 1
                'Si la propriété masque de saisie est trouvée
                If myField.Properties(i).Name.ToLower() = My.Component.Resources.AuResources.GetStringValue("var_InputMask_Name").ToLower() Then
                    'Le masque de saisie sert
                    index = i
                    inputMask = True
                    Exit For
                End If
            Next

            ' Response A covers a date field that has no input-mask property at all. The mismatch
            ' case comes later, and index is meaningful only when inputMask is True.
            If inputMask = False Then
                'Renvoyer 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The expected mask follows the user's locale LCID. When that matches
            ' Var_Language_Code from the base resources, the resource value is used instead.
            If Me.common.getUserLocaleLCID <> CInt(My.Component.Resources.AuResources.GetBaseStringValue("Var_Language_Code")) Then
                loMyCultureInfo = New MyCultureInfo(Me.common.getUserLocaleLCID)
            Else
                loMyCultureInfo = New MyCultureInfo(CInt(My.Component.Resources.AuResources.GetBaseStringValue("Var_Language_Code")))
            End If

            'Enregistrer la valeur de la réponse
            responseWrong = myField.Properties(index).Value.ToString.Replace(common.safeSubstring(myField.Properties(index).Value.ToString, 2, 1), CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
            responseWrong = responseWrong.Replace(common.safeSubstring(myField.Properties(index).Value.ToString, 5, 1), CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
            ' The other variant takes indexes 4 and 7, the separators of a year-first mask such as
            ' 0000/00/00. On a day-first mask, index 4 is "0", so every "0" is replaced and this
            ' variant cannot match.
            responseOK = myField.Properties(index).Value.ToString.Replace(common.safeSubstring(myField.Properties(index).Value.ToString, 4, 1), CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
            responseOK = responseOK.Replace(common.safeSubstring(myField.Properties(index).Value.ToString, 7, 1), CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
            ' And is used, so response C is given only when neither variant equals the locale
            ' mask. A match on either layout passes.
            If (responseWrong <> loMyCultureInfo.GetLocaleMask) And (responseOK <> loMyCultureInfo.GetLocaleMask) Then
                'Renvoyer 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Renvoyer 1
            result.Score = 100
            ' Score was just set to 100. This is the only path in Test that sets Score.
            result.Message() = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim myException As WindowsApplicationException
            myException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x6205_Test_Error
            Trace.TraceError("Error : " + myException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw myException
        Finally
            ' Cleared in every outcome. On the early returns for responses A and B it was never
            ' assigned.
            loMyCultureInfo = Nothing
        End Try
        ' This trace records "Ok" because all three checks passed. The early returns instead
        ' record which response was given.
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim myreadystate As AssignedUnit.ReadyState
            myReadyState = My.Component.TestComplete.CommonTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common tasks end in None, the working folder is still swept. The
                ' sweep's own failure is reported in place of None, and otherwise None is returned
                ' as given.
                If myReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeResult
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If

            'Si le test s'est correctement déroulé, on sort de la base
            'dans laquelle on travaille
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' Runs after RestoreParamDatabase and before RestoreParamUser.
            ' CloseAllFilesInJalralorFolders then sweeps the working folder before finalTasks.
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.paths)

            ' A failure here returns before RestoreParamUser, so the user settings saved in
            ' PreInit stay unrestored on this path.
            myReadyState = My.Component.TestComplete.CloseOtherFiles()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' The working-folder sweep runs after both restores. If it fails, finalTasks and the
            ' base TestComplete are skipped.
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If

            ' finalTasks receives the working folder only after every file in it has been closed
            ' by the sweep above.
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim error1 As WindowsApplicationException
            error1 = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            error1.ErrorNumber = enuExceptionNumber.AU1x6205_TestComplete_Error
            Trace.TraceError("Error : " + error1.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw error1
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function


#End Region

End Class
