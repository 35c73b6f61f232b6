' Grades one Word exercise through a fixed lifecycle that overrides AssignedUnitModel: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete, each ending in the base implementation on
' success. PreInit saves the user's settings into userParameters; Init applies them to the opened
' working copy, and TestComplete restores them, so PreInit must run first. PreTest returns the
' first failing ReadyState from a chain of checks, and Test scores the active document's
' orientation and first-section top margin as 0 or 100. Each phase traces entry and exit, rethrows
' WinAppEx unchanged and wraps other exceptions with that phase's error number.
Imports Microsoft.Office.Interop

Imports MSWORD = Microsoft.Office.Interop.Word
Imports Av3 = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports BaseException = TelbeFen.Common.Exceptions.BaseException
Imports WinAppEx = TelbeFen.Common.Exceptions.WindowsApplicationException
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports System.Runtime.InteropServices
Imports System.ComponentModel

''' <summary>
''' One exercise unit; the Word document field is set by Init, replaced by the active document in
''' Test and cleared when Test exits, so PreTest sees whatever the last phase left in it.
''' </summary>
Friend Class AU3x8116
    Inherits AssignedUnitModel

#Region "Structure, énumération et constantes privées de la classe"

    ''' <summary>
    ''' One error number per lifecycle phase, consecutive in phase order; each catch-all handler
    ''' stamps its phase's value on the wrapped WinAppEx so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8116_PreInit_Error = 74521326
        AU3x8116_Init_Error = 74521327
        AU3x8116_InitComplete_Error = 74521328
        AU3x8116_PreTest_Error = 74521329
        AU3x8116_Test_Error = 74521330
        AU3x8116_TestComplete_Error = 74521331
    End Enum

#End Region

#Region "Variables privées de la classe"

    '----------------------------------
    '   Variables d'instance
    '----------------------------------
    ' Variables utilisateur
    Private userParameters As Tools.UserParameters

    ' Variables Word
    Dim document As MSWORD.Document = Nothing

#End Region

#Region "Propriétés privées de la classe calculées"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Méthodes privées de la classe"

    '----------------------------------
    '   Spécifique pour cette AU
    '----------------------------------
    Protected Overloads Property Paths() As Component.Paths
        Get
            ' Overloads hides the base Paths by name and signature, but both accessors still read
            ' and write the inherited pioPaths field, so base code and this class share the same
            ' Paths object.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes publiques de la classe"

    '----------------------------------
    '   Méthodes par défaut
    '----------------------------------

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Each step below depends on the previous one: the application check can stop the phase
        ' before any folder is emptied or files are closed.
        Try
            Dim preInitResult As AssignedUnit.ReadyState

            '----------------------------------
            '    Vérification : Application valide
            '    Fermeture non souhaitée des fichiers
            '    Vidage des dossier temporaires
            '----------------------------------
            '----------------------------------
            '    Vérification : Application valide
            '----------------------------------
            preInitResult = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An invalid application returns its ReadyState as is, and the base PreInit is
            ' skipped; userParameters then stays unset, which Init and TestComplete rely on.
            If preInitResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preInitResult
            End If

            '----------------------------------
            '    Vidage des dossier temporaires
            '----------------------------------
            BaseComponent.FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources, False))

            '----------------------------------
            '   Fermeture non souhaitée des fichiers
            '----------------------------------
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            '----------------------------------
            '   Sauvegarde des paramètres de l'utilisateur
            '----------------------------------
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WinAppEx

            '----------------------------------
            '   Géré par les couches inférieures
            '----------------------------------
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace; WinAppEx errors are assumed already
            ' numbered and logged by the layers that raised them.
            Throw

        Catch ex As Exception

            '----------------------------------
            '   Traitement des erreurs non gérées
            '----------------------------------
            Dim err As New WinAppEx("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)

            ' The wrapper keeps the original exception as its inner exception, so the underlying
            ' cause is kept alongside the phase number.
            err.ErrorNumber = enuExceptionNumber.AU3x8116_PreInit_Error
            Trace.TraceError("Error : " & err.ToString())
            ' FinTrace is called on every exit path by hand (early return, each catch, normal end)
            ' because there is no Finally here; a new exit path must add its own call.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw err

        End Try

        '----------------------------------
        '   Sortie correcte de la fonction
        '----------------------------------
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        '----------------------------------
        '   Traitement dans la méthode héritée
        '----------------------------------
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfos As BaseComponent.FileInfos
        Try
            '----------------------------------
            ' Copie du fichier sources dans le répertoire de travail
            '----------------------------------
            Dim folderInfos As New BaseComponent.FolderInfos() With {
                .SourceFolder = Me.Paths.SourceFilePath,
                .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            }

            ' The source and destination names come from resources under the key suffix _1; the
            ' destination name is reused below to open the copy and in PreTest to locate it, so
            ' the three keys must stay in step.
            fileInfos = New BaseComponent.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            ' The learner works on a copy in the working folder, never on the source file; PreInit
            ' emptied that folder beforehand, so the copy does not collide with leftovers.
            BaseComponent.FileSystem.FileCopy(folderInfos)

            '----------------------------------
            ' Ouverture du fichier selon la convention de nommage
            '----------------------------------
            document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            '----------------------------------
            ' Activation explicite du document d'après son nom selon la convention de nommage
            '----------------------------------
            document.Activate()

            '----------------------------------
            ' Activation la vue initiale des documents
            '----------------------------------
            My.Component.Init.ManageInitialView(Me.Paths)

            '----------------------------------
            '   Mettre les paramètres du document
            '----------------------------------
            My.Component.Init.SaveParamDocument(Me.userParameters)

            '----------------------------------
            '   Tâches communes de fin d'init
            '   Positionnement des volets de lecture et de correction
            '   Paramètres de volet spécifique à l'AU
            '----------------------------------
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch ex As WinAppEx
            '----------------------------------
            '   Géré par les couches inférieures
            '----------------------------------
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            '----------------------------------
            '   Traitement des erreurs non gérées
            '----------------------------------
            Dim err As New WinAppEx("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8116_Init_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw err
        Finally
            ' Runs on success and on both catch paths, so the local is released even when the
            ' exception is rethrown.
            fileInfos = Nothing
        End Try

        '----------------------------------
        '   Fin de l'initialisation
        '----------------------------------
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        '----------------------------------
        '   Traitement dans la méthode héritée
        '----------------------------------
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch ex As WinAppEx
            '----------------------------------
            '   Géré par les couches inférieures
            '----------------------------------
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            '----------------------------------
            '   Traitement des erreurs non gérées
            '----------------------------------
            Dim err As New WinAppEx("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8116_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw err

        End Try

        '----------------------------------
        '   Fin de l'initialisation
        '----------------------------------
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        '----------------------------------
        '   Traitement dans la méthode héritée
        '----------------------------------
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim preTestResult As AssignedUnit.ReadyState

            '----------------------------------
            '    Ecriture dans le journal de trace que l'on entre en pretest
            '    Vérification : Selection est valide
            '    Fermeture non souhaitée des fichiers
            '    Vérification : document et curseur
            '    Vérification : Position
            '    Vérification : signet visible
            '    Vérification : nombre de section
            '----------------------------------
            preTestResult = My.Component.PreTest.CommonTasks(Me.Resources, False)
            ' The shared checks run first; any non-Ok result ends the phase at once and the base
            ' PreTest is not called.
            If (preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestResult
            End If

            ' Word is brought to the front before the document checks, so the active-document and
            ' view checks that follow inspect the state after activation.
            My.Component.ApplicationManager.Activate()

            '----------------------------------
            '   Vérification document et curseur
            '----------------------------------
            preTestResult = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' Verifies the working file opened in Init is still available, using the same resource
            ' key for its name as Init used when copying it.
            If (preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestResult
            End If

            ' Ensures the exercise document, not another open file, is the active one, because
            ' Test grades ActiveDocument rather than the stored field.
            preTestResult = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If (preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestResult
            End If


            '----------------------------------
            '   Vérification : Vue correcte
            '----------------------------------
            preTestResult = My.Component.PreTest.ViewIncorrect(Resources)
            ' Rejects a wrong document view before grading; like every check here, a failure
            ' returns its ReadyState to the host instead of throwing.
            If (preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestResult
            End If

            '----------------------------------
            '   Vérification : signets visibles
            '----------------------------------
            preTestResult = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, {"e01"})
            ' The array form allows several bookmarks; here only the one named e01 must exist for
            ' the exercise to proceed.
            If (preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestResult
            End If

            '----------------------------------
            '   Vérification : Nombre de sections
            '----------------------------------
            preTestResult = My.Component.PreTest.CountSectionOk(Resources, document, 1)
            ' The document must have the expected count of 1 section; Test reads Sections(1) for
            ' the margin, so this check keeps that index meaningful.
            If (preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestResult
            End If

        Catch ex As WinAppEx

            '----------------------------------
            '   Géré par les couches inférieures
            '----------------------------------
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            '----------------------------------
            '   Traitement des erreurs non gérées
            '----------------------------------
            Dim err As New WinAppEx("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8116_PreTest_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw err
        End Try

        '----------------------------------
        '   Sortie correcte de la fonction
        '----------------------------------
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        '----------------------------------
        '   Traitement dans la méthode héritée
        '----------------------------------
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Writes the verdict into the ByRef result and returns ReadyState Ok for both pass and fail;
    ''' the score, not the ReadyState, tells the host whether the answer was right.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Av3.Result) As AssignedUnit.ReadyState
        Dim common As New Tools.Common
        ' Target top margin in points, the unit Word's PageSetup uses regardless of the display
        ' unit; it is set from the user's measurement unit below.
        Dim cmi As Single = 0
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        '----------------------------------
        ' Initialisation du résultat de l'AU
        ' Le score doit être positionné par l'AU
        ' Un message spécifique peut être positionné pour l'apprenant
        '----------------------------------
        result = New Av3.Result

        ' The Finally below clears document on every exit, including the early Return statements
        ' for a failed check, so PreTest must find the document again before a later Test.
        Try

            '----------------------------------
            '   Vérification de l'unité de mésure
            '   Action : Sub defUnit
            '----------------------------------
            document = My.Component.ApplicationManager.Application.ActiveDocument
            ' Word reports margins in points whatever unit is displayed; only the expected value
            ' changes: 141.75 points when the user works in centimetres, otherwise 144.
            If My.Component.ApplicationManager.Application.Options.MeasurementUnit = MSWORD.WdMeasurementUnits.wdCentimeters Then
                cmi = 141.75
            Else
                ' 2 × 72 = 144 points, applied for every unit other than centimetres, including
                ' millimetres or points.
                cmi = 2 * 72
            End If

            '----------------------------------
            '   Vérification de l'orientation
            '   Action : Vérif la fin seule : Sub Verif21_fin, verif le debut à la fin dans le travail
            '----------------------------------

            If document.PageSetup.Orientation <> MSWORD.WdOrientation.wdOrientLandscape Then
                ' Orientation is checked first, so a portrait document gets the SRF message even
                ' if its margin is also wrong; only one message is ever returned.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '----------------------------------
            '   Vérification du 1er marge haut
            '   Action : Début Sub Verif22_fin : Verif la fin avec le début du travail dans le même local
            '----------------------------------

            If document.Sections(1).PageSetup.TopMargin <> cmi Then
                ' The comparison is exact: with centimetres selected, a top margin of 141.7 points
                ' fails while 141.75 passes, so any rounding in how Word stores the value decides
                ' the outcome.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when both checks pass, giving the all-or-nothing scoring: 100 here, 0
            ' on either failure above.
            result.Score = 100 ' L'AU est réussie. Le score maximum est par défaut de 100
            result.Message = Me.Resources.HtmlWellDone ' Message affiché si l'apprenant a correctement réussit l'AU : Exo bien fait

        Catch ex As WinAppEx
            '----------------------------------
            '   Géré par les couches inférieures
            '----------------------------------
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            '----------------------------------
            '   Traitement des erreurs non gérées
            '----------------------------------
            Dim err As New WinAppEx("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8116_Test_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw err
        Finally
            ' Releases the reference taken from ActiveDocument; the Finally runs after the Return
            ' statements in the Try as well.
            document = Nothing
        End Try

        '----------------------------------
        '   Sortie correcte de la fonction
        '----------------------------------
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test does not call a base implementation and always reports Ok
        ' when no exception occurs.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim testCompleteResult As AssignedUnit.ReadyState


            '----------------------------------
            '   Tâches communes de fin de test
            '----------------------------------
            testCompleteResult = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' Any non-Ok result from the shared tasks stops the cleanup sequence and returns that
            ' result, after the extra close attempt below when it is None.
            If (testCompleteResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' None marks an error in the shared tasks; before giving up, all files in both
                ' working folders are closed so nothing stays open.
                If (testCompleteResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then  ' En cas d'erreur
                    Dim tmp As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.WorkingFolder(Me.Resources, False), Me.Resources)
                    ' A failed close outranks the original result: if CommonTasks gives None and
                    ' the close gives a non-Ok state, that close state is returned; if the close
                    ' gives Ok, None is returned.
                    If tmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return tmp
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteResult
            End If

            '----------------------------------
            '   Restitution des paramètres de document
            '----------------------------------
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            '----------------------------------
            '   Fermeture des documents
            '   Location : workingFolder
            '   1 fichier
            '----------------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '----------------------------------
            '   Fermeture des autres documents
            '----------------------------------
            testCompleteResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Document settings and the working file are handled before this check, so they are
            ' already restored or closed even when another open file blocks the phase here.
            If (testCompleteResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteResult
            End If

            '----------------------------------
            '   Restitution des paramètres de l'utilisateur
            '----------------------------------
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            '----------------------------------
            '   Vérification de la fermeture des fichiers
            '----------------------------------
            testCompleteResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.WorkingFolder(Me.Resources, False), Me.Resources)
            ' Runs after the user's settings are restored, as a last check that no file is still
            ' open in either working folder before the final shared tasks.
            If (testCompleteResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteResult
            End If

            ' Last step; only when it returns Ok does the phase fall through to the base
            ' TestComplete.
            testCompleteResult = My.Component.TestComplete.FinalTasks(Me.Resources)
            If (testCompleteResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteResult
            End If

        Catch ex As WinAppEx

            '----------------------------------
            '   Géré par les couches inférieures
            '----------------------------------
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            '----------------------------------
            '   Traitement des erreurs non gérées
            '----------------------------------
            Dim err As New WinAppEx("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8116_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw err
        End Try

        '----------------------------------
        '   Sortie correcte de la fonction
        '----------------------------------
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        '----------------------------------
        '   Traitement dans la méthode héritée
        '----------------------------------
        Return MyBase.TestComplete
    End Function


#End Region

End Class
