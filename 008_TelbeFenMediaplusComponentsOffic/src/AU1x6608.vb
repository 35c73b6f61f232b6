' Drives one scored exercise in Microsoft Access through the lifecycle phases of
' AssignedUnitModel. PreInit checks the environment, saves user and registry settings and empties
' the working folder. Init copies the exercise database there and opens it, and InitComplete
' records the Clients table's field names and opens the JoursContact query in design view. PreTest
' checks the state of the database, table and query, Test scores the query, and TestComplete
' restores settings and closes files. userParameters carries saved settings from PreInit to
' TestComplete, and initFieldTable carries the field list from InitComplete to PreTest, so the
' phases must run in that order. Each phase returns the first non-OK ReadyState of its steps,
' rethrows WindowsApplicationException unchanged and wraps any other exception with a
' phase-specific error number.
Imports System
Imports System.Reflection
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component


'''<pmdname>AU1x6608</pmdname>
'''<catalog>AU1_X_6608</catalog>
Friend Class AU1x6608
  Inherits AssignedUnitModel


#Region "exceptions"
  ''' <summary>
  ''' Error numbers set on wrapped exceptions, one per phase. Only the first value is explicit and
  ''' each later member counts up by one, so Init_Error is 44507280 and TestComplete_Error is
  ''' 44507284. Inserting a member shifts every number after it.
  ''' </summary>
  Private Enum enuExceptionNumber
    AU1x6608_PreInit_Error = 44507279
    AU1x6608_Init_Error
    AU1x6608_InitComplete_Error
    AU1x6608_PreTest_Error
    AU1x6608_Test_Error
    AU1x6608_TestComplete_Error
  End Enum
#End Region

  ''' <summary>
  ''' Holds the settings saved in PreInit and restored in TestComplete. The same instance must live
  ''' across both calls, so it must not be recreated between phases.
  ''' </summary>
  Private userParameters As New AssignedUnits.Tools.UserParameters
  ''' <summary>
  ''' Helper used to empty the working folder in PreInit and to list the Clients table's fields in
  ''' InitComplete.
  ''' </summary>
  Private common As New AssignedUnits.Tools.Common
  Private dialogbox As New AssignedUnits.Tools.DialogBox
  ''' <summary>
  ''' Field names of the Clients table captured in InitComplete and passed to FieldTableOK in
  ''' PreTest. Until InitComplete runs, it is the empty list created here.
  ''' </summary>
  Private initFieldTable As New AssignedUnits.Tools.MyListOfString
  ''' <summary>
  ''' Supplies findField, which Test uses to look up the Jours field in the query definition.
  ''' </summary>
  Private myQuery As New AssignedUnits.Tools.MyQuery

  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
      Return Nothing
    End Get
  End Property

  '1 4b1fb9e778e8467a9e0ce4fd5cc698c0 *
  Protected Overloads Property Paths() As Component.Paths
    Get
      ' Reads and writes the inherited pioPaths field. WorkingFolder, SourceFilePath and the file
      ' entries looked up by resource key all come from this object.
      Return Me.pioPaths
    End Get
    Set(ByVal value As Component.Paths)
      Me.pioPaths = value
    End Set
  End Property
  '/1

  '2 3375e4f7c507487fa403d28602baa92e
  ''' <summary>
  ''' Pré-initialisation de la classe
  ''' </summary>
  Public Overrides Function PreInit() As AssignedUnit.ReadyState
    ' Every exit below calls FinTrace, including early returns and both catch blocks, so each
    ' DebutTrace gets a matching end trace.
    AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

    Try

      ' Initialise les propriétés liées aux paramètres utilisateur
      Dim result As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)

      ' A non-OK state from initAU is passed back unchanged and stops the phase before anything on
      ' disk or in the registry is touched.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return result
      End If

      ' Verifie que la Version de Access est valide
      result = My.Component.PreInit.IsValidApplication()
      ' The Access version check runs before the working folder is emptied, so a rejected
      ' application leaves the folder as it was.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return result
      End If

      '       3 cba37a03cfc04500bb8d7a16a9ac7551
      ' Vide le dossier de travail

      common.emptyTheFolder(Me.Paths.WorkingFolder)
      '/3

      My.Component.PreInit.SaveRegistryValues(userParameters)

      ' Registry values are saved before the common tasks and base parameters after them. Both go
      ' into userParameters for TestComplete to restore.
      My.Component.PreInit.CommonTasks()

      ' Enregistrer les parametres de la base 
      My.Component.PreInit.SaveParamUser(userParameters)

      'Taches facultatives finales
      My.Component.PreInit.FinalTasks(userParameters)

    Catch ex As WindowsApplicationException
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

      ' A bare Throw keeps the original stack trace and the error number set by the layer that
      ' raised it.
      Throw 

    Catch exp As Exception
      ' Any other exception is wrapped with the class name and kept as the inner exception, so
      ' callers only ever receive WindowsApplicationException from this phase.
      Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " &
          Me.GetType.ToString, exp)
      newEx.ErrorNumber = enuExceptionNumber.AU1x6608_PreInit_Error
      Trace.TraceError("Error : " & newEx.ToString)
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw newEx
    End Try


    ' Reached only when every step succeeded. The returned state then comes from the base class,
    ' not from the checks above.
    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    Return MyBase.PreInit

  End Function
  '/2

  '10 c2bcb111a2af4955bf4c889216d538fe
  ''' <summary>
  ''' Initialisation de la classe
  ''' </summary>
  Public Overrides Function Init() As AssignedUnit.ReadyState
    AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

    Dim FolderInfos As FolderInfos
    Dim FileInfos As FileInfos
    Try


      '       11 76fc3cab96424a7f9976060f2dacba63
      ' Tâches courantes
      Dim result As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

      ' A failed common task returns before the copy, so the working folder stays as PreInit left
      ' it.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return result
      End If
      '/11

      '       12 373df928f3584f81b82f112a9a79b5fc
      ' Copie le fichier source dans le dossier de travail

      FolderInfos = New FolderInfos

      ' Répertoire des sources
      FolderInfos.SourceFolder = Me.Paths.SourceFilePath

      ' Répertoire de destination
      FolderInfos.DestinationFolder = Me.Paths.WorkingFolder

      ' Both file names come from resources. File_DestinationName_1 is also the key used with
      ' Paths in later phases to locate the copied file.
      FileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                              My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

      FolderInfos.FileInfosList.Add(FileInfos)

      ' Copies the listed file from SourceFilePath into WorkingFolder. The copy is then opened as
      ' the current Access database in shared mode with an empty password, so later phases work on
      ' the copy and not on the source file.
      Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos, False)
      '/12


      '       13 e093c41f7a964a92b97d695869397997
      My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False, "")
      '/13

      My.Component.Init.FinalTasks()

    Catch ex As WindowsApplicationException
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

      Throw ' Passe l'exception au niveau supérieur

    Catch exp As Exception
      Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
      newEx.ErrorNumber = enuExceptionNumber.AU1x6608_Init_Error
      Trace.TraceError("Error : " & newEx.ToString)
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw newEx
    Finally
      'libere la mémoire liée aux paramètres de la copie

      FileInfos = Nothing
      ' The Finally block runs on success, on early return and on rethrow alike. It only drops the
      ' local references.
      FolderInfos = Nothing

    End Try

    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    Return MyBase.Init

  End Function
  '/10

  '20 1f5703731ccf4865bd585b8a88b765df
  ''' <summary>
  ''' Initialisation Terminée : Actions exécutées juste avant la phase de Test
  ''' </summary>
  Public Overrides Function InitComplete() As AssignedUnit.ReadyState
    AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

    Try

      '       21 bc8ba70028d64e5883860893447a4fd0
      ' Tâches courantes
      Dim result As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()

      ' A non-OK state from the common tasks returns before the query is selected or opened.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return result
      End If
      '/21

      '       22 0f603ada78e7467b942d85b33765cc49

      My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), True)
      ' Replaces initFieldTable with the Clients table's field names, read by name. This happens
      ' before the query designer is opened, so PreTest can compare the table against this
      ' snapshot.
      initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"),
                                        AssignedUnits.Tools.Common.paramField.name, True)
      ' Opens the query in design view and edit mode, ready for the exercise. The SelectObject
      ' call before it, with True, selects the query in the database window.
      My.Component.ApplicationManager.Application.DoCmd.OpenQuery(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)


      '/22


      '       23 Traitement facultatif final
      result = My.Component.InitComplete.FinalTasks()

      ' FinalTasks can still stop the phase. Its non-OK state is returned in place of the base
      ' result.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return result
      End If
      '/23
    Catch ex As WindowsApplicationException
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

      Throw ' Passe l'exception au niveau supérieur

    Catch exp As Exception
      Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
      newEx.ErrorNumber = enuExceptionNumber.AU1x6608_InitComplete_Error
      Trace.TraceError("Error : " & newEx.ToString)
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw newEx
    End Try

    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete

  End Function
  '/20

  '30 e07ef674c3e34fa5a0ea312aaaa75ae1
  ''' <summary>
  ''' Code exécuté avant le lancement des tests
  ''' </summary>
  Public Overrides Function PreTest() As AssignedUnit.ReadyState
    AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

    Try

      '       31 1133eb7b7e564a70b9ecb057d6bf3f56
      ' Tâches communes
      Dim result As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()

      ' The checks below run in a fixed order and stop at the first non-OK state, which is
      ' returned as is.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If
      '/31

      '       32 330fa2c325d340e49a2a7f6a9e2655fc
      My.Component.ApplicationManager.Activate()
      '/32

      ' Vérifie que la base de destination est ouverte
      result = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
      ' The database check comes first because every later check looks up objects in the current
      ' database.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return result
      End If

      ' Vérifie que Table Clients est présente sur le poste

      result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
      ' The table and query must exist before their open state, mode, type and fields are checked.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If

      ' Vérifie que Query JoursContact est présente sur le poste

      result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), AcObjectType.acQuery)
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If

      ' Vérifie que Query JoursContact n'est pas ouverte
      result = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), AcObjectType.acQuery)
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If

      ' Vérifie que Query JoursContact n'est pas activée 
      result = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), AcObjectType.acQuery)
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If

      ' Vérifie que le mode Edition est inactif
      result = My.Component.PreTest.IsInEditMode(False)
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If

      ' Vérifie le mode d'Ouverture de l'objet "Table Clients"
      result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If


      ' Vérifie le mode d'Ouverture de l'objet "Query JoursContact"
      result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), AcObjectType.acQuery)
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If

      ' Vérifie le type de la QueryJoursContact
      result = My.Component.PreTest.TypeQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), QueryDefTypeEnum.dbQSelect)
      ' The query must be a select query (dbQSelect), because Test later opens its SQL as a
      ' recordset.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If

      ' Vérifie la requete principale de la QueryJoursContact
      result = My.Component.PreTest.SourceQueryOK(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
      ' SourceQueryOK is given both the query and the Clients table names, which ties the query's
      ' source to that table.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If

      ' Vérifie que le champ Date est présent dans la Requete
      result = My.Component.PreTest.hasQueryField(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"), My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name"))
      ' The Date field must be present because isQueryOk reads it from the query's first record.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If

      ' Vérifie que la table Clients a les champs attendus par la requête
      result = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
      ' Uses the snapshot taken in InitComplete. If InitComplete did not run, the list is empty.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If

      ' Taches facultatives finales :
      result = My.Component.PreTest.FinalTasks()
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return result
      End If

    Catch ex As WindowsApplicationException
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw ' Passe l'exception au niveau supérieur

    Catch exp As Exception
      Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
      newEx.ErrorNumber = enuExceptionNumber.AU1x6608_PreTest_Error
      Trace.TraceError("Error : " & newEx.ToString)
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw newEx
    End Try

    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
    Return MyBase.PreTest

  End Function
  '/30

  '40 ef1848f5f20e435ca60111ff85ce9e39

  Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
    ' result is replaced on entry, so whatever the caller passed in is discarded. Only Message,
    ' and on full success Score, are set below.
    result = New AssignedUnit.Result()
    AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

    Try

      Dim query As QueryDef

      ' The query definition is read from the currently open database, which is the copy opened in
      ' Init. An unknown name raises an exception that is wrapped below.
      query = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(My.Component.Resources.AuResources.GetStringValue("var_queryJoursContact_Name"))


      ' Vérifie que le champ Jours est présent
      If Not myQuery.findField(query, My.Component.Resources.AuResources.GetStringValue("var_fieldJours_Name")) Then
        ' A wrong answer still returns ReadyState OK: the phase itself ran, and the outcome is
        ' carried by result.Message. Score is set only when both checks pass.
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
      End If

      ' Vérifie que la requete affiche bien le nombre de Jours
      If Not isQueryOk(query) Then
        ' Reached when the Jours field exists but isQueryOk rejects the values on the first
        ' record.
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
      End If
 
      ' Full score is given only when the field exists and its value matches the day count.
      result.Score = 100
      result.Message = My.Component.Resources.AuResources.HtmlWellDone


    Catch ex As WindowsApplicationException
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

      Throw ' Passe l'exception au niveau supérieur

    Catch exp As Exception
      Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
      newEx.ErrorNumber = enuExceptionNumber.AU1x6608_Test_Error
      Trace.TraceError("Error : " & newEx.ToString)
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw newEx
    End Try

    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

  End Function
  '/40


  '50 15906e706e2d495d89dddecb885afbcb
  ''' <summary>
  ''' Post-Test
  ''' </summary>
  Public Overrides Function TestComplete() As AssignedUnit.ReadyState
    AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

    Try

      '       51 b2da67f2921246dfbb20cebd1af2ff81
      ' Tâches communes
      Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()

      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        ' The None state triggers closing every file open under the working folder before
        ' returning. If that close fails, its own state is returned instead of None. Any other
        ' non-OK state returns without this cleanup.
        If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

          'Fermeture de tous les fichiers ouverts dans le dossier de travail

          Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
          If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return closeResult
          End If
        End If
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return result
      End If

      '/51


      '       52 bd29ca37f30046ff9c619c85b5d36a92

      My.Component.TestComplete.RestoreParamDatabase(userParameters)

      ' Base parameters are restored before the working copy is closed, and user parameters after
      ' the other files are closed. Both come from values PreInit saved into userParameters.
      My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

      result = My.Component.TestComplete.CloseOtherFiles()
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return result
      End If

      '/52

      '       53 78fbd6b079194e719746f8e4def31cf2

      My.Component.TestComplete.RestoreParamUser(userParameters)

      '/53


      '       54 1ac21afad9e744ef965b5f0df6c2fe27
      ' Vérifie qu'aucun fichier n'est ouvert dans la sous arborescence du dossier de travail

      result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
      ' The working folder tree is swept again after the restore steps. A failure here returns
      ' before finalTasks runs on that folder.
      If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return result
      End If
      '/54

      '       55
      My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)
      '/55

    Catch ex As WindowsApplicationException
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw ' Passe l'exception au niveau supérieur

    Catch exp As Exception
      Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
      newEx.ErrorNumber = enuExceptionNumber.AU1x6608_TestComplete_Error
      Trace.TraceError("Error : " & newEx.ToString)
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw newEx
    End Try

    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
    Return MyBase.TestComplete

  End Function
  '/50

  Private Function isQueryOk(query As QueryDef) As Boolean
    ' rs starts as Nothing so that Finally closes it only when OpenRecordset succeeded.
    Dim rs As Recordset = Nothing

    AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isQueryOk")

    Try
      ' Runs the query's own SQL against the current database. Only the record the new recordset
      ' is positioned on, the first one, is compared.
      rs = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(query.SQL)

      ' Jours must equal the number of days from the record's Date up to Now, as computed by
      ' DateDiff with DateInterval.Day. For example, a Date three days before now needs Jours = 3,
      ' and 2 or 4 returns False. The result therefore depends on the current clock.
      If CLng(rs.Fields(My.Component.Resources.AuResources.GetStringValue("var_fieldJours_Name")).Value) <>
          DateDiff(DateInterval.Day, CDate(rs.Fields(My.Component.Resources.AuResources.GetStringValue("var_fieldDate_Name")).Value), Now) Then
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isQueryOk", "False")
        Return False
      Else
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isQueryOk", "True")
        Return True
      End If

    Catch ex As Exception
      ' An empty recordset, a missing field, or a null or non-convertible value raises an
      ' exception above. That counts as a wrong answer rather than an error of the phase.
      AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isQueryOk", "False")
      Return False
    Finally
      If Not rs Is Nothing Then rs.Close()
    End Try

  End Function


End Class
