' Runs one Access exercise through six phases that the host calls in order: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit empties the working folder and saves
' settings into userParameters. Init copies the source database into that folder and opens the
' copy, and InitComplete opens the orders table for the learner. PreTest checks that state, Test
' grades the table's field layout, and TestComplete restores the settings kept in userParameters
' and closes the files. The phases share userParameters and Paths: the working folder and the
' "File_DestinationName_1" entry tie the copy, the checks and the clean-up together.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component

''' <summary>
''' Each overridden phase brackets its work with DebutTrace/FinTrace. On every exit path, normal or
''' error, FinTrace is called exactly once.
''' </summary>
Friend Class AU1x6202
    Inherits AssignedUnitModel

#Region "Private Variables"
    ''' <summary>
    ''' Filled during PreInit by SaveRegistryValues, SaveParamUser and FinalTasks, and read back in
    ''' TestComplete by RestoreParamDatabase and RestoreParamUser. The same instance must survive
    ''' from PreInit to TestComplete, or the restore would see fresh values instead of the saved
    ''' ones.
    ''' </summary>
    Private userParameters As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Only used in PreInit to empty the working folder.
    ''' </summary>
    Private common As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.Common
    Private dialogbox As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.DialogBox
#End Region

#Region "Public Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim guidValue As System.Guid
            Return guidValue
        End Get
    End Property
#End Region

#Region "Protected Properties"
    ''' <summary>
    ''' Declared Shadows, so a call made through a base-typed reference reaches the base member, not
    ''' this one. Both read and write go straight to the inherited pioPaths field.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region "Private Enumerations"
    ''' <summary>
    ''' Each phase stores its own code in WindowsApplicationException.ErrorNumber, so a logged error
    ''' shows which phase failed. The six values are consecutive, one per phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6202_PreInit_Error = 44506951       'Erreur dans la phase PreInit de la classe AU1x6202
        AU1x6202_Init_Error = 44506952          'Erreur dans la phase Init de la classe AU1x6202
        AU1x6202_InitComplete_Error = 44506953  'Erreur dans la phase InitComplete de la classe AU1x6202
        AU1x6202_PreTest_Error = 44506954       'Erreur dans la phase PreTest de la classe AU1x6202
        AU1x6202_Test_Error = 44506955          'Erreur dans la phase Test de la classe AU1x6202
        AU1x6202_TestComplete_Error = 44506956  'Erreur dans la phase TestComplete de la classe AU1x6202
    End Enum

#End Region

#Region "Public Methods : PreInit, Init, InitComplete, PreTest, Test, TestComplete"
    ''' <summary>
    ''' Setup steps run in a fixed order, and a non-Ok ReadyState from initAU or IsValidApplication
    ''' is returned at once, so the folder is not emptied and no settings are saved. Only when every
    ''' step passes does the base PreInit decide the final state.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim objReadystate As ReadyState

            'Initialiser l'AU
            objReadystate = My.Component.PreInit.initAU(Resources)
            ' A failed AU initialisation stops the phase here; checking the application only makes
            ' sense once the AU is set up.
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objReadystate
            End If

            'Vérifier si l'application démarre correctement
            objReadystate = My.Component.PreInit.IsValidApplication

            ' The working folder is emptied only after the application is known to start
            ' correctly, so Init's copy later lands in an empty folder.
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objReadystate
            End If

            'vider le répertoire de travail
            common.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarde des parametres
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Sauvegarde des parametres de l'application commune a tous les AU^s
            My.Component.PreInit.CommonTasks()

            'Sauvegarde des parametres utilisateur - Spécifique à chaque AU
            My.Component.PreInit.SaveParamUser(userParameters)

            'Tache de fin
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged,
            ' keeping the error number it already carries. Only other exceptions get wrapped with
            ' the PreInit code below.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, so its stack and message stay
            ' available to the caller.
            Dim werreur As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            werreur.ErrorNumber = enuExceptionNumber.AU1x6202_PreInit_Error
            Trace.TraceError("Error : " + werreur.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw werreur
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The overriding code's own result is never returned on success; the base implementation
        ' has the last word.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies one file, named by the "File_SourceName_1" and "File_DestinationName_1" resources,
    ''' from Paths.SourceFilePath into Paths.WorkingFolder. It then opens the copy as Access's
    ''' current database. Later phases rely on that database being the current one.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside Try so that the Finally block can clear them on every path, including
        ' exceptions.
        Dim objFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim infos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            Dim objReadystate As ReadyState

            ' Common initialisation must succeed before any file is copied; a non-Ok state is
            ' passed back without touching the working folder.
            objReadystate = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return objReadystate
            End If

            ' Copie du fichier dans le répertoire de travail
            infos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            infos.SourceFolder = Paths.SourceFilePath
            infos.DestinationFolder = Paths.WorkingFolder
            objFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' The copy list holds a single entry, so exactly one file is copied per run.
            infos.FileInfosList.Add(objFileInfos)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(infos, False)

            ' Opens the database non-exclusively, at the path registered in Paths under the same
            ' key used for the copy's destination name.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"), False, "")

            ' The return value of FinalTasks is not checked here, unlike in InitComplete and
            ' PreTest.
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim werreur As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            werreur.ErrorNumber = enuExceptionNumber.AU1x6202_Init_Error
            Trace.TraceError("Error : " & werreur.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw werreur
        Finally
            objFileInfos = Nothing
            infos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Sets the exercise's starting screen: it first highlights the orders table in the navigation
    ''' pane (InDatabaseWindow True), then opens it in normal view in edit mode. Both calls use the
    ''' same resource name, so renaming the table means changing only "var_tableCommandes_Name".
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            Dim objReadystate As ReadyState

            ' If common tasks fail, the table is not opened and their state is returned as-is.
            objReadystate = My.Component.InitComplete.CommonTasks()
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return objReadystate
            End If

            'lancer l'exercice : ouvrir la table tableCommandes
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            'Tache de fin
            objReadystate = My.Component.InitComplete.FinalTasks()
            ' A non-Ok state from FinalTasks is returned instead of calling the base InitComplete.
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return objReadystate
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim werreur As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            werreur.ErrorNumber = enuExceptionNumber.AU1x6202_InitComplete_Error
            Trace.TraceError("Error : " & werreur.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw werreur
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of checks in a fixed order, and the first non-Ok result is returned with no
    ''' later check run. The order matters because each check assumes the earlier ones passed: the
    ''' database is open, the table exists, then it is opened, active, not in edit mode, and in the
    ''' expected view.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim objReadystate As ReadyState

            objReadystate = My.Component.PreTest.CommonTasks()
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadystate
            End If

            'S'assurer que la fenetre Access est active
            My.Component.ApplicationManager.Activate()

            'Vérifier que la base est ouverte
            objReadystate = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadystate
            End If
            'Vérifier si la table tableCommandes existe
            objReadystate = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadystate
            End If
            'Vérifier si la table tableCommandes est ouverte
            objReadystate = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadystate
            End If
            'Vérifier si la table tableCommandes est activate
            objReadystate = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadystate
            End If
            'Vérifier si la base est en mode d'édition
            objReadystate = My.Component.PreTest.IsInEditMode(False)
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadystate
            End If
            'vérifier que le mode d'affichage de l'objet est correct
            objReadystate = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadystate
            End If

            ' FinalTasks runs only when every earlier check has passed.
            objReadystate = My.Component.PreTest.FinalTasks()
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadystate
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim werreur As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            werreur.ErrorNumber = enuExceptionNumber.AU1x6202_PreTest_Error
            Trace.TraceError("Error : " & werreur.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw werreur
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the structure of the orders table. A learner's mistake is not an error: each failed
    ''' rule sets result.Message to one response resource and returns Ok, and only a full pass sets
    ''' Score to 100. The rules are checked in this order: exactly three fields (A), the Règle field
    ''' exists (B), it is Boolean (C), NumCom and DateCom exist (E), and they sit at positions 0 and
    ''' 1 (D).
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim bFind As Boolean = False
        Dim iIndCommande As Integer = -1
        Dim iIndDate As Integer = -1
        Dim oTableDef As Microsoft.Office.Interop.Access.Dao.TableDef
        Dim iField As Integer
        ' Assigned only when the Règle field is found. The bFind check comes before its only read,
        ' so it is never compared before being set.
        Dim oTypeField As Microsoft.Office.Interop.Access.Dao.DataTypeEnum
        ' The ByRef result is replaced at once, so the caller never sees values left over from an
        ' earlier run.
        result = New Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' TableDefs.Item throws if the table is missing. That exception is wrapped below with
            ' the Test code, so a missing table becomes an error, not a graded answer.
            oTableDef = My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"))

            ' With three fields, passing every later rule leaves only index 2 for Règle.
            If oTableDef.Fields.Count <> 3 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'vérifier si le champ Règle existe
            For iField = 0 To oTableDef.Fields.Count - 1
                If oTableDef.Fields.Item(iField).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_FieldRegle_Name").ToLower Then
                    bFind = True
                    oTypeField = oTableDef.Fields.Item(iField).Type
                End If
                'récupéer si elle existe l'index du champ NumCom
                If oTableDef.Fields.Item(iField).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name").ToLower Then
                    iIndCommande = iField
                End If
                'récupérer si elle existe l'index du champ DateCom
                If oTableDef.Fields.Item(iField).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_FieldDateCom_Name").ToLower Then
                    iIndDate = iField
                End If
            Next
            If Not bFind Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'vérifier si on a bon type de champ
            If oTypeField <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbBoolean Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'si un des deux champs n'a pas été trouvé
            If iIndCommande = -1 Or iIndDate = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'vérifier si les champs sont dans le bon ordre
            If Not iIndCommande = 0 Or Not iIndDate = 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The only place a score is set. Every earlier return leaves Score as the fresh Result
            ' created at the start had it.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim werreur As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            werreur.ErrorNumber = enuExceptionNumber.AU1x6202_Test_Error
            Trace.TraceError("Error : " & werreur.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw werreur

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Unlike the other phases, Test returns its own Ok and never calls the base Test.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after the test. On the normal path, database settings are restored while the
    ''' working file is still open, then that file and other files are closed, user settings are
    ''' restored, and everything left open in the working folder is closed before finalTasks. A
    ''' non-Ok state returned along the way stops the rest of the clean-up.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim objReadystate As ReadyState

            objReadystate = My.Component.TestComplete.CommonTasks()
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When common tasks return None rather than another non-Ok state, files in the
                ' working folder are still closed before returning. If that close also fails, its
                ' state is returned instead of the None state.
                If objReadystate.ReadyState = ReadyState.EnuReadyState.None Then
                    'fermer tous les fichiers du répertoire de travail
                    Dim objCloseReadystate As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If objCloseReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return objCloseReadystate
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadystate
            End If

            'restaurer les paramètres base
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            'fermer les fichiers base ouverts
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            'fermer les autres fichiers
            objReadystate = My.Component.TestComplete.CloseOtherFiles()
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadystate
            End If
            'restaurer les paramètres user
            My.Component.TestComplete.RestoreParamUser(userParameters)
            'fermer tous les fichiers du répertoire de travail
            objReadystate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If objReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadystate
            End If

            'faire les taches de fin de plugin
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim werreur As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            werreur.ErrorNumber = enuExceptionNumber.AU1x6202_TestComplete_Error
            Trace.TraceError("Error : " & werreur.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw werreur
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' On success, the base TestComplete supplies the final state.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
