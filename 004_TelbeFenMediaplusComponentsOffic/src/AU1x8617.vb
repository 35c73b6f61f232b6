' Runs one Access database exercise through the framework's lifecycle: PreInit, Init,
' InitComplete, PreTest, Test, then TestComplete. Most phases hand shared work to My.Component
' helpers and add their own steps between them. The same userParameters object goes to the save
' calls in PreInit and the restore calls in TestComplete, and InitComplete snapshots the articles
' table's fields for PreTest to compare against, so every phase must run on one instance in order.
' A non-Ok ready state stops a phase early, a WindowsApplicationException is rethrown unchanged,
' and any other exception is wrapped with the phase's own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports [Interface] = TelbeFen.Mediaplus.Client.Plugin.Interfaces

Friend Class AU1x8617
    Inherits AssignedUnitModel

#Region "Members"
    ''' <summary>
    ''' Shared between PreInit, which passes it to SaveRegistryValues, SaveParamUser and FinalTasks,
    ''' and TestComplete, which passes it to RestoreParamDatabase and RestoreParamUser; replacing it
    ''' between those phases would hand the restore calls a different object.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Replaced in InitComplete by the articles table's field names, taken before the query is
    ''' opened for editing; PreTest hands it to FieldTableOK, so if InitComplete did not run on this
    ''' instance PreTest compares against the list built here.
    ''' </summary>
    Dim initFieldArticlesTable As New Tools.MyListOfString
    ''' <summary>
    ''' Used only by Test, to put the query SQL into a form that can be searched as text.
    ''' </summary>
    Dim myQuery As New Tools.MyQuery
#End Region

#Region "Enumerations"
    ' Enumeration des numéros d'erreur
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each generic Catch block stamps the matching value on the WindowsApplicationException it
        ''' builds, so a logged error number identifies the phase that failed.
        ''' </summary>
        AU1x8617_preinit_error = 74685714
        AU1x8617_init_error = 74685715
        AU1x8617_initcomplete_error = 74685716
        AU1x8617_pretest_error = 74685717
        AU1x8617_test_error = 74685718
        AU1x8617_testcomplete_error = 74685719
    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Casts the base PioPaths to Component.Paths on each read, so PioPaths must hold that type or
    ''' CType throws. The same object is indexed by key, as in Paths("File_DestinationName_1"), and
    ''' also gives WorkingFolder and SourceFilePath.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(PioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            PioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Gates come first: a non-Ok state from initAU or IsValidApplication is returned before the
    ''' working folder is emptied or any setting is saved.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Receives this unit's Resources; its state is the first gate.
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If
            ' Runs only when initAU returned Ok, and its state replaces the earlier one.
            result = My.Component.PreInit.IsValidApplication
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            'vide le dossier de travail.
            common.emptyTheFolder(Paths.WorkingFolder)
            'Modifications des paramètres de l'application.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            ' Called between the application-level save and the user-level save, in that order.
            My.Component.PreInit.CommonTasks()
            'Modifications des paramètres de l'utilsateur.
            My.Component.PreInit.SaveParamUser(userParameters)
            ' Receives the same userParameters after both save calls have used it.
            My.Component.PreInit.FinalTasks(userParameters)

        Catch expA As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown with Throw,
            ' which keeps its stack and error number instead of wrapping it a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exp As Exception
            ' Any other failure is wrapped with the original as inner exception, numbered, written
            ' to Trace.TraceError and thrown; the end trace is closed on every exit path.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            newException.ErrorNumber = enuExceptionNumber.AU1x8617_preinit_error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when both gates returned Ok and no exception occurred.
        Return MyBase.PreInit()
    End Function

    'Voir la doc de cette methode dans le framework
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim files As BaseComponent.FileInfos
        Try
            ' Shared initialisation receives the unit's resource set; a non-Ok state returns
            ' before any file is copied.
            Dim result As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            'Gestion des fichiers 
            Dim folders As New BaseComponent.FolderInfos
            ' Builds one copy job: the file named by resource File_SourceName_1 in the source
            ' folder is copied under the name File_DestinationName_1 into the working folder that
            ' PreInit emptied.
            folders.SourceFolder = Paths.SourceFilePath
            folders.DestinationFolder = Paths.WorkingFolder
            files = New BaseComponent.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(files)
            BaseComponent.FileSystem.FileCopy(folders, False)

            ' Opens the database through the same File_DestinationName_1 key used for the copy's
            ' destination name. It must follow FileCopy, because the file has to exist before
            ' Access opens it.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))
            My.Component.Init.FinalTasks()
        Catch expA As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            newException.ErrorNumber = enuExceptionNumber.AU1x8617_init_error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newException
        Finally
            ' Runs on success and on both catch paths, so files is cleared whatever happens.
            files = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    'Voir la doc de cette methode dans le framework
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' After CommonTasks, the phase selects the update query, records the articles table's
            ' field names into initFieldArticlesTable before anyone edits it, and opens the query
            ' in design view with edit access. FinalTasks runs only after that.
            Dim result As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

            'Affiche la requete de maj
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"), True)
            'Recuperation des champs de la table des articles
            initFieldArticlesTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Tools.Common.paramField.name, True)
            'ouvre la requete de maj
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            ' A non-Ok state from the final tasks is returned as is and skips the base
            ' InitComplete.
            result = My.Component.InitComplete.FinalTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch expA As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            newException.ErrorNumber = enuExceptionNumber.AU1x8617_initcomplete_error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    'Voir la doc de cette methode dans le framework
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' PreTest is a chain of gates run in a fixed order, and the first non-Ok state is
            ' returned unchanged. Example: if the query was closed, isObjectExist passes,
            ' isObjectOpened returns its state, and the later checks never run.
            Dim result As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Brings Access forward before the checks that inspect its open database and objects.
            My.Component.ApplicationManager.Activate()
            ' Checks that the database open in Access is the working copy addressed by
            ' File_DestinationName_1.
            result = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Vérifie que la requete a été créée
            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Vérifie que la requete est ouverte
            result = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Vérifie que la requete est active
            result = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Called with False; its state is checked the same way as the other gates.
            result = My.Component.PreTest.IsInEditMode(False)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'vérifie que la table des articles est dans un mode valide
            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Both the articles table and the update query must be in a valid mode before the
            ' table's fields are compared.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            'vérifie que la requete est dans un mode valide
            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Compares the current articles table with the field snapshot taken in InitComplete,
            ' so the check only means something when InitComplete ran on this instance.
            Result = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), initFieldArticlesTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' Last gate; only when it returns Ok does PreTest go on to the base PreTest.
            Result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

        Catch expA As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            newException.ErrorNumber = enuExceptionNumber.AU1x8617_pretest_error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    'Voir la doc de cette methode dans le framework
    Public Overrides Function Test(ByRef result As [Interface].AssignedUnit.Result) As AssignedUnit.ReadyState
        ' A new Result is assigned before anything else, so the caller never sees values from an
        ' earlier call; Score is set only on the success path.
        result = New [Interface].AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            Dim queryCurrent As Microsoft.Office.Interop.Access.Dao.QueryDef
            ' Looks up the update query by name in CurrentDb.QueryDefs; if the lookup throws, the
            ' error is wrapped with the test error number.
            queryCurrent = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Item(My.Component.Resources.AuResources.GetStringValue("var_queryMaj_Name"))
            'Vérifie que la requete est de type maj
            If queryCurrent.Type <> Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQUpdate Then
                ' A query that is not an update query gets the SRF message. The ready state is
                ' still Ok, because it reports that the test ran, not that the answer was right.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' The formatted SQL is lowercased here, and each check below lowercases the resource
            ' names and removes spaces, so case and spacing in the user's SQL do not matter.
            Dim querySQLActi As String = myQuery.formatSQLString(queryCurrent.SQL, False, False).ToLower
            ' First check: the SQL must assign the price field, either bare or qualified with the
            ' table. With field pu and table articles it looks for "pu=" or "articles.pu=". If
            ' neither is found, the answer gets message A.
            If querySQLActi.Replace(" ", "").Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "=") = False And querySQLActi.Replace(" ", "").Contains(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "=") = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Second check: the assignment must multiply by 0.95 in one of four forms: pu=pu*0.95,
            ' pu=articles.pu*0.95, pu=0.95*pu or pu=0.95*articles.pu. "SET articles.pu =
            ' articles.pu * 0.95" becomes "setarticles.pu=articles.pu*0.95", which contains the
            ' second form. Writing .95 or pu*(1-0.05) matches none of them and gets message B.
            If querySQLActi.Replace(" ", "").Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "=" & My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "*0.95") = False _
            And querySQLActi.Replace(" ", "").Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "=" & My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "*0.95") = False _
            And querySQLActi.Replace(" ", "").Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "=0.95*" & My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower) = False _
            And querySQLActi.Replace(" ", "").Contains(My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower & "=0.95*" & My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name").ToLower & "." & My.Component.Resources.AuResources.GetStringValue("var_fieldPU_Name").ToLower) = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score 100 is given only when the query is an update query and both text checks pass.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch expA As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            newException.ErrorNumber = enuExceptionNumber.AU1x8617_test_error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newException
        End Try

        ' The Ok ready state here means the test ran; the grade is carried in result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    'Voir la doc de cette methode dans le framework
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Cleanup needs CommonTasks to return Ok, apart from one case handled below.
            Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' When CommonTasks returns None, the working-folder files are still closed before
                ' that None is returned. If the closing itself fails, its own state is returned
                ' instead. Other non-Ok states return with no cleanup.
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim result2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If result2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return result2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Cleanup order: restore the database settings, close the working copy, close any
            ' other files, restore the user settings, close whatever is still open in the working
            ' folder, then run the final tasks.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' Neither this call nor the restore before it returns a state that is checked; a
            ' failure can only come out as an exception.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            result = My.Component.TestComplete.CloseOtherFiles()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Restores the user-level settings through the same userParameters object that PreInit
            ' passed to SaveParamUser.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' The same call used in the None branch above, here run as part of normal cleanup.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Receives the working folder after all closing and restoring steps are done.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch expA As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            newException.ErrorNumber = enuExceptionNumber.AU1x8617_testcomplete_error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only after the whole cleanup sequence has returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
