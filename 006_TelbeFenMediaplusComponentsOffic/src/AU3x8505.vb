' Runs one Word exercise through the assigned-unit lifecycle. PreInit validates the application,
' empties the working folder and captures the user's settings. Init copies one file into the
' working folder, opens it in Word and applies the initial view. InitComplete snapshots the
' document theme. PreTest runs a chain of readiness checks, Test scores the first table's style as
' 0 or 100, and TestComplete restores the settings and closes files. The opened document, the
' saved user parameters and the theme snapshot are fields handed from phase to phase, so the
' phases must run in that order.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

''' <summary>
''' Every phase except Test calls its base implementation only after its own work succeeds, and an
''' early non-Ok return skips the base. In every phase, a WindowsApplicationException is rethrown
''' unchanged, and any other exception is wrapped with that phase's error number.
''' </summary>
Friend Class AU3x8505
    Inherits AssignedUnitModel

#Region "Declarations"
    ''' <summary>
    ''' Captured in PreInit before the exercise changes anything. Init applies it to the document,
    ''' and TestComplete restores it twice. It stays Nothing if PreInit returns early.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened by Init and read by InitComplete and PreTest. Test clears it in its Finally block, so
    ''' it is Nothing after Test on every path, including an early return or an exception.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Theme state taken in InitComplete, right after the file opens. PreTest compares the current
    ''' theme against it.
    ''' </summary>
    Private initThemeProperties As Array

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Only the first value is explicit and each later member adds one, so AU3x8505_Init_Error is
    ''' &amp;H4712C68 and AU3x8505_TestComplete_Error is &amp;H4712C6C.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8505_PreInit_Error = &H4712C67
        AU3x8505_Init_Error
        AU3x8505_InitComplete_Error
        AU3x8505_PreTest_Error
        AU3x8505_Test_Error
        AU3x8505_TestComplete_Error
    End Enum
#End Region

#Region "Properties"
    ''' <summary>
    ''' The getter returns the application Guid only when the DESIGN compilation constant is
    ''' defined; otherwise the Get body has no statement.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
#If DESIGN Then ' ** Do not delete this line **
             Return My.Application.Info.Guid
#End If
        End Get
    End Property

    ''' <summary>
    ''' Reinterprets the base pioPaths as Component.Paths. CType throws InvalidCastException if the
    ''' base holds a Paths object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"
#Region "AssignedUnit Methods"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        'verification que l'application est valide sinon lauch d'un warning
        Try
            ' An invalid application stops PreInit here, before the working folder is emptied or
            ' any settings are read.
            Dim state As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If
            ' The folder is emptied before Init copies into it, so no file left from an earlier
            ' run can be opened instead of the fresh copy.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Recuperation des parametres utilisateurs
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch objJalralorException As WindowsApplicationException
            ' Exceptions already of the component's own type pass through unwrapped, keeping their
            ' original error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch except As Exception
            ' Any other exception is wrapped with the PreInit error number and logged before being
            ' rethrown.
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, except)
            jalralorException.ErrorNumber = enuExceptionNumber.AU3x8505_PreInit_Error
            Trace.TraceError("Error : " & jalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when validation succeeded and no step threw.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            '--------- réalisation des copies des fichiers necessaires au controle ----------------------------------------------------------------
            Dim folderInfoProperties As New Client.Plugin.Base.Component.FolderInfos
            Dim fileInfoProperties As Client.Plugin.Base.Component.FileInfos

            'preparer les parametres de la fonction de copie de fichiers
            folderInfoProperties.SourceFolder = Paths.SourceFilePath
            folderInfoProperties.DestinationFolder = Paths.WorkingFolder(Resources)

            ' Both file names come from the resources, so a missing key fails here and is wrapped
            ' as AU3x8505_Init_Error.
            fileInfoProperties = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfoProperties.FileInfosList.Add(fileInfoProperties)

            '----------- appel de la fonction de copie de fichiers
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfoProperties)
            '----- ouverture des fichiers word
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' ManageInitialView, SaveParamDocument and FinalTasks receive no document, so the
            ' opened file is activated before they run.
            document.Activate()
            My.Component.Init.ManageInitialView(Me.paths)
            ' Uses the parameters saved in PreInit; if PreInit stopped early, this receives
            ' Nothing.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch objJalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch except As Exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, except)
            jalralorException.ErrorNumber = enuExceptionNumber.AU3x8505_Init_Error
            Trace.TraceError("Error : " & jalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorException
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' The theme helper is created outside the Try, so a failure while building it escapes the
        ' error wrapping below.
        Dim ot As New Tools.OfficeTheme
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Requires Init to have opened the document. If Init did not, the
            ' NullReferenceException is wrapped as AU3x8505_InitComplete_Error.
            initThemeProperties = ot.getPropertiesTheme(document.DocumentTheme)
        Catch objJalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch except As Exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, except)
            jalralorException.ErrorNumber = enuExceptionNumber.AU3x8505_InitComplete_Error
            Trace.TraceError("Error : " & jalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check below runs only if every earlier one returned Ok. The first non-Ok state
            ' is returned as is, and all later checks and the base PreTest are skipped.
            Dim state As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            '-------------  Recuperation de l'objet document du projet à controler
            My.Component.ApplicationManager.Activate()
            ' Looks the document up again from the working-file path built from
            ' File_DestinationName_1, the same name Init opened.
            state = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, _
                    Resources.GetStringValue("File_DestinationName_1")), Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            '------------ le document est il le document actif
            state = My.Component.PreTest.IsDocumentActive(Resources, document)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            '-------------- verification que l'affichage n'est pas masqué
            state = My.Component.PreTest.ViewIncorrect(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            '-------------- le signet existe il
            state = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01"})
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '-------------- Verif de la structure du tableau
            state = My.Component.PreTest.StructureTableOk(Resources, document, 1, 1, 3, 3, 9)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '--------------- tests des themes
            state = My.Component.PreTest.isCorrectTheme(Resources, initThemeProperties, document.DocumentTheme)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch objJalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch except As Exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, except)
            jalralorException.ErrorNumber = enuExceptionNumber.AU3x8505_PreTest_Error
            Trace.TraceError("Error : " & jalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The ByRef result is replaced before the Try, so the caller gets a fresh Result even when
        ' the test throws.
        result = New AssignedUnit.Result

        Try
            ' Lowercases the first table's local style name and turns non-breaking spaces (160)
            ' into plain spaces (32), then compares it with the lowercased Var_StyleTable. For
            ' example, "Grid Table" written with a non-breaking space becomes "grid table". Only
            ' the document side is space-normalized. A document without a table, or a Style that
            ' is not a Word Style, throws and is wrapped.
            If CType(document.Tables(1).Style, Microsoft.Office.Interop.Word.Style).NameLocal.ToLower.Replace(Convert.ToChar(160), Convert.ToChar(32)) <> Resources.GetStringValue("Var_StyleTable").ToLower Then
                ' A wrong style is a scored answer, not a readiness failure, so Ok is still
                ' returned with a score of 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch objJalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch except As Exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, except)
            jalralorException.ErrorNumber = enuExceptionNumber.AU3x8505_Test_Error
            Trace.TraceError("Error : " & jalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorException
        Finally
            ' Runs after the early return and after exceptions too, releasing the document
            ' reference on every path.
            document = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' Only a non-Ok state from CommonTasks skips the restore-and-close sequence below.
            Dim state As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None, the files in the working folders are still closed. Even when that
                ' succeeds, the original non-ready state is returned.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths(Resources, False), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            '-- Re affectation des parametres utilisateur
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '--Fermeture et restauration des autres fichiers
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            '-- Re affectation des parametres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The same folder cleanup as the None branch above, run on the normal path after both
            ' restores.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths(Resources, False), Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' FinalTasks runs only after every close step returned Ok, and its state decides
            ' whether the base TestComplete is reached.
            state = My.Component.TestComplete.FinalTasks(Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If
        Catch objUserException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch except As Exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, except)
            jalralorException.ErrorNumber = enuExceptionNumber.AU3x8505_TestComplete_Error
            Trace.TraceError("Error : " & jalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#End Region
End Class
