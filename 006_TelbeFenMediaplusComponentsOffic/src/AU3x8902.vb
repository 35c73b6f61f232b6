#Region " Imports "

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

#End Region

Partial Class AU3x8902
    Inherits AssignedUnitModel

#Region " Private declarations "

    Private userParameters As Tools.UserParameters
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region " Properties "

    ''' <summary>
    ''' Recovery the GUID in the implementing class.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Do not modify this property, it is mandatory for the good working of the system.</remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Surcharge the Paths property.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            ' Shadows hides the base Paths by name only. Code that reaches this object through an
            ' AssignedUnitModel reference gets the base property, not this one.
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' PreInit function that is call one time only (do not modify).
    ''' </summary>
    ''' <returns> 1     - Ok 
    ''' 	          0 	- Failed, but it is possible to proceed
    ''' 			     1000	- Failed critical, a forced end it have to be declanch
    ''' </returns>
    Public Overrides Function PreInit() As ReadyState
        ' Démarrage du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim lrsReadyState As ReadyState

            ' Test if the application was well selected
            lrsReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than Ok returns before the folders are emptied and before
            ' MyBase.PreInit, so the later phases do not get that setup.
            If lrsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' FinTrace is called before every exit, including the early returns and both Catch
                ' blocks, so each DebutTrace is closed exactly once.
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return lrsReadyState
            End If

            ' Empty or create the temporary folders files
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            ' Close the windows called ApplicationProcessName when the problem appears
            ' this function must always be called
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' Saved only when the application check passed. After the early return above, this
            ' field stays Nothing, although Init and TestComplete both use it.
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As Exceptions.WindowsApplicationException
            ' Finition du trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")

            ' Renvoi de l'exception initiale
            Throw
        Catch ex As Exception
            Dim lexThrow As Exceptions.WindowsApplicationException

            ' Création de l'instance
            lexThrow = New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), ex)

            ' Each phase sets its own number, so the wrapped exception tells which phase failed. A
            ' WindowsApplicationException from lower layers is rethrown unchanged and keeps its
            ' own number.
            lexThrow.ErrorNumber = enuExceptionNumber.AU3x8902_PreInit_Error

            ' Alimentation du trace
            Trace.TraceError(String.Concat("Error : ", lexThrow.ToString()))

            ' Finition du trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")

            ' Exception
            Throw (lexThrow)
        End Try

        ' Appel ancêtre qui styartera la classe de la succession de phases (i.e. Method)
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
        Return MyBase.PreInit()


    End Function ' PreInit

    ''' <summary>
    ''' Init function that is call one time only (could be modify).
    ''' </summary>
    ''' <returns> 1     - Ok 
    ''' 	          0 	- Failed, but it is possible to proceed
    ''' 			     1000	- Failed critical, a forced end it have to be declanch
    ''' </returns>
    Public Overrides Function Init() As ReadyState

        ' Démarrage du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so the Finally block can reach it.
        Dim lfisFiles As Base.Component.FileInfos
        Try
            Dim lfosFolders As New Base.Component.FolderInfos
            lfosFolders.SourceFolder = Me.Paths.SourceFilePath
            lfosFolders.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            With Me.Resources
                ' File_DestinationName_1 must name the same file that is opened below, because the
                ' copy creates it under that name.
                lfisFiles = New Base.Component.FileInfos(.GetStringValue("File_SourceName_1"), .GetStringValue("File_DestinationName_1"))
            End With
            ' Copie des fichiers

            lfosFolders.FileInfosList.Add(lfisFiles)
            Base.Component.FileSystem.FileCopy(lfosFolders)


            ' ouverture de fichier de travail
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Activated before the view and parameter steps, which take no document argument.
            Me.document.Activate()

            My.Component.Init.ManageInitialView(Me.Paths)

            ' Uses the userParameters captured in PreInit.
            My.Component.Init.SaveParamDocument(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)


        Catch ex As Exceptions.WindowsApplicationException
            ' Finition du trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")

            ' Renvoi de l'exception initiale
            Throw
        Catch ex As Exception
            Dim lexThrow As Exceptions.WindowsApplicationException

            ' Création de l'instance
            lexThrow = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString() & "", ex)

            lexThrow.ErrorNumber = enuExceptionNumber.AU3x8902_Init_Error

            ' Alimentation du trace
            Trace.TraceError("Error : " & lexThrow.ToString())

            ' Finition du trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")

            ' Exception
            Throw (lexThrow)

        Finally
            lfisFiles = Nothing
        End Try
        ' Finition du trace
        TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")

        ' Appel ancêtre
        Return MyBase.Init()
    End Function ' Init

    ''' <summary>
    ''' InitComplete function that is call one time only (do not modify).
    ''' </summary>
    ''' <returns> 1     - Ok 
    ''' 	          0 	- Failed, but it is possible to proceed
    ''' 			     1000	- Failed critical, a forced end it have to be declanch
    ''' </returns>
    Public Overrides Function InitComplete() As ReadyState

        ' Démarrage du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        ' Left empty. The Catch blocks only keep the trace and error handling of this phase in the
        ' same form as the others.
        Try
            ' Do not put any code in this function
            ' Make your lives easy, don't upset users :)
        Catch ex As Exceptions.WindowsApplicationException
            ' Finition du trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")

            ' Renvoi de l'exception initiale
            Throw
        Catch ex As Exception

            Dim lexThrow As Exceptions.WindowsApplicationException

            ' Création de l'instance
            lexThrow = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

            lexThrow.ErrorNumber = enuExceptionNumber.AU3x8902_InitComplete_Error

            ' Alimentation du trace
            Trace.TraceError("Error : " & lexThrow.ToString())

            ' Finition du trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")

            ' Exception
            Throw (lexThrow)

        End Try

        ' Finition du trace
        TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function ' InitComplete


    ''' <summary>
    ''' PreTest function that is call one time only (do not modify).
    ''' </summary>
    ''' <returns> 1     - Ok 
    ''' 	          0 	- Failed, but it is possible to proceed
    ''' 			     1000	- Failed critical, a forced end it have to be declanch
    ''' </returns>
    Public Overrides Function PreTest() As ReadyState
        ' Démarrage du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim lrsReadyState As ReadyState

            Dim wUnSaved As Boolean

            ' Le document ne doit pas comporter les modifications faites par l'utilisateur
            wUnSaved = False

            lrsReadyState = My.Component.PreTest.CommonTasks(Me.Resources, wUnSaved)
            If lrsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lrsReadyState
            End If

            ' Reached only when CommonTasks returned Ok.
            My.Component.ApplicationManager.Activate()

        Catch ex As Exceptions.WindowsApplicationException
            ' Finition du trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")

            ' Renvoi de l'exception initiale
            Throw
        Catch ex As Exception
            Dim lexThrow As Exceptions.WindowsApplicationException

            ' Création de l'instance
            lexThrow = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)

            lexThrow.ErrorNumber = enuExceptionNumber.AU3x8902_PreTest_Error

            ' Alimentation du trace
            Trace.TraceError("Error : " & lexThrow.ToString())

            ' Finition du trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")

            ' Exception
            Throw (lexThrow)

        End Try

        ' Finition du trace
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")

        ' Appel ancêtre qui styartera la classe de la succession de phases (i.e. Method)
        Return MyBase.PreTest()


    End Function ' PreTest

    ''' <summary>
    ''' Check the working file.
    ''' Test function that is call one time only (do not modify).
    ''' </summary>
    ''' <returns>
    ''' 1     - Ok 
    ''' 0     - Successful, but it is possible to proceed 
    ''' -1    - Failed, but it is possible to proceed
    ''' -1000 - Failed critical, a forced end it have to be declanch
    ''' </returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        Dim wFileNameWrong As String = String.Empty
        Dim wFileNameGood As String = String.Empty

        Dim wFileNameGoodExist As Boolean = False
        Dim wFileNameWrongExist As Boolean = False

        ' Démarrage du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' In order to record points
        result = New Interfaces.AssignedUnit.Result

        Try

            ' Both paths are the working folder joined with a resource file name. The existence
            ' checks below look only at these two exact names.
            wFileNameWrong = Me.Paths.WorkingFolder(Me.Resources) & "\" & Me.Resources.GetStringValue("File_DestinationName_2")
            wFileNameGood = Me.Paths.WorkingFolder(Me.Resources) & "\" & Me.Resources.GetStringValue("File_DestinationName_3")

            If System.IO.File.Exists(wFileNameWrong) Then
                wFileNameWrongExist = True
            End If

            If System.IO.File.Exists(wFileNameGood) Then
                wFileNameGoodExist = True
            End If

            ' si aucun fichier n'est présent, on passe à l'exercice suivant
            If wFileNameWrongExist = False And wFileNameGoodExist = False Then
                ' A missing or failing answer is a scoring outcome, not an error. The ready state
                ' stays Ok, and only the score and message report it.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The four branches cover every combination of the two files. Score 100 is reached
            ' when at least one file exists and each file that is present passes IsDocumentCorrect
            ' with Var_TextToFind. Any existing file that fails the check gives 0.
            If wFileNameWrongExist = True And wFileNameGoodExist = False Then
                If Not Me.IsDocumentCorrect(wFileNameWrong, Me.Resources.GetStringValue("Var_TextToFind")) Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                    TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")

                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            If wFileNameWrongExist = False And wFileNameGoodExist = True Then
                If Not Me.IsDocumentCorrect(wFileNameGood, Me.Resources.GetStringValue("Var_TextToFind")) Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                    TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")

                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            If wFileNameWrongExist = True And wFileNameGoodExist = True Then
                ' Or does not short-circuit, so IsDocumentCorrect runs on both files even when the
                ' first one already fails.
                If Not Me.IsDocumentCorrect(wFileNameWrong, Me.Resources.GetStringValue("Var_TextToFind")) Or Not Me.IsDocumentCorrect(wFileNameGood, Me.Resources.GetStringValue("Var_TextToFind")) Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                    TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")

                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            ' Finition du trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")

            ' Renvoi de l'exception initiale
            Throw
        Catch ex As Exception
            Dim lexThrow As Exceptions.WindowsApplicationException

            ' Création de l'instance
            lexThrow = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)

            lexThrow.ErrorNumber = enuExceptionNumber.AU3x8902_Test_Error

            ' Alimentation du trace
            Trace.TraceError("Error : " & lexThrow.ToString())

            ' Finition du trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")

            ' Exception
            Throw (lexThrow)

        End Try

        ' Finition du trace
        TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")
        ' Reached only when the score was set to 100. Every 0 outcome returns earlier with its own
        ' trace label.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete function that is call one time only (do not modify).
    ''' </summary>
    ''' <returns> 1     - Ok 
    ''' 	          0 	- Failed, but it is possible to proceed
    ''' 			     1000	- Failed critical, a forced end it have to be declanch
    ''' </returns>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            Dim lrsReadyState As ReadyState

            ' Démarrer CommonTasks et sortir en cas de problème
            Dim wUnSaved As Boolean = False
            lrsReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, wUnSaved)

            If lrsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' In the FalseOk case only the folder cleanup runs, and RestoreParamDocument and
                ' RestoreUserParameters are skipped. The caller gets either the cleanup failure or
                ' the FalseOk state itself.
                If lrsReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim lrsCloseState As ReadyState

                    ' Fermer tous fichier ouvert dans les dossiers Jalralor 
                    lrsCloseState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)

                    If lrsCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return lrsCloseState
                    End If
                End If

                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return lrsReadyState
            End If

            ' Restaurer le style normal et le dossier par défaut pour la sauvegarde des documents
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            ' Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 5)

            ' Fermer tous les documents Word
            lrsReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' Returning here leaves the user parameters unrestored, because RestoreUserParameters
            ' runs only after every other document has closed successfully.
            If lrsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return lrsReadyState
            End If

            ' Restaurer les paramètres du style et des options Word par défaut
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Fermer tous les fichier ouvert dans les dossiers Jalralor 
            lrsReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)

            ' Second call with the same arguments as in the FalseOk branch, made here after the
            ' user parameters have been restored.
            If lrsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return lrsReadyState
            End If

            ' effectue les tâches finales
            lrsReadyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If lrsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return lrsReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            ' Finition du trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")

            ' Renvoi de l'exception initiale
            Throw
        Catch ex As Exception
            Dim lexThrow As Exceptions.WindowsApplicationException

            ' Création de l'instance
            lexThrow = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)

            lexThrow.ErrorNumber = enuExceptionNumber.AU3x8902_TestComplete_Error

            ' Alimentation du trace
            Trace.TraceError("Error : " & lexThrow.ToString())

            ' Finition du trace
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")

            ' Exception
            Throw (lexThrow)

        End Try

        ' Finition du trace
        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")

        ' Surcharge du comportement par défaut (il ne fait que retourner Ok), mais on doit
        ' pointer sur le parent car il effectue un traitement par défaut (cf : Liste des numéros)
        Return MyBase.TestComplete()

    End Function ' TestComplete


#End Region

#Region " Enumerations "

    ''' <summary>
    ''' One consecutive number per phase plus one for IsDocumentCorrect. The values must stay
    ''' distinct, since they mark which step raised the wrapped exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8902_PreInit_Error = 74522222
        AU3x8902_Init_Error = 74522223
        AU3x8902_InitComplete_Error = 74522224
        AU3x8902_PreTest_Error = 74522225
        AU3x8902_Test_Error = 74522226
        AU3x8902_TestComplete_Error = 74522227
        AU3x8902_IsDocumentCorrect_Error = 74522228
    End Enum

#End Region

    ''' <summary>
    ''' Vrai si le document enregistré par l'apprenant contient le texte attendu. Un document
    ''' que Word n'avait pas déjà ouvert est refermé sans être modifié.
    ''' </summary>
    Private Function IsDocumentCorrect(ByVal fileName As String, ByVal textToFind As String) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString(), "IsDocumentCorrect")
        Try
            Dim wasOpen As Boolean = False
            For Each openDocument As Microsoft.Office.Interop.Word.Document In My.Component.ApplicationManager.Application.Documents
                If String.Equals(openDocument.FullName, System.IO.Path.GetFullPath(fileName), StringComparison.OrdinalIgnoreCase) Then wasOpen = True
            Next
            Dim checkedDocument As Microsoft.Office.Interop.Word.Document = My.Component.ApplicationManager.Application.Documents.Open(fileName)
            Dim found As Boolean = checkedDocument.Content.Text.Contains(textToFind)
            If Not wasOpen Then checkedDocument.Close(False)
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsDocumentCorrect", found.ToString)
            Return found
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsDocumentCorrect")
            Throw
        Catch ex As Exception
            Dim lexThrow As New WindowsApplicationException("Une erreur est survenue durant la vérification du document " & fileName & " de la classe : " & Me.GetType().ToString(), ex)
            lexThrow.ErrorNumber = enuExceptionNumber.AU3x8902_IsDocumentCorrect_Error
            Trace.TraceError("Error : " & lexThrow.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsDocumentCorrect")
            Throw lexThrow
        End Try
    End Function

End Class
