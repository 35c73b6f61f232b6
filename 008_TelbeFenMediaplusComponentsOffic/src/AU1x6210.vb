' Runs one graded Access exercise through a fixed sequence of phases: prepare the environment,
' copy two files and open one as the current database, snapshot the contacts table's fields, check
' the database state, count the contacts records to grade, then restore settings and close files.
' Each phase stops at the first helper that returns a non-Ok ReadyState and passes that state back
' to the caller. A WindowsApplicationException is rethrown unchanged, and any other exception is
' wrapped with the error number of its phase. userParameters links PreInit to TestComplete, and
' InitFieldTable links InitComplete to PreTest, so the phases must run in order on the same
' instance.
Imports System
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports TelbeFen.Common

''' <summary>
''' Each override runs its phase helpers from My.Component and, on success, returns the base class
''' result for that phase; Test is the exception and builds its own Ok result.
''' </summary>
Friend Class AU1x6210
   Inherits AssignedUnitModel

#Region "Déclaration des variables"

   ''' <summary>
   ''' The same instance is handed to the Save* helpers in PreInit and to the Restore* helpers in
   ''' TestComplete, so it carries state across the whole lifecycle and must not be replaced in
   ''' between.
   ''' </summary>
   Private userParameters As New Tools.UserParameters
   ''' <summary>
   ''' Used twice: to empty the working folder in PreInit and to read the contacts table's field
   ''' names in InitComplete.
   ''' </summary>
   Private common As New Tools.Common
   Private dialogbox As New AssignedUnits.Tools.DialogBox()

   ''' <summary>
   ''' Replaced in InitComplete by the contacts table's field names and read by FieldTableOK in
   ''' PreTest; if InitComplete has not run, PreTest receives the freshly constructed list instead.
   ''' </summary>
   Private InitFieldTable As New AssignedUnits.Tools.MyListOfString

   ''' <summary>
   ''' One error number per lifecycle phase, stored on the wrapped exception so the caller can tell
   ''' which phase failed.
   ''' </summary>
   Private Enum enuExceptionNumber As Integer 'USED
      AU1x6210_PreInit_Error = 44506998
      AU1x6210_Init_Error = 44506999
      AU1x6210_InitComplete_Error = 44507000
      AU1x6210_PreTest_Error = 44507001
      AU1x6210_Test_Error = 44507002
      AU1x6210_TestComplete_Error = 44507003
   End Enum

#End Region

#Region "Sub & Function"

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so calls made through this class read and
    ''' write pioPaths directly, while calls made through an AssignedUnitModel reference reach the
    ''' base member.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"

   ''' <summary>
   ''' Validation comes first: if initAU or IsValidApplication returns non-Ok, that state is
   ''' returned before the folder is emptied or any settings are saved, so TestComplete would then
   ''' have nothing saved to restore.
   ''' </summary>
   Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
      Try
         Dim functionsResult As Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return functionsResult
         End If
         functionsResult = My.Component.PreInit.IsValidApplication()
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return functionsResult
         End If
         ' Clearing the working folder here means Init copies its files into an empty folder.
         common.emptyTheFolder(Paths.WorkingFolder)
         ' Registry values and user parameters are captured into userParameters before CommonTasks
         ' and FinalTasks run, so later restores bring back the state as it stood before this unit
         ' touched anything.
         My.Component.PreInit.SaveRegistryValues(userParameters)
         My.Component.PreInit.CommonTasks()
         My.Component.PreInit.SaveParamUser(userParameters)
         My.Component.PreInit.FinalTasks(userParameters)
      Catch ex As Exceptions.WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw
      Catch ex As Exception
         ' Any other exception becomes the inner exception of a new WindowsApplicationException
         ' tagged with the PreInit number, and is logged through Trace before it is thrown.
         Dim wae As Exceptions.WindowsApplicationException
         wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
         wae.ErrorNumber = enuExceptionNumber.AU1x6210_PreInit_Error
         Trace.TraceError("Error : " & wae.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw wae
      End Try
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Return MyBase.PreInit()
   End Function
#End Region

#Region "Init"

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear them on every exit path.
        Dim fichier As FileInfos, fichiers As FolderInfos
        Try
            Dim functionsResult As Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return functionsResult
            End If
            ' Builds one copy job: from Paths.SourceFilePath into Paths.WorkingFolder, with two
            ' source/destination name pairs read from resource keys _1 and _2.
            fichiers = New FolderInfos
            fichiers.SourceFolder = Paths.SourceFilePath
            fichiers.DestinationFolder = Paths.WorkingFolder
            fichier = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fichiers.FileInfosList.Add(fichier)
            fichier = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_2"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_2"))
            fichiers.FileInfosList.Add(fichier)
            ' Both pairs are copied in one call before the database is opened, so the open below
            ' always targets the fresh working copy.
            FileSystem.FileCopy(fichiers, False)
            ' Only the first destination file is opened, in non-exclusive mode; its full path
            ' comes from Paths under the same key name used for the resource entry.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")
            My.Component.Init.FinalTasks()
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As Exceptions.WindowsApplicationException
            wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6210_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs after success, early return and rethrow alike; it only drops the references.
            fichier = Nothing
            fichiers = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
   ''' <summary>
   ''' Runs after Init has opened the working database, so the table selection and field read act on
   ''' the copied file.
   ''' </summary>
   Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
      Try
         Dim functionsResult As Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Return functionsResult
         End If
         'cette ligne permet d'sssurer si cette table a ete selectionne
         My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetBaseStringValue("var_TableSelected"), True)
         'cette methode permet de recuperer tout les champs 
         InitFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"), AssignedUnits.Tools.Common.paramField.name, True)
         ' FinalTasks runs only after the field snapshot is taken; a non-Ok result still leaves
         ' InitFieldTable already replaced.
         functionsResult = My.Component.InitComplete.FinalTasks()
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Return functionsResult
         End If
      Catch ex As Exceptions.WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw
      Catch ex As Exception
         Dim wae As Exceptions.WindowsApplicationException
         wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
         wae.ErrorNumber = enuExceptionNumber.AU1x6210_InitComplete_Error
         Trace.TraceError("Error : " & wae.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw wae
      End Try
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Return MyBase.InitComplete()
   End Function
#End Region

#Region "PreTest"
   ''' <summary>
   ''' Checks the grading preconditions in a fixed order and returns the first non-Ok state, so a
   ''' later check never runs against a database that failed an earlier one.
   ''' </summary>
   Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
      Try
         Dim functionsResult As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return functionsResult
         End If
         ' Access is brought forward before the open-database and object checks are made.
         My.Component.ApplicationManager.Activate()
         ' Confirms that the database opened in Init, found by the same Paths key, is still the
         ' open one.
         functionsResult = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return functionsResult
         End If
         functionsResult = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable) 'Window 7 Test
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return functionsResult
         End If
         functionsResult = My.Component.PreTest.IsInEditMode(False) 'Window 8 Test
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return functionsResult
         End If
         functionsResult = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
         'ajout de PreTest afin de verifier si cette table est dans le mode Desing 
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return functionsResult
         End If
         'cette methode permet de verifier que tout les champs sont cree avant la creation de champ Id
         functionsResult = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"), InitFieldTable)
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return functionsResult
         End If
         functionsResult = My.Component.PreTest.FinalTasks()
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return functionsResult
         End If
      Catch ex As Exceptions.WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw
      Catch ex As Exception
         Dim wae As Exceptions.WindowsApplicationException
         wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
         wae.ErrorNumber = enuExceptionNumber.AU1x6210_PreTest_Error
         Trace.TraceError("Error : " & wae.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw wae
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Return MyBase.PreTest()
   End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' result is ByRef and replaced before the Try, so the caller's variable holds a new Result
    ''' even when an exception follows.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Opens the contacts table, whose name comes from resources, as a DAO recordset on the
            ' current database.
            Dim Table As Microsoft.Office.Interop.Access.Dao.Recordset = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("var_tableContacts_Name"))
            Dim nbRecord As Integer
            ' The nested Try/Finally closes the recordset even if reading RecordCount throws; only
            ' the count outlives this block.
            Try
                nbRecord = Table.RecordCount
            Finally
                Table.Close()
            End Try
            ' Grading passes only on exactly 63 records. With 62 or 64, for example, the message
            ' becomes Html_Response_A, Score is left as the new Result set it, and Ok is still
            ' returned, because a wrong answer is a graded outcome and not a failure of the unit.
            If nbRecord <> 63 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Full marks and the well-done message are set only on the exact-count path.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As Exceptions.WindowsApplicationException
            wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6210_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        End Try
        ' Unlike the other phases, a successful Test returns its own Ok state rather than a base
        ' class result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Undoes PreInit and Init in order: database parameters are restored while the working file is
    ''' still open, then files are closed, then user parameters are restored and the working folder
    ''' is closed out.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
      Try
         Dim functionsResult As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            ' Only a None state from CommonTasks still triggers the working-folder cleanup. If
            ' that cleanup fails its own state is returned; otherwise None is returned. Any other
            ' non-Ok state returns with no cleanup.
            If functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
               Dim myResult As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
               If Not myResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                  Return myResult
               End If
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return functionsResult
         End If
         My.Component.TestComplete.RestoreParamDatabase(userParameters)
         My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)
         ' A non-Ok result here returns before RestoreParamUser, so user parameters stay
         ' unrestored.
         functionsResult = My.Component.TestComplete.CloseOtherFiles()
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return functionsResult
         End If
         My.Component.TestComplete.RestoreParamUser(userParameters)
         functionsResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
         If Not functionsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return functionsResult
         End If
         ' Runs only after every earlier close succeeded, with the same working folder that
         ' PreInit emptied and Init filled.
         My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
      Catch ex As Exceptions.WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw
      Catch ex As Exception
         Dim wae As Exceptions.WindowsApplicationException
         wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
         wae.ErrorNumber = enuExceptionNumber.AU1x6210_TestComplete_Error
         Trace.TraceError("Error : " & wae.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw wae
      End Try
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Return MyBase.TestComplete()
   End Function
#End Region

#End Region

End Class
