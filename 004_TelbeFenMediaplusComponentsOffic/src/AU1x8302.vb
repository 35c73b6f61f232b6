' Prepares a copy of an Access database, checks one state of the Access ribbon and scores it, then
' restores the user's environment, through a chain of lifecycle overrides. Each phase runs the
' shared component tasks for that phase, returns the first ReadyState that is not Ok, and
' otherwise hands the final result to the base implementation. The phases build on one another:
' PreInit empties the working folder, Init copies the source database into it and opens it, and
' PreTest and InitComplete work on that open database and its table named by the Var_Table
' resource. The userParameters field is filled by PreInit and read back by TestComplete, so the
' same instance must live across those calls. Every phase rethrows WindowsApplicationException
' unchanged and wraps any other exception with a phase-specific error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.V1
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

''' <summary>
''' Each override below calls its MyBase counterpart only after all of its own steps return Ok, so
''' the base class decides the final state only on the success path.
''' </summary>
Class AU1x8302
    Inherits AssignedUnitModel

#Region "Champs"

#End Region

#Region "Enumérations"

    ''' <summary>
    ''' Enumération dse exceptions propres à l'unité attribuée.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each lifecycle phase has its own number, set on the WindowsApplicationException built
        ''' when that phase wraps an unexpected exception, so a logged error shows which phase
        ''' failed.
        ''' </summary>
        AU1x8302_preinit_error = &H4739BCA
        AU1x8302_init_error = &H4739BCB
        AU1x8302_initcomplete_error = &H4739BCC
        AU1x8302_pretest_error = &H4739BCD
        AU1x8302_test_error = &H4739BCE
        AU1x8302_testcomplete_error = &H4739BCF
    End Enum

#End Region

#Region "Objets d'accès aux fonctionnalités"

    ' UserParameters de l'unité attribuée
    Dim userParameters As New Tools.UserParameters

    ' common de l'unité attribuée
    Dim common As New Tools.Common

    ' Chaine d'exécution
    Dim dialogbox As New Tools.DialogBox

#End Region

#Region "Guid"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region "Variables privées"

    ''' <summary>
    ''' Shadows the base Paths so callers get the Access-specific type; both accessors work on the
    ''' inherited pioPaths field, and the getter's CType throws InvalidCastException if pioPaths
    ''' holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes du cycle de vie de l'unité attribuée"

    ''' <summary>
    ''' Réalise les traitements de pré-initialisation de l'unité attribuée.
    ''' </summary>
    ''' <remarks>
    ''' Réinitialise des fichiers JALRALOR.
    ''' </remarks>
    ''' <returns>
    ''' Emet Ok si tout c'est bien passé, sinon le code de la première erreur rencontrée est retourné.
    ''' </returns>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' DebutTrace opens a trace entry for this method; each exit path below, early return
            ' or throw, calls FinTrace with the same names so the entry is closed.
            TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

            Dim preInitAu As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            Try

                ' Initialisation de l'unité attribuée
                preInitAu = My.Component.PreInit.initAU(Me.Resources)
                ' initAU receives the unit's resources; a non-Ok state is handed straight back and
                ' nothing below runs, so the working folder is not emptied and no parameters are
                ' saved.
                If Not preInitAu.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                    Return preInitAu
                End If

                ' Vérification du type du programme
                preInitAu = My.Component.PreInit.IsValidApplication()
                ' IsValidApplication is checked only after the unit is initialised; a failure here
                ' likewise returns before any file or registry change.
                If Not preInitAu.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                    Return preInitAu
                End If

                ' Tâche commune afin de vider le répertoire de travail.
                common.emptyTheFolder(Me.Paths.WorkingFolder)

                ' Gestion des clé de registre
                My.Component.PreInit.SaveRegistryValues(userParameters)

                'Gestion du pré-requis
                My.Component.PreInit.CommonTasks()

                ' Sauvegarde des paramètres de l'utilisateur
                My.Component.PreInit.SaveParamUser(userParameters)
                ' Registry values and user parameters end up in the userParameters field, which
                ' TestComplete passes to RestoreParamDatabase and RestoreParamUser. These calls
                ' return no ReadyState here, so a failure in them can only surface as an
                ' exception.
                My.Component.PreInit.FinalTasks(userParameters)
            Catch jalralorExKnownAndHandled As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                ' A bare Throw rethrows the already-classified exception with its original stack
                ' trace and error number, instead of wrapping it a second time.
                Throw
            Catch originException As Exception
                Dim newException As WindowsApplicationException
                ' Any other exception becomes the inner exception of a new
                ' WindowsApplicationException carrying the class name and the pre-initialisation
                ' error number, and is written to the trace listeners before being thrown.
                newException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), originException)
                newException.ErrorNumber = enuExceptionNumber.AU1x8302_preinit_error
                System.Diagnostics.Trace.TraceError("Error : " & newException.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Throw newException
            End Try
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Reached only when every step succeeded; the base PreInit then supplies the returned
            ' state.
            Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Réalise les traitements d'initialisation de l'unité attribuée.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <returns>
    ''' Emet Ok si tout c'est bien passé, sinon le code de la première erreur rencontrée est retourné.
    ''' </returns>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so the Finally block can reach it.
        Dim info As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            ' Exécution des tâches communes d'initialisation
            Dim eInitCommon As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' Common initialisation reads the unit's resources; a non-Ok state stops Init before
            ' any file is copied.
            If Not eInitCommon.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return eInitCommon
            End If
            

            'Copie des fichiers physiques
            Dim fiCopy As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' The copy goes from the source path into the working folder that PreInit emptied.
            fiCopy.SourceFolder = Me.Paths.SourceFilePath()
            fiCopy.DestinationFolder = Me.Paths.WorkingFolder()

            ' Source and destination file names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1; this is the only file added to the copy list.
            info = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
                 My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                 My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fiCopy.FileInfosList.Add(info)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fiCopy, False)

            ' Opens the copied file in the Access instance held by ApplicationManager, looking its
            ' path up in Paths under the same key used for the destination name; False requests a
            ' non-exclusive open and the empty string is the password. PreTest later checks that
            ' this same path is open.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch jalralorExKnownAndHandled As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch originException As System.Exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), originException)
            jalralorException.ErrorNumber = enuExceptionNumber.AU1x8302_init_error
            System.Diagnostics.Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw jalralorException
        Finally
            ' Runs on every exit, including the early return and both catches; it only drops the
            ' local reference.
            info = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Réalise les traitements de post-initialisation de l'unité attribuée.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <returns>
    ''' Emet Ok si tout c'est bien passé, sinon le code de la première erreur rencontrée est retourné.
    ''' </returns>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            ' InitComplete de l'unité attribuée
            Dim eInitComplete As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            ' A non-Ok state from the common tasks skips both the table selection and FinalTasks.
            If Not eInitComplete.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return eInitComplete
            End If

            ' Selects the table named by Var_Table in the Access navigation pane (the True
            ' argument), between the common and final tasks of this phase.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject( _
                Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), _
                True)

            ' FinTasks de l'unité attribuée
            eInitComplete = My.Component.InitComplete.FinalTasks()
            ' A non-Ok FinalTasks state is returned as is; on Ok the base InitComplete gives the
            ' result.
            If Not eInitComplete.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return eInitComplete
            End If
        Catch jalralorExKnownAndHandled As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch originException As Exception
            ' The message reuses the initialisation wording; the error number set below is what
            ' marks it as an InitComplete failure.
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), originException)

            jalralorException.ErrorNumber = enuExceptionNumber.AU1x8302_initcomplete_error
            System.Diagnostics.Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Réalise les traitements de pré-test de l'unité attribuée.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <returns>
    ''' Emet Ok si tout c'est bien passé, sinon le code de la première erreur rencontrée est retourné.
    ''' </returns>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            ' PreTest de l'unité attribuée
            Dim ePreTest As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If Not ePreTest.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ePreTest
            End If

            My.Component.ApplicationManager.Activate()

            ' The checks run in a fixed order and the first non-Ok result is returned: the
            ' database at the Paths entry File_DestinationName_1 must be open, the Var_Table table
            ' must exist, IsInEditMode is called with False, and IsValidMode examines the same
            ' table. FinalTasks runs only when all of them pass.
            ePreTest = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Me.Paths)
            If Not ePreTest.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ePreTest
            End If

            ePreTest = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If Not ePreTest.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ePreTest
            End If

            ePreTest = My.Component.PreTest.IsInEditMode(False)
            If Not ePreTest.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ePreTest
            End If

            ePreTest = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If Not ePreTest.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ePreTest
            End If

            ' FinalTasks de l'unité attribuée
            ePreTest = My.Component.PreTest.FinalTasks()
            If Not ePreTest.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ePreTest
            End If
        Catch jalralorExKnownAndHandled As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch originException As Exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), originException)
            jalralorException.ErrorNumber = enuExceptionNumber.AU1x8302_pretest_error
            System.Diagnostics.Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Reached only when all checks and FinalTasks returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Réalise les traitements de Test de l'unité attribuée.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <returns>
    ''' Emet Ok si tout c'est bien passé, sinon le code de la première erreur rencontrée est retourné.
    ''' </returns>
    Public Overrides Function Test(ByRef result As Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' result is replaced with a fresh object on entry, so no score or message from an earlier
        ' call remains, even when an exception is thrown below.
        result = New Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' Test de l'unité attribuée

            If Not My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("DatabaseObjectDependencies") Then
                ' GetPressedMso reports whether the ribbon control DatabaseObjectDependencies is
                ' pressed; when it is not, only the Html_Response_SRF message is set and Score
                ' keeps the value of a new Result.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")

                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")

                ' Ok here means the test ran, not that the user succeeded; the outcome travels in
                ' result.
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A pressed control earns the full score of 100 along with the well-done message.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch jalralorExKnownAndHandled As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch originException As Exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), originException)
            jalralorException.ErrorNumber = enuExceptionNumber.AU1x8302_test_error
            System.Diagnostics.Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw jalralorException
        End Try
        ' On this path the trace is closed with an Ok marker, distinct from the Html_Response_SRF
        ' marker used when the control is not pressed.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Réalise les traitements de post-test de l'unité attribuée.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <returns>
    ''' Emet Ok si tout c'est bien passé, sinon le code de la première erreur rencontrée est retourné.
    ''' </returns>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' TestComplete de l'unité attribuée
            Dim eTestComplete As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            ' Only the None state gets extra handling: files still open in the working folder are
            ' closed first, and if that closing fails its own state is returned instead. Any other
            ' non-Ok state, or None after a successful close, returns the common tasks' state
            ' unchanged.
            If Not eTestComplete.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If eTestComplete.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' fermer tous les fichiers toujours ouverts de tous les logiciels
                    Dim eFermerFichierLogiciel As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If Not eFermerFichierLogiciel.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return eFermerFichierLogiciel
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return eTestComplete
            End If

            ' Gestion des clé de registre
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' The registry values saved in PreInit are restored before the working database is
            ' closed. RestoreParamDatabase and CloseWorkingFile are called as statements, so the
            ' sequence stops at them only on an exception.
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Me.Paths)

            ' CloseOtherFiles must return Ok before the user parameters are restored; otherwise
            ' the phase ends with its state.
            eTestComplete = My.Component.TestComplete.CloseOtherFiles()
            If Not eTestComplete.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return eTestComplete
            End If

            ' Restauration des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' fermer tous les fichiers toujours ouverts de tous les logiciels
            eTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' A second closing pass over the working folder runs after the user parameters are
            ' restored. finalTasks, which also receives the working folder, runs only when this
            ' pass returns Ok.
            If Not eTestComplete.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return eTestComplete
            End If

            ' FinTasks de l'unité attribuée
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)
        Catch jalralorExKnownAndHandled As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch originException As Exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), originException)
            jalralorException.ErrorNumber = enuExceptionNumber.AU1x8302_testcomplete_error
            System.Diagnostics.Trace.TraceError("Error : " & jalralorException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only after every cleanup step above completed; the base TestComplete gives the
        ' returned state.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
