' Drives one Access exercise through the six lifecycle phases that the AssignedUnitModel base
' class overrides: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks
' resources, empties the working folder and captures user and registry settings into
' userParameters, which TestComplete later restores. Init copies the source database into the
' working folder and opens it in Access. InitComplete opens the configured table and records its
' field names and record count. PreTest and Test depend on those values, so InitComplete must run
' before them. Test seeks one record by key, compares two of its fields with configured values and
' reports a message and score.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.Common
''' <summary>
''' Each phase follows the same pattern. The first non-Ok state from a helper is returned at once,
''' after closing the trace. A WindowsApplicationException is rethrown unchanged. Any other
''' exception is wrapped with this phase's error number and logged before it is thrown.
''' </summary>
Friend Class AU1x6107
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, then passed back in TestComplete
    ''' to RestoreParamDatabase and RestoreParamUser. The same instance must live across all the
    ''' phases.
    ''' </summary>
    Private userParameters As New UserParameters
    Private common As New Tools.Common
    Private dialogbox As New DialogBox
    ''' <summary>
    ''' Field names of the configured table, filled in InitComplete. PreTest checks them with
    ''' FieldTableOK, and Test reads the names at positions 3 and 8, so the list is assumed to hold
    ''' at least nine entries.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' Stays 0 until InitComplete sets it to the table's RecordCount. PreTest then passes it to
    ''' CountRecord for the same table.
    ''' </summary>
    Private countRecord As Integer = 0

#Region "Properties"

    ''' <summary>
    ''' Always returns System.Guid.Empty. This class supplies no identifier of its own.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' A typed view over the inherited pioPaths field. The indexer form, as in
    ''' Paths("File_DestinationName_1"), and the WorkingFolder and SourceFilePath members all go
    ''' through this cast.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' DirectCast does not convert. If pioPaths holds another type, it throws
            ' InvalidCastException, which the phase then wraps as a phase error.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "PreInit"
    ''' -----------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Phase de Pré-Initialisation
    ''' </summary>
    ''' <returns>L'état de l'exécution de la fonction</returns>
    ''' -----------------------------------------------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit from this method must call FinTrace with the same names, including the early
        ' returns and both catch branches, so each start trace has a matching end.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim res As AssignedUnit.ReadyState

            'Vérifications des ressources
            res = My.Component.PreInit.initAU(Resources)
            ' The resource check comes before any step with side effects. On failure, nothing has
            ' been emptied or saved yet.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If

            'Vérification de la bonne installation du produit
            res = My.Component.PreInit.IsValidApplication
            ' The installation check also comes before the folder is emptied. A missing or invalid
            ' application leaves the working folder untouched.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If

            'Vider le Web Folder 
            common.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarder les paramétres 
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Infrastructure Tasks (now common for all AUs)
            My.Component.PreInit.CommonTasks()

            ' Save le parménétres de l'utilisateur 
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Final tasks
            My.Component.PreInit.FinalTasks(userParameters)


        Catch ex As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown with Throw
            ' alone. This keeps the original stack and error number rather than wrapping them a
            ' second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As Exception
            ' Any other failure is wrapped together with its inner exception. It is tagged with
            ' AU1x6107_PreInit_Error so the phase can be identified from the number.
            Dim ex As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6107_PreInit_Error
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex
        End Try
        ' Only reached when every step succeeded. The result then comes from the base class rather
        ' than from the local res.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit

    End Function
#End Region


#Region "Init"
    ''' -----------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Phase d'initialisation
    ''' </summary>
    ''' <returns>L'état de l'exécution de la fonction</returns>
    ''' -----------------------------------------------------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' These are declared outside the Try so that the Finally block can reset them whatever
        ' path the method takes.
        Dim fi As FileInfos = Nothing
        Dim myFolderInfos As FolderInfos = Nothing
        Try

            Dim res As AssignedUnit.ReadyState

            ' Infrastructure Tasks (now common for all AUs)
            res = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' Nothing is copied or opened unless the common infrastructure tasks report Ok.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return res
            End If

            'Copier les fichiers 
            myFolderInfos = New FolderInfos()
            ' The copy takes the source folder and file name from Paths and the resources, and
            ' writes into WorkingFolder, the folder PreInit emptied. The destination name
            ' File_DestinationName_1 is the key that later phases use to find the copy through
            ' Paths.
            myFolderInfos.SourceFolder = Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Paths.WorkingFolder
            fi = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(fi)
            ' The copy must finish before OpenCurrentDatabase below, which opens the destination
            ' copy rather than the source file.
            Base.Component.FileSystem.FileCopy(myFolderInfos, False)

            ' Ouvrir le Fichier 
            ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' Final Tasks
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException from the copy or the open passes through unchanged.
            ' Other errors become AU1x6107_Init_Error in the next branch.
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6107_Init_Error
            Trace.TraceError(String.Concat("Error : ", ex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex
        Finally
            ' Clears the locals on every exit, whether the method returns or throws.
            fi = Nothing
            myFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' The base Init result is returned only after the database is open and the final tasks
        ' have run.
        Return MyBase.Init

    End Function
#End Region

#Region "InitComplete"
    ''' -----------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Phase d'initialisation complémentaire
    ''' </summary>
    ''' <returns>L'état de l'exécution de la fonction</returns>
    ''' -----------------------------------------------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'Vérifications de base
            Dim ret As AssignedUnit.ReadyState
            ' The table is not touched unless the common tasks succeed, so an early return leaves
            ' it closed.
            ret = My.Component.InitComplete.CommonTasks()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If

            'ouvrir la table 
            ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            ' The table is first selected in the navigation pane, then opened as an editable
            ' datasheet. The datasheet has to be open for Screen.ActiveDatasheet below to refer to
            ' it.
            ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            'Recuperer  les names of field
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), paramField.name, True)

            'Get the number of Record 
            countRecord = ApplicationManager.Application.CurrentDb().TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount

            ' The field names and RecordCount read just above come from the table as it was
            ' copied, before any edit. They become the baseline that PreTest checks. SelTop moves
            ' the selection to the row number taken from Var_Number. CInt throws on a non-numeric
            ' value, and that error is wrapped as AU1x6107_InitComplete_Error.
            ApplicationManager.Application.Screen.ActiveDatasheet.SelTop = CInt(My.Component.Resources.AuResources.GetStringValue("Var_Number"))

            'Final Task 
            ret = My.Component.InitComplete.FinalTasks()
            ' FinalTasks can still cancel the phase after the table is open. Its non-Ok state is
            ' returned instead of the base result.
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6107_InitComplete_Error
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Reached only when both the common and final tasks returned Ok.
        Return MyBase.InitComplete

    End Function
#End Region


#Region "PreTest"
    ''' -----------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Phase de Pré-test
    ''' </summary>
    ''' <returns>L'état de l'exécution de la fonction</returns>
    ''' -----------------------------------------------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim res As AssignedUnit.ReadyState
            ' Infrastructure - Prerequisites
            res = My.Component.PreTest.CommonTasks
            ' The checks below run in a fixed order, and each one returns at the first non-Ok
            ' state. Later checks can therefore assume that the earlier ones passed. For example,
            ' the table checks assume the database is open.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            'Activer Access 
            ApplicationManager.Activate()

            'Vérifier que le doc en question a été sauvegardé => Fichier exist et val la peine d'être tester

            res = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' Confirms that the working copy opened in Init is still the current database before
            ' anything inside it is inspected.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            'Vérifier l'existance de la table 
            res = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The table must exist before its open or active state is checked.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            'Vérifier que la table est pas ouverte
            res = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Checks the open state of the same table that InitComplete opened.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            'Vérifier que la table est activer 
            res = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Checks that the table is the active object. Access is brought to the front just
            ' before these checks.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            'Vérifier que la vue est en mode feuille de donnnées
            res = My.Component.PreTest.IsInEditMode(False)
            ' Checks the edit mode by calling IsInEditMode with False.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If


            'Vérifier que la vue de la table est ok
            res = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Validates the table's current mode before the specific view check that follows.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            'Vérifier que la vue est en feuille de donnnées
            res = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet)
            ' Requires the datasheet view, acCurViewDatasheet, for the same table.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If


            'Vérifier que la table en question on a bien les grandes familles et le titre
            res = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the table's current fields with initFieldTable, which InitComplete
            ' captured. If InitComplete did not run, this check receives an empty list.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            'Vérifier le nombre de Record 
            res = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), countRecord)
            ' Compares the table's records against countRecord, the RecordCount stored in
            ' InitComplete.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            'Final task
            res = My.Component.PreTest.FinalTasks()
            ' FinalTasks is the last check. A non-Ok state from it still stops the phase before
            ' the base PreTest runs.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6107_PreTest_Error
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' The base PreTest result is returned only when all the checks above passed.
        Return MyBase.PreTest


    End Function
#End Region

#Region "Test"
    ''' -----------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Phase de test
    ''' </summary>
    ''' <returns>L'état de l'exécution de la fonction</returns>
    ''' -----------------------------------------------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Declared before the Try so that the Finally block can close it even when opening or
        ' seeking fails.
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        ' The caller receives a new Result before any work starts, because the parameter is ByRef.
        ' Score is only set on the full-success path.
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Seek works only on a table-type recordset with an index selected. That is why the
        ' recordset is opened with dbOpenTable and its Index is set to "PrimaryKey" before
        ' seeking.
        Try
            ' open a record set of the table 
            rs = ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)
            ' Set the Index
            rs.Index = "PrimaryKey"

            ' Check if field is correct for the First Record
            rs.Seek("=", My.Component.Resources.AuResources.GetStringValue("Var_Code"))
            ' The record keyed by Var_Code is missing, so the result is Response_A. Every failed
            ' check returns an Ok ready state, because the phase itself ran correctly. The outcome
            ' lives only in result.Message, and the score is left unset.
            If rs.NoMatch Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Field 3 must hold the Var_Adress value. The comparison ignores case because both
            ' sides are lowered. For example, "Rue X" against "rue x" passes. A null or a
            ' different value gives Response_B. IsDBNull is tested first so that ToString is never
            ' called on a null field.
            If IsDBNull(rs.Fields(initFieldTable(3)).Value) OrElse rs.Fields(initFieldTable(3)).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Adress").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A null in field 8 gets its own message, Response_D. It is checked before the
            ' comparison below, which calls ToString on the value.
            If IsDBNull(rs.Fields(initFieldTable(8)).Value) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Field 8 must differ from Var_Obs. A case-insensitive match, for example "ABC"
            ' against "abc", gives Response_C.
            If rs.Fields(initFieldTable(8)).Value.ToString.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Obs").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only reached when the record exists, field 3 matches, and field 8 is non-null and
            ' different from Var_Obs.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' Test errors follow the same rule as the other phases, with AU1x6107_Test_Error as
            ' the number for wrapped exceptions.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6107_Test_Error
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex
        Finally
            ' Finally also runs on each early Return above. The recordset is therefore closed
            ' whichever message is chosen.
            If rs IsNot Nothing Then rs.Close()
            rs = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Test builds its own Ok state instead of calling the base Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function
#End Region

#Region "testcomplete"
    ''' -----------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Phase de test complémentaire
    ''' </summary>
    ''' <returns>L'état de l'exécution de la fonction</returns>
    ''' -----------------------------------------------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' Infrastructure - restore configuration and close processes 2012 
            Dim ret As AssignedUnit.ReadyState
            ' The common tasks decide whether the rest of the cleanup runs at all.
            ret = My.Component.TestComplete.CommonTasks()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The None state is treated separately from the other failures. Even then, the
                ' files left open in the working folder are closed before returning. A failure of
                ' that close is returned in place of the None state.
                If ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' try to close the files even if the process did not run correctly
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If

                ' For non-Ok states other than None, no files are closed and the state is returned
                ' directly.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            'restaurer les paramétres de la Database 
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' Fermer le document de travail
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' Fermer les documents non fermés pendant l'exercice
            ret = My.Component.TestComplete.CloseOtherFiles()
            ' The database parameters and the working file are handled before the other open files
            ' are closed. A failure here stops the phase before the user parameters are restored.
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            ' 'On ne supprime pas cette clef afin de ne pas retaper ce mot de passe sous peine d'erreur d'ouverture des fichiers
            ' On remet simplement sa valeur à 0 (Revenir à l'état initial)
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Fermer tous les processus restés ouverts
            ret = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' The close over the working folder comes after RestoreParamUser. If it fails, the
            ' user parameters have already been restored.
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            'Final tasks
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)


        Catch ex As WindowsApplicationException
            ' Cleanup errors follow the same rule, with AU1x6107_TestComplete_Error as the number
            ' for wrapped exceptions.
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6107_TestComplete_Error
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete result is returned only after FinalTasks has run on the working
        ' folder.
        Return MyBase.TestComplete

    End Function
#End Region

#Region "enuExceptionNumber"
    ''' <summary>
    ''' Holds one distinct number for each phase, assigned to the wrapped exception's ErrorNumber. A
    ''' logged error can then be traced back to the phase that raised it.
    ''' </summary>
    Private Enum enuExceptionNumber


        ''' -----------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Exception durant la phase  PreInit
        ''' </summary>
        ''' -----------------------------------------------------------------------------------------------------------------------------
        AU1x6107_PreInit_Error = 44506852

        ''' -----------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Exception durant la phase  Init
        ''' </summary>
        ''' -----------------------------------------------------------------------------------------------------------------------------
        AU1x6107_Init_Error = 44506853

        ''' -----------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Exception durant la phase  InitComplete
        ''' </summary>
        ''' -----------------------------------------------------------------------------------------------------------------------------
        AU1x6107_InitComplete_Error = 44506854

        ''' -----------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Exception durant la phase  PreTest
        ''' </summary>
        ''' -----------------------------------------------------------------------------------------------------------------------------
        AU1x6107_PreTest_Error = 44506855

        ''' -----------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Exception durant la phase  Test
        ''' </summary>
        ''' -----------------------------------------------------------------------------------------------------------------------------
        AU1x6107_Test_Error = 44506856

        ''' -----------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Exception durant la phase  TestComplete
        ''' </summary>
        ''' -----------------------------------------------------------------------------------------------------------------------------
        AU1x6107_TestComplete_Error = 44506857

    End Enum
#End Region

End Class
