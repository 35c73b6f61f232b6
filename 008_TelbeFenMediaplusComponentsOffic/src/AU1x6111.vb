Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component

Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access

''' <summary>
''' Assigned unit for one Access exercise. PreInit and Init prepare and open a copy of the
''' database, InitComplete opens the table and records its initial shape, PreTest checks that
''' the work can be graded, Test grades the date sort, and TestComplete restores settings and
''' closes files.
''' </summary>
Friend Class AU1x6111
    Inherits AssignedUnitModel

#Region "Declarations"

    'Parametres Utilisateur
    Private userParameters As New UserParameters

    'boite a outils
    Private common As New Tools.Common()
    Private dialogbox As New DialogBox()


    'utilise une liste de string, car tous mes parametres sont des strings
    Private initFieldTable As New MyListOfString

    ' nombres d'enregistrement
    Private countRecord As Integer = 0


#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid()
        End Get
    End Property

    Protected Property Paths As Component.Paths
        Get
            ' This throws InvalidCastException if pioPaths holds another type. The phases read
            ' WorkingFolder, SourceFilePath and file paths through it.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Only the first value is set explicitly. The others follow by one each, so PreInit_Error
    ''' is 44506878 and DateEmpty is 44506884.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6111_PreInit_Error = 44506878
        AU1x6111_Init_Error
        AU1x6111_InitComplete_Error
        AU1x6111_PreTest_Error
        AU1x6111_Test_Error
        AU1x6111_TestComplete_Error
        AU1x6111_DateEmpty

    End Enum
#End Region

#Region " Méthodes du cycle de vie "

    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            'attribution des valeurs des ressources dans les variables
            'et verifie l'existence des fichiers
            Dim preInitReadyState As ReadyState
            'attribut les ressources
            preInitReadyState = My.Component.PreInit.initAU(Resources)
            If preInitReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return preInitReadyState
            End If


            'verifie que la version de l'application installee soit compatible 
            'verifie qu'il n'existe pas d'autres instance de l'application
            preInitReadyState = My.Component.PreInit.IsValidApplication()
            ' The steps below change the working folder and saved settings, so they must not
            ' run if the application check failed.
            If preInitReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return preInitReadyState
            End If

            '======================================================================================================

            'vide le dossier de l'utilisateur
            common.emptyTheFolder(Paths.WorkingFolder)

            'copy des parametres de la base de registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'reinitialise les parametres utilisateurs et mets a jour les parametres application
            My.Component.PreInit.CommonTasks()


            'sauvegarde des valeurs des preferences de l'utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)

            'note : comme je n'ai pas ecraser de parametres application ici, pas besoin de restorer les parametres
            'utilisateurs a la fin de la phase de pretest


            'effectue les taches finales de l'assignea unit.
            My.Component.PreInit.FinalTasks(userParameters)

        Catch wex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged, so its error number is
            ' kept. Any other exception is wrapped below with this phase's number. The same
            ' pattern is used in every phase.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim wexGeneric As New WindowsApplicationException( _
                                    "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                    Me.GetType.ToString(), ex)
            wexGeneric.ErrorNumber = enuExceptionNumber.AU1x6111_PreInit_Error
            Trace.TraceError("Error : " & wexGeneric.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wexGeneric

        End Try

        ' The trace is closed on each exit path, so that DebutTrace and FinTrace stay paired.
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' The base implementation is reached only when every step above returned Ok.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim FilesInfos As FileInfos
        Dim oFoldersInfos As FolderInfos

        Try

            Dim initReadyState As ReadyState
            'copie et ouvre les fichiers de la méthode
            'verifie que les applis et fichiers sont installés

            'verifie l'installation de module complementaires
            initReadyState = My.Component.Init.CommonTasks(AuResources)
            If initReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return initReadyState
            End If

            '======================================================================================================

            oFoldersInfos = New FolderInfos()
            'on choisit le dossier source et le dossier de destination
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths.WorkingFolder
            ' on creer un objet fileinfos qui contient le nom du fichier source
            ' et le nom du fichier de destination
            FilesInfos = New FileInfos(AuResources.GetStringValue("File_SourceName_1"), AuResources.GetStringValue("File_DestinationName_1"))
            'on ajoute ce couple fichier source - fichier destination dans
            'la liste des elements a copier
            oFoldersInfos.FileInfosList.Add(FilesInfos)
            'copie physiquement les fichiers
            FileSystem.FileCopy(oFoldersInfos, False)


            'Ouvre l'application
            ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wexGeneric As New WindowsApplicationException( _
                                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                    Me.GetType.ToString(), ex)
            wexGeneric.ErrorNumber = enuExceptionNumber.AU1x6111_Init_Error
            Trace.TraceError("Error : " & wexGeneric.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wexGeneric
        Finally
            ' These lines only drop the local references. Nothing is closed here.
            FilesInfos = Nothing
            oFoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' Init copies the source file into the working folder under File_DestinationName_1 and
        ' opens that copy, so the file in the source folder is never opened.
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            Dim initcompleteReadyState As ReadyState

            initcompleteReadyState = My.Component.InitComplete.CommonTasks()
            If initcompleteReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return initcompleteReadyState
            End If

            '======================================================================================================

            'selectionne la table dans le menu fenetre 
            ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, _
                                                              AuResources.GetStringValue("Var_Table"), _
                                                              True)

            'ouvre la table
            ApplicationManager.Application.DoCmd.OpenTable(AuResources.GetStringValue("Var_Table"), _
                                                            AcView.acViewNormal, _
                                                            AcOpenDataMode.acEdit)


            'recupere les champs de la tables
            initFieldTable = common.getFields(AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'recupere le nombre d'enregistrement dans la table
            countRecord = ApplicationManager.Application.CurrentDb.TableDefs.Item(AuResources.GetStringValue("Var_Table")).RecordCount


            'sauvegarde des valeurs des preferences de l'utilisateur
            initcompleteReadyState = My.Component.InitComplete.FinalTasks()
            If initcompleteReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return initcompleteReadyState
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wexGeneric As New WindowsApplicationException( _
                                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                    Me.GetType.ToString(), ex)
            wexGeneric.ErrorNumber = enuExceptionNumber.AU1x6111_InitComplete_Error
            Trace.TraceError("Error : " & wexGeneric.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wexGeneric

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' The checks run in dependency order: database open, table exists, table open, table
    ''' active, no field being edited, normal mode, datasheet view, fields, record count, then
    ''' dates. Each check assumes the ones before it passed.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            Dim pretestReadyState As ReadyState

            pretestReadyState = My.Component.PreTest.CommonTasks()
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pretestReadyState
            End If

            'on rend actif l'application
            ApplicationManager.Activate()

            '======================================================================================================

            'verifie que la base de donnee soit ouverte
            pretestReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pretestReadyState
            End If

            'verifie si la table existe bien dans la db
            pretestReadyState = My.Component.PreTest.isObjectExist(AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pretestReadyState
            End If

            'verifie que la table soit bien ouverte
            pretestReadyState = My.Component.PreTest.isObjectOpened(AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pretestReadyState
            End If

            'verifie que la table soit bien activee, premiere au niveau du front
            pretestReadyState = My.Component.PreTest.isObjectActivated(AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pretestReadyState
            End If

            'verifie si il n'y a pas de champs en cours d'edition
            pretestReadyState = My.Component.PreTest.IsInEditMode(False)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pretestReadyState
            End If


            'verifie si la table est au format normal (et non Tableur,graphe ou croise dynamique ...)
            pretestReadyState = My.Component.PreTest.IsValidMode(AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pretestReadyState
            End If


            'on verifie que la vue de la table soit correcte
            pretestReadyState = My.Component.PreTest.isTableViewOk(AuResources.GetStringValue("Var_Table"), AcCurrentView.acCurViewDatasheet)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pretestReadyState
            End If

            'verifie l'existence des champs de la table
            pretestReadyState = My.Component.PreTest.FieldTableOK(AuResources.GetStringValue("Var_Table"), initFieldTable)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pretestReadyState
            End If

            'verifie si les nombres d'enregistrement sont les bons
            pretestReadyState = My.Component.PreTest.CountRecord(AuResources.GetStringValue("Var_Table"), countRecord)
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pretestReadyState
            End If

            'verifie que la date est renseignee
            pretestReadyState = DateEmpty()
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pretestReadyState
            End If

            pretestReadyState = My.Component.PreTest.FinalTasks()
            If pretestReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pretestReadyState
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wexGeneric As New WindowsApplicationException( _
                                   "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                   Me.GetType.ToString(), ex)
            wexGeneric.ErrorNumber = enuExceptionNumber.AU1x6111_PreTest_Error
            Trace.TraceError("Error : " & wexGeneric.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wexGeneric
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState

        ' With Var_Table "T" and Var_FieldDate "D", strOrder becomes "[T].[D] DESC", which is
        ' the exact text compared with the datasheet's OrderBy.
        Dim strOrder As String = String.Empty       'contient les champs par ordre chronologique decroissant
        result = New Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' Test reads Screen.ActiveDatasheet, so it depends on PreTest having confirmed that
        ' the table is open, active and in datasheet view.
        Try

            'filtre par ordre chronologique decroissant
            strOrder = "[" & AuResources.GetStringValue("Var_Table") & "].[" & AuResources.GetStringValue("Var_FieldDate") & "] DESC"

            'verifie si la colonne de date est masquee
            If CType(ApplicationManager.Application.Screen.ActiveDatasheet.Controls.Item(AuResources.GetStringValue("Var_FieldDate")), Microsoft.Office.Interop.Access.TextBox).ColumnHidden = True Then
                ' The order of these branches matters. A hidden date column is reported first,
                ' even if the sort is correct. The learner gets a message when the grade is a
                ' fail, but the ReadyState is still Ok, and only the final branch sets Score.
                result.Message = AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf ApplicationManager.Application.Screen.ActiveDatasheet.OrderBy.IndexOf(strOrder) = -1 Then        'il n'y a pas d'ordre chronologique decroissant
                ' Reached when OrderBy does not contain strOrder at all, including when it is
                ' empty.
                result.Message = AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf ApplicationManager.Application.Screen.ActiveDatasheet.OrderBy <> strOrder Then
                ' Reached when OrderBy contains strOrder but also other text. For example,
                ' "[T].[D] DESC, [T].[X]" gives Html_Response_C rather than a pass.
                result.Message = AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' A pass requires OrderBy to equal strOrder exactly, with the column visible.
                result.Score = 100
                result.Message = AuResources.HtmlWellDone
            End If


        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wexGeneric As New WindowsApplicationException( _
                                   "Une erreur est survenue durant la phase du test de la classe : " & _
                                   Me.GetType.ToString(), ex)
            wexGeneric.ErrorNumber = enuExceptionNumber.AU1x6111_Test_Error
            Trace.TraceError("Error : " & wexGeneric.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wexGeneric
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim testCompleteReadyState As ReadyState

            testCompleteReadyState = My.Component.TestComplete.CommonTasks()

            If testCompleteReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only when PreTest failed are the working files closed before returning.
                ' Other non-Ok states return without restoring any settings.
                If testCompleteReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'au cas ou la phase de PreTest se serait mal passe, on ferme le fichier de la methode
                    Dim closeReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return testCompleteReadyState
            End If


            'restoration des parametres basedonnee avant la phase de PreInit
            My.Component.TestComplete.RestoreParamDatabase(userParameters)


            'termine la macro et ferme le context
            'apres cette methode, tous les objets recuperees par mediaplus et non liberer ne
            ' sont pas devant Mediaplus
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)



            'test si les fichiers ont bien ete fermes
            testCompleteReadyState = My.Component.TestComplete.CloseOtherFiles()
            If testCompleteReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return testCompleteReadyState
            End If

            'restauration des parametres utilisateurs avant la phase d'init
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'fermeture de tous les fichiers
            testCompleteReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

            If testCompleteReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return testCompleteReadyState
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wexGeneric As New WindowsApplicationException( _
                                   "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                   Me.GetType.ToString(), ex)
            wexGeneric.ErrorNumber = enuExceptionNumber.AU1x6111_TestComplete_Error
            Trace.TraceError("Error : " & wexGeneric.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wexGeneric
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Méthodes publiques"

    'verifie qu'aucun enregistrement n'a de date vide
    Private Function DateEmpty() As ReadyState

        Dim messageContent As New MessageBoxContent()
        Dim recordSet As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim bIsNull As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString(), "DateEmpty")

        Try

            ' The loop runs RecordCount times from the first record and stops at the first
            ' null date. On an empty table, MoveFirst raises a DAO error, which is wrapped
            ' with the DateEmpty number.
            Dim iCount As Integer
            ' A table-type recordset is opened on the live table, so the loop below sees the
            ' learner's current records.
            recordSet = ApplicationManager.Application.CurrentDb.OpenRecordset(AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)
            'deplace le curseur sur le premier record
            recordSet.MoveFirst()

            'pour tous les enregistrements, on teste si le champDATE est vide
            For iCount = 0 To (recordSet.RecordCount - 1)
                ' This relies on initFieldTable holding at least eight names, captured in
                ' InitComplete. The eighth name is used as the date field here, whereas Test
                ' uses Var_FieldDate.
                If IsDBNull(recordSet.Fields.Item(initFieldTable(7)).Value) Then
                    bIsNull = True
                    Exit For
                End If
                'bouge au record suivant
                recordSet.MoveNext()
            Next

            If bIsNull = True Then
                ' Affiche le message utilisateur
                With messageContent
                    .Message = AuResources.GetStringValue("General_Message_D")
                    .Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace(Me.GetType.ToString(), "DateEmpty", "ShowDialogAndStartAgain")
                ' The state is not a failure. A warning is shown and the phase runs again, so
                ' the learner can fill in the missing dates first.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageContent)
            End If
            TraceHelp.FinTrace(Me.GetType.ToString(), "DateEmpty", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "DateEmpty")
            Throw
        Catch ex As Exception
            Dim wexGeneric As New WindowsApplicationException("Une erreur est survenue durant la fonction DateEmpty du point 111", ex)
            wexGeneric.ErrorNumber = enuExceptionNumber.AU1x6111_DateEmpty
            Trace.TraceError("Error : " & wexGeneric.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "DateEmpty")
            Throw wexGeneric
        Finally
            If recordSet IsNot Nothing Then recordSet.Close()
            recordSet = Nothing
        End Try
    End Function


#End Region

End Class
