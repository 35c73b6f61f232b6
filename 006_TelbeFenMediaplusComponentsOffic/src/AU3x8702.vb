Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

''' <summary >
''' Classe d' <see cref="AU3x8702" />.
''' </summary>
Friend Class AU3x8702
    Inherits AssignedUnitModel


#Region " Déclaration des exceptions enu_ExceptionNumber "

    ''' <summary>
    ''' One number per phase, written into ErrorNumber when a non-application exception is
    ''' wrapped. Each phase's catch block must use its own value.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU3x8702_PreInit_Error = 74521918
        AU3x8702_Init_Error = 74521919

        AU3x8702_InitComplete_Error = 74521920
        AU3x8702_PreTest_Error = 74521921
        AU3x8702_Test_Error = 74521922
        AU3x8702_TestComplete_Error = 74521923
    End Enum

#End Region


#Region "Variables privées "

    ''' <summary>
    ''' Set only at the end of PreInit, after the Word check passes and the work folder is
    ''' emptied. If PreInit returns early or throws, it stays unset when TestComplete restores
    ''' from it.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region "Constructeur de la class"

    Public Sub New()

    End Sub

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Déclaration de la properties Guid à partir de laquelle on lit le Guid 
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

            Return New System.Guid()
        End Get
    End Property


    ''' <summary>
    ''' Chemin du répertoire AU....
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if the base field holds a paths object of
            ' another type. The setter writes the same base field, so the base class sees the
            ' same object.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property


#End Region

#Region "Méthodes"

    ''' <summary >
    ''' Préinitialisation de l'AU
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState


        ' J'écris une trace dans le journal windows pour le debug. (C'est cette trace qui sera exécutée, et pas celle dans le constructeur)
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '*** Si l'application Word n'est pas en état valide, on arrive pas à suivre..
            Dim state As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '*** En cas d'erreur 
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' Returning the failed state here skips the base PreInit. The base result is
                ' reached only when every step succeeds.
                Return state
            End If


            '*** Libération des fichiers dans le répertoire AU
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths.SourceFolder(Me.Resources, False))

            '*** Exécute les traitements communs 
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            '*** Sauvegarde des paramètres utilisateurs 
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException

            '*** Ajouter un point d'arrêt sur la ligne suivante, pour identifier une erreur non fatale
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            '*** Gestion : voir note : E110808007
            Throw

        Catch ex As Exception
            ' Exceptions of any other type are wrapped with this phase's own error number. A
            ' WindowsApplicationException is rethrown as it is, so it keeps the number it
            ' already carries.
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8702_PreInit_Error
            Trace.TraceError("Error : " & myEx.ToString)

            '*** Ajouter un point d'arrêt sur la ligne suivante, pour identifier une erreur non fatale
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myEx
        End Try

        '*** Rechercher un point d'arrêt sur la ligne suivante, pour identifier une erreur non fatale
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base result becomes this phase's result only after all local steps succeed.
        Return MyBase.PreInit()

    End Function


    ''' <summary >
    ''' Initialisation complète de l'AU
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        ' Created before the Try, so an exception from this constructor is not wrapped with
        ' the InitComplete error number.
        Dim objTools As New AssignedUnits.Tools.Common


        ' J'écris une trace dans le journal windows pour le debug. (C'est cette trace qui sera exécutée, et pas celle dans le constructeur)
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            '*** Placer le curseur au début du document 
            objTools.PageScroll(1)
            My.Component.ApplicationManager.Application.Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t01")


        Catch ex As WindowsApplicationException

            '*** Ajouter un point d'arrêt sur la ligne suivante, pour identifier une erreur non fatale
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            '*** Gestion : voir note : E110808007
            Throw

        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8702_InitComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)

            '*** Ajouter un point d'arrêt sur la ligne suivante, pour identifier une erreur non fatale
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myEx
        End Try

        '*** Rechercher un point d'arrêt sur la ligne suivante, pour identifier une erreur non fatale
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary >
    ''' Préparation des variables avant le traitement de la classe
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        ' J'écris une trace dans le journal windows pour le debug. (C'est cette trace qui sera exécutée, et pas celle dans le constructeur)
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            '*** Execute les traitements communs 
            Dim state As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            '*** Activer Word
            My.Component.ApplicationManager.Activate()

            '*** Verifie que le fichier paginé est ouvert 
            state = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '*** Vérifie que le template est en cours 
            state = My.Component.PreTest.hasTemplate(Me.Paths.SourceFolder(Me.Resources, False), Me.Resources.GetStringValue("File_DestinationName_2"), Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'verifier que le document est ouvert
            state = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '*** Affichage incorrect
            state = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'verifier qui les signets existent
            state = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01", "s01", "t01"})
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException

            '*** Ajouter un point d'arrêt sur la ligne suivante, pour identifier une erreur non fatale
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            '*** Gestion : voir note : E110808007
            Throw

        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8702_PreTest_Error
            Trace.TraceError("Error : " & myEx.ToString)

            '*** Ajouter un point d'arrêt sur la ligne suivante, pour identifier une erreur non fatale
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myEx
        End Try

        '*** Rechercher un point d'arrêt sur la ligne suivante, pour identifier une erreur non fatale
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary >
    ''' Phase de post - traitement de l'AU.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        ' J'écris une trace dans le journal windows pour le debug. (C'est cette trace qui sera exécutée, et pas celle dans le constructeur)
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try


            ' Execute les traitements communs 
            Dim state As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' Any state other than Ready ends the phase before the document and user settings
            ' are restored. Only NotReady gets an extra attempt to close files in the work
            ' folders, and a failure there is returned instead of the original state.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Détecte si le dossier temporaire est ouvert dans l'explorer 
                If state.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    '*** Verifie si des fichiers du repository sont encore ouverts 
                    Dim closeState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources, False), Me.Resources)
                    If closeState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Restaure le document 
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'Fermer les fichiers ouverts dans le dossier de travail.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 3)

            '*** Ferme les fenetres inutiles 
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' --> Restaure les paramètres utilisateurs
            'cette étape doit etre avant CloseAllFilesInJalralorFolders pour ne pas planter l'Explorer
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Verifie si des fichiers du repository sont encore ouverts 
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources, False), Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            '*** Finality en fonction du statut 
            state = My.Component.TestComplete.FinalTasks(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException

            '*** Ajouter un point d'arrêt sur la ligne suivante, pour identifier une erreur non fatale
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            '*** Gestion : voir note : E110808007
            Throw

        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8702_TestComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)

            '*** Ajouter un point d'arrêt sur la ligne suivante, pour identifier une erreur non fatale
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myEx
        End Try

        '*** Rechercher un point d'arrêt sur la ligne suivante, pour identifier une erreur non fatale
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when FinalTasks and every earlier close step report Ready.
        Return MyBase.TestComplete()

    End Function


#End Region

End Class
