' Runs one Word-based exercise through the host's assigned-unit lifecycle. PreInit checks the
' application, empties the source folder and saves the user's settings. Init copies two files into
' a working folder, opens the first one and saves the document settings. PreTest checks that this
' document is open, active, in the expected view, carries bookmark "e01" and passes the merge
' check. TestComplete restores the saved settings and closes the files. The userParameters and
' document fields carry state between phases, so PreInit must run before Init, and Init before
' PreTest and TestComplete.
Imports System
Imports System.Collections.Generic
Imports TelbeFen
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Components
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Microsoft.Office.Interop.Word


''' <summary>
''' Each phase starts with DebutTrace and calls FinTrace before every return or throw, so start and
''' end traces stay paired. A non-Ok ReadyState from a helper is returned unchanged and ends the
''' phase early. A WindowsApplicationException is rethrown as it is, and any other exception is
''' wrapped with this unit's error number. The base class method is called only when all steps pass.
''' </summary>
Friend Class AU3x8709
    Inherits AssignedUnitModel


#Region " Constructeur de la classe "

    '*******************************************************************'
    ' Purpose : Initialise une nouvelle instance de la classe 
    '             Se produit lors de l'appel de la méthode New()
    '*******************************************************************'
    Public Sub New()

        ' Appel du constructeur de la classe de base
        MyBase.New()

    End Sub

#End Region

#Region " Propriétés "
    '*******************************************************************'
    ' Purpose : Retourne le guid de l'unité assignée
    '*******************************************************************'
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property


    ''' <summary>
    ''' Reads and writes the base field pioPaths as a Component.Paths. DirectCast raises
    ''' InvalidCastException if the field holds another type, and the getter returns Nothing if it
    ''' was never set, which would make the first Paths call in PreInit fail.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Every phase reaches the source, working folder and working file paths through this
            ' getter, so they all share the same Paths object.
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' The setter replaces the shared base field, so the new value affects every later
            ' phase, not only the caller.
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Variables privées "
    ''' <summary>
    ''' Filled by SaveUserParameters at the end of PreInit, passed to SaveParamDocument in Init, and
    ''' read back by both restore calls in TestComplete. It stays Nothing if PreInit returns early
    ''' or throws before that step.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Set in Init to the document opened from File_DestinationName_1 in the working folder.
    ''' PreTest runs its document checks against this same reference.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    Private documentManager As New DocumentManager()
#End Region


#Region " Méthodes Publics Overridables "

    '*******************************************************************'
    ' Purpose : Pré-initialise l'unité assignée
    '           Se produit avant l'initialisation de l'unité assignée
    '*******************************************************************'
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Debut du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' Steps run in a fixed order: validate, empty the source folder, common tasks, then save
        ' user parameters. Each step assumes the ones before it succeeded.
        Try

            'Vérification des parametres utilisateur
            Dim _ReturnValue As Client.Plugin.Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok result stops PreInit before EmptyTheFolder runs, so nothing on disk has
            ' changed yet and userParameters is still unset.
            If _ReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return _ReturnValue
            End If

            'Nettoyage du repertoire source
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.SourceFolder(Resources, False))

            'Tâches communes entre les unités assignées
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'Sauvegarde des propriétés de l'application
            userParameters = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            ' Rethrowing with a bare Throw keeps the original stack trace and error number, and it
            ' stops an exception from a helper from being wrapped a second time.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, so its details are kept under
            ' the PreInit message.
            Dim windowsException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' The number comes from enuExceptionNumber, which has one value per phase, so whoever
            ' catches this can tell which phase failed (here 74521964).
            windowsException.ErrorNumber = CInt(enuExceptionNumber.AU3x8709_PreInit_Error)
            ' The error is logged before FinTrace and the throw, so the log shows the failure even
            ' if the caller swallows it.
            Trace.TraceError("Error : " & windowsException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw windowsException
        End Try

        ' Fin du trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when validation passed and no exception was raised. The base class result
        ' becomes the phase result.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialisation de l'unité assignée
    ''' Se produit avant le test de l'unité assignée
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        ' Debut du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so that the Finally block can reach it. It is reused for both
        ' file pairs.
        Dim _FileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        ' The copy has to finish before Documents.Open, because the path that is opened is built
        ' from the working folder plus File_DestinationName_1, the destination of the first pair.
        Try

            ' Copie des fichiers dans le dossier de travail
            Dim fileCopy As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()

            ' Définit le dossier source
            fileCopy.SourceFolder = Paths.SourceFilePath

            'définit le dossier destination
            fileCopy.DestinationFolder = Paths.WorkingFolder(Resources)

            'ajoute les fichiers à copier        -- document en trait de coupe
            _FileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' The first pair copies File_SourceName_1 under the name File_DestinationName_1. This
            ' copy is the one Init opens and the one PreTest looks up again.
            fileCopy.FileInfosList.Add(_FileInfos)
            'ajoute le second fichier à copier        -- document non modifié
            _FileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            ' The second pair is copied into the same working folder, but this method does not
            ' open it.
            fileCopy.FileInfosList.Add(_FileInfos)

            ' Both pairs are copied from Paths.SourceFilePath to the working folder in one call.
            ' The order of steps after the copy is open, activate, set the view, save the document
            ' parameters (using userParameters from PreInit), then the final tasks.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fileCopy)

            'Ouverture du document
            document = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            'Activation du document
            document.Activate()

            'Gestion de la vue
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.Init.ManageInitialView(Paths)


            'Sauvegarde des parametres du document
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.Init.SaveParamDocument(userParameters)

            'Tâches communes entre les unités assignées
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            ' Same pattern as in PreInit: an exception that is already wrapped is rethrown after
            ' closing the trace.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim windowsException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' The Init failure is tagged with 74521965.
            windowsException.ErrorNumber = CInt(enuExceptionNumber.AU3x8709_Init_Error)
            Trace.TraceError("Error : " & windowsException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw windowsException
        Finally
            ' The Finally block runs on success and on both rethrow paths, so the local is cleared
            ' in every case.
            _FileInfos = Nothing
        End Try


        ' Fin du trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' Reached only when the copy, open and every setup step finished without an exception.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Pré-test de l'unité assignée
    ''' Se produit avant le test de l'unité assignée
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Debut du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' The checks run in this order: common tasks, activate Word, get the document, active
        ' document, view, bookmark, merge check. The first non-Ok result is returned and the
        ' remaining checks are skipped. For example, if the view is wrong, the bookmark and merge
        ' checks never run.
        Try

            'Tâches communes entre les unités assignées
            Dim _ReturnValue As Client.Plugin.Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreTest.CommonTasks(Resources, False)
            ' The second argument of CommonTasks is False here, and TestComplete's CommonTasks
            ' also gets False.
            If _ReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return _ReturnValue
            End If

            'Activation Ms Word
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.ApplicationManager.Activate()

            'Ouverture du document à tester
            _ReturnValue = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The following checks compare against the literal 1 rather than
            ' EnuReadyState.Ok, so a step counts as passed only when its state value equals
            ' 1.
            If _ReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The path passed to GetDocument is built the same way as in Init, so it points at
                ' the copy opened there.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return _ReturnValue
            End If

            'Test si le document est actif
            _ReturnValue = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreTest.IsDocumentActive(Resources, document)
            ' This check runs only after GetDocument returned Ok, so it tests the document that
            ' was just found.
            If _ReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return _ReturnValue
            End If

            'Test de la vue courante du document
            _ReturnValue = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreTest.ViewIncorrect(Resources)
            ' ViewIncorrect takes only Resources, so it checks the current view rather than a
            ' specific document.
            If _ReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return _ReturnValue
            End If

            'Test si la bookmarks existe
            _ReturnValue = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            ' The bookmark check gets an array with one name, "e01". Adding names to the array
            ' adds them to the check.
            If _ReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return _ReturnValue
            End If

            'Test le document
            _ReturnValue = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreTest.isMergedDocument(Resources, document)
            ' The merge check runs last, against the document that passed all the earlier checks.
            If _ReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return _ReturnValue
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim windowsException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            windowsException.ErrorNumber = CInt(enuExceptionNumber.AU3x8709_PreTest_Error)
            Trace.TraceError("Error : " & windowsException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw windowsException
        End Try


        ' Fin du trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' Reached only when every check returned Ok. The base class result is returned.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Méthode testComplete de l'unité assignée
    ''' Se produit lors du début de la phase du testcomplete
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        ' Debut du trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' tâches communes entre les unités assignées

            Dim _ReturnValue As Client.Plugin.Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete.CommonTasks(Resources, False)
            ' A non-Ok result from CommonTasks ends TestComplete without restoring any parameters.
            If _ReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state also closes all files in the working and source folders. If
                ' that closing is itself not Ok, its state is returned in place of the original
                ' one.
                If _ReturnValue.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'fermeture de tous les fichiers dans les rep. source et destination
                    Dim _ReturnValue2 As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                    If _ReturnValue2.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return _ReturnValue2
                    End If
                End If
                ' For any other non-Ok state, or after a successful close, the original
                ' CommonTasks state is returned.
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return _ReturnValue
            End If

            'Restore les parametres du document
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete.RestoreParamDocument(userParameters)

            'fermeture des documents en erreur
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des autres documents
            _ReturnValue = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Document parameters are restored and the working file is closed before this call. A
            ' non-Ok result here returns before the user parameters are restored.
            If _ReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return _ReturnValue
            End If

            'Restore les parametres utilisateur
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete.RestoreUserParameters(userParameters)

            'fermeture de tous les fichiers dans les rep. source et destination
            _ReturnValue = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
            ' The user parameters are restored before this step, so the folder cleanup runs with
            ' the user's settings back in place. A None result from CommonTasks reaches this same
            ' cleanup earlier, by the other path.
            If _ReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return _ReturnValue
            End If

            'Tâches communes entre les unités assignées
            _ReturnValue = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete.FinalTasks(Resources)
            ' FinalTasks runs only after all restore and close steps returned Ok. Its non-Ok state
            ' is returned as is.
            If _ReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return _ReturnValue
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' The wrapping message names the TestComplete phase.
            Dim windowsException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            ' The TestComplete failure is tagged with 74521969.
            windowsException.ErrorNumber = CInt(enuExceptionNumber.AU3x8709_TestComplete_Error)
            Trace.TraceError("Error : " & windowsException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw windowsException
        End Try


        ' Fin du trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()

    End Function


#End Region
#Region " Variables "

    ''' <summary>
    ''' Each instance starts with an empty list of string lists.
    ''' </summary>
    Private initialListRecord As List(Of List(Of String)) = New List(Of List(Of String))()


#End Region
#Region " Méthodes "

    '*******************************************************************'
    ' Purpose : valide l'enregistrement
    '           Search for oldName in the final resuts saved in the involved model
    '*******************************************************************'
    Private Function FindOldName(ByVal listFinalRecord As List(Of String)) As Boolean
        ' Scans the records in order and stops at the first one that contains the Var_OldName
        ' resource string. The match is a case-sensitive ordinal substring search. For example,
        ' {"abc", "x" & oldName} gives True at the second element. An empty list gives False. A
        ' Nothing list, or a Nothing element reached before a match, throws
        ' NullReferenceException.
        Dim oldNameFound As Boolean = False

        For Each oneRecord As String In listFinalRecord
            ' The resource string is read again for every element rather than once before the
            ' loop.
            If oneRecord.Contains(Resources.GetStringValue("Var_OldName")) Then
                oldNameFound = True
                Exit For
            End If
        Next

        ' The flag comes straight from the loop, so the result is the same as returning
        ' oldNameFound.
        If oldNameFound Then
            Return True
        Else
            Return False
        End If

    End Function


    '*******************************************************************'
    ' Purpose : valide l'enregistrement de newName
    '           Search for newName in the final results saved in the involved model
    '*******************************************************************'
    Private Function FindNewName(ByVal listFinalRecord As List(Of String)) As Boolean
        ' Works the same way as FindOldName, but searches for the Var_NewName resource string. It
        ' returns True on the first record that contains it, False for an empty list, and throws
        ' on a Nothing list or element.
        Dim newNameFound As Boolean = False

        For Each oneRecord As String In listFinalRecord
            ' A record that contains both the old and the new name matches in both functions.
            If oneRecord.Contains(Resources.GetStringValue("Var_NewName")) Then
                newNameFound = True
                Exit For
            End If
        Next

        ' The result only says whether a match exists, not which record or how many matched.
        If newNameFound Then
            Return True
        Else
            Return False
        End If

    End Function


#End Region

#Region " Enumérations "
    ''' <summary>
    ''' The values run from 74521964 to 74521969, one per lifecycle phase. They are converted with
    ''' CInt and stored in WindowsApplicationException.ErrorNumber.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU3x8709_PreInit_Error = 74521964
        AU3x8709_Init_Error = 74521965
        AU3x8709_InitComplete_Error = 74521966
        AU3x8709_PreTest_Error = 74521967
        AU3x8709_Test_Error = 74521968
        AU3x8709_TestComplete_Error = 74521969

    End Enum

#End Region


End Class
