Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports JalralorMp = TelbeFen.Mediaplus.Client.Plugin.Base

''' <summary>
''' Exercise step driven in the order PreInit, Init, InitComplete, PreTest, TestComplete. Each phase
''' returns the base state only when every check passes, and otherwise returns the first state that
''' is not ready.
''' </summary>
Friend Class AU3x8403
    Inherits AssignedUnitModel

#Region "Membres"

    ''' <summary>
    ''' One error number per phase, set as ErrorNumber on wrapped exceptions, so a logged error
    ''' shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber

        ''' <summary>Numéro de l'exception levée lors de la phase de pré - initialisation de la classe </summary>
        AU3x8403_PreInit_Error = 74521614

        ''' <summary>Numéro de l'exception levée lors de la phase d'initialisation de la classe </summary>
        AU3x8403_Init_Error = 74521615

        ''' <summary>Numéro de l'exception levée lors de la fin de la phase d'initialisation de la classe </summary>
        AU3x8403_InitComplete_Error = 74521616

        ''' <summary>Numéro de l'exception levée lors de la phase de pré - test de la classe </summary>
        AU3x8403_PreTest_Error = 74521617

        ''' <summary>Numéro de l'exception levée lors de la phase du test de la classe </summary>
        AU3x8403_Test_Error = 74521618

        ''' <summary>Numéro de l'exception levée lors de la phase du testcomplete de la classe </summary>
        AU3x8403_TestComplete_Error = 74521619

    End Enum

    ''' <summary>
    ''' Set in PreInit. Init saves the document settings into it and TestComplete restores from it.
    ''' It stays Nothing if PreInit returns before reaching the save.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init from the working copy. PreTest checks this same instance.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region "Propriétés"


    Public Overrides ReadOnly Property Guid As Guid

        Get
            Return Nothing
        End Get

    End Property

    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

#Region "Traitement AssignedUnit"

    ''' <summary>
    ''' Pré - initialisation de la classe 
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        ' Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Ensemble des tâches communes
            Dim res As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Returning here leaves the working folder untouched when the application is not
            ' valid.
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If

            ' Vidage du dossier de travail
            FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources))

            ' Ensemble des tâches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Sauvegarde des paramètres utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            ' FinTrace is repeated on every exit path because there is no Finally to close the
            ' trace. Any new return or throw needs its own call.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrown as is, so the inner error number and stack are kept.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception and given this
            ' phase's number.
            Dim generatedException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            generatedException.ErrorNumber = enuExceptionNumber.AU3x8403_PreInit_Error
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw generatedException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only after the folder is emptied, the common tasks run and the user settings are
        ' saved.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Initialisation de la classe 
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        ' Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally can clear it.
        Dim fileInfos As JalralorMp.Component.FileInfos

        Try
            Dim folderInfos As New JalralorMp.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}
            ' The key "File_DestinationName_1" is also used to open the file and to check it in
            ' PreTest. All three must name the same key.
            fileInfos = New JalralorMp.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            folderInfos.FileInfosList.Add(fileInfos)
            ' The copy must finish before the open below, which reads the file from the working
            ' folder.
            FileSystem.FileCopy(folderInfos)

            ' Ouverture du fichier
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activated before ManageInitialView and SaveParamDocument, which are not given the
            ' document.
            Me.document.Activate()

            ' Manage InitialView 
            My.Component.Init.ManageInitialView(Me.Paths)

            ' Save 
            My.Component.Init.SaveParamDocument(Me.userParameters)

            ' Fin de Trt 
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim generatedException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            generatedException.ErrorNumber = enuExceptionNumber.AU3x8403_Init_Error
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw generatedException
        Finally
            fileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Fin de la phase d'initialisation 
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        ' Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' No work in this phase. Only the trace and the base state apply.
        Try

        Catch ex As WindowsApplicationException
            ' Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim generatedException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            generatedException.ErrorNumber = enuExceptionNumber.AU3x8403_InitComplete_Error
            ' Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw generatedException
        End Try

        ' Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Pré - test de la classe
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        ' Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Checks run in a fixed order, and the first result other than ReadyForTest is returned
        ' unchanged. Later checks are then skipped, including the document, view and bookmark
        ' checks.
        Try
            ' Ensemble des tâches préparatoires communes
            Dim res As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            ' Activation de l'application 
            My.Component.ApplicationManager.Activate()

            ' On vérifie que le document soit ouvert et que l'on bien les bon document      
            res = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' The document must be the working copy named by "File_DestinationName_1", not just
            ' any open document.
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            ' On perd pas de temps pour rien 
            res = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            ' On teste la fréquence si l'on a bien le bon menu 
            res = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            ' On teste que l'on ai bien des bookmark d'insertion 
            res = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, {"e01"})
            ' The array holds the one bookmark name checked, "e01". Adding names here extends the
            ' check.
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim generatedException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            generatedException.ErrorNumber = enuExceptionNumber.AU3x8403_PreTest_Error
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw generatedException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Test de la classe
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        ' Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' Restore the document settings while the working file is still open, then close it and
        ' close other files. After that, restore the user settings, close everything in the
        ' working and source folders, and run the final tasks.
        Try
            ' Ensemble des tâches post-test communes
            Dim res As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only NotReadyForTest triggers closing the folder files. Other states are
                ' returned without closing anything.
                If res.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Fermeture du ou des fichier(s) dans le dossier de travail
                    Dim resClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources), Me.Resources)
                    ' A failed close replaces the original state in the result.
                    If resClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return resClose
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            ' Restauration des paramètres du document 
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)
            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture des fichiers n'étant pas sous E:\WORDAUTO 
            res = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            ' Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)
            ' Fermeture du ou des fichiers dans le dossier de travail
            res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources), Me.Resources)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            ' FinalTasks permettant de positionner la destination de sortie du module 
            res = My.Component.TestComplete.FinalTasks(Me.Resources)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim generatedException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            generatedException.ErrorNumber = enuExceptionNumber.AU3x8403_TestComplete_Error
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw generatedException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close and the final tasks returned ReadyForTest.
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

End Class
