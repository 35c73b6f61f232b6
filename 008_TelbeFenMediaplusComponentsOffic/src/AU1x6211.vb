Option Explicit On
Option Strict Off

Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports System.IO
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Entities
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Customization
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component

''' <summary>
''' Assigned unit driven by the coordinator through PreInit, Init, InitComplete, PreTest, Test and
''' TestComplete. Each phase lets a WindowsApplicationException pass unchanged and wraps any other
''' exception with its own number from enuExceptionNumber.
''' </summary>
Friend Class AU1x6211

  Inherits AssignedUnitModel

#Region "Enumérations"

  ''' <summary>
  ''' Liste des exceptions de la classe
  ''' </summary>
  Private Enum enuExceptionNumber

    ''' <summary>
    ''' Trappe d'erreur 
    ''' </summary>
    AU1x6211_PreInit_Error = 44507004

    ''' <summary>
    ''' Trappe d'erreur 
    ''' </summary>
    AU1x6211_Init_Error = 44507005

    ''' <summary>
    ''' Trappe d'erreur 
    ''' </summary>
    AU1x6211_InitComplete_Error = 44507006

    ''' <summary>
    ''' Trappe d'erreur 
    ''' </summary>
    AU1x6211_PreTest_Error = 44507007

    ''' <summary>
    ''' Trappe d'erreur 
    ''' </summary>
    AU1x6211_Test_Error = 44507008

    ''' <summary>
    ''' Trappe d'erreur 
    ''' </summary>
    AU1x6211_TestComplete_Error = 44507009

  End Enum

#End Region

  ''' <summary>
  ''' Guid de la classe
  ''' </summary>
  Public Overrides ReadOnly Property [Guid]() As System.Guid
    Get
      Return Nothing
    End Get
  End Property

#Region "Propriétés"

  ''' <summary>
  ''' Chemin de la ressource par type, Code ou Libellé
  ''' </summary>
  Protected Shadows Property Paths() As component.paths
    Get
      ' The base field pioPaths is exposed as component.paths. DirectCast throws
      ' InvalidCastException if it holds any other type.
      Return DirectCast(pioPaths, component.paths)
    End Get
    Set(ByVal value As component.paths)
      pioPaths = value
    End Set
  End Property

#End Region

#Region "Variables"

  ''' <summary>
  ''' Variable permettant de gérer les parametres utilisateurs
  ''' </summary>
  Dim userParameters As New Tools.UserParameters

  ''' <summary>
  ''' Object servant à gérer les opérations courantes
  ''' </summary>
  Dim common As New Tools.Common

  ''' <summary>
  ''' Object servant à gérer les boîtes de dialogues personnalisées
  ''' </summary>
  Dim dialogbox As New Tools.DialogBox

  ''' <summary>
  ''' Variable contenant les différents champs de la table
  ''' </summary>
  Dim InitFieldTable As New Tools.MyListOfString

  ''' <summary>
  ''' Variable permettant la récupération du nombre d'enregistrement de la table.
  ''' </summary>
  Dim countRecord As Integer = 0

#End Region

#Region "Méthodes Redéfinies"

  ''' <summary>
  ''' Méthode appelée par le coordinator durant la phase du PreInit
  ''' </summary>
  Public Overrides Function PreInit() As ReadyState

    ' Appel de la fonction de trace
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

    Try

      ' Appel de la fonction d'initialisation des ressources
      Dim varReadyState As ReadyState

      ' Resources must load first, because every later step reads names and paths from them. A
      ' non-Ok state stops the phase before anything is changed.
      varReadyState = My.Component.PreInit.initAU(Resources)

      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        Return varReadyState

      End If

      ' Appel de la fonction de vérification du contexte
      varReadyState = My.Component.PreInit.IsValidApplication()

      ' If the application check fails, nothing has been emptied or saved yet. userParameters is
      ' filled only by the steps after this check, and TestComplete restores from this same
      ' instance, so the save and restore must keep using one object.
      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        Return varReadyState

      End If

      ' Vide le dossier de travail de l'Assigned Unit (répertoire de l'entrainement)
      common.emptyTheFolder(Paths.WorkingFolder)

      ' Sauvegarde des variables de registre nécessaires au bon fonctionnement de
      ' l'Assigned Unit à la place des registres Jalralor.Module.InterfaceVersion.Application
      My.Component.PreInit.SaveRegistryValues(userParameters)

      'Appel des taches communes de la création des unités attribuées Access
      My.Component.PreInit.CommonTasks()

      'Sauvegarde des paramètres avant le changement dans la base de données utilisateurs
      My.Component.PreInit.SaveParamUser(userParameters)

      'Réalisation des tâches finales avant le changement de contexte 
      My.Component.PreInit.FinalTasks(userParameters)

    Catch ex As Common.Exceptions.WindowsApplicationException

      ' Appel de la fonction de trace
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

      ' A bare Throw keeps the original stack trace and error number. Wrapping here would
      ' replace them with AU1x6211_PreInit_Error.
      Throw

    Catch ex As Exception

      ' Any other exception is wrapped so callers always receive a WindowsApplicationException
      ' carrying the phase number. It is traced before the rethrow.
      Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

      exc.ErrorNumber = enuExceptionNumber.AU1x6211_PreInit_Error

      System.Diagnostics.Trace.TraceError("Error : " & exc.ToString())

      ' Appel de la fonction de trace
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

      Throw exc

    End Try

    ' Appel de la fonction de trace
    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

    ' The base PreInit runs only when every step above succeeded without an early return.
    Return MyBase.PreInit()
  End Function

  ''' <summary>
  ''' Méthode appelée par le coordinator durant la phase d'initialisation
  ''' </summary>
  Public Overrides Function Init() As ReadyState

    ' Appel de la fonction de trace
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

    ' Declared outside Try so Finally can clear them on every path, including the early return.
    Dim varFolderInfos As FolderInfos
    Dim varFileInfos As FileInfos

    Try

      ' Appel de la fonction du aX unités
      Dim varReadyState As ReadyState

      varReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return varReadyState

      End If

      ' Instanciation de l'objet qui va gérer les informations de copie et ses dossiers
      varFolderInfos = New FolderInfos

      varFolderInfos.SourceFolder = Paths.SourceFilePath
      varFolderInfos.DestinationFolder = Paths.WorkingFolder

      ' Only the file named in File_SourceName_1 is copied, under the name
      ' File_DestinationName_1. The database opened next is that copy, so the copy must come
      ' first.
      varFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
      varFolderInfos.FileInfosList.Add(varFileInfos)

      'Copie uniquement l'élément désiré dans le dossier de travail
      FileSystem.FileCopy(varFolderInfos, False)

      'Le fichier EtudeJalralor est ouvert
      My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))

      'Appel des tâches finales de l'initialisation des unités attribuées Access
      My.Component.Init.FinalTasks()

    Catch ex As Common.Exceptions.WindowsApplicationException

      ' Appel de la fonction de trace
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

      Throw

    Catch ex As Exception

      Dim exc As Common.Exceptions.WindowsApplicationException

      exc = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      exc.ErrorNumber = enuExceptionNumber.AU1x6211_Init_Error

      System.Diagnostics.Trace.TraceError("Error : " & exc.ToString())

      ' Appel de la fonction de trace
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

      Throw exc

    Finally

      ' Finally runs on every path, including the early return and both rethrows.
      varFileInfos = Nothing
      varFolderInfos = Nothing

    End Try

    ' Appel de la fonction de trace
    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

    ' The base Init runs only after the copy has been opened and the final tasks finished.
    Return MyBase.Init()

  End Function

  ''' <summary>
  ''' Méthode appelée par le coordinator durant la phase d'initcomplete
  ''' </summary>
  Public Overrides Function InitComplete() As ReadyState

    ' Appel de la fonction de trace
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

    Try
      ' Appel de la fonction du aX unités

      Dim varReadyState As ReadyState

      ' A non-Ok state from the common tasks stops the phase before the baseline is captured.
      varReadyState = My.Component.InitComplete.CommonTasks()

      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return varReadyState

      End If

      ' The field list and record count read next become the baseline that PreTest compares
      ' against. They must be read here, after Init has opened the fresh copy and before the
      ' learner edits it.
      My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetBaseStringValue("var_TableSelected"), True)

      ' Récupère les différents champs de la table ainsi que leurs propriétés
      InitFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Tools.Common.paramField.name, True)

      'Vérifie le nombre d'enregistrement de la table
      countRecord = My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name")).RecordCount

      'Appel des tâches finales de l'initComplete des unités attribuées Access
      varReadyState = My.Component.InitComplete.FinalTasks()

      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return varReadyState

      End If

    Catch ex As Common.Exceptions.WindowsApplicationException

      ' Appel de la fonction de trace
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

      Throw

    Catch ex As Exception

      Dim exc As Common.Exceptions.WindowsApplicationException
      exc = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      exc.ErrorNumber = enuExceptionNumber.AU1x6211_InitComplete_Error

      System.Diagnostics.Trace.TraceError("Error : " & exc.ToString())

      ' Appel de la fonction de trace
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

      Throw exc

    End Try

    ' Appel de la fonction de trace
    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

    ' The base InitComplete runs only after the baseline fields and record count are stored.
    Return MyBase.InitComplete

  End Function

  ''' <summary>
  ''' Méthode appelée par le coordinator durant la phase du PreTest
  ''' </summary>
  Public Overrides Function PreTest() As ReadyState

    ' Appel de la fonction de trace
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

    Try

      ' Appel de la fonction du aX unités
      Dim varReadyState As ReadyState

      ' Checks run in a fixed order and stop at the first non-Ok state: right database, table
      ' exists, not in edit mode, valid view, unchanged fields, unchanged record count. Each
      ' later check assumes the earlier ones passed.
      varReadyState = My.Component.PreTest.CommonTasks()

      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return varReadyState

      End If

      ' La fenêtre Access est au premier plan
      My.Component.ApplicationManager.Activate()

      ' Vérifie que la base est bien la bonne
      varReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)

      ' The remaining checks target the database at File_DestinationName_1. A different open
      ' database stops the test here.
      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return varReadyState

      End If

      ' Vérifie que la table existe
      varReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)

      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return varReadyState

      End If

      'Vérifie si on est en edit 
      varReadyState = My.Component.PreTest.IsInEditMode(False)

      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return varReadyState

      End If

      ' Vérifie la vue de la table
      varReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)

      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return varReadyState

      End If

      ' Vérifie que les champs de la table sont exactes
      varReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), InitFieldTable)

      ' The field list captured in InitComplete is compared here, so a renamed, added or removed
      ' field stops the test.
      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return varReadyState

      End If

      ' Vérifie le nombre d'enregistrement de la table
      varReadyState = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), countRecord)

      ' countRecord from InitComplete is the expected count, so rows added or deleted by the
      ' learner stop the test.
      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return varReadyState

      End If

      'Réalisation des tâches finales 
      varReadyState = My.Component.PreTest.FinalTasks()

      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return varReadyState

      End If


    Catch ex As Common.Exceptions.WindowsApplicationException

      ' Appel de la fonction de trace
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

      Throw

    Catch ex As Exception

      Dim exc As Common.Exceptions.WindowsApplicationException

      exc = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
      exc.ErrorNumber = enuExceptionNumber.AU1x6211_PreTest_Error

      System.Diagnostics.Trace.TraceError("Error : " & exc.ToString())

      ' Appel de la fonction de trace
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

      Throw exc

    End Try

    ' Appel de la fonction de trace
    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

    ' The base PreTest runs only when every check above returned Ok.
    Return MyBase.PreTest
  End Function

  ''' <summary>
  ''' Méthode appelée par le coordinator durant la phase du Test
  ''' </summary>
  Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

    ' Result is always replaced, so anything the caller passed in is discarded. On the failing
    ' paths below only Message is set, so Score keeps the new object's default.
    result = New Client.Plugin.Interfaces.AssignedUnit.Result

    ' Appel de la fonction de trace
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

    Try

      'Recherche si le fichier existe
      If Not System.IO.File.Exists(Paths.Item("var_fileExport")) Then

        'Ecriture du texte de la réponse
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

        ' A missing export still returns Ok. The phase completes and only the message tells the
        ' learner the exercise failed.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

      End If

      Dim myFile As New System.IO.FileInfo(Paths.Item("var_fileExport"))

      ' The export must match the byte count in var_fileSize exactly. With "2048", a 2047- or
      ' 2049-byte file gets Html_Response_A. A value CLng cannot convert raises an exception,
      ' which is wrapped with AU1x6211_Test_Error.
      If myFile.Length <> CLng(My.Component.Resources.AuResources.GetStringValue("var_fileSize")) Then

        'Ecriture du texte de la réponse
        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

      End If

      ' Score 100 is reached only when the file exists and its size matches.
      result.Score = 100
      result.Message = My.Component.Resources.AuResources.HtmlWellDone

    Catch ex As Common.Exceptions.WindowsApplicationException

      ' Appel de la fonction de trace
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

      Throw

    Catch ex As Exception

      Dim exc As Common.Exceptions.WindowsApplicationException

      exc = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
      exc.ErrorNumber = enuExceptionNumber.AU1x6211_Test_Error

      System.Diagnostics.Trace.TraceError("Error : " & exc.ToString())

      ' Appel de la fonction de trace
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

      Throw exc

    End Try

    ' Appel de la fonction de trace
    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

    ' Reached only after the scoring path, which sets Score to 100.
    Return New ReadyState(ReadyState.EnuReadyState.Ok)

  End Function

  ''' <summary>
  ''' Méthode appelée par le coordinator durant la phase de TestComplete
  ''' </summary>
  Public Overrides Function TestComplete() As ReadyState

    ' Appel de la fonction de trace
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

    Try

      ' Appel de la fonction du aX unités
      Dim varReadyState As ReadyState

      varReadyState = My.Component.TestComplete.CommonTasks()

      ' Only a Ko state closes the working-folder files before returning. Any other non-Ok state
      ' returns at once without closing them. If the close itself fails, its state is returned
      ' instead of the original one.
      If varReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

        ' Ko is the only state that triggers cleanup of the working folder here.
        If varReadyState.ReadyState = ReadyState.EnuReadyState.None Then

          'Ferme tous les documents du dossier de travail
          Dim varCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

          If Not (varCloseReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

            ' Appel de la fonction de trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Return varCloseReadyState

          End If

        End If

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return varReadyState

      End If

      ' Réinitialise les paramètres de la base de données
      My.Component.TestComplete.RestoreParamDatabase(userParameters)

      'Ferme le fichier de travail
      My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

      'Ferme tous les autres documents
      varReadyState = My.Component.TestComplete.CloseOtherFiles()

      ' Database parameters are restored while the working database is still open, before
      ' CloseWorkingFile. User parameters are restored only after other files close
      ' successfully.
      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return varReadyState

      End If

      ' Réinstaure les paramètres utilisateurs avant l'entraînement
      My.Component.TestComplete.RestoreParamUser(userParameters)

      'Ferme tous les documents du dossier de travail
      varReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

      ' The working folder is emptied only after every file in it is closed. A close failure
      ' returns before finalTasks runs, so the folder is left as is.
      If Not (varReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then

        ' Appel de la fonction de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return varReadyState

      End If

      ' Vide le dossier de travail de l'Assigned Unit (répertoire de l'entrainement)
      My.Component.TestComplete.finalTasks(Paths.WorkingFolder)


    Catch ex As Common.Exceptions.WindowsApplicationException

      ' Appel de la fonction de trace
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

      Throw

    Catch ex As Exception

      Dim exc As Common.Exceptions.WindowsApplicationException

      exc = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
      exc.ErrorNumber = enuExceptionNumber.AU1x6211_TestComplete_Error

      System.Diagnostics.Trace.TraceError("Error : " & exc.ToString())

      ' Appel de la fonction de trace
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

      Throw exc

    End Try

    ' Appel de la fonction de trace
    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

    ' The base TestComplete runs only after the working folder has been emptied.
    Return MyBase.TestComplete

  End Function

#End Region


End Class
