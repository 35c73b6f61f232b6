' Drives one Word-based assigned unit through the base class stages in order. PreInit checks the
' application, empties the unit's folder and saves the user's Word account settings into
' userParameters. Init copies the support file into the working folder, then opens and activates
' the copy. PreTest runs a chain of checks, each returning a ReadyState, and stops at the first
' one that is not Ok. TestComplete restores the saved settings and closes the open files. Each
' stage rethrows an existing WindowsApplicationException as it is, and wraps any other exception
' in one that carries the stage's own error number from enuExceptionNumber.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Extensions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports W = Microsoft.Office.Interop.Word

Friend Class AU3x6510
    Inherits AssignedUnitModel

#Region " Variables privées "

    ''' <summary>
    ''' Filled by PreInit; Init passes it to SaveParamDocument and TestComplete restores document
    ''' and account settings from it, so PreInit must have run before those stages or a null value
    ''' is handed on.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the working copy, then handed by PreTest to GetDocument,
    ''' IsDocumentActive, BookmarkExists and isTableOk510.
    ''' </summary>
    Private document As W.Document = Nothing
    ''' <summary>
    ''' Reference list that ConvertedTableOk hands to ListEquals, together with the twelve cleaned
    ''' cell texts it reads from the table.
    ''' </summary>
    Private initialRedtext As Generic.List(Of String) = New Generic.List(Of String)

    ''' <summary>
    ''' Members without an explicit value count up from the previous member, so Init_Error is
    ''' 22382192, PreTest_Error is 22382194, TestComplete_Error is 22382196 and
    ''' ConvertedTableOk_Error is 22372484.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x6510_PreInit_Error = 22382191
        AU3x6510_Init_Error
        AU3x6510_InitComplete_Error
        AU3x6510_PreTest_Error
        AU3x6510_Test_Error
        AU3x6510_TestComplete_Error
        AU3x6510_isTableOk510_Error = 22372483
        AU3x6510_ConvertedTableOk_Error
    End Enum

    Private documentManager As New Tools.DocumentManager

#End Region

#Region " Propriétés surchargées "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Type de la propriété Paths
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            ' Shadows gives the base field pioPaths this component's Paths type; DirectCast throws
            ' InvalidCastException if pioPaths holds an object of another type.
            Return DirectCast(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes surchargées "

    ''' <summary>
    ''' The folder is emptied and the user parameters are saved only when IsValidApplication returns
    ''' Ok; a refused state is handed back without calling the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        ' trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' teste si l'application est valide
            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok goes back to the caller unchanged, and the closing trace is
            ' written before returning because the trace at the end of the method is not reached
            ' on this path.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If
            ' vide le contenu du dossier de l'unité affectée
            FileSystem.EmptyTheFolder(Paths(Resources, False))
            ' bouts de codes communs de l'étape PreInit
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)
            ' sauvegarde les paramètres du compte utilisateur (Word)
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch oEx As WindowsApplicationException
            ' trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number; only other exceptions are wrapped below.
            Throw
        Catch oEx As Exception
            ' The original exception becomes the inner exception, so its stack trace stays
            ' available in the TraceError output.
            Dim oNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x6510_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", oNewEx.ToString))
            ' trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw oNewEx
        End Try

        ' trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' The base PreInit runs only after every step above has succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        ' trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim oFileInfos As FileInfos
        Dim oFolderInfosList As FolderInfos

        ' The outer Try/Finally only clears the local references, while the inner Try converts
        ' errors; on failure the catch blocks write the closing trace and the final FinTrace below
        ' is skipped.
        Try
            Try
                oFolderInfosList = New FolderInfos
                oFolderInfosList.SourceFolder = Paths.SourceFilePath
                oFolderInfosList.DestinationFolder = Paths.WorkingFolder(Resources)

                ' copie du fichier support
                oFileInfos = New FileInfos(DirectCast(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
                oFolderInfosList.FileInfosList.Add(oFileInfos)

                ' The copy must be done before Open, because the opened path is the working-folder
                ' copy named by File_DestinationName_1, not the source file.
                FileSystem.FileCopy(oFolderInfosList)

                ' ouvre le fichier modèle
                document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1")))
                ' active le document
                document.Activate()

                ' Runs after Activate so that it works on the newly opened document;
                ' SaveParamDocument then records that document's settings for TestComplete to
                ' restore.
                My.Component.Init.ManageInitialView(Paths)

                ' sauvegarde des paramètres du document
                My.Component.Init.SaveParamDocument(userParameters)

                ' Bouts de code commun de fin de la phase Init
                My.Component.Init.FinalTasks(Resources, Paths)
            Catch oEx As WindowsApplicationException
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Throw
            Catch oEx As Exception
                Dim oNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString), oEx)
                oNewEx.ErrorNumber = enuExceptionNumber.AU3x6510_Init_Error
                Trace.TraceError(String.Concat("Error : ", oNewEx.ToString))
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Throw oNewEx
            End Try

        Finally
            oFolderInfosList = Nothing
            oFileInfos = Nothing
        End Try

        ' trace
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        ' The base Init is reached only when the file was copied and opened without error.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and the first state that is not Ok is returned, so, for
    ''' example, the bookmark and table checks are only reached once the document has been
    ''' retrieved, is active and the view is correct.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        ' trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            ' bouts de codes communs de l'étape PreTest
            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' active l'application
            My.Component.ApplicationManager.Activate()

            ' récupère le document WORD
            oReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1")), Paths)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' contrôle que le document est actif
            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' teste si la vue est correcte
            oReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If
            ' Passes the bookmark names e01, s01, s02 and s03 to BookmarkExists; a state other
            ' than Ok stops PreTest before the table check.
            oReadyState = My.Component.PreTest.BookmarkExists(Resources, document, "e01", "s01", "s02", "s03")
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If
            ' contrôle que les tables au format converti sont correctes
            oReadyState = isTableOk510(Resources, document)
            ' A ShowDialogAndStartAgain state from isTableOk510 is returned as is, carrying the
            ' warning message for the caller to show.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If
        Catch oEx As WindowsApplicationException
            ' trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x6510_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oNewEx.ToString))
            ' trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw oNewEx
        End Try

        ' trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Cleanup order is: restore document parameters, close the working file, close other files,
    ''' restore account parameters, close files in the Jalralor folders, then the final tasks; each
    ''' step that returns a state stops the sequence when that state is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim oReadyState As Base.AssignedUnit.ReadyState

        ' trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            ' bouts de codes communs de l'étape TestComplete
            oReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' ferme les fichiers ouverts dans les dossiers Jalralor
                If oReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState_ As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If oReadyState_.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' trace
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oReadyState_
                    End If
                End If
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                ' Any other state that is not Ok is returned without restoring parameters or
                ' closing the working file.
                Return oReadyState
            End If

            ' Restaure les paramètres du document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' ferme le document
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' ferme les autres fichiers
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The account settings are restored only after the other files have closed with Ok.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restaure les paramètres du compte utilisateur (Word)
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' ferme les fichiers ouverts dans les dossiers Jalralor
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            ' The working folder and the unit's folder are both passed, the same pair used when
            ' CommonTasks returned None.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            ' bouts de codes communs de fin de l'étape TestComplete
            oReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If
        Catch oEx As WindowsApplicationException
            ' trace
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x6510_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", oNewEx.ToString))
            ' trace
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw oNewEx
        End Try

        ' trace
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' The base TestComplete runs only when every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " méthodes privées "

    ''' <summary>
    ''' Succeeds when the document has at least one table; with zero tables it returns
    ''' ShowDialogAndStartAgain with the General_Message_D warning in an OK box with an exclamation
    ''' icon. Because VB names are not case-sensitive, the parameters resources and document hide
    ''' the Resources property and the document field inside this method.
    ''' </summary>
    Private Function isTableOk510(ByVal resources As V1.ResourceManager, ByVal document As W.Document) As Base.AssignedUnit.ReadyState
        Dim messageBoxContent As MessageBoxContent = New MessageBoxContent

        ' trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "isTableOk510")

        Try
            ' Tables.Count is never negative, so this branch is taken exactly when the document
            ' has no table.
            If document.Tables.Count < 1 Then
                messageBoxContent = New MessageBoxContent
                With messageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "isTableOk510", "ShowDialogAndStartAgain")
                ' The message content travels inside the ReadyState; this method shows no dialog
                ' itself.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
            End If

            ' trace
            TraceHelp.FinTrace(Me.GetType().ToString, "isTableOk510", "Ok")
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch oEx As WindowsApplicationException
            ' trace
            TraceHelp.FinTrace(Me.GetType().ToString, "isTableOk510")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction isTableOk510 du point : " + Me.GetType().ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x6510_isTableOk510_Error
            Trace.TraceError("Error : " + oNewEx.ToString)
            ' trace
            TraceHelp.FinTrace(Me.GetType().ToString, "isTableOk510")
            Throw oNewEx
        End Try
    End Function

    ''' <summary>
    ''' Reads rows 1 to 6 and cells 1 and 2 of each row (Word indexes start at 1), which gives
    ''' twelve strings in row order: (1,1), (1,2), (2,1) and so on. Word ends each cell's text with
    ''' Chr(13) and Chr(7), so a cell holding "Paris" reads as "Paris" &amp; Chr(13) &amp; Chr(7),
    ''' and TrimEnd turns it into "Paris".
    ''' </summary>
    Private Function ConvertedTableOk(ByVal table As W.Table) As Boolean
        Dim initialredTextCleaned As Generic.List(Of String) = New Generic.List(Of String)
        Dim isTableSameAsInitial As Boolean
        Dim common As New Tools.Common

        ' trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "ConvertedTableOk")

        Try
            ' permet d'enlever les caractères 13 et 7 ajoutés aux extremités des elements des listes
            ' de la cellule de la table et de la ligne
            For row As Integer = 1 To 6
                For cell As Integer = 1 To 2
                    ' TrimEnd removes every trailing Chr(13) and Chr(7) in any order, so a text
                    ' ending in several paragraph marks loses all of them, not just the
                    ' end-of-cell marker.
                    initialredTextCleaned.Add(table.Rows(row).Cells(cell).Range.Text.TrimEnd(Convert.ToChar(13), Convert.ToChar(7)))
                Next
            Next

            'teste le contenu de la table contenu dans le fichier de travail
            isTableSameAsInitial = common.ListEquals(initialredTextCleaned, initialRedtext, False)

            ' The result depends only on ListEquals; False is returned after an extra information
            ' trace, while an error reading a cell is wrapped below with ConvertedTableOk_Error.
            If Not isTableSameAsInitial Then
                Trace.TraceInformation("Retour : False")
                ' trace
                TraceHelp.FinTrace(Me.GetType().ToString, "ConvertedTableOk", "False")
                Return False
            End If

            ' trace
            TraceHelp.FinTrace(Me.GetType().ToString, "ConvertedTableOk", "True")
            Return True
        Catch oEx As WindowsApplicationException
            ' trace
            TraceHelp.FinTrace(Me.GetType().ToString, "ConvertedTableOk")
            Throw
        Catch oEx As Exception
            ' A table with fewer than six rows or fewer than two cells in a row makes the Rows or
            ' Cells access fail, and that failure ends up here.
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ConvertedTableOk du point : " + Me.GetType().ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x6510_ConvertedTableOk_Error
            Trace.TraceError("Error : " + oNewEx.ToString)
            ' trace
            TraceHelp.FinTrace(Me.GetType().ToString, "ConvertedTableOk")
            Throw oNewEx
        End Try
    End Function

#End Region

End Class
