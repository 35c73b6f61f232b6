Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common.Exceptions
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports System.IO
Imports System.Windows.Automation

''' --------------------------------------------------------------------------------
''' <summary>
''' Classe du composant
''' </summary>
''' --------------------------------------------------------------------------------
Friend Class AU3x8712
    Inherits AssignedUnitModel

#Region "Champs"
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Champ qui contient l'ensemble des paramètres de la classe du composant (voir ApplicationManager)
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.UserParameters

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Champ qui contient le document Word
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region "Enumérations"
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''Énumération des différentes erreurs
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' The error numbers are consecutive from this base, so PreInit is 74521982, Init
        ''' 74521983, InitComplete 74521984, PreTest 74521985 and TestComplete 74521987.
        ''' Inserting or reordering a member shifts every number after it.
        ''' </summary>
        AU3x8712_PreInit_Error = 74521982
        AU3x8712_Init_Error = AU3x8712_PreInit_Error + 1
        AU3x8712_InitComplete_Error = AU3x8712_Init_Error + 1
        AU3x8712_PreTest_Error = AU3x8712_InitComplete_Error + 1
        AU3x8712_Test_Error = AU3x8712_PreTest_Error + 1
        AU3x8712_TestComplete_Error = AU3x8712_Test_Error + 1
    End Enum
#End Region

#Region "Propriétés"
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Guid
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Chemins du composant
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            ' pioPaths must hold this component's Paths type. Another type throws an invalid
            ' cast here, while Nothing comes back as Nothing.
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes principales"
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode d'initialisation qui sera appellée en premier
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Mise en place de la trace du composant
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The validity check comes before any other step. An invalid application returns its
        ' state without emptying the working folder or saving user parameters, and
        ' MyBase.PreInit is not called.
        Try
            'On ne peut pas utiliser la méthode IsValidApplication du partage Partage_1 car l'appel du PreInit du Partage_1 n'est pas encore 
            'effectué donc il est préférable d'utiliser la méthode IsValidApplication personnalisé
            Dim state As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            'Si l'application n'est pas valide
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace du composant
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                'On sort du composant
                Return state
            End If

            'On vide le dossier de travail
            FileSystem.EmptyTheFolder(Paths(Me.Resources, False))

            'On effectue la pré - initialisation commune 
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'On effectue la pré - initialisation spécifique au composant
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            'Fin de la trace du composant
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'On remonte l'exception
            Throw
        Catch ex As System.Exception
            'On créé notre exception personnalisée et l'affecte à l'exception avec son Number et un message
            Dim newWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Only exceptions that are not already WindowsApplicationException get this
            ' number. Ones raised by the shared helpers keep their own number.
            newWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8712_PreInit_Error
            'Trace de l'exception
            Trace.TraceError("Error : " & newWindowsApplicationException.ToString)
            'Fin de la trace du composant
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'On remonte l'exception
            Throw newWindowsApplicationException

        End Try

        'Fin de la trace du composant
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'Retour sans erreur
        Return MyBase.PreInit()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode qui contient la partie initialisation
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Mise en place de la trace du composant
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' This is declared outside the Try so that the Finally block can reach it.
        Dim info As FileInfos

        Try

            ' Two files are copied. Destination 1 is the practice document opened below and
            ' checked in PreTest. Destination 2 is the data source attached in InitComplete.
            ' The resource keys must stay paired with those later uses.
            Dim direction As New FolderInfos
            direction.SourceFolder = Paths.SourceFilePath
            direction.DestinationFolder = Paths.WorkingFolder(Me.Resources)
            info = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            direction.FileInfosList.Add(info)
            info = New FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            direction.FileInfosList.Add(info)

            ' The copy must finish before Open, because the document is opened from the
            ' working folder, not from the source folder.
            FileSystem.FileCopy(direction)

            ' This sets the document field, which PreTest later passes to GetDocument.
            ' Activate makes this copy the active document, and InitComplete works only
            ' through ActiveDocument.
            Document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            Document.Activate()

            My.Component.Init.ManageInitialView(Paths)

            'Sauvegarde des paramètres du document
            My.Component.Init.SaveParamDocument(Me.userParameters)

            'On effectue la partie finale de l'initialisation 
            My.Component.Init.FinalTasks(Me.Resources, Paths)

        Catch ex As WindowsApplicationException
            'Fin de la trace du composant
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'On remonte l'exception
            Throw
        Catch ex As System.Exception
            'On créé notre exception personnalisée et l'affecte à l'exception avec son Number et un message
            Dim newWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8712_Init_Error
            'Trace de l'exception
            Trace.TraceError("Error : " & newWindowsApplicationException.ToString)
            'Fin de la trace du composant
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'On remonte l'exception
            Throw newWindowsApplicationException
        Finally
            info = Nothing
        End Try

        'Fin de la trace du composant
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        'Retour sans erreur
        Return MyBase.Init()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode qui contient la partie finale de l'initialisation
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Mise en place de la trace du composant
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Exceptions that are already WindowsApplicationException are rethrown with their own
        ' number. Only other exceptions are wrapped with the InitComplete number.
        Try
            'Si des documents sont ouverts
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                ' With no document open, the whole block is skipped and the method still
                ' returns without error. ActiveDocument cannot be read when Word has no
                ' document open.
                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()

                ' The document is made a form-letter main document before the data source is
                ' attached.
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters

                ' The data source is the copy of destination file 2 made in Init, taken from
                ' the working folder. If that file was not copied under this name, opening the
                ' source fails here.
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(
                    Path.Combine(Paths.WorkingFolder(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2")))

                ' Saving writes the updated fields and the data source link into the working
                ' copy. The source files are left unchanged.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As WindowsApplicationException
            'Fin de la trace du composant
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'On remonte l'exception
            Throw
        Catch ex As System.Exception
            'On créé notre exception personnalisée et l'affecte à l'exception avec son Number et un message
            Dim newWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8712_InitComplete_Error
            'Trace de l'exception
            Trace.TraceError("Error : " & newWindowsApplicationException.ToString)
            'Fin de la trace du composant
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'On remonte l'exception
            Throw newWindowsApplicationException
        End Try

        'Fin de la trace du composant
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        'Retour sans erreur
        Return MyBase.InitComplete()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode qui contient la partie du pré - test
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Mise en place de la trace du composant
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'On effectue les taches communes 
            Dim state As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            'Si le pré-test n'est pas ok
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Each early return must close the trace itself, because it skips the closing
                ' FinTrace at the end of the method. The not-ready state is returned as is,
                ' and MyBase.PreTest is not called.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Word is brought forward before the document check, so the check runs against the
            ' running application.
            My.Component.ApplicationManager.Activate()

            'On vérifie que le document est toujours ouvert et qu'il est le bon
            state = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            'Si le doucument n'est pas le bon
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace du composant
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' A missing or different document stops the pre-test with the state from
                ' GetDocument. The check compares against the document kept in the field and
                ' the working copy path of destination file 1.
                Return state
            End If

        Catch ex As WindowsApplicationException
            'Fin de la trace du composant
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'On remonte l'exception
            Throw
        Catch ex As System.Exception
            'On créé notre exception personnalisée et l'affecte à l'exception avec son Number et un message
            Dim newWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x8712_PreTest_Error
            'Trace de l'exception
            Trace.TraceError("Error : " & newWindowsApplicationException.ToString)
            'Fin de la trace du composant
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'On remonte l'exception
            Throw newWindowsApplicationException

        End Try

        'Fin de la trace du composant
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        'Retour sans erreur
        Return MyBase.PreTest()
    End Function
#End Region

End Class
