' Runs one Access exercise as an assigned unit through the lifecycle PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Init copies the source database into the working folder and
' opens it. InitComplete opens the configured table and records its field names and record count
' in `initFieldTable` and `countRecord`. PreTest checks the table's state against that baseline
' before grading. Test scores the result from the datasheet column order, and TestComplete
' restores the saved user settings and closes the files.
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

''' <summary>
''' Each phase returns early with the first non-Ok ReadyState from a helper, and only reaches the
''' base-class call when every check passes. Each phase also pairs its DebutTrace with a FinTrace on
''' every exit path, so any new early return needs its own FinTrace.
''' </summary>
Friend Class AU1x6104
    Inherits AssignedUnitModel

#Region "Enumerations et constantes"
    ''' <summary>
    ''' Error numbers, one per phase. Each is assigned only when a phase wraps an unexpected
    ''' System.Exception, so callers can tell which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6104_PreInit_Error = 44506834
        AU1x6104_Init_Error = 44506835
        AU1x6104_InitComplete_Error = 44506836
        AU1x6104_PreTest_Error = 44506837
        AU1x6104_Test_Error = 44506838
        AU1x6104_TestComplete_Error = 44506839
    End Enum

#End Region

#Region "Variables privées"
    ''' <summary>
    ''' The same instance is handed to the save calls in PreInit and to the restore calls in
    ''' TestComplete, so it carries the user's settings across the whole lifecycle.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Baseline of field names taken in InitComplete and compared in PreTest. Until InitComplete
    ''' runs it is only the empty list created here.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Baseline record count taken in InitComplete and checked in PreTest. It stays 0 if
    ''' InitComplete never ran.
    ''' </summary>
    Private countRecord As Integer = 0
#End Region

#Region "Propriétés privées"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Re-types the base class's `pioPaths` as the Access-specific Paths. CType throws
    ''' InvalidCastException if the base holds a Paths object of another, unrelated type.
    ''' </summary>
    Protected Shadows Property Paths() As Access.Component.Paths
        Get
            Return CType(pioPaths, Access.Component.Paths)
        End Get
        Set(ByVal value As Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Accesseurs/Modificateurs"

#End Region

#Region "Méthodes privées"

#End Region

#Region "Méthodes publiques"

    ''' <summary>
    ''' Méthode de pré-initialisation de l'objet
    ''' </summary>
    ''' <returns>Objet ReadyState : Ok / Ko + Message</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Initialiser la pré-initialisation de l'unité attribuée 
            Dim rreadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' Application validation only runs once the unit's resources have loaded correctly. A
            ' failed ReadyState is passed back to the caller as-is rather than thrown.
            If rreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rreadyState
            End If

            ' After this check, PreInit empties the working folder so that Init's copy starts from
            ' a clean directory.
            rreadyState = My.Component.PreInit.IsValidApplication()
            If rreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rreadyState
            End If

            'Vider le répertoire de travail
            common.emptyTheFolder(Paths.WorkingFolder)

            'save setting value
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'common tasks
            My.Component.PreInit.CommonTasks()

            'save change user's params
            My.Component.PreInit.SaveParamUser(userParameters)
            ' The final tasks receive the same `userParameters` that SaveRegistryValues and
            ' SaveParamUser just filled. TestComplete later passes that instance to
            ' RestoreParamDatabase and RestoreParamUser.
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x6104_PreInit_Error)
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base class's PreInit decides the final ReadyState only after every step above has
        ' succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Méthode qui initialise l'environnement de l'exercice avant la réalisation d'un test
    ''' </summary>
    ''' <returns>Objet ReadyState avec message de retour</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim FileInfos As FileInfos = Nothing
        Dim FolderInfos As FolderInfos = Nothing
        ' The file copy and database open below run only after the common Init tasks report Ok, so
        ' a failed precondition leaves the working folder untouched.
        Try
            ' Initialisation des tâches communes
            Dim rReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return rReadyState
            End If

            'Copier le fichier source vers le répertoire de travail
            FolderInfos = New FolderInfos()
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths.WorkingFolder
            FileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            FileCopy(FolderInfos)
            ' Opens the copied file, not the original, as the current Access database. It uses
            ' non-exclusive mode and an empty password.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' Initialisation des tâches de fin
            My.Component.Init.FinalTasks()
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x6104_Init_Error)
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx
        Finally
            ' These lines run on every exit, including exceptions, releasing the local references
            ' to the copy descriptors.
            FileInfos = Nothing
            FolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Méthode qui finalise l'environnement de l'exercice (fin du 1er test)
    ''' </summary>
    ''' <returns>Objet ReadyState avec message de retour</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Initialisation des tâches communes
            Dim rReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            ' If the common tasks fail, the baseline fields `initFieldTable` and `countRecord`
            ' keep their previous values.
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return rReadyState
            End If

            'select the Table
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)

            'activate the table
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcView.acViewNormal, AcOpenDataMode.acEdit)

            'store the fields in the table
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.Common.paramField.name, True)

            'store the record number in the table
            countRecord = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount

            ' Initialisation des tâches de fin
            rReadyState = My.Component.InitComplete.FinalTasks()
            ' Unlike Init, the FinalTasks result here is checked, and a non-Ok state stops the
            ' phase before the base call.
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return rReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x6104_InitComplete_Error)
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Procédure de prétest
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            ' Initialisation des tâches communes
            Dim rReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If
            My.Component.ApplicationManager.Activate()

            ' check that the database is opened and put focus on it if not
            rReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'check if object exist
            rReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'check if object open
            rReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'check if object activated
            rReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'check if Edit mode cancelled
            rReadyState = My.Component.PreTest.IsInEditMode(False)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'check if default view selected is the datasheet view
            rReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'check that the mode is the datasheet view
            rReadyState = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcCurrentView.acCurViewDatasheet)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'check that a prior AU did not modify the fields.
            rReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'check the record count of the table
            rReadyState = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), countRecord)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            ' Initialisation des tâches de fin
            rReadyState = My.Component.PreTest.FinalTasks()
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x6104_PreTest_Error)
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Procédure de test
    ''' </summary>
    Public Overrides Function Test(ByRef result As Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Both hold ColumnOrder values read from the active datasheet's controls. Their relative
        ' values decide which response message is returned.
        Dim fieldOrderInitial As Integer = 0
        Dim fieldOrderFinal As Integer = 0
        ' A new Result replaces whatever the caller passed in. The score is only set to 100 on
        ' full success; the other exits leave the score at the new object's default.
        result = New Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' Every graded outcome, pass or fail, returns an Ok ReadyState. The grade lives only in
        ' `result.Message` and `result.Score`, and Test returns its own state instead of calling
        ' the base class.
        Try
            'Faire la comparaison entre la base de stagiaire et la base de corrigé
            For x As Integer = 0 To My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Count - 1

                'if a column is hidden, exit the procedure.
                If CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls.Item(CType(x, Object)), Microsoft.Office.Interop.Access.TextBox).ColumnHidden = True Then
                    ' Any hidden column wins over the ordering checks. Each item is cast to
                    ' TextBox, so a control of another type would raise InvalidCastException,
                    ' which the catch below wraps as a Test error.
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next
            'Store the position of the date column in fieldOrderInitial
            fieldOrderInitial = CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls.Item(CType(My.Component.Resources.AuResources.GetStringValue("Var_FieldDate"), Object)), Microsoft.Office.Interop.Access.TextBox).ColumnOrder

            'Store the position of the address column in fieldOrderFinal
            fieldOrderFinal = CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls.Item(CType(My.Component.Resources.AuResources.GetStringValue("Var_FieldAdress"), Object)), Microsoft.Office.Interop.Access.TextBox).ColumnOrder

            'If the date column comes after the address column, exit the procedure
            If fieldOrderInitial > fieldOrderFinal Then
                ' The control looked up through the resource key Var_FieldDate comes after the one
                ' under Var_FieldAdress. For example, orders 5 and 4 produce response A.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'If the date column is not right before the address column, exit the procedure
            If fieldOrderInitial <> fieldOrderFinal - 1 Then
                ' The date control must sit exactly one position before the address control.
                ' Orders 2 and 4 give response C, equal orders also give C, and 3 and 4 pass.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is reached only when no column is hidden and the date column's order is exactly
            ' one less than the address column's.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x6104_Test_Error)
            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        End Try
        ' On the failure paths the trace is closed with the response key instead of "Ok", so the
        ' trace shows which branch ended the test.
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Methode de finalisation de l'exercice, fin du test final
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' A None state from the common tasks still triggers an attempt to close files in the
            ' working folder before that None is returned. Any other non-Ok state is returned at
            ' once without closing anything.
            Dim rReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If rReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rReadyStateClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    ' If that cleanup itself fails, its own state is returned instead of the
                    ' original None.
                    If rReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return rReadyStateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rReadyState
            End If

            ' restore parameters to user table
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' close the working directory file
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' close other DIRECTORY files
            rReadyState = My.Component.TestComplete.CloseOtherFiles()
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rReadyState
            End If

            ' restore parameters to user table
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Fermer tous les documents dans les répertoires source et de travail
            rReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rReadyState
            End If

            ' The final tasks receive the working folder, the same folder that PreInit emptied and
            ' Init copied into.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x6104_TestComplete_Error)
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base class's TestComplete provides the returned state only when every step above
        ' completed without an early return.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
