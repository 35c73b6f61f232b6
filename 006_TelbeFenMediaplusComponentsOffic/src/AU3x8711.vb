Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Trace
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Word = Microsoft.Office.Interop.Word


Class AU3x8711
    Inherits AssignedUnitModel

    #Region "EnuExceptionNumber"
    'Enumération des différents numéro d'exceptions liées à cette action
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One error number per phase, put on the WindowsApplicationException that wraps any other
        ''' exception, so a logged error shows which phase failed.
        ''' </summary>
        AU3x8711_PreInit_Error = 74521976
        AU3x8711_Init_Error = 74521977
        AU3x8711_InitComplete_Error = 74521978
        AU3x8711_PreTest_Error = 74521979
        AU3x8711_Test_Error = 74521980
        AU3x8711_TestComplete_Error = 74521981
    End Enum
    #End Region


    #Region "Variables globales"
    ''' <summary>
    ''' Filled by PreInit, passed to SaveParamDocument in Init and restored in TestComplete. If
    ''' PreInit returns early because Word is not valid, this stays Nothing.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init, then passed to the PreTest checks. InitComplete does not use it and works on
    ''' ActiveDocument.
    ''' </summary>
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing
    #End Region


#Region "IGestAssignedUnit_Guid"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Overloads hides the base Paths by signature only, so the base call Paths(Me.Resources,
    ''' False) used in PreInit and TestComplete still resolves.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "IGestAssignedUnit_PreInit"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérifie que l'application (ici Word) est installée et disponible
            Dim resultValidApplication As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Returning here skips emptying the folder and saving user parameters, so later phases
            ' must not rely on userParameters being set.
            If resultValidApplication.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Mission impossible
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return resultValidApplication
            End If

            'Vide le dossier Jalralor si besoin (afin de ne pas avoir des excel présents d'un précédent test)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Me.Resources, False))

            ' Runs after the folder is emptied, so it starts from an empty working folder.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Sauvegarde des paramètres utilisateurs spécifique à Word
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown as is so it keeps its own ErrorNumber. Any
            ' other exception is wrapped below with the PreInit number.
            Throw
        Catch ex As Exception

            Dim exc As WindowsApplicationException
            exc = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8711_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", exc))

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when every step above succeeded without throwing.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "IGestAssignedUnit_Init"
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it.
        Dim moFile As FileInfos
        Try
            'copie les fichiers 
            'Instanciation de FolderInfos uniquement avec le nom du dossier source et du dossier destination.
            Dim moFolders As New FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Me.Resources)}
            'Création du premier élément de mon instance de FileInfos : nom du fichier source et nom du fichier destination
            moFile = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            'Ajout du fichier dans ma collection de FileInfos
            moFolders.FileInfosList.Add(moFile)
            'Idem pour le deuxième fichier
            moFile = New FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            ' The second file is the mail-merge data source that InitComplete relinks. Only
            ' File_DestinationName_1 is opened as the working document.
            moFolders.FileInfosList.Add(moFile)
            'copie efféctive des deux fichiers du dossier source vers le dossier destination.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(moFolders)

            'Ouvre le document de travail
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            'Active le document
            document.Activate()

            'Positionnement du volet des révisions
            My.Component.Init.ManageInitialView(Paths)

            'Sauvegarde des paramètres utilisateurs spécifique à Word
            My.Component.Init.SaveParamDocument(userParameters)

            'Tache finale
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception

            Dim exc As WindowsApplicationException
            exc = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8711_Init_Error
            Trace.TraceError(String.Concat("Error : ", exc))

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exc

        Finally
            moFile = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "IGestAssignedUnit_InitComplete"
    ''' <summary>
    ''' Field update, form-letter mode, data source relink and save are done in that order on the
    ''' active document, which Init activated. The relink uses the copy of File_DestinationName_2 in
    ''' the working folder. Without it the document loses its data source after Init. Save keeps the
    ''' link in the file.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' If no document is open, every step is skipped without error and the base result is still
        ' returned.
        Try
            'Mise à jour du document marketing "2e-de-couv/bloc/2/chapitres/2/06"  
            'Mise à jour du fichier excel "datasources/source_A/Liste_donnees_fusion.xlsm"
            'Ces deux fichiers sont présents dans le dossier destination (pas besoin de chemins ou paths)

            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                'update de tous les champs
                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()

                'Placement en mode "lettres types"
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = WdMailMergeMainDocType.wdFormLetters

                'Il faut re-lier le fichier excel sinon après Init scope, il est dé-lié et vide de contenu
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge. _
                 OpenDataSource(Name:=Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_2")))

                'Enregistrement
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exc As WindowsApplicationException
            exc = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8711_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", exc))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "IGestAssignedUnit_PreTest"
    ''' <summary>
    ''' The checks run in order and the first one that is not Ok is returned as is. GetDocument
    ''' comes first because the later checks use the document it resolves.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim result As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Mission impossible
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'active l'application 
            My.Component.ApplicationManager.Activate()

            'Recupère le document de travail documentName
            result = My.Component.PreTest.GetDocument(Me.Resources, document, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Mission impossible
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Test si le document est bien sur la fenêtre active (l'idée est de vérifier si l'utilisateur n'a pas fermé ce document)
            result = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Mission impossible
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Teste le bon affichage du document
            result = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Mission impossible
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'test la présence des signets dans le document
            result = My.Component.PreTest.BookmarkExists(Me.Resources, document, {"e01"})
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Mission impossible
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Vérifie que le document à été fusionné (avec les données en-tête présente dans la source de données "Liste_donnees_fusion.xlsm") 
            result = My.Component.PreTest.isMergedDocument(Me.Resources, document)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Mission impossible
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim exc As WindowsApplicationException
            exc = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8711_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", exc))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exc

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "IGestAssignedUnit_TestComplete"
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Tâche de testcomplete commune   
            Dim resultOfCommonTasks As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If resultOfCommonTasks.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a Ko result closes the files left open in the folders. Any other state that
                ' is not Ok is returned without closing them.
                If resultOfCommonTasks.ReadyState = ReadyState.EnuReadyState.None Then
                    'Vérifie que tous les fichiers (excel par ex) sont bien fermés dans Jalralor (pour eviter l'erreur d'écrire sur un fichier ouvert)
                    Dim result As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        'Mission impossible
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return result
                    End If
                End If
                'Mission impossible
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' The common-task result is returned even when the files were closed, so the
                ' restore and close steps below never run in that case.
                Return resultOfCommonTasks
            End If

            'Restaure les paramètres du document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'close tous les documents (DESTINATION/toutes-annexes/doc_A/Microsoft.Office.Interop.Word.docx etc...avec la save option, elle est à wdSaveChanges terme de se close"Sauvegarder les modifications ?" )
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Close les autres fichiers présent dans le work-folder (pDESTINATION/toutes-annexes/doc_A/test.xlsx etc... ) (et juste ceux-là, pas les autres automatisations) 
            Dim res As ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before the user's Word settings are restored.
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Mission impossible
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            'Restaure les paramètres utilisateurs spécifique à Word
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Vérifie que tous les fichiers (excel par ex) sont bien fermés (pour eviter l'erreur d'écrire sur un fichier ouvert)
            Dim result1 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If result1.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Mission impossible
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result1
            End If

            'Tache finales
            Dim finalState As ReadyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If finalState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Mission impossible
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return finalState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As WindowsApplicationException
            exc = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8711_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", exc))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every step above returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region
    
End Class
