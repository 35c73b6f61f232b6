#Region "Imports"

Imports System.ComponentModel
Imports System.Windows.Forms

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.BusinessLayer
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Interop

#End Region

''' <summary>
''' Classe générant l'unité AU1x6302
''' </summary>
''' <remarks></remarks>
Friend Class AU1x6302
    Inherits AssignedUnitModel

#Region "Enum propres à la classe"

    ''' <summary>
    ''' Enumerable listant les libellés des messages d'erreurs
    ''' Valeur génériques retournées par le framework
    ''' de -401 à -404 et de -411 à -431
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' There is one number per lifecycle phase, each used as ErrorNumber only by that
        ''' phase's wrapping catch. These values lie outside the framework ranges listed above.
        ''' </summary>
        AU1x6302_PreInit_Error = 44507016
        AU1x6302_Init_Error = 44507017
        AU1x6302_InitComplete_Error = 44507018
        AU1x6302_PreTest_Error = 44507019
        AU1x6302_Test_Error = 44507020
        AU1x6302_TestComplete_Error = 44507021
    End Enum

#End Region

#Region "CustomProperties"
    ' Déclaration de la classe qui gère la restauration des paramètres utilisateurs
    Private userParameters As UserParameters = New UserParameters
    ''' <summary>
    ''' This is used only to empty the working folder in PreInit.
    ''' </summary>
    Private common As Tools.Common = New Tools.Common

    ''' <summary>
    ''' Attribut Guid de l'unité
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
    ''' <summary>
    ''' This reads and writes the base field pioPaths, so the base class sees the same object.
    ''' DirectCast throws if that field holds another type. Nothing passes through as Nothing.
    ''' </summary>
    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            Return DirectCast(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes"

    ''' <summary>
    ''' boite de dialogue
    ''' </summary>
    ''' <remarks>pour les utilisation par les scénaristes</remarks>
    Dim dialogbox As DialogBox = New DialogBox

    ''' <summary>
    ''' PreInit
    ''' Déclarer les données de type We (variables statics, global, …) 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'OK
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            Dim r = My.Component.PreInit.initAU(Resources)
            ' A failed state from the framework is returned as is, and none of the folder or
            ' parameter steps below run.
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return r
            End If
            'Ajout 171012
            r = My.Component.PreInit.IsValidApplication()
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return r
            End If
            ' The folder is emptied before anything is saved or copied. That way Init's copy
            ' lands in a folder that holds nothing from a previous run. It only happens after
            ' IsValidApplication has succeeded.
            common.emptyTheFolder(Paths.WorkingFolder)
            'Enregistrement des parametres Registry
            My.Component.PreInit.SaveRegistryValues(userParameters)
            'Enregistrement des parametres User
            My.Component.PreInit.CommonTasks()
            ' userParameters is filled by this call and by SaveRegistryValues. TestComplete
            ' later restores from the same instance, so this field must not be replaced
            ' between the two phases.
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception

            ' Any other exception is wrapped with this phase's number and the original as
            ' inner exception. Callers therefore always receive a WindowsApplicationException.
            ' Ones already of that type are rethrown unchanged above, so their own ErrorNumber
            ' survives.
            Dim exAppli As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            exAppli.ErrorNumber = enuExceptionNumber.AU1x6302_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", exAppli.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exAppli
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' This is reached only when every step above succeeded. Base PreInit then gives the
        ' state the framework sees.
        Return MyBase.PreInit()
    End Function

#Region "Init"
    ''' <summary>
    ''' Méthode lancé avant le démarrage de l'animation
    '''    Initialisation de l'unité applicative
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'OK
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' These are declared outside the Try so that Finally can clear them on success and on
        ' failure alike.
        Dim FileInfos2 As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim PathFileCopy As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            Dim r = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return r
            End If

            'Création et initialisation d'une variable PathFileCopy
            PathFileCopy = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            'Déclaration du chemin de la source du ou des fichiers
            PathFileCopy.SourceFolder = Paths.SourceFilePath
            'Déclaration du chemin de la destination du ou des fichiers
            PathFileCopy.DestinationFolder = Paths.WorkingFolder

            FileInfos2 = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                                                                                          My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' Only one file is copied. Its destination resource key is the same key later used
            ' with Paths to open, check and close the database, so both must name the same
            ' file.
            PathFileCopy.FileInfosList.Add(FileInfos2)

            'Copie du fichier
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(PathFileCopy, False)

            'La seconde autre méthode qui permet cela
            'OUVERTURE DU FICHIER
            ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch Ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception

            Dim exAppli As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            exAppli.ErrorNumber = enuExceptionNumber.AU1x6302_Init_Error
            Trace.TraceError(String.Concat("Error : ", exAppli.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exAppli
        Finally
            ' Clearing these only drops local references. The copy and the opened database are
            ' not affected.
            FileInfos2 = Nothing
            PathFileCopy = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' This is only reached on success. Every failure either returned earlier or threw.
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Méthode Lancé avant lancement animation de l'unité
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try


            Dim r = My.Component.InitComplete.CommonTasks()
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return r
            End If

            'Récupération du contexte Access
            'Puis ouverture de la table CD 
            ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable,
                                                              My.Component.Resources.AuResources.GetStringValue("Var_Table"),
                                                              True)


            ' By this point the table named by Var_Table has been selected with its last
            ' argument True, which selects it in the navigation pane. The learner starts with
            ' that table highlighted.
            r = My.Component.InitComplete.FinalTasks()
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return r
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception

            Dim exAppli As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exAppli.ErrorNumber = enuExceptionNumber.AU1x6302_InitComplete_Error
            Trace.TraceError("Error : " & exAppli.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exAppli
        End Try


        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        ' Base InitComplete runs only after both CommonTasks and FinalTasks returned Ok.
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"
    '**************************** PRETEST ************************

    ''' <summary>
    ''' Mise en place du dispositif de test
    ''' ex: Vérifier que les conditions initiales de l'unité sont bien respectés
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim r = My.Component.PreTest.CommonTasks()
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return r
            End If
            'Gére le focus
            ApplicationManager.Activate()

            'Vérifier que la base multimédia soit bien affichée
            r = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' Each check returns its own failing state and stops the later checks. The order
            ' is database open, table exists, mode, table view, then FinalTasks.
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return r
            End If

            'Vérifier que la TABLE CD existe
            r = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' This uses the same Var_Table key as InitComplete, so the check is on the table
            ' that was selected there.
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return r
            End If


            'Vérifier que la vue est bien Mode ADO 
            r = My.Component.PreTest.IsInEditMode(False)
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return r
            End If

            'Vérifier au niveau de la TABLE CD 
            r = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return r
            End If

            ' The application was activated before these checks, so they run against the
            ' Access window that has the focus.
            r = My.Component.PreTest.FinalTasks()
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return r
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exAppli As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exAppli.ErrorNumber = enuExceptionNumber.AU1x6302_PreTest_Error
            Trace.TraceError("Error : " & exAppli.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exAppli
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' Base PreTest runs only when every check passed.
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"
    ''' <summary>
    ''' Test le résultat de l'unité
    ''' </summary>
    ''' <param name="result">Objet permettant de passer le type de l'exercice,
    ''' le message et le score</param>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' result is always replaced, so anything the caller passed in is dropped. Even the
        ' early return carries this fresh object.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        'Début de la méthode.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try


            '*******Affichage des dépendances ********
            'ShowingDependencies
            'DatabaseObjectDependencies
            If ApplicationManager.Application.CommandBars.GetPressedMso("DatabaseObjectDependencies") = False Then
                'Alimentation du message et du score
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                'Fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' Ok here means the test ran, not that the learner passed. The outcome is in
                ' result.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'Alimentation du message et du score
            result.Score = 100
            ' This is reached only when the ribbon control DatabaseObjectDependencies reports
            ' pressed, i.e. the learner has the dependencies pane on. If it is not pressed,
            ' the method returns Ok with only the message set, so Score keeps the value of the
            ' new Result.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone


        Catch ex As WindowsApplicationException
            'Fin de la méthode.

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exAppli As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exAppli.ErrorNumber = enuExceptionNumber.AU1x6302_Test_Error
            Trace.TraceError("Error : " & exAppli.ToString)
            'Fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exAppli
        End Try

        'Fin de la méthode.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Méthode appelée après l'affichage du résultat et
    ''' à la fermeture de la dernière fenêtre Jalralor pour effectuer
    ''' des opérations sur la fermeture de la fenêtre : remise
    ''' en état lors du premier lancement de l'unité par exemple.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try


            Dim r = My.Component.TestComplete.CommonTasks()
            If r.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If r.ReadyState = ReadyState.EnuReadyState.None Then
                    ' On Ko_User_Cancel, files left in the working folder are still closed
                    ' before returning. If that close fails, its state is returned in place of
                    ' the cancel. Any other failure is returned at once with nothing closed or
                    ' restored.
                    Dim myReady As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If myReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return myReady
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return r
            End If

            'restauration des parametres utilisateur
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'ajout le 07-04 
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            'fermeture de tous les fichiers de traitement ouvert
            Dim rCLoseOtherFiles = My.Component.TestComplete.CloseOtherFiles()
            ' This returns before RestoreParamUser. If other files cannot be closed, the user
            ' parameters are left unrestored.
            If rCLoseOtherFiles.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rCLoseOtherFiles
            End If

            ''Restauration des parametres de base et de retour système
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' ''Suppression des fichiers 
            Dim myReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' A failure here returns before finalTasks, so the fields are not reset and base
            ' TestComplete is not called.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If


            'remise @ zéro des champs
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exAppli As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exAppli.ErrorNumber = enuExceptionNumber.AU1x6302_TestComplete_Error
            Trace.TraceError("Error : " & exAppli.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exAppli
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Base TestComplete runs only after files were closed, settings restored and the
        ' working folder handled.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
