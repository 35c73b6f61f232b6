' Runs one Word exercise through the plugin's phase sequence, with each phase overriding the base
' class. PreInit validates the application, empties the source folder, starts the application and
' saves the user's settings. Init copies the exercise file into the working folder and opens it in
' Word. PreTest runs ordered readiness checks, and Test grades six cells of the document's first
' table. TestComplete restores the saved settings and closes files. The userParameters field
' written in PreInit is read in Init and TestComplete, so PreInit must run first; each phase pairs
' DebutTrace with a FinTrace on every exit and stops at the first non-Ok ReadyState.
Imports System.Windows.Automation
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Friend Class AU3x8502
    Inherits AssignedUnitModel


#Region "Declaration de variable"

    ''' <summary>
    ''' Each phase has its own error number, set on the wrapping WindowsApplicationException when an
    ''' unexpected exception escapes that phase, so a logged number shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8502_PreInit_Error = 74521681
        AU3x8502_Init_Error = 74521682
        AU3x8502_InitComplete_Error = 74521683
        AU3x8502_PreTest_Error = 74521684
        AU3x8502_Test_Error = 74521685
        AU3x8502_TestComplete_Error = 74521686
    End Enum


    ''' <summary>
    ''' Set only by SaveUserParameters in PreInit, then passed to SaveParamDocument in Init and to
    ''' RestoreParamDocument and RestoreUserParameters in TestComplete; it stays Nothing if PreInit
    ''' returns early or throws before that call.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init, passed to the PreTest document checks, reassigned from the active document
    ''' in Test and cleared in Test's Finally, so after Test it no longer refers to the document.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing


#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Every phase builds its source folder, working folder and working file paths through this
    ''' property.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Phase par Phase"


#Region "Phase PreInit "
    ''' <summary>
    ''' Réalise les opérations nécessaires avant la création de l'activité dans le client ( intégration d'une UA dans le chapitre)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        'Renvoyer Not Ready si problème (le message est visible par l'utilisateur); renvoyer un message systeme en cas de non blocage
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The application check runs first so that, when it is not Ok, nothing is deleted or
        ' started and its ReadyState goes back to the caller unchanged.
        Try
            'Vérification des applications installées
            Dim resultApp As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not resultApp.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return resultApp
            End If

            'On nettoie le répertoire des fichiers temporaires
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths.SourceFolder(Me.Resources))

            'Teste si l'application est déjà démarrée et lance l'application si besoin (nom du process de l'application)
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Sauvegarde des paramètres utilisateurs
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of this type are rethrown as they are, keeping the error number
            ' they already carry.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped, with the original kept as the inner exception, and
            ' tagged with the PreInit number before being logged and rethrown.
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x8502_PreInit_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded; the final ReadyState then comes from the base
        ' implementation.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Phase Init "

    ''' <summary>
    ''' Création du dossier working et l'ouverture des documents
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it on both success and failure.
        Dim fileInfos As Base.Component.FileInfos
        Try
            'Creation du dossier Working et copie du fichier dans le repertoire de travail du stagiaire
            Dim folderAndFile As New Base.Component.FolderInfos
            With folderAndFile
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            End With
            ' The destination name key File_DestinationName_1 is also used below to open the
            ' working file and in PreTest to locate it, so the copy target and the opened path
            ' stay the same file.
            fileInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderAndFile.FileInfosList.Add(fileInfos)
            ' The copy must finish before Documents.Open, because the path opened is the copied
            ' destination, not the source.
            Base.Component.FileSystem.FileCopy(folderAndFile)

            ' --- Ouverture des documents
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activation makes this the active document, which Test later reads through
            ' ActiveDocument instead of through this field.
            Me.document.Activate()

            'Sauvegarde des paramètres utilisateurs et scrollbars toujours visibles
            My.Component.Init.ManageInitialView(Me.Paths)

            'Modification du fichier doc.param
            My.Component.Init.SaveParamDocument(Me.userParameters)

            ' Runs after the document is open and the parameters file has been written, receiving
            ' the same resources and paths.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x8502_Init_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wex
        Finally
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "Phase Init Complete"
    ''' <summary>
    ''' Opérations postérieures à la sauvegarde de l’activité sur le serveur
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x8502_InitComplete_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' The ReadyState returned here comes entirely from the base InitComplete.
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Phase Pre Test"

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'verifie que l'utilisateur n'a pas modifier les paramètres de sauvegarde automatique
            Dim resultApp As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not resultApp.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultApp
            End If


            'On active la fenêtre de l'application
            My.Component.ApplicationManager.Activate()

            'On récupère le document
            resultApp = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' GetDocument receives both the stored document and the expected working file path
            ' built from the same resource key as in Init.
            If Not resultApp.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultApp
            End If

            'Vérification que le document est actif
            resultApp = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If Not resultApp.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultApp
            End If

            'Vérification de la modification de vue
            resultApp = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If Not resultApp.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultApp
            End If

            'vérification que les signets existent
            resultApp = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, {"e01", "s01"})
            ' Both bookmarks e01 and s01 must exist for the check to pass.
            If Not resultApp.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultApp
            End If

            ' --- Verification des Tables
            resultApp = My.Component.PreTest.structureTableOk(Me.Resources, Me.document, 1, 1, 4, 2, 8)
            ' If the table check passes, Test goes on to read columns 1 to 3 and rows 1 to 2 of
            ' the first table; a missing cell there throws and is reported with the Test error
            ' number.
            If Not resultApp.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultApp
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x8502_PreTest_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All five checks returned Ok, so the result is whatever the base PreTest returns.
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Phase Test"

    ''' <summary>
    ''' Phase de test de l'utilisateur
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        ' Reused for each of the six cells read below; each read overwrites the previous value.
        Dim cellAValue As String = String.Empty

        ' J'instancie un nouvel objet résultat
        result = New Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Cells are compared in a fixed order and the first mismatch sets score 0 with its own
        ' message, then returns Ok, because a wrong answer is still a completed test; only an
        ' exception escalates as an error.
        Try
            'Récupération du document actif
            Me.document = My.Component.ApplicationManager.Application.ActiveDocument

            'Cell(1,1)
            cellAValue = Me.document.Tables(1).Columns(1).Cells(1).Range.Text.ToString
            ' A Word cell range's text ends with the two-character end-of-cell marker (carriage
            ' return and bell), which is cut off here: a cell showing abc has text of length 5 and
            ' Substring(0, 3) gives abc; text shorter than two characters would make Substring
            ' throw.
            cellAValue = cellAValue.Substring(0, cellAValue.Length - 2)
            ' Both sides are lowercased, so Total matches TOTAL, but nothing is trimmed, so a
            ' trailing space in the cell fails the comparison.
            If Not cellAValue.ToLower = Me.Resources.GetStringValue("Var_Cell1-1").ToLower Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Cell(2,1)
            cellAValue = Me.document.Tables(1).Columns(2).Cells(1).Range.Text.ToString
            cellAValue = cellAValue.Substring(0, cellAValue.Length - 2)
            If Not cellAValue.ToLower = Me.Resources.GetStringValue("Var_Cell1-2").ToLower Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Cell(3,1)
            cellAValue = Me.document.Tables(1).Columns(3).Cells(1).Range.Text.ToString
            cellAValue = cellAValue.Substring(0, cellAValue.Length - 2)
            If Not cellAValue.ToLower = Me.Resources.GetStringValue("Var_Cell1-3").ToLower Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Cell(1,2)
            cellAValue = Me.document.Tables(1).Columns(1).Cells(2).Range.Text.ToString
            cellAValue = cellAValue.Substring(0, cellAValue.Length - 2)
            ' This cell must be empty after removing the end marker; any text, even a single
            ' space, fails with Html_Response_D.
            If Not cellAValue.ToLower = String.Empty Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Cell(2,2)
            cellAValue = Me.document.Tables(1).Columns(2).Cells(2).Range.Text.ToString
            cellAValue = cellAValue.Substring(0, cellAValue.Length - 2)
            If Not cellAValue.ToLower = Me.Resources.GetStringValue("Var_Cell2-2").ToLower Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Cell(3,2)
            cellAValue = Me.document.Tables(1).Columns(3).Cells(2).Range.Text.ToString
            cellAValue = cellAValue.Substring(0, cellAValue.Length - 2)
            ' Convert.ToString(1250) yields 1250 with no separators, so a cell holding 1 250 or
            ' 1250.00 fails and only the exact digits pass.
            If Not cellAValue.ToLower = Convert.ToString(1250) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-- Code correct, je modifie le résultat à 100
            result.Score = 100
            ' Reached only when all six cells matched; the full score and the well-done message
            ' replace the defaults.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' The Finally block below still runs on this path and on each early return, clearing
            ' document in every case.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x8502_Test_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wex
        Finally
            ' Libération de ressources 
            document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Both a full score and the early returns for a wrong answer report Ok; the grade is
        ' carried only in result.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "Phase Test Complete"

    ''' <summary>
    ''' Opérations postérieures à la sauvegarde après le test  de l’activité sur le serveur
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Vérifie si l'utilisateur n'a pas modifié les paramètres d'initialisation
            Dim resultApp As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not resultApp.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' In the None case, the files in the working and source folders are closed first;
                ' if that closing fails, its own ReadyState replaces the CommonTasks result.
                If resultApp.ReadyState = ReadyState.EnuReadyState.None Then
                    'si le message est de type Maybe, l'utilisateur n'a pas confirmé la modification des paramètres, on force la sauvegarde et on affiche le message
                    Dim closeResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources), Me.Resources)
                    If Not closeResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any non-Ok state, None included, ends the phase here with the CommonTasks
                ' result.
                Return resultApp
            End If

            'Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'On ferme le fichier de travail sans le sauvegarder
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'On ferme les autres documents
            resultApp = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Cleanup runs in order: document parameters are restored, the working file is closed
            ' without saving, other documents are closed, then user parameters are restored; a
            ' non-Ok CloseOtherFiles stops the sequence before the user parameters are restored.
            If Not resultApp.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultApp
            End If
            'Restauration des paramétres utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'On ferme tous les fichiers office ouverts 
            resultApp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources), Me.Resources)
            ' Closing every file left open in the working and source folders comes after parameter
            ' restoration, and a failure skips FinalTasks.
            If Not resultApp.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultApp
            End If

            ' FinalTasks runs only after every close succeeded, and its non-Ok state is returned
            ' directly.
            resultApp = My.Component.TestComplete.FinalTasks(Me.Resources)
            If Not resultApp.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultApp
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x8502_TestComplete_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' With every cleanup step Ok, the base TestComplete supplies the final ReadyState.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
