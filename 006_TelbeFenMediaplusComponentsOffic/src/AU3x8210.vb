' Runs one Word exercise through the base class's phase methods, sharing state through fields.
' PreInit checks the application, empties the working folder and captures the user parameters.
' Init copies the source file into the working folder, then opens and activates the copy. PreTest
' runs ordered checks against that opened document. TestComplete restores the settings and closes
' the files. Because userParameters is filled in PreInit and document in Init, the phases must run
' in that order. Each phase returns the first non-Ok ready state unchanged, rethrows
' WindowsApplicationException as is, and wraps any other exception with its own error number.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Common

Partial Class AU3x8210
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set by SaveUserParameters in PreInit. It is passed to SaveParamDocument in Init and to both
    ''' restore calls in TestComplete, so it stays Nothing if PreInit never reached that step.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and handed only to the paragraph-numbering check in PreTest.
    ''' </summary>
    Private documentManager As Tools.DocumentManager = New Tools.DocumentManager
    ''' <summary>
    ''' Stays Nothing until Init opens the working copy. PreTest passes it to each check that
    ''' inspects the document.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member, so only code that goes through this class's type reads and writes
    ''' pioPaths through this property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' A failed version check returns its own ready state and skips the folder cleanup, the shared
    ''' tasks and the parameter capture. Otherwise the base PreInit result is returned.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
                'Vérification de la version de l'application
                Dim oReturnValue = My.Component.PreInit.IsValidApplication(Resources)
                If oReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                    Return oReturnValue
                End If

                'Suppression du dossier de travail
                Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

                'Tâches spécifiques pour l'UA à réaliser avant le lancement de l'application (chemins, classes utilitaires ...)
                'Pas de tâche spécifique existante

                'Tâches communes à plusieurs UA
                My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

                'Répertorie les paramètres utilisateurs nécessaires au bon déroulement du processus et les initialise
                userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Exceptions already in the application's type keep their error number and stack, and
            ' only the closing trace is written.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any other exception is wrapped with the class name as the inner cause, numbered,
            ' logged through Trace.TraceError, and then thrown. The other phases repeat this
            ' pattern with their own numbers.
            Dim oException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU3x8210_PreInit_Error

            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw oException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every step succeeded, so the base implementation decides the final
        ' ready state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear it.
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Try

            'Copie de Fichiers 
            Dim oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The copy runs from the source file path into this unit's working folder, which
            ' PreInit emptied beforehand.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            ' The pair of file names comes from resource keys. The same destination key is used
            ' again to open the copy here and to locate it in PreTest.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)


            ' The copy must finish before Documents.Open, because the open reads the copied file
            ' in the working folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' The working copy is opened, not the source, and the resulting Document is kept in
            ' the field for PreTest.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            document.Activate()

            My.Component.Init.ManageInitialView(Paths)

            'Sauvegarde des parametre du document  
            My.Component.Init.SaveParamDocument(userParameters)


            'Tache commune general 
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim oException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU3x8210_Init_Error

            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw oException
        Finally
            ' This runs on every exit from the Try, including the thrown paths.
            oFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' The checks run in a fixed order, and each one needs the steps before it to have passed. For
    ''' example, if bookmark "s02" is missing, BookmarkExists returns its non-Ok state, that state
    ''' is returned, and the paragraph check never runs. When all checks return Ok, the base PreTest
    ''' result is returned.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
                'Tâches communes à plusieurs UA (boîte de paramètres utilisateur ...)
                Dim oReturnValue = My.Component.PreTest.CommonTasks(Resources, False)
                If oReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return oReturnValue
                End If

                'Activation de l'application en l'affichant en premier plan, sans désactiver une boite de dialogue affichée en mode ThreadModal
                My.Component.ApplicationManager.Activate()

                ' Receives the document field and the expected working file path. The later checks
                ' pass that same document field on, so a non-Ok result here stops them from
                ' running.
                oReturnValue = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
                If oReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return oReturnValue
                End If

                oReturnValue = My.Component.PreTest.IsDocumentActive(Resources, document)
                If oReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return oReturnValue
                End If

                oReturnValue = My.Component.PreTest.ViewIncorrect(Resources)
                If oReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return oReturnValue
                End If

                ' All four named bookmarks must be present in the document for the check to pass.
                oReturnValue = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01", "s02", "t01"})
                If oReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return oReturnValue
                End If


                ' This is the only use of documentManager in the class.
                oReturnValue = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
                If oReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                    Return oReturnValue
                End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim oException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU3x8210_PreTest_Error

            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw oException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Cleanup runs in order: document settings, working file, other files, user parameters,
    ''' working-folder files, then the final tasks. Any non-Ok result returns at once and skips the
    ''' steps after it.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            'Tâches communes à plusieurs UA (auto vérification, message de confirmation ...)
            Dim oReturnValue = My.Component.TestComplete.CommonTasks(Resources, False)
            If oReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers a close of the working-folder files before
                ' returning. Any other non-Ok state returns without closing them.
                If oReturnValue.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If this close fails, its own result replaces the None result. If it
                    ' succeeds, the original None result is still returned.
                    Dim oCloseReturnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If oCloseReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oCloseReturnValue
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReturnValue
            End If

            'Remettre en etat les parametress du document  
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            'Fermeture Document
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' A non-Ok result here returns before the user parameters are restored.
            oReturnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReturnValue
            End If

            'Remise des paramètres utilisateur à leur état initial
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Ferme tous les fichiers de données de la création dans le dossier de travail et également d'éventuels fichers résiduels avec l'extention .jalralor issus du dossier 00-image.
            oReturnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            ' Closes the data files of the working folder, and also any leftover .jalralor files,
            ' before the unit-specific final tasks run.
            If oReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReturnValue
            End If

            'Tâches spécifiques pour l'UA si besoin
            oReturnValue = My.Component.TestComplete.FinalTasks(Resources)
            ' Only a final-tasks result of Ok lets control reach the base TestComplete.
            If oReturnValue.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReturnValue
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim oException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU3x8210_TestComplete_Error

            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function

End Class
