' Drives one Word exercise through the plugin lifecycle: PreInit checks the application, empties a
' folder and captures the user's machine settings, Init copies the source file into the working
' folder and opens it in Word, InitComplete deletes a stored file from the quick styles folder,
' PreTest checks the document's state, and TestComplete restores settings and closes everything.
' The two fields carry state between these calls. userParameters is filled in PreInit and read in
' Init and TestComplete, and document is set in Init and handed to the PreTest checks, so the
' phases must run in that order. Each phase traces its start and end, passes on
' WindowsApplicationException unchanged, wraps any other exception with a phase-specific error
' number, and returns the base implementation's result only after all its own steps succeed.
Option Strict On
Option Explicit On
Option Infer Off

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Imports wd = Microsoft.Office.Interop.Word

''' <summary>
''' Overrides five lifecycle phases of AssignedUnitModel; helpers reached through My.Component do
''' the actual work, and this class only sets their order and arguments and stops at the first
''' ReadyState other than Ok.
''' </summary>
Friend Class AU3x8406
    Inherits AssignedUnitModel

#Region "Class variables..."

    ''' <summary>
    ''' Classe contenant des informations sur la machine utilisateur
    ''' </summary>
    ''' <remarks></remarks>
    Dim userParameters As Tools.UserParameters

    ''' <summary>
    ''' Object document renvoyé à l'issue de l'Init
    ''' </summary>
    ''' <remarks></remarks>
    Dim document As wd.Document = Nothing

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Object Path for current class methods
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            ' CType on a reference type throws InvalidCastException when the base pioPaths holds
            ' an object that is not a Component.Paths, so every path lookup below depends on the
            ' base storing that type.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' identifier of current class errors
    ''' </summary>
    ''' <remarks></remarks>
#Region "Enumeration for Exceptions"
    ''' <summary>
    ''' Each value is assigned to ErrorNumber of the WindowsApplicationException built in the
    ''' matching phase's catch block, so a logged number identifies both this class and the phase
    ''' that failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8406_PreInit_Error = 74521632
        AU3x8406_Init_Error = 74521633
        AU3x8406_InitComplete_Error = 74521634
        AU3x8406_PreTest_Error = 74521635
        AU3x8406_Test_Error = 74521636
        AU3x8406_TestComplete_Error = 74521637
    End Enum
#End Region

#Region "Method for Init Layer"

    ''' <summary>
    ''' Runs before Init; userParameters stays unset if this method leaves early, so later phases
    ''' that restore those settings rely on it having completed.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try


            Dim oReadyState As AssignedUnit.ReadyState
            ' A non-Ok state from the application check is returned at once, so the folder is not
            ' emptied and no user settings are captured.
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' FinTrace is called on every exit path (early return, rethrow, wrap, normal end)
                ' so each DebutTrace has a matching end entry.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return oReadyState
            End If

            '---------------------------------------------------
            'vide le répertoire de travail
            '---------------------------------------------------
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            '---------------------------------------------------
            'Tâches communs dans toutes les PlugIns
            '---------------------------------------------------
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            '------------------------------------------------------------------
            'KBA 2064 : Sauvegarde d'informations sur la machine de l'utilisateur
            '------------------------------------------------------------------
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)


        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Exceptions already of the plugin's own type are rethrown as they are, keeping the
            ' error number set deeper down instead of replacing it with this phase's number.
            Throw

        Catch ex As System.Exception

            ' Any other failure is wrapped with the original as inner exception and tagged
            ' PreInit_Error, so callers only ever see WindowsApplicationException from this
            ' method.
            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8406_PreInit_Error}

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every step above succeeded; the base class then decides the final
        ' ready state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens the copy in Word and keeps it in
    ''' document for PreTest, then hands off to the shared saving and closing tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear it whether the copy succeeds or
        ' fails.
        Dim aoFileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            '--------------------------------------------------
            'Copie du fichier à  transformer
            '--------------------------------------------------

            Dim aoFolderInfos As Client.Plugin.Base.Component.FolderInfos = _
                New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, _
                                                .DestinationFolder = Paths.WorkingFolder(Resources)}

            '' SpécifiqueWORD
            aoFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' One source/destination name pair is registered, read from the resources
            ' File_SourceName_1 and File_DestinationName_1; FileCopy copies each entry of this
            ' list from SourceFolder to DestinationFolder.
            aoFolderInfos.FileInfosList.Add(aoFileInfos)


            ' The copy must finish before Documents.Open, which opens the working-folder copy by
            ' the destination name, never the source file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(aoFolderInfos)

            '--------------------------------------------------
            'Ouvrement Jalralor 'File_DestinationName_1'
            '--------------------------------------------------
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))


            '--------------------------------------------------
            'Spécifique Initialisation
            '--------------------------------------------------
            document.Activate()
            ' ManageInitialView receives only Paths and no document reference, so the Activate
            ' call just before it makes the freshly opened document Word's active one.
            My.Component.Init.ManageInitialView(Paths)

            '---------------------------------------------------
            'Sauvegarde de la classe modifiée sur le desktop, PluginParameters et dépendant des formatages OFFICE en cours
            '---------------------------------------------------
            My.Component.Init.SaveParamDocument(userParameters)

            '------------------------------------------------------------------------------------------
            'Tâches finales (sauvegarde sur le desktop, fermeture des fichiers, modification du témoin)
            '------------------------------------------------------------------------------------------
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw

        Catch ex As System.Exception

            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8406_Init_Error}

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw oException

        Finally

            ' Runs on success and on failure, after the catch blocks have rethrown, so the local
            ' reference is always released.
            aoFileInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Removes the file named by Var_FileToSave from the quick styles folder once initialisation is
    ''' done; nothing here checks ReadyState, so only an exception can stop it.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Set inside the Try; starts empty so the variable has a value even if building the path
        ' throws.
        Dim sFullQuickStylesPathFileToSave As String = String.Empty

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            'Supprime la feuille de style du répertoire des styles rapides.
            sFullQuickStylesPathFileToSave = Paths.FullQuickStylesPath(Resources) & "\" & Resources.GetStringValue("Var_FileToSave")

            ' The path is FullQuickStylesPath plus a backslash plus the resource name, and the
            ' delete runs only when that file exists, so a missing file is not an error; a file
            ' that is locked or read-only makes Delete throw, and that failure is wrapped with
            ' InitComplete_Error.
            If System.IO.File.Exists(sFullQuickStylesPathFileToSave) Then
                System.IO.File.Delete(sFullQuickStylesPathFileToSave)
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw

        Catch ex As System.Exception

            ' The message text is the same as Init's; only the error number tells the two phases
            ' apart.
            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8406_InitComplete_Error}

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Method for Test Layer"

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok state unchanged, so each check
    ''' can assume the ones before it passed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            '--------------------------------------------------------------------
            'Instructions de Pré-Test --> Zone Prétest --> Partie spécifique WORD
            '--------------------------------------------------------------------

            Dim oReadyState As AssignedUnit.ReadyState
            ' Shared pre-test checks come first; when they fail, Word is not activated and the
            ' document is not touched.
            oReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyState
            End If

            '----------------------------------------------------------
            'Instructions de Prétest --> Zone Test --> Partie spécifique
            '----------------------------------------------------------

            My.Component.ApplicationManager.Activate()

            ' Receives the document opened in Init together with the expected working-file path,
            ' built from the same File_DestinationName_1 resource Init used to open it.
            oReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyState
            End If

            ' Run only after GetDocument returned Ok, so the document being checked is the one
            ' just located.
            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyState
            End If

            ' 1°) Vérifie la vue affichée (Normale obligatoirement) ---
            oReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            ' First exercise-specific check: the displayed view must be the required one, per the
            ' comment above.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyState
            End If

            '  2°) Vérifie le signet de fin ---
            '   Lance le contrôle systématique sur les signets qui doivent être présents ---
            oReadyState = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            ' The end bookmark e01 must be present; the array form allows more required bookmark
            ' names to be listed, and one missing name returns that non-Ok state.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw

        Catch ex As System.Exception

            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8406_PreTest_Error}

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' Reached only when all five checks returned Ok.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Method for TestComplete Layer"

    ''' <summary>
    ''' Runs the cleanup in a fixed sequence (restore document formatting, close the working file,
    ''' close other files, restore user settings, close the working folders, final tasks) and
    ''' returns the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            '--------------------------------------------------
            'Tâches finales systématiques (fermeture de fichiers éventuellement restés ouverts)
            '--------------------------------------------------
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)

            ' When the common tasks fail with state None, the working folders are still closed; a
            ' failure of that close is returned instead of the original state, otherwise the
            ' original state is returned. For any other non-Ok state the closing is skipped.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim oReadyStateTemp As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If oReadyStateTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                        Return oReadyStateTemp

                    End If

                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return oReadyState

            End If

            '---------------------------------------------------
            'KBA 2064 : Rétablissement des paramètres de format de la classe 
            '---------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(userParameters)


            '---------------------------------------------------
            'Fermeture de la classe 'File_DestinationName_1.docx' sans sauvegarde
            '---------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            '---------------------------------------------------
            'Tâches finales systématiques (fermeture de fichiers éventuellement restés ouverts)
            '---------------------------------------------------
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return oReadyState
            End If

            '--------------------------------------
            'Rétablissement de l'environnement utilisateur
            '--------------------------------------
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            '--------------------------------------------------
            'Ferme tous les fichiers du répertoire de travail
            '--------------------------------------------------
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return oReadyState

            End If

            '--------------------------------------------------
            'Tâches finales (sauvegarde sur le desktop, modification du témoin)
            '--------------------------------------------------
            oReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw

        Catch ex As System.Exception

            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8406_TestComplete_Error}

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only when every cleanup step returned Ok; the base class result becomes the
        ' phase result.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
