Imports System
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Partial Friend Class AU1x8501
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.AssignedUnitModel

    ''' <summary>
    ''' Enumération des codes d’exception utilisables dans cette classe.
    ''' </summary>
    ''' <remarks>
    ''' Ces codes sont à modifier selon vos besoins.
    ''' </remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own code, and only that phase's catch block stamps it, so the
        ''' number shows which phase failed. The values are consecutive, in the same order as
        ''' the phases.
        ''' </summary>
        AU1x8501_preinit_error = 74685570
        AU1x8501_init_error = 74685571
        AU1x8501_initcomplete_error = 74685572
        AU1x8501_pretest_error = 74685573
        AU1x8501_test_error = 74685574
        AU1x8501_testcomplete_error = 74685575
    End Enum

    ''' <summary>
    ''' This list is empty until InitComplete fills it with the customers table's field names.
    ''' PreTest and Test both compare against it, so it must survive from InitComplete to Test
    ''' on this same instance.
    ''' </summary>
    Private initFieldTable As Tools.MyListOfString = New Tools.MyListOfString
    ''' <summary>
    ''' PreInit fills this object and TestComplete restores from it. Replacing the instance
    ''' between those phases would lose the saved settings.
    ''' </summary>
    Private userParameters As Tools.UserParameters = New Tools.UserParameters
    Private common As Tools.Common = New Tools.Common
    Private dialogbox As Tools.DialogBox = New Tools.DialogBox


    ''' <summary>
    ''' Guid de la classe.
    ''' </summary>
    ''' <value>Le Guid doit être identique à celui de la base de registre.</value>
    ''' <remarks>
    ''' Le GUID peut être recupéré sous Visual Studio dans le menu
    ''' "Outils/Créer un GUID"
    ''' </remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Obtient une collection de chemins physiques classée par clé.
    ''' </summary>
    ''' <value>Collection de type cSortedList(Of String, String) des chemins physiques des fichiers utilisés</value>
    ''' <remarks>Les chemins d’accès physiques peuvent être :
    ''' - soit des fichiers (xml, xsl, xla, html, doc, xls, etc.) utilisés par la librairie elle-même
    ''' - soit des répertoires temporaires (C:\Temp\mes documents, etc.) 
    ''' 
    ''' Les propriétés de la classe sont facilités par l’utilisation de la collection Paths.
    ''' Les chemins d’accès sont repérés par une clé.
    ''' ex. Paths.Item(“Cle”) ou Paths.Cle
    ''' </remarks>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            ' The base storage is cast to the Access Paths type. If pioPaths holds any other
            ' Paths type, this cast throws.
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            Me.pioPaths = CType(Value, TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
        End Set
    End Property

    ''' <summary>
    ''' Pré Initialisation de la classe instanciée.
    ''' </summary>
    ''' <returns>
    ''' Lorsque le retour est égal à 0, la phase de pré-initialisation de la classe instanciée est invalide
    ''' et lorsqu'il est égal à 1, les propriétés de la classe sont initialisées.
    ''' Une exception de type WindowsApplicationException peut être déclenchée en cas d'erreur lors 
    ''' de l'initialisation.</returns>
    ''' <remarks>Dans cette fonction, il est nécessaire :
    ''' - soit de déclencher la fonction de type “My.Component.PreInit”</remarks>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit from this method should be paired with a FinTrace call for the same
        ' method name, so the trace stays balanced.
        TraceHelp.DebutTrace(MyClass.[GetType]().ToString(), "PreInit")

        Try

            ' Init les ressources
            Dim returnValue As AssignedUnit.ReadyState
            returnValue = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state is returned to the host as is, and the remaining preparation
            ' steps are skipped.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreInit")
                Return returnValue
            End If

            ' vérifie la bonne application lancée
            returnValue = My.Component.PreInit.IsValidApplication()
            ' The application check runs before the working folder is emptied and the settings
            ' are saved, so a wrong application leaves both untouched.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreInit")
                Return returnValue
            End If

            ' vide le Working Folder (jalralor_Temp)
            common.emptyTheFolder(Paths.WorkingFolder)

            '-------------------------------------------------------------------------------
            '-- Sauvegarde des parametres cachés Access
            '-------------------------------------------------------------------------------
            My.Component.PreInit.SaveRegistryValues(userParameters)

            '-------------------------------------------------------------------------------
            '-- Taches communes : 
            '-------------------------------------------------------------------------------
            '-- Affiche le ruban de developpeur
            '-- Les barres d'outils sont modifiables 
            '-- Le menu contextuel (menu clique droit) est actif
            '-- Affiche les fenetres de proprietes
            '-------------------------------------------------------------------------------
            My.Component.PreInit.CommonTasks()

            '-------------------------------------------------------------------------------
            '-- Enregistrement des parametres Utilisateur
            '-------------------------------------------------------------------------------
            My.Component.PreInit.SaveParamUser(userParameters)

            '-------------------------------------------------------------------------------
            '-- Taches finales
            '-------------------------------------------------------------------------------
            '-- Ferme l'IHM MAILS
            Call My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type are rethrown unchanged, so the error number set
            ' deeper in the call is kept.
            TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped and given the pre-init code, with the original
            ' kept as the inner exception.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyClass.[GetType]().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8501_preinit_error
            Trace.TraceError("Error : " & myException.ToString())
            TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreInit")
            Throw myException
        End Try
        TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreInit")
        ' The base result is reached only when no step returned early or threw.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe instanciée.
    ''' </summary>
    ''' <returns>
    ''' Lorsque le retour est égal à 0, la phase d'initialisation de la classe instanciée est invalide
    ''' et lorsqu'il est égal à 1, les propriétés de la classe sont initialisées. Une exception de type
    ''' WindowsApplicationException peut être déclenchée en cas d'erreur lors de l'initialisation.</returns>
    ''' <remarks>Dans cette fonction, il est nécessaire :
    ''' - soit de déclencher la fonction de type “My.Component.Init”</remarks>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyClass.[GetType]().ToString(), "Init")
        ' This is declared outside the Try block so the Finally block can clear it on every
        ' exit path.
        Dim pFi As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try
            '-------------------------------------------------------------------------------
            '-- Positionnement des TAB Order, etc.
            '-------------------------------------------------------------------------------
            Dim returnValue As AssignedUnit.ReadyState
            ' If the common tasks are not Ok, nothing is copied and no database is opened.
            returnValue = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Init")
                Return returnValue
            End If

            '-------------------------------------------------------------------------------
            '-- Copie et Ouverture du fichier Source
            '-------------------------------------------------------------------------------
            '-- Definit la structure ListOfFileInfo
            Dim folderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The copy lands in the working folder that PreInit emptied, so no file left from
            ' an earlier run is reopened.
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder

            '-- Fichier 1
            pFi = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' Only one file is listed. Its destination key is the one used later with
            ' Paths.Item to open, test and close the database.
            folderInfos.FileInfosList.Add(pFi)

            '-- copie le fichier
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            '-------------------------------------------------------------------------------
            '-- Ouvre le fichier de travail.
            '-------------------------------------------------------------------------------
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            Call My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.[GetType]().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8501_init_error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Init")
            Throw myException
        Finally
            ' The Finally block runs after a return or a throw as well, so the reference is
            ' always released.
            pFi = Nothing
        End Try
        TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Post-Initialisation de la classe instanciée.
    ''' </summary>
    ''' <returns>
    ''' Lorsque le retour est égal à 0, la phase de post-initialisation de la classe instanciée est invalide 
    ''' et lorsqu'il est égal à 1, les propriétés de la classe sont initialisées. Une exception de type
    ''' WindowsApplicationException peut être déclenchée en cas d'erreur lors de l'initialisation.</returns>
    ''' <remarks>Dans cette fonction, il est nécessaire :
    ''' - soit de déclencher la fonction de type My.Component.InitComplete</remarks>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyClass.[GetType]().ToString(), "InitComplete")

        Try
            Dim returnValue As AssignedUnit.ReadyState
            returnValue = My.Component.InitComplete.CommonTasks()

            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "InitComplete")
                Return returnValue
            End If

            ' The third argument selects the object in the database window rather than opening
            ' it.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_TableSelected"), True)

            ' The field names are captured here, before the learner can change anything. This
            ' list becomes the reference that later checks compare against.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            ' The snapshot above is already taken even if the final tasks return a non-Ok
            ' state.
            returnValue = My.Component.InitComplete.FinalTasks()
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "InitComplete")
                Return returnValue
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.[GetType]().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8501_initcomplete_error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "InitComplete")
            Throw myException
        End Try

        TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

End Class
