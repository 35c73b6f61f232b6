' Runs one Access exercise through the plugin's lifecycle hooks, called in order PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit empties the working folder and saves
' settings; Init copies the source database there and opens it; InitComplete opens the target
' table for editing and records its field names; PreTest checks that Access is still in that
' state; Test scores the table's contents; TestComplete restores settings and closes files. The
' userParameters snapshot taken in PreInit is consumed in TestComplete, and the field list
' captured in InitComplete is compared in PreTest. Each hook stops at the first non-Ok ReadyState
' and returns it, and calls the base hook only after every step succeeds.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit 'Permet d'accéder aux différentes composantes du namespace Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access.Dao

''' <summary>
''' The exercise-specific values (table name, key code, file names, response messages) are read from
''' My.Component.Resources.AuResources rather than held in this class.
''' </summary>
Friend Class AU1x6110
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit through SaveRegistryValues and SaveParamUser, then handed back in
    ''' TestComplete to RestoreParamDatabase and RestoreParamUser, so the same instance must live
    ''' across the whole lifecycle.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used to empty the working folder in PreInit and to read the table's field names in
    ''' InitComplete.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Starts empty; InitComplete replaces it with the table's field names, and PreTest passes it
    ''' to FieldTableOK, so PreTest depends on InitComplete having run first.
    ''' </summary>
    Dim initFieldTable As New MyListOfString

    ''' <summary>
    ''' Each catch block that wraps a non-application exception stamps it with the value for its
    ''' phase, one consecutive number per lifecycle hook, so the failing phase can be told from the
    ''' number alone.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6110_PreInit_Error = 44506872
        AU1x6110_Init_Error = 44506873
        AU1x6110_InitComplete_Error = 44506874
        AU1x6110_PreTest_Error = 44506875
        AU1x6110_Test_Error = 44506876
        AU1x6110_TestComplete_Error = 44506877
    End Enum


#Region "Réimplémentation des attributs de AssignedUnitModel"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Declared Overloads, so it hides a base member of the same name; it reads and writes the
    ''' inherited pioPaths field used for the working folder, source path and named file paths.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Réimplémentation des méthodes de AssignedUnitModel"

    ''' <summary>
    ''' Runs in a fixed order: resource and application checks first, both able to abort with their
    ''' ReadyState, then folder cleanup, settings capture and the component's common and final
    ''' tasks.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim currentReadyState As ReadyState
            currentReadyState = My.Component.PreInit.initAU(Me.Resources)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreInit.IsValidApplication
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentReadyState
            End If

            ' Clears the folder before Init copies the working database into it.
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            ' The registry snapshot is taken before CommonTasks runs; TestComplete later passes
            ' the same object to RestoreParamDatabase.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim WinExp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WinExp.ErrorNumber = enuExceptionNumber.AU1x6110_PreInit_Error
            Trace.TraceError("Error : " & WinExp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WinExp
        End Try

        ' Reached only when no step returned early or threw, which is the only path that calls the
        ' base hook.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'A ne pas supprimer 
        'Appelle l'évenement PreInit du client en mode réseau
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source database into the working folder and opens that copy in Access, after the
    ''' component's common tasks report Ok.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim FileInfos As Base.Component.FileInfos
        Dim FolderInfos As Base.Component.FolderInfos

        Try

            'Appel des commandes communes
            Dim currentReadyState As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return currentReadyState
            End If


            'Transfert du fichier
            FolderInfos = New Base.Component.FolderInfos
            ' The copy reads from the source path and writes to the working folder; the file names
            ' come from the File_SourceName_1 and File_DestinationName_1 resources.
            FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            FolderInfos.DestinationFolder = Me.Paths.WorkingFolder
            FileInfos = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            ' The copy has to finish before OpenCurrentDatabase, which opens the path stored under
            ' File_DestinationName_1 in Paths.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            'Ouvre le fichier access de travail
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"))

            'Saisir le code d'accès avant d'activer la volet Access
            My.Component.Init.FinalTasks()

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WinExp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinExp.ErrorNumber = enuExceptionNumber.AU1x6110_Init_Error
            Trace.TraceError("Error : " & WinExp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WinExp
        Finally
            ' Runs on every exit, including the early return and both throws.
            FileInfos = Nothing
            FolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        'A ne pas supprimer 
        'Appelle l'évenement Init du client en mode réseau

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Leaves the target table open in datasheet edit mode and captures its field names as the
    ''' reference for later checks.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Appel des commandes communes
            Dim currentreadyState As ReadyState = My.Component.InitComplete.CommonTasks()
            If currentreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return currentreadyState
            End If

            ' Selecting the table and then opening it in edit mode produces the state that PreTest
            ' later checks: object exists, is opened, is activated and is in datasheet view.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), , AcOpenDataMode.acEdit)

            ' Taken just after the table opens, so it reflects the structure before the user works
            ' on it; PreTest compares the live table against this list.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            currentreadyState = My.Component.InitComplete.FinalTasks()
            If currentreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return currentreadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WinExp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinExp.ErrorNumber = enuExceptionNumber.AU1x6110_InitComplete_Error
            Trace.TraceError("Error : " & WinExp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WinExp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'A ne pas supprimer 
        'Appelle l'évenement InitComplete du client en mode réseau
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Each check gates the next one: the first that is not Ok is returned as is, and later checks
    ''' are skipped. Activate runs before IsDatabaseOpened so the checks run against the activated
    ''' Access application.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Appel des commandes communes
            Dim currentReadyState As ReadyState = My.Component.PreTest.CommonTasks()
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            'Active la classe de gestion Access
            My.Component.ApplicationManager.Activate()

            ' Vérifi la base de données (chemin du fichier, ouverture etc)
            currentReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            ' The existence, opened and activated checks all use the same Var_Table name and the
            ' table object type.
            currentReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreTest.IsInEditMode(False)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            ' The table must currently be in datasheet view for this check to pass.
            currentReadyState = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcCurrentView.acCurViewDatasheet)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            ' Compares the live table against the field list captured in InitComplete.
            currentReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreTest.FinalTasks()
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WinExp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WinExp.ErrorNumber = enuExceptionNumber.AU1x6110_PreTest_Error
            Trace.TraceError("Error : " & WinExp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WinExp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'A ne pas supprimer 
        'Appelle l'évenement PreTest du client en mode réseau
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the table's data in two steps. Failing either check still returns Ok with only a
    ''' message, so a failed result is a normal outcome, not an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim tbd As TableDef = Nothing
        Dim rs As DAO.Recordset = Nothing
        ' A new Result is created on every call, so the failure branches return one whose score
        ' was never set here; only full success sets it.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Vérification du nombre de champs, de struture
            tbd = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            ' RecordCount of a DAO TableDef is the table's row count. For example, with 50 rows
            ' this branch runs, "#1" in Html_Response_A becomes "50", and the method returns
            ' before opening any recordset.
            If tbd.RecordCount <> 51 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A").Replace("#1", tbd.RecordCount.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Seek and Index require a table-type recordset, which is why dbOpenTable is used here
            ' instead of a query or dynaset.
            rs = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"), DAO.RecordsetTypeEnum.dbOpenTable)
            rs.Index = "PrimaryKey"
            ' Looks up the row whose primary key equals the Var_Code resource value.
            rs.Seek("=", My.Component.Resources.AuResources.GetStringValue("Var_Code"))
            ' A matching row means the check fails: the Html_Response_B message is returned with
            ' no score.
            If rs.NoMatch = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Accés OK
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WinExp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            WinExp.ErrorNumber = enuExceptionNumber.AU1x6110_Test_Error
            Trace.TraceError("Error : " & WinExp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WinExp
        Finally
            tbd = Nothing
            ' rs is Nothing when the row-count branch returned, so the guard skips Close in that
            ' case.
            If rs IsNot Nothing Then rs.Close()
            rs = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the session: restores the database settings, closes the working file and other files,
    ''' restores user settings, closes files in the working folder, then runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim currentReadyState As Base.AssignedUnit.ReadyState
        Try

            'Appelle de la fonction TestComplete du composant Access
            currentReadyState = My.Component.TestComplete.CommonTasks()

            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still closes the files in the working folder
                ' before returning. If that close fails, its state is returned instead of the None
                ' state.
                If currentReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Fermeture des fichiers ouverts
                    Dim closeReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

            'Restaure Access dans l'état initial
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)

            currentReadyState = My.Component.TestComplete.CloseOtherFiles()
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

            'Porte les paramètres user de Access dans l'état initial
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Fermeture des fichiers ouverts
            currentReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If currentReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

            ' Its return value is not checked, so this step cannot stop the base TestComplete
            ' call.
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WinExp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WinExp.ErrorNumber = enuExceptionNumber.AU1x6110_TestComplete_Error
            Trace.TraceError("Error : " & WinExp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WinExp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'A ne pas supprimer 
        'Appelle l'évenement TestComplete du client en mode réseau
        Return MyBase.TestComplete

    End Function
#End Region
    
End Class
