' Runs one Word exercise through its lifecycle phases, each returning a ready state. PreInit
' validates the unit, empties the working folder and saves the user's Word settings. Init copies
' the source file into the working folder, opens the copy and sets up the view. InitComplete
' records the paragraph count. PreTest chains checks and stops at the first state that is not Ok.
' TestComplete restores the settings and closes files. The phases share three fields: the saved
' settings, the opened document and the paragraph baseline.
Imports TelbeFen.Mediaplus.Components.Office.V2016
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem

Partial Friend Class AU3x8401
    Inherits AssignedUnitModel

#Region "Structures"

    ''' <summary>
    ''' Groups font and paragraph formatting values into one value-type record, with every
    ''' measurement stored as a Single.
    ''' </summary>
    Structure Style

        Dim FontKerning As Single
        Dim FontName As String
        Dim FontSize As Single
        Dim ParagraphLeftIndent As Single
        Dim ParagraphLineSpacing As Single
        Dim ParagraphSpaceAfter As Single

    End Structure

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Consecutive codes, one per phase, are put into ErrorNumber when a phase wraps an unexpected
    ''' exception, so a caller can tell which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8401_PreInit_Error = 74521602
        AU3x8401_Init_Error = 74521603
        AU3x8401_InitComplete_Error = 74521604
        AU3x8401_PreTest_Error = 74521605
        AU3x8401_Test_Error = 74521606
        AU3x8401_TestComplete_Error = 74521607
    End Enum
#End Region

#Region "Constantes"

#End Region

#Region "Attributs"

    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit, then passed to SaveParamDocument in Init and to
    ''' both restore calls in TestComplete, so it stays Nothing if PreInit stopped early.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance; InitComplete writes ParagraphsCount into it, and PreTest hands it
    ''' to IsNumberparagraphOK.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Stays Nothing until Init opens the working copy; InitComplete and every PreTest check after
    ''' GetDocument use it.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the pioPaths field as Word.Component.Paths. The phases use it to build the
    ''' working folder, source folder and working file locations.
    ''' </summary>
    Protected Overloads Property Paths() As Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Word.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "EventArgs"

#End Region

#Region "Evènements"

#End Region

#Region "Méthodes"

#Region "Méthodes Publiques"

#Region "Méthodes principales"

#Region "PreInit"

    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        ' Every exit below, whether a return or a throw, calls FinTrace first, so each DebutTrace
        ' is matched.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The order matters: Word sizing setup, then the validity check, then folder and Word
        ' cleanup, and only then saving the user settings.
        Try
            'initialisation de la gestion des poids/taille/police... 
            PreInitWord()

            'Controle de la bonne specification de la classe par rapport à sa version
            Dim enuReadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A state that is not Ok is returned before the folder is emptied or settings are
            ' saved, so userParameters stays unset.
            If enuReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            'Vidage du dossier de travail
            EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources))

            'Nettoyage de Word
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'Sauvegarde paramètres user word
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch jalralor As WindowsApplicationException
            ' An exception already of this type is rethrown unchanged, which keeps the ErrorNumber
            ' set where it was raised.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name as context and the original
            ' exception as the inner one.
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = CInt(enuExceptionNumber.AU3x8401_PreInit_Error)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit decides the final state only once every local step has passed.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so that the Finally block can clear it.
        Dim myFileInfos As Base.Component.FileInfos
        Try

            'Création du dossier de travail s'il n'existe pas et copie du fichier depuis le serveur
            Dim myFolderInfos As New Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}

            ' The resource keys give the source and destination file names; the destination name
            ' is read again to locate the working file, both below and in PreTest.
            myFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfos)
            ' The copy has to finish before the Open call below, which opens the file in the
            ' working folder rather than the source.
            Base.Component.FileSystem.FileCopy(myFolderInfos)


            document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Brings the opened copy to the front before the view and document settings are
            ' applied.
            document.Activate()


            'Paramétrage d'affichage
            My.Component.Init.ManageInitialView(Paths)

            'Sauvegarde les paramètres du document et passage en format de page en haut au milieu
            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)
        Catch jalralor As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = CInt(enuExceptionNumber.AU3x8401_Init_Error)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorEx
        Finally
            ' Runs on success and on failure, dropping the file info either way.
            myFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The loop walks the 1-based CommandBars collection from the end; with 120 bars it
            ' checks 120, 119, and so on, hides the first bar named Styles and stops. If no bar
            ' has that name, nothing is hidden.
            For intCmdBar As Integer = My.Component.ApplicationManager.Application.CommandBars.Count To 1 Step -1
                If My.Component.ApplicationManager.Application.CommandBars(intCmdBar).Name = "Styles" Then
                    My.Component.ApplicationManager.Application.CommandBars(intCmdBar).Visible = False
                    Exit For
                End If
            Next

            ' Captures the starting paragraph count as the baseline that IsNumberparagraphOK
            ' checks in PreTest.
            documentManager.ParagraphsCount = document.Paragraphs.Count

        Catch jalralor As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message matches the Init one, so only the ErrorNumber tells the two phases
            ' apart.
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = CInt(enuExceptionNumber.AU3x8401_InitComplete_Error)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Checks run in a fixed order: common tasks, window activation, fetching the document,
        ' active document, view, bookmarks, paragraph count. The first state that is not Ok is
        ' returned, and the remaining checks are skipped.
        Try

            'Traitement commun
            Dim enuReadyState As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If enuReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If


            'activer la fenetre du document Word 
            My.Component.ApplicationManager.Activate()

            'Récupération du document (stocké dans le mapping)
            enuReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If enuReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' Runs only after GetDocument has returned Ok for the document field.
            enuReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If enuReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Vérification de la vue
            enuReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If enuReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' Both bookmarks named in the array must be present in the document.
            enuReadyState = My.Component.PreTest.BookmarkExists(Resources, document, {"e01", "s01"})
            If enuReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' Compares the document against the paragraph count recorded in InitComplete.
            enuReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            If enuReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

        Catch jalralor As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = CInt(enuExceptionNumber.AU3x8401_PreTest_Error)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest is reached only when every check returned Ok.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Traitement commun
            Dim enuReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            ' A None state triggers an early close of files in the working and source folders. If
            ' that close returns Ok, the check below still returns the None state, so the phase
            ' ends after the cleanup.
            If enuReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                Dim enuCloseState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                If enuCloseState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return enuCloseState
                End If
            End If
            ' Any state other than Ok, including a None that was handled above, ends the phase
            ' here.
            If enuReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            ' Document settings are restored before the working file is closed, and user settings
            ' only after the other files are closed.
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            enuReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If enuReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            ' Restores the Word settings that PreInit saved, using the same userParameters
            ' instance.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Closing files in both folders is done here on the normal path, after settings are
            ' restored.
            enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
            If enuReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            ' The final tasks run last, and a state that is not Ok from them is returned in place
            ' of the base result.
            enuReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If enuReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

        Catch jalralor As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = CInt(enuExceptionNumber.AU3x8401_TestComplete_Error)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is reached only when every close and restore step above returned
        ' Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#End Region

#Region "Méthodes Private"

#Region "Méthodes principales"
#End Region

#End Region

#End Region

End Class
