' Runs one Access exercise through the assigned-unit lifecycle. It copies a database into a
' working folder, opens a named query in design view, and later scores whether the user switched
' that query to datasheet view without changing its SQL or its column set. The phases run in
' order: PreInit, Init, InitComplete, PreTest, Test, TestComplete. They share state through
' fields: userParameters is filled in PreInit and restored in TestComplete, while the table's
' field names and the query's SQL are captured in InitComplete and checked in PreTest and Test.
' Each phase hands common work to My.Component helpers and stops at the first ReadyState that is
' not Ok.
#Region " Imports "

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports DAO = Microsoft.Office.Interop.Access.Dao

#End Region ' Imports 

''' <summary>
''' Each overridden phase follows the same shape: open a trace, run checks that each return a
''' ReadyState, and return the first non-Ok state after closing the trace, or else finish with the
''' base class's version of the same phase. A WindowsApplicationException is rethrown untouched, so
''' its own error number survives. Any other exception is wrapped in a new one that carries this
''' phase's number from enuExceptionNumber, logged, and then thrown.
''' </summary>
Friend Class AU1x6604
    Inherits AssignedUnitModel

#Region " Declaration des variables "
    'Objet utilité pour la gestion d'erreur et de tracing
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Shared helper used to empty the working folder in PreInit and to read the table's field
    ''' names in InitComplete.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    'Utilisées pour le pré-test
    Private initFieldTable As New Tools.MyListOfString
    'Utilisée pour le test
    Private myQuery As New Tools.MyQuery
    ''' <summary>
    ''' SQL text of the query as read in InitComplete, right after the query was opened in design
    ''' view. Test compares it with the current SQL, so any edit to the query's statement yields
    ''' Html_Response_B. It is Nothing until InitComplete has run.
    ''' </summary>
    Private sqlInitString As String

#End Region ' Déclaration des variables 

#Region " GUID "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim g As New System.Guid()
            Return g
        End Get
    End Property
#End Region ' GUID 

#Region " Nom d'UA target "
    ''' <summary>
    ''' Typed wrapper over the inherited pioPaths. WorkingFolder, SourceFilePath and Item(key) are
    ''' read from it in several phases, and PreInit already reads WorkingFolder from it, so it has
    ''' to hold a value by then.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region ' Nom d'UA Target 

#Region " Nombres d'erreurs "

    ''' <summary>
    ''' One error number per phase, assigned only to exceptions that are not already a
    ''' WindowsApplicationException, so a logged number tells in which phase a foreign exception
    ''' arose.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6604_PreInit_Error = 44507255
        AU1x6604_Init_Error = 44507256
        AU1x6604_InitComplete_Error = 44507257
        AU1x6604_PreTest_Error = 44507258
        AU1x6604_Test_Error = 44507259
        AU1x6604_TestComplete_Error = 44507260
    End Enum

#End Region ' Nombres d'erreurs 

#Region " Pre Init "

    ''' <summary>
    ''' Checks the environment, then prepares the working folder and the registry. A failed check
    ''' returns its ReadyState without calling the base PreInit, and the later preparation steps are
    ''' skipped.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Dim ETreadyState As ReadyState

        Try
            'Init du Component
            'Vérifie que le composant Appli_Access accompagne bien cette UA.
            ETreadyState = My.Component.PreInit.initAU(Me.Resources)
            If ETreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ETreadyState
            End If
            'Vérifie que la version d'Access installée est valide, sinon erreur.
            ETreadyState = My.Component.PreInit.IsValidApplication()
            ' The Access version is checked only after initAU returned Ok, so a missing component
            ' is reported before any version problem.
            If ETreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ETreadyState
            End If
            'Vide le répertoire de travail s'il contient des fichiers.
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            'Sauvegarde quelques valeurs de la base de registres ....
            My.Component.PreInit.SaveRegistryValues(userParameters)
            'Sauvegarde un quesystère de paramétrages dans la base de registre (NoShowSplashScreen/NoVerifyShortcut)
            My.Component.PreInit.CommonTasks()
            'Sauvegarde les paramètres  "Repertoire De Travail/Annuler" dans la base de registre.
            My.Component.PreInit.SaveParamUser(userParameters)
            'Tache commune : démarrage Access et close Database.
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6604_PreInit_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ex
        End Try
        ' Reached only when every step above finished without an exception. The helper calls after
        ' the two checks are not tested for a result, so they can stop the phase only by throwing.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region ' PreInit 

#Region " Init "

    ''' <summary>
    ''' Copies the exercise database from the source path into the working folder and opens the copy
    ''' in Access, so the user's edits never touch the source file.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim myFileInfo As FileInfos
        Dim CopyPathFolder As FolderInfos
        Dim ETreadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' Common initialisation runs first; if it is not Ok, no file is copied and no database
            ' is opened.
            ETreadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If ETreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return ETreadyState
            End If
            'Taches Spécifiques à cette UA             
            CopyPathFolder = New FolderInfos

            'Copie du fichier ciblé dans le répertoire de travail pour ne rien modifier sur le CD.
            CopyPathFolder.SourceFolder = Me.Paths.SourceFilePath
            CopyPathFolder.DestinationFolder = Me.Paths.WorkingFolder
            ' The file to copy is named by the resource key File_SourceName_1 and saved under the
            ' name from File_DestinationName_1. The same key is later passed to Paths.Item to
            ' locate the copy in Init, PreTest and TestComplete.
            myFileInfo = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                                       My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            CopyPathFolder.FileInfosList.Add(myFileInfo)
            Client.Plugin.Base.Component.FileSystem.FileCopy(CopyPathFolder, False)

            ' Opens the copied file, not the source, as Access's current database; the second
            ' argument False opens it non-exclusively.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6604_Init_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw ex
        Finally
            ' Releases the local references whether the copy succeeded or threw.
            myFileInfo = Nothing
            CopyPathFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region ' Init 

#Region " Init Complete "

    ''' <summary>
    ''' Puts the query in the state the exercise starts from and records the baseline values that
    ''' PreTest and Test compare against.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Dim ETReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ETReadyState = My.Component.InitComplete.CommonTasks()
            If ETReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return ETReadyState
            End If

            With My.Component.ApplicationManager.Application

                'Spécifique a cette UA
                Dim MyQueryDef As DAO.QueryDef
                ' Selects the query before opening it; the final True argument makes the selection
                ' in the navigation pane rather than in an open window.
                .Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, _
                                               My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), _
                                               True)

                ' Captures the table's field names now, before the user acts, so that PreTest can
                ' pass this list to FieldTableOK for comparison with the table as it is then.
                initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), _
                                                  Tools.Common.paramField.name, True)

                ' The query is opened in design view with edit access. The exercise counts as
                ' solved only once the user moves it to datasheet view, which Test checks.
                .Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
                MyQueryDef = .Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"))
                ' The SQL is read from the query's QueryDef after the query is open and kept for
                ' Test.
                sqlInitString = MyQueryDef.SQL
                ' FinalTasks runs only after both baselines are stored, and a non-Ok state here
                ' skips the base InitComplete.
                ETReadyState = My.Component.InitComplete.FinalTasks()
                If ETReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                    Return ETReadyState
                End If

            End With

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6604_InitComplete_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region ' InitComplete 

#Region " PreTest "

    ''' <summary>
    ''' Refuses to start the test unless the working database, the table and the query are in the
    ''' expected state. The checks run in order and the first non-Ok result is returned, so each
    ''' later check can assume the earlier ones passed.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim EtReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            EtReadyState = My.Component.PreTest.CommonTasks()
            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If
            'Se met en Focus 
            My.Component.ApplicationManager.Activate()

            ' Confirms that the open database is the working copy opened in Init, located through
            ' the same File_DestinationName_1 key.
            EtReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If

            ' Existence of the table and the query is checked before any state of the query, so a
            ' missing object is reported as missing rather than as a view or type problem.
            EtReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If
            EtReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If
            ' The query must be open and be the active object, because Test reads the view of
            ' whatever object Access reports as current.
            EtReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If
            EtReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If
            'La vue CurrentView de AcObjectType.acQuery()  est : 
            ' Pour AcView.acViewDesign = 1 pour Création 
            ' Pour AcView.acViewNormal = 0 pour Feuille de données 
            ' On souhaite que l'aplication ne soit pas en mode création 

            EtReadyState = My.Component.PreTest.IsInEditMode(False)

            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If
            EtReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If
            EtReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery)
            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If

            'La propriété QueryDef.Type() doit etre dbQSelect
            EtReadyState = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), DAO.QueryDefTypeEnum.dbQSelect)
            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If

            ' SourceQueryOK receives both names; the table is the same one whose field list was
            ' captured in InitComplete.
            EtReadyState = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If

            ' Compares against initFieldTable, which only InitComplete fills. Without InitComplete
            ' this would pass the list created at declaration instead of the recorded one.
            EtReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If
            EtReadyState = My.Component.PreTest.FinalTasks()
            If EtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return EtReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6604_PreTest_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' The base PreTest runs only after every check returned Ok.
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Scores the user's work in three steps. A wrong answer is reported through result.Message
    ''' while the phase still returns Ok, so only an exception marks a technical failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' A fresh Result is assigned before the Try, so the caller receives a new object even when
        ' an exception is thrown later.
        result = New Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' Si attributs de FormeView n'est pas bon on arrete ! qui Passe 
            If My.Component.ApplicationManager.Application.CurrentData.AllQueries.Item(My.Component.ApplicationManager.Application.CurrentObjectName).CurrentView <> Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                Dim MyQueryDef As DAO.QueryDef

                ' The QueryDef is read by its resource name, whereas the view check above used the
                ' active object's name. Both point to the same query only when PreTest's
                ' activation check held.
                MyQueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryClients_Name"))
                'Test sur la propriété Sql : si elle a changé on arrête 
                If sqlInitString <> MyQueryDef.SQL Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
                'Test sur les fields si ce n'est pas la meme que pas avant   on arrete et on dit QUE les ajouts de champs ne sont pas corrects 
                'Recuperes la query et verifie le count avec la fonction   "count" du grid de donné pourtrouver le nomre de colonnes 

                If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls.Count <> myQuery.getFields(MyQueryDef).Count Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    ' Score is set only on this branch, the single path that reaches the well-done
                    ' message.
                    result.Score = 100
                    result.Message = My.Component.Resources.AuResources.HtmlWellDone
                End If
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6604_Test_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ex
        End Try
        'appelle ici pour ne pas être tenter de mettre un 'return'
        'avant...

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " Test Complete "

    ''' <summary>
    ''' Undoes what the earlier phases set up: it restores the saved settings, closes the working
    ''' database and other files, and clears the working folder.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim etReadyState As ReadyState
            etReadyState = My.Component.TestComplete.CommonTasks()
            If etReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files under the working
                ' folder. If that close fails, its state is returned; otherwise the original None
                ' is returned. In both cases the restore steps below are skipped.
                If etReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim resultclose As ReadyState
                    resultclose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If resultclose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return resultclose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return etReadyState
            End If

            ' Reads back the values that PreInit saved into this same userParameters instance.
            My.Component.TestComplete.RestoreParamDatabase(Me.userParameters)

            ' The working copy is closed before the other files and before the working folder is
            ' closed and cleared; its result is not checked here.
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            etReadyState = My.Component.TestComplete.CloseOtherFiles()

            If etReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return etReadyState
            End If
            'Remet les paramètres "Repertoire De Travail / Annuler" a false;
            My.Component.TestComplete.RestoreParamUser(Me.userParameters)

            'Ferme tous les fichiers précédemment ouvert 
            etReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If etReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return etReadyState
            End If
            'Supprime les fichiers présents dans le répertoire de travail 

            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6604_TestComplete_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base TestComplete is reached only if each close step returned Ok and nothing threw.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
