Imports System.Data
Imports TelbeFen.Common.Helpers
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Business
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools


''' <summary>
''' Runs one exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
''' TestComplete. InitComplete takes a snapshot of the workbook that PreTest then checks
''' against.
''' </summary>
Friend Class AU4x8815
    Inherits AssignedUnitModel

#Region "Declarations"

    ''' <summary>
    ''' Each phase wraps unexpected exceptions with its own number, so a logged error shows
    ''' which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8815_PreInit_Error = 64510834
        AU4x8815_Init_Error = 64510836
        AU4x8815_InitComplete_Error = 64510837
        AU4x8815_PreTest_Error = 64510840
        AU4x8815_Test_Error = 64510843
        AU4x8815_TestComplete_Error = 64510845
    End Enum

#End Region

#Region "Member Variables"

    ''' <summary>
    ''' Stays Nothing if PreInit returns early, because the save step is then skipped.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the comment cells, active cells and sheet snapshot, which InitComplete writes and
    ''' PreTest reads. TestComplete sets it to Nothing, so this instance cannot run InitComplete
    ''' or PreTest again.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member and reads and writes pioPaths directly. Paths(Resources) is the
    ''' destination folder of the working copy.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Checks the host executable first. User parameters are saved only when that check returns
    ''' RS_Ok, and the base PreInit is reached only on full success.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Affichage message debut methode 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit") 'methode PreInitAssUnit

        Try
            'On verifie si la classe est lancee par un bon executable
            Dim oReturnState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' An early return here leaves userParameters as Nothing.
            If oReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Affichage message fin methode 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") 'methode PreInitAssUnit
                Return oReturnState
            End If

            'On recupere le nom de l'application de sauvegarder des parametres utilisateurs
            Dim sApplicationProcessname As String = Resources.ApplicationProcessName

            'On sauvegarde les parametres de l'utilisateurs
            Dim oAU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(sApplicationProcessname, oAU101)

            'Sauvegarde des parametres de l'utilisateur dans un dataset
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            'Affichage message fin methode 
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") 'methode PreInit

            'Relance de l'exception
            Throw
        Catch ex As Exception
            ' A WindowsApplicationException is rethrown unchanged above, so it keeps its own
            ' ErrorNumber. Only other exceptions are wrapped with this phase's number.
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU4x8815_PreInit_Error
            Trace.TraceError("Error : " & oException.ToString())

            'Affichage message fin methode 
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") 'methode PreInit

            Throw oException
        End Try

        'Affichage message fin methode 
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") 'methode PreInit
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source file into the destination folder before opening it, so the learner
    ''' always works on the copy and never on the source.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Affichage message debut methode 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init") 'methode Init

        Dim oFileInfos As FileInfos

        Try
            'Copie du fichier mod
            Dim oFolderInfos As New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos)

            'Ouverture du fichier de travail
            Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = _
                My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating first makes ActiveWindow below refer to this workbook's window.
            ' InitComplete also relies on this, since it reads ActiveWorkbook.
            oWorkbook.Activate()

            'Maximiser la fenêtre du workbook
            If oWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Appel message final
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            'Affichage message fin methode 
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init") 'methode Init

            'Relance de l'exception
            Throw
        Catch ex As Exception

            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU4x8815_Init_Error
            Trace.TraceError("Error : " & oException.ToString())

            'Affichage message fin methode 
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init") 'methode Init

            Throw oException
        Finally
            oFileInfos = Nothing
        End Try

        'Affichage message fin methode 
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init") 'methode Init 
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Sets up the workbook and then records what PreTest will compare against. Comments are
    ''' created before the snapshot and the save, so the saved file already holds them.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Object workbook de travail
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Affichage message debut methode 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete") 'methode InitComplete
        Try
            'Set workbook 
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook()

            '1 - À ajouter pour chaque fichier d'exercice, les codes numériques, les noms de sheet et commentaires sont purement arbitraires et ne servent à rien d'autre que pour la simulation elle-même

            '1_a
            'Gestion des cellules dans lesquelles des commentaires ont été rajoutés
            With workbookManager.CommentCells
                ' The integer keys and cell addresses are passed as they are to CreateComment.
                ' PreTest checks against this same list in IsCommentOK.
                .Add(New KeyValuePair(Of Integer, String)(1, "L13"))
                .Add(New KeyValuePair(Of Integer, String)(2, "J16"))
            End With

            'Creation des commentaires dans les differentes cellules
            My.Component.InitComplete.CreateComment(Resources, workbook, workbookManager.CommentCells)

            '1_b
            'Gestion des cellules actives pour les différentes feuilles
            With workbookManager.ActiveCells
                ' Each key is paired with the cell to select, and both keys use A1.
                .Add(New KeyValuePair(Of Integer, String)(1, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            End With

            'Mettre les cellules actives
            My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

            '1_c
            'Gestion des Sheets
            'Nombre de Sheet dans le WorkBook
            workbookManager.SheetsCount = workbook.Sheets.Count

            'Noms des différents Sheets
            For i As Integer = 1 To workbook.Sheets.Count
                ' Excel collections are 1-based, so the loop runs from 1 to Count inclusive. A
                ' sheet that is not a Worksheet fails this cast, and the error is reported as
                ' AU4x8815_InitComplete_Error.
                workbookManager.SheetsNames.Add(CType(workbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Enregistrement du WorkBook Actif
            workbook.Save()

        Catch ex As WindowsApplicationException
            'Affichage message fin methode 
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete") 'methode InitComplete

            'Relance de l'exception
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU4x8815_InitComplete_Error
            Trace.TraceError("Error : " & oException.ToString())

            'Affichage message fin methode 
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete") 'methode InitComplete

            Throw oException
        Finally
            ' Only the local reference is cleared. The workbook stays open in Excel.
            workbook = Nothing
        End Try

        'Affichage message fin methode 
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete") 'methode InitComplete 
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check returns the first non-RS_Ok state, so the learner sees one problem at a time.
    ''' Keep the order: the edit-mode test comes before any workbook access, and the workbook is
    ''' found and confirmed active before its contents are compared.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Object workbook 
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Affichage message debut methode 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest") 'methode PreTest

        Try
            '1 - Pre-Test des taches à effectuer par l'AU
            '1_a
            'Phase 1: test de fermeture
            Dim returnState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Affichage message fin methode 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") 'methode PreTest

                'Retour de la valeur de retour
                Return returnState
            End If

            '2 - Testing Tasks
            'met l'application en mode visible 
            My.Component.ApplicationManager.Activate()

            'test s'il y a un travail en cours dans Excel
            returnState = My.Component.PreTest.IsInEditMode(Resources)
            ' Excel refuses automation calls while a cell is being edited, so this test must
            ' come before the workbook calls that follow.
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Affichage message fin methode 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") 'methode PreTest

                'Retour de la valeur de retour
                Return returnState
            End If

            'si le WorkBook est ouvert, il devient workbook 
            returnState = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Affichage message fin methode 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") 'methode PreTest

                'Retour de la valeur de retour
                Return returnState
            End If

            'test si le WorkBook prevu est ouvert et alerte l'utilisateur sinon 
            returnState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' Looks the workbook up by the destination file name, the same name Init used when
            ' copying.
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Affichage message fin methode 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") 'methode PreTest

                'Retour de la valeur de retour
                Return returnState
            End If

            'test si le WorkBook est actif et alerte l'utilisateur sinon 
            returnState = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Affichage message fin methode 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") 'methode PreTest

                'Retour de la valeur de retour
                Return returnState
            End If

            '3 - Validation tasks
            'vérification que le WorkBook reunnit les memes caracteristiques 

            'Verification du nombre de Sheets
            returnState = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)
            ' Compared with the count recorded in InitComplete. If the learner adds or deletes
            ' a sheet, this check stops the phase.
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Affichage message fin methode 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") 'methode PreTest

                'Retour de la valeur de retour
                Return returnState
            End If

            'Verification des noms des Sheets
            returnState = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)
            ' Compared with the names recorded in InitComplete, in sheet order.
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Affichage message fin methode 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") 'methode PreTest

                'Retour de la valeur de retour
                Return returnState
            End If

            'Verification des Commentaires
            ' commentaires ajoutés aux differentes sheets et aux differentes cellules
            returnState = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)
            If returnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Affichage message fin methode 
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") 'methode PreTest

                'Retour de la valeur de retour
                Return returnState
            End If

        Catch ex As WindowsApplicationException
            'Affichage message fin methode 
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") 'methode PreTest

            'Relance de l'exception
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU4x8815_PreTest_Error
            Trace.TraceError("Error : " & oException.ToString())

            'Affichage message fin methode 
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") 'methode PreTest

            Throw oException
        Finally
            'Libération de l'objet WorkBook
            workbook = Nothing
        End Try

        'Affichage message fin methode 
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") 'methode PreTest 
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Replaces the caller's result before anything else, so an earlier result never survives.
    ''' The score is either 0 or 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        'Initialise un nouveau résultat
        result = New AssignedUnit.Result
        'Affichage message debut methode 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test") 'methode Test

        ' Reads ActiveWorkbook rather than looking the file up by name. PreTest has already
        ' confirmed that the working workbook is the active one.
        Try
            'Test de vérification
            If My.Component.ApplicationManager.Application.ActiveWorkbook.Final = False Then
                ' A workbook that is not marked as final still returns RS_Ok. The failure is
                ' carried only in the score and the message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")

                'Affichage message fin methode
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF") 'methode Test

                'Retour de la valeur de retour 
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Reached only when Final is True.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            'Affichage message fin methode 
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test") 'methode Test

            'Relance de l'exception
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU4x8815_Test_Error
            Trace.TraceError("Error : " & oException.ToString())

            'Affichage message fin methode 
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test") 'methode Test

            Throw oException
        Finally
        End Try
        'Affichage message fin methode
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok") 'methode Test

        'Retour de la valeur de retour
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the office session and the files, then restores user settings. Any non-RS_Ok step
    ''' returns at once, which skips the steps after it, including the restore.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Affichage message debut methode 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete") 'methode TestComplete

        Try
            'Cloture de l'Office
            Dim oReturnState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Only RS_NotInitialized also triggers closing the files in the folders. If that
            ' cleanup fails, its state is returned instead of the original one.
            If oReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermeture des document cree en utilisant l'automation
                If oReturnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Uses the same two folders as the normal cleanup further down.
                    Dim oAdditionalReturnState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), _
                                                                                                                                Paths.TemplateFolder(Resources), _
                                                                                                                                Resources)
                    If oAdditionalReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oAdditionalReturnState
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") 'methode TestComplete
                Return oReturnState
            End If

            'Test s'il y a un travail en cours dans Office
            oReturnState = My.Component.PreTest.IsInEditMode(Resources)
            ' The same edit-mode test as PreTest. Files cannot be closed while Excel is
            ' editing a cell.
            If oReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Affichage message fin methode 
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") 'methode TestComplete

                'Retour de la valeur de retour
                Return oReturnState
            End If

            ' Its return value is not checked, so the steps below run whatever happens here.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, False)

            'Fermeture des différents fichiers ouverts dans le contexte des exercice JALRALOR
            oReturnState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If this returns early, RestoreUserParameters below does not run.
            If oReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Affichage message fin methode 
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") 'methode TestComplete

                'Retour de la valeur de retour
                Return oReturnState
            End If

            'Restaure les paramètres de validation de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture des différents fichiers ouverts dans le contexte des exercice JALRALOR
            oReturnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), _
                                                                              Paths.TemplateFolder(Resources), _
                                                                              Resources)
            ' Runs after the user parameters have been restored, so a failure here still
            ' leaves them restored.
            If oReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Affichage message fin methode 
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") 'methode TestComplete

                'Retour de la valeur de retour
                Return oReturnState
            End If

        Catch ex As WindowsApplicationException
            'Affichage message fin methode 
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") 'methode TestComplete

            'Relance de l'exception
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU4x8815_TestComplete_Error
            Trace.TraceError("Error : " & oException.ToString())

            'Affichage message fin methode
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") 'methode TestComplete

            Throw oException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        'Libération du dictionnaire de workbooks
        workbookManager = Nothing

        'Affichage message fin methode 
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") 'methode TestComplete
        Return MyBase.TestComplete()
    End Function

End Class
