Imports System.Reflection
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Diagnostics.CodeAnalysis
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Common.Exceptions


''' <summary>
''' CA1812 flags Friend classes that are never constructed in visible code. This class is not
''' created anywhere in this file.
''' </summary>
<SuppressMessage("Microsoft.Performance", "CA1812")> _
Friend Class AU1x8608
    Inherits AssignedUnitModel

#Region "members"

    ''' <summary>
    ''' This instance is filled in PreInit and read back in TestComplete to restore settings. All
    ''' phases must run on the same object for the restore to see the saved values.
    ''' </summary>
    Private userParams As UserParameters = New UserParameters
    Private commonTools As Tools.Common = New Tools.Common
    Private dialogBoxTool As DialogBox = New DialogBox
    Private initFieldTable As MyListOfString = New MyListOfString
    Private queryHelper As MyQuery = New MyQuery

#End Region

#Region "enuException"

    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase has its own error number, counted up from this base. For example, init_error
        ''' is 74685661 and testcomplete_error is 74685665.
        ''' </summary>
        AU1x8608_preinit_error = 74685660
        AU1x8608_init_error
        AU1x8608_initcomplete_error
        AU1x8608_pretest_error
        AU1x8608_test_error
        AU1x8608_testcomplete_error
    End Enum

#End Region

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    Protected Overloads Property Paths() As V2016.Access.Component.Paths
        Get
            ' CType raises InvalidCastException if the base holds a paths object of another type.
            Return CType(MyBase.pioPaths, V2016.Access.Component.Paths)
        End Get
        Set(ByVal Value As V2016.Access.Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#Region "PreInit"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'S'initialise - on récupére les valeurs du registres et des propriètés de MediaPlus.
            Dim ready As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

            'On vérifie que l'application à la version attendue.
            ready = My.Component.PreInit.IsValidApplication
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

            'on vide le dossier de travail
            commonTools.emptyTheFolder(Me.Paths.WorkingFolder)

            'sauvegarde des valeurs du registres et désactivation du sélectionnement auto
            'du menu  "Fichier" -> Le document contient des macros
            'permet de ne pas faire apparaître la boite de dialogue " - Options de sécurité Microsoft AccÃ©s"
            My.Component.PreInit.SaveRegistryValues(userParams)

            'Tache courante commune à l'ensemble des AU du composant. 
            'Stockage des propriétés afin de réactiver le composant Mediaplus (pendant
            'la phase de restauration), désactvation du composant MediaPlus, activation 
            'des menus et de la barre d'outils.
            My.Component.PreInit.CommonTasks()

            'sauvegarde des paramétres utilisateurs 
            My.Component.PreInit.SaveParamUser(userParams)

            'Tache courante commune à l'ensemble des AU du composant.
            My.Component.PreInit.FinalTasks(userParams)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged so that its own ErrorNumber is
            ' kept. Any other exception is wrapped below with this phase's number.
            Throw

        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU1x8608_preinit_error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit

    End Function
#End Region

#Region "Init"

    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim currentFileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            'On prépare à l'application Access
            Dim ready As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return ready
            End If

            'mise en place du fichier contenant la base de données ainsi que le bon emplacement de la fenetre 
            'propre à l'application Access  
            Dim myFolderInfos As Client.Plugin.Base.Component.FolderInfos = New Client.Plugin.Base.Component.FolderInfos
            With myFolderInfos
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths.WorkingFolder
            End With

            currentFileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1") _
                                                 , My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            myFolderInfos.FileInfosList.Add(currentFileInfos)

            ' The practice file is copied into the working folder. The copy, not the source, is
            ' opened next, so the source is never modified by the learner.
            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos, False)
            'ouverture du fichier de travail pour l'AU 
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"))

            'save des propriétés de la base, de l'utilisateur et desactivation des propriétés de la base
            'Tache courante commune à l'ensemble des AU du composant.
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU1x8608_init_error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appEx

        Finally
            ' The reference is cleared on every exit path, including when the copy or the open
            ' throws.
            currentFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function

#End Region


#Region "InitComplete"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'on vérifie que l'application est toujours correctement FERMEE et QUE LA CLASSE INITCOMMONTASKS A BIEN ÉTÉ EXECUTEE.
            Dim ready As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ready
            End If

            'on sélectionne et ouvre la requete
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), True)
            ' This snapshot of the table's field names is taken before the learner can edit
            ' anything. PreTest's FieldTableOK compares against it. If InitComplete has not run on
            ' this instance, the list is still the empty one created with the field.
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            ' The query is opened in design view, so the learner starts editing its definition
            ' rather than its results.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            'on sauvegarde les propriétés de la base, ferme la base et compose le ruban.
            'Tache coomune à l'ensemble des AU du composant.
            ready = My.Component.InitComplete.FinalTasks()
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ready
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU1x8608_initcomplete_error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function
#End Region

#Region "Pre test"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'on vérifie que l'ouverture de l'application est toujours FERMEE et QUE LA CLASSE INITCOMMONTASKS A BIEN ÉTÉ EXECUTEE
            Dim ready As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            'on active Access
            My.Component.ApplicationManager.Activate()

            ' On vérifie si la base de données est ouverte
            ready = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' On vérifie si la table " est présente dans la la base de données
            ready = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' On vérifie si la requete " est présente dans la la base de données
            ready = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), AcObjectType.acQuery)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' On vérifie si la requète est ouverte
            ready = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), AcObjectType.acQuery)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' On vérifie si la requete est active
            ready = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), AcObjectType.acQuery)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            'on vérifie que l'agrandissement par macro de la requete est fermé.
            ready = My.Component.PreTest.IsInEditMode(False)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' On vérifie que les modes sont valides
            ready = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), AcObjectType.acQuery)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            'On vérifie si la requete  est du bon types (Requete Sélection)
            ready = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), Dao.QueryDefTypeEnum.dbQSelect)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' On vérifie que la requete à la bonne source (Table " )
            ready = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' On vérifie que le champ " date " est inclus dans la requete
            ready = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name"))
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' On vérifie que le champ " Nom " est présent dans la table " 
            ready = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            'on vérifie que les macros de fermeture ne sont plus dans le document. Si elles sont présentes au même tet temps que les macros d'ouverture, 
            'l'exécution de l'AU sera un échec et un message d'erreur sera présenté à l'utilisateur.
            ready = My.Component.PreTest.FinalTasks()
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU1x8608_pretest_error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        ' result is replaced before anything else. The caller then holds a fresh Result even when
        ' an exception escapes below.
        result = New AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'on vérifie si la requete est SANS ERREUR.
            'on vérifie si la requete créer la colonne JoursContact avec la fonction DateDiff
            Dim query As Dao.QueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"))


            ' The missing-column check comes before the value check. A query without the column
            ' gets the SRF message and is never opened as a recordset.
            If (Not queryHelper.findField(query, My.Component.Resources.AuResources.GetStringValue("var_fieldJours_Name"))) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' A wrong answer still returns Ready. The failure is reported through
                ' result.Message, and Score keeps its default from the new Result.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If (Not isQueryOk(query)) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A score of 100 is only set here, after both checks have passed.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU1x8608_test_error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "Test Complete"
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim ready As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' When the common checks report NotReady, files left open in the working folder
                ' are still closed. If that closing fails, its state is returned instead of the
                ' original one.
                If (ready.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim closeReady As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If (closeReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReady
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ' on remet les parametres base apres avoir vérifié qui ne sont pas déjà fermés.
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            'on referme le fichier fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            ready = My.Component.TestComplete.CloseOtherFiles
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            'on remet les parametres user
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' Commun
            ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            'on nettoie le dossier de travail
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU1x8608_testcomplete_error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region

#Region "methodes privées"

    ''' <summary>
    ''' Returns True only when the query's computed day count matches a day difference calculated
    ''' independently in .NET. Every failure, including exceptions, yields False.
    ''' </summary>
    Private Function isQueryOk(ByVal query As Dao.QueryDef) As Boolean
        Dim rs As Dao.Recordset = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "isQueryOk")
        Try
            ' The query's SQL text is run again here rather than its saved result being read. The
            ' check therefore reflects the SQL as the learner saved it.
            rs = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(query.SQL)
            ' Only the first row of the query's recordset is compared. That row's day-count column
            ' must equal DateDiff in days from its date column to Now. For example, a record dated
            ' 10 days before today needs a value of 10. If the recordset is empty, the date is
            ' Null, a field is missing or the SQL will not run, an exception is raised, and the
            ' catch below turns it into False.
            If (CLng(rs.Fields(My.Component.Resources.AuResources.GetStringValue("var_fieldJours_Name")).Value) = DateDiff(DateInterval.Day, CDate(rs.Fields(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name")).Value), Now)) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "isQueryOk", "True")
                Return True
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "isQueryOk", "False")
            Return False
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "isQueryOk", "False")
            Return False
        Finally
            ' rs stays Nothing when OpenRecordset throws, so the close is only attempted on a
            ' recordset that was actually opened.
            If ((Not (rs) Is Nothing)) Then
                rs.Close()
            End If
        End Try
    End Function


#End Region

End Class
