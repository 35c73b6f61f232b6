' Runs one Word exercise through the phases of an assigned unit, then grades how its footnotes are
' set up. PreInit checks the application, empties the working folder and saves the user's
' parameters. Init copies the exercise file into that folder, opens it and prepares the view;
' InitComplete scrolls and selects the "t01" bookmark. PreTest checks that the same document and
' its bookmarks are still there, and Test scores it. TestComplete restores the saved parameters
' and closes files. The phases share the `userParameters` and `document` fields, so they rely on
' being called in that order.
Imports Microsoft.VisualBasic.CompilerServices
Imports TelbeFen.Common.Exceptions
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop.Word
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Common

Friend Class AU3x8807
    Inherits AssignedUnitModel

#Region " Declaration "

    ''' <summary>
    ''' Filled by PreInit. Init then hands it to SaveParamDocument, and TestComplete hands it to
    ''' RestoreParamDocument and RestoreUserParameters. If PreInit returns early it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the working file, then read by PreTest and Test. The Finally block in
    ''' Test sets it back to Nothing.
    ''' </summary>
    Private document As Document = Nothing

    ''' <summary>
    ''' Only the first member has an explicit value; each later member adds one. So
    ''' AU3x8807_Init_Error is 74522054 and AU3x8807_TestComplete_Error is 74522058. Each phase
    ''' writes its own value into the ErrorNumber of the exception it wraps.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8807_PreInit_Error = 74522053
        AU3x8807_Init_Error
        AU3x8807_InitComplete_Error
        AU3x8807_PreTest_Error
        AU3x8807_Test_Error
        AU3x8807_TestComplete_Error
    End Enum

#End Region

#Region " Override Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes `pioPaths` directly, so this property and that field always hold the same
    ''' Paths object. Every folder and file path in the phases below comes through it.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Override Functions "

    ''' <summary>
    ''' Checks run in a set order, and the first state that is not Ok is returned before anything on
    ''' disk changes. On success the method falls through to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Contrôle de l'activation d'UIAutomation
            Dim objReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            'On vide le répertoire de travail de l'UA
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            'On verifie s'il existe des Instances Word Non désirat , dans le cas ou il existerait 
            'une Instance non désiré onverifiera qu'elle est conforme aux Instances désiré
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'Sauvegarde des paramétres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim pioAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            pioAppEx.ErrorNumber = enuExceptionNumber.AU3x8807_PreInit_Error
            Trace.TraceError("Error : " & pioAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pioAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            'Copie du fichier du dossier source vers le répertoire de travail
            Dim Folders As New FolderInfos
            Folders.SourceFolder = Paths.SourceFilePath
            Folders.DestinationFolder = Paths.WorkingFolder(Resources)
            Dim fileInfo As FileInfos
            fileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            Folders.FileInfosList.Add(fileInfo)
            Client.Plugin.Base.Component.FileSystem.FileCopy(Folders)

            'Open working file 
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Makes the opened file the active document before the view and document settings
            ' below are applied to it.
            Me.document.Activate()

            'Initialisation de l'affichage
            My.Component.Init.ManageInitialView(Paths)

            'Sauvegarde des paramétres Word
            My.Component.Init.SaveParamDocument(userParameters)

            'Ecriture d'informations dans le document (en-tete, pied de pages ...)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim pioAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pioAppEx.ErrorNumber = enuExceptionNumber.AU3x8807_Init_Error
            Trace.TraceError("Error : " & pioAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pioAppEx
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim commonTools As New TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' Scrolls first and then moves the selection to bookmark "t01". PreTest later checks
            ' that this bookmark still exists.
            commonTools.PageScroll(1)
            My.Component.ApplicationManager.Application.Selection.GoTo(WdGoToItem.wdGoToBookmark, , , "t01")

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim pioAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pioAppEx.ErrorNumber = enuExceptionNumber.AU3x8807_InitComplete_Error
            Trace.TraceError("Error : " & pioAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pioAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'On vérifie si et seulement s'il n'existe aucune instance non désiré de WinWord lancé
            Dim objReadyState As ReadyState
            ' Each check below returns at the first state that is not Ok, so later checks only run
            ' once the earlier ones pass. The order is: Word instances, then fetching the
            ' document, then its activation, then the view, then the bookmarks.
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Activate ActiveDoc
            My.Component.ApplicationManager.Activate()

            'Récupére et active le document de travail
            objReadyState = My.Component.PreTest.GetDocument(Resources, Me.document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Activation ActiveDoc
            objReadyState = My.Component.PreTest.IsDocumentActive(Resources, Me.document)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Vérifie si la vue actuelle est correcte
            objReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'On verifie si les signets , necessaire au test sont toujour presents dans le document 
            objReadyState = My.Component.PreTest.BookmarkExists(Resources, Me.document, New String() {"e01", "t01"})
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim pioAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            pioAppEx.ErrorNumber = enuExceptionNumber.AU3x8807_PreTest_Error
            Trace.TraceError("Error : " & pioAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pioAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' VB names are not case-sensitive, so this assigns the ByRef `result` parameter. The
        ' caller always gets a new Result object, even when the method leaves early.
        Result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            'Vérification du style de numérotation des notes de bas de page
            If Me.document.Footnotes.NumberStyle <> WdNoteNumberStyle.wdNoteNumberStyleLowercaseLetter Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' A failed exercise still returns Ok. The grade travels in `result.Score`; the
                ' ready state only reports that the test phase ran.
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            'Vérification du nombre de notes
            If (Me.document).Footnotes.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim pioAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            pioAppEx.ErrorNumber = enuExceptionNumber.AU3x8807_Test_Error
            Trace.TraceError("Error : " & pioAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pioAppEx
        Finally
            ' Finally also runs on the early returns above. So after any call to Test the field
            ' holds Nothing until Init opens the file again.
            Me.document = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.enuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'On vérifie si et seulement s'il n'existe aucune instance non désiré de WinWord lancé
            Dim objReadyState As ReadyState
            ' A state that is not Ok stops the cleanup below. If that state is None, the files in
            ' the working and source folders are closed first. A failure while closing is returned
            ' in its place; otherwise the original None state is returned.
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If objReadyState.ReadyState = ReadyState.enuReadyState.None Then
                    'S'il existe des instances non desiré , Closse Tout les fichiers dans tout les repetoires de l'UA
                    Dim closeReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
                    If closeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Restauration des paramétres Word
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Resources)

            'Fermeture des autres fichiers ouverts lors de l'UA
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Restauration des paramétres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Ferme les Instance Winword qui sont Lancé par l'UA dans le cas ou elle ne serais pas correctement fermé
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Réinitialisation des données dans le document
            objReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim pioAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            pioAppEx.ErrorNumber = enuExceptionNumber.AU3x8807_TestComplete_Error
            Trace.TraceError("Error : " & pioAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pioAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
