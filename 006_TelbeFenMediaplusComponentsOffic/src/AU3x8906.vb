' Runs one Word exercise through its lifecycle phases. PreInit checks that the application is
' usable, empties the workspace, runs common start-up tasks and saves the user's parameters. Init
' copies two source files into the working folder, opens the first copy and applies the view and
' document parameters. TestComplete restores those parameters, closes the documents, quits Word
' and cleans up the folders. userParameters flows from PreInit into Init and TestComplete, and
' document flows from Init into CloseFile, so the phases must run in that order. Every method
' rethrows a WindowsApplicationException unchanged and wraps any other exception in one carrying
' its own enuExceptionNumber code.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component


Partial Friend Class AU3x8906
    Inherits AssignedUnitModel

#Region " Membres "
    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit, then passed to SaveParamDocument in Init and to
    ''' both restore calls in TestComplete; it stays Nothing if PreInit never reached that line.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set only when Init opens the working copy; CloseFile finds it again by reference among the
    ''' open documents.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing


#End Region
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property


#Region " Properties "
    ''' <summary>
    ''' Shadows the base property and casts the shared pioPaths field to this component's Paths
    ''' type, so pioPaths must hold a Paths instance or the cast throws InvalidCastException.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(Me.pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region


#Region " Constructeurs "
#End Region


#Region " Method "


#Region " Assigned Unit methods "
    ''' <summary>
    ''' A non-Ok application check returns that status at once, so the workspace is not emptied and
    ''' MyBase.PreInit is not called.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim result As ReadyState
            ' Vérifier que application est ouverte
            result = My.Component.PreInit.IsValidApplication(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            'Déinitialise l'espace de travail
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            'Fermeture des messages systeme
            Dim Component_PreInit_AU101 As TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreInit.AU101 = Nothing
            ' The PreInit.AU101 argument is passed as Nothing.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Component_PreInit_AU101)

            ' Must succeed before Init and TestComplete run, because both pass this value on
            ' without checking it.
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException raised further down already carries its own
            ' ErrorNumber, so it is rethrown as is and only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            'Transformation de l'exception dans le type défini pour ce composant
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The phase-specific code lets a caller tell which phase and which class failed.
            ex2.ErrorNumber = CType(enuExceptionNumber.AU3x8906_PreInit_Error, Integer)

            System.Diagnostics.Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' The two source/destination file-name pairs come from the resource keys File_SourceName_1/2
    ''' and File_DestinationName_1/2; the document opened is the working-folder copy named by
    ''' File_DestinationName_1.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim FilesInfos As Client.Plugin.Base.Component.FileInfos
        Try
            ' Source is Paths.SourceFilePath and destination is the working folder, so both
            ' FileInfos entries are copied between these two folders.
            Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}

            FilesInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(FilesInfos)

            FilesInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            folderInfos.FileInfosList.Add(FilesInfos)

            ' Must run before Documents.Open, because Open reads the copied file in the working
            ' folder, not the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            'cree document
            Me.document = _
            My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating makes the new document the active one before the initial view is set up.
            Me.document.Activate()

            ' View setup, saving document parameters from the values captured in PreInit, then the
            ' final tasks, in that order.
            My.Component.Init.ManageInitialView(Me.Paths)
            My.Component.Init.SaveParamDocument(Me.userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            'Transformation de l'exception dans le type défini pour ce composant
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = CType(enuExceptionNumber.AU3x8906_Init_Error, Integer)

            System.Diagnostics.Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2
        Finally
            ' Runs on success and on failure alike, clearing the local reference after the copy
            ' list has been built.
            FilesInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' The Try block is empty, so this phase traces and returns the base result.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            'Transformation de l'exception dans le type défini pour ce composant
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = CType(enuExceptionNumber.AU3x8906_InitComplete_Error, Integer)

            System.Diagnostics.Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Each helper returns a ReadyState; any non-Ok status stops the sequence and is returned to
    ''' the caller, leaving the later steps undone.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim result As ReadyState

            'fermeture des messages systeme et rechercher si 1 doc ouvert
            result = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' Ok continues the cleanup below; None first closes files held in the working and path
            ' folders and returns the close status if that fails, otherwise the original None; any
            ' other status is returned directly.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If result.ReadyState = ReadyState.EnuReadyState.None Then
                    ' fermer tous les fichiers ouverts contenus dans le dossier param SourceFilePath ou Scriptmanager
                    Dim closeResult As ReadyState
                    closeResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If closeResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
            'restauration des parametres
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'fermer fichier ouvert precedemment
            CloseFile()


            'fermeture des documents du workspace
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2)

            ' Reached after the document parameters are restored, the Init document is closed
            ' unsaved and the workspace files are closed; a non-Ok status here returns before the
            ' user parameters are restored and before Word is quit.
            result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Restauration des parametres de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'fermeture de l'application
            My.Component.ApplicationManager.QuitApplication()

            ' fermer tous les fichiers ouverts contenus dans le dossier param SourceFilePath ou Scriptmanager
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            ' This folder cleanup repeats the one done in the None branch above, but it runs only
            ' after Word has been quit.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
            'Taches finales

            result = My.Component.TestComplete.FinalTasks(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            'Transformation de l'exception dans le type défini pour ce composant
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = CType(enuExceptionNumber.AU3x8906_TestComplete_Error, Integer)

            System.Diagnostics.Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every step returned Ok.
        Return MyBase.TestComplete
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Revisions 1 to 4 must be by the author from the resource Var_RevisionFile2Owner and
    ''' revisions 5 to 7 by the fixed literal; the comparison ignores case because both sides go
    ''' through ToLower.
    ''' </summary>
    Private Function IsAuthorValid(ByVal document As Microsoft.Office.Interop.Word.Document) As Boolean

        Dim revision1Author As String = String.Empty
        Dim revision2Author As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsAuthorValid")
        Try
            'auteur des révisions
            revision1Author = "JALRALOR"
            revision2Author = Me.Resources.GetStringValue("Var_RevisionFile2Owner")

            ' VB's And does not short-circuit, so all seven revisions are read. Word's Revisions
            ' collection is 1-based, so a document with fewer than seven revisions throws here,
            ' and the error is rethrown with the IsAuthorValid code instead of returning False.
            If document.Revisions(1).Author.ToLower = revision2Author.ToLower _
            And document.Revisions(2).Author.ToLower = revision2Author.ToLower _
            And document.Revisions(3).Author.ToLower = revision2Author.ToLower _
            And document.Revisions(4).Author.ToLower = revision2Author.ToLower _
            And document.Revisions(5).Author.ToLower = revision1Author.ToLower _
            And document.Revisions(6).Author.ToLower = revision1Author.ToLower _
            And document.Revisions(7).Author.ToLower = revision1Author.ToLower Then

                TraceHelp.FinTrace(Me.GetType.ToString, "IsAuthorValid", "True")
                Return True
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "IsAuthorValid", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsAuthorValid")
            Throw
        Catch ex As Exception
            'Transformation de l'exception dans le type défini pour ce composant
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse des auteurs des révisions", ex)
            ex2.ErrorNumber = CType(enuExceptionNumber.AU3x8906_IsAuthorValid_Error, Integer)

            System.Diagnostics.Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsAuthorValid")
            Throw ex2
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Checks the first seven revisions by position: 1 and 6 must be a colon with or without a
    ''' leading non-breaking space (char 160), 2 and 5 a period, 3 a centred paragraph, 4 italic
    ''' text in the given colour, and 7 a left indent of exactly 141.75.
    ''' </summary>
    Private Function IsFormattingValid(ByVal document As Microsoft.Office.Interop.Word.Document) As Boolean
        Dim MyStd As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsFormattingValid")
        Try
            ' The parentheses keep each ":" alternative together; without them And would bind
            ' tighter than Or and regroup the whole test. As with And in IsAuthorValid, every
            ' operand is evaluated, so fewer than seven revisions throws.
            If (document.Revisions(1).Range.Text = Convert.ToChar(160) & ":" _
            Or document.Revisions(1).Range.Text = ":") _
            And document.Revisions(2).Range.Text = "." _
            And document.Revisions(3).Range.Paragraphs.Format.Alignment = Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphCenter _
            And document.Revisions(4).Range.Font.Italic = True _
            And document.Revisions(4).Range.Font.Color = -721354753 _
            And document.Revisions(5).Range.Text = "." _
            And (document.Revisions(6).Range.Text = Convert.ToChar(160) & ":" _
                Or document.Revisions(6).Range.Text = ":") _
            And document.Revisions(7).Range.Paragraphs.LeftIndent = 141.75 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsFormattingValid", "True")
                Return True
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "IsFormattingValid", "False")
                Return False
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFormattingValid")
            Throw
        Catch ex As Exception
            'Transformation de l'exception dans le type défini pour ce composant
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse de la mise en forme des révisions", ex)
            ex2.ErrorNumber = CType(enuExceptionNumber.AU3x8906_IsFormattingValid_Error, Integer)

            System.Diagnostics.Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFormattingValid")
            Throw ex2
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Consecutive codes from 74522248 to 74522256, one per failure site, placed in
    ''' WindowsApplicationException.ErrorNumber.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8906_PreInit_Error = 74522248
        AU3x8906_Init_Error = 74522249
        AU3x8906_InitComplete_Error = 74522250
        AU3x8906_PreTest_Error = 74522251
        AU3x8906_Test_Error = 74522252
        AU3x8906_TestComplete_Error = 74522253
        AU3x8906_IsAuthorValid_Error = 74522254
        AU3x8906_IsFormattingValid_Error = 74522255
        AU3x8906_CloseFile_Error = 74522256
    End Enum

    ''' <summary>
    ''' Ferme sans l'enregistrer le document ouvert à l'initialisation, s'il est encore ouvert.
    ''' </summary>
    Private Sub CloseFile()
        TraceHelp.DebutTrace(Me.GetType.ToString, "CloseFile")
        Try
            ' Matches by object identity with Is, so if document is still Nothing, for example
            ' after Init failed before Open, nothing is closed.
            For Each openDocument As Microsoft.Office.Interop.Word.Document In My.Component.ApplicationManager.Application.Documents
                If openDocument Is Me.document Then
                    ' Passing False closes without saving, so edits made during the exercise are
                    ' not written to the working copy.
                    openDocument.Close(False)
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CloseFile")
            Throw
        Catch ex As Exception
            ' Unlike the other phases, this wrapper message and trace go through the unqualified
            ' Trace and the enum value is assigned without CType, but the result is the same
            ' numbered WindowsApplicationException.
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la fermeture du document de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8906_CloseFile_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CloseFile")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "CloseFile")
    End Sub

End Class
