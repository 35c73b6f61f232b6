' Runs one Access task through the plugin lifecycle PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, which are called in that order. PreInit checks Access and passes userParameters to
' the save calls. Init copies the source database into the working folder and opens that copy.
' InitComplete opens the configured table and records its field list and row count in instance
' fields, which PreTest later compares against. Test scores the filter on the active datasheet,
' and TestComplete restores the saved parameters and closes the files. Each phase returns the
' first non-Ok ReadyState it meets and wraps unexpected exceptions in a
' WindowsApplicationException carrying that phase's error number.
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
''' <summary>
''' Keeps per-run state in instance fields, so one instance must serve the whole lifecycle for the
''' values captured in early phases to reach later ones.
''' </summary>
Friend Class AU1x8113
    Inherits AssignedUnitModel

#Region "Declaration"
    'Gestion Erreurs
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each lifecycle method's generic catch block stamps its own member as ErrorNumber, so a
        ''' caller can tell which phase raised a wrapped exception.
        ''' </summary>
        AU1x8113_preinit_error = 74685284
        AU1x8113_init_error = 74685285
        AU1x8113_initcomplete_error = 74685286
        AU1x8113_pretest_error = 74685287
        AU1x8113_test_error = 74685288
        AU1x8113_testcomplete_error = 74685289
        ''' <summary>
        ''' Used only by the catch block of FindTownTitle, which PreTest calls.
        ''' </summary>
        AU1x8113_FindTownTitle = 44506898
    End Enum

    ''' <summary>
    ''' The same instance is passed to the save calls in PreInit and to the restore calls in
    ''' TestComplete, which links the two phases.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Empty until InitComplete replaces it with the table's field names, and PreTest's
    ''' FieldTableOK compares the live table against this list.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Stays 0 until InitComplete stores the table's RecordCount, and PreTest's CountRecord
    ''' compares against it, so InitComplete must run before PreTest.
    ''' </summary>
    Private countRecord As Integer = 0
#End Region

#Region "Properties"

#Region "FromInterface"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "FromAssignedUnit"

    'Pour accéder à la liste des dossiers
    Protected Shadows Property Paths As Component.Paths
        Get
            ' Casts the base pioPaths to Component.Paths so that WorkingFolder, SourceFilePath and
            ' the key indexer are available here. CType throws if pioPaths holds some other type.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#End Region

#Region "IAssignedUnit Members"
    ''' <summary>
    ''' The order of the steps matters: initAU must succeed before the application check runs, and
    ''' the working folder is emptied before the parameters are saved and before Init copies into
    ''' it. MyBase.PreInit is reached only when every step succeeded.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path below, including early returns and both catch blocks, calls FinTrace so
        ' that each DebutTrace entry in the trace is closed.
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try
            'code à usage unique pour la classe
            'initialisation d'Access et des options

            result = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state is returned as-is, so its message reaches the caller and the
            ' remaining steps are skipped.
            If (result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            result = My.Component.PreInit.IsValidApplication()
            If (result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            ' Clears the folder that Init later fills with the copied database, so files from an
            ' earlier run are not found there by later checks.
            Me.common.emptyTheFolder(Paths.WorkingFolder)

            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch exp As WindowsApplicationException
            ' An exception of this type is rethrown unchanged so that the error number set deeper
            ' down is kept. Only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exp As Exception
            ' En cas d'erreur, lance une exception
            Dim objNewExcep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            ' The wrapped exception keeps the original as its inner exception and is logged before
            ' it is rethrown.
            objNewExcep.ErrorNumber = enuExceptionNumber.AU1x8113_preinit_error
            Trace.TraceError("Error : " + objNewExcep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw (objNewExcep)
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Copies the resource-named source file from SourceFilePath into WorkingFolder under its
    ''' destination name, then opens that copy in Access, so the source file itself is never opened.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim f As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try
            'copy des fichiers de base dans le repertoire des fichiers en cours de manipulation
            'ouverture d'access
            result = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' CommonTasks receives the resources and must succeed before any file is copied or
            ' opened.
            If result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            ' Only one file is added to the list, so exactly one copy is made from the source
            ' folder to the working folder.
            Dim fic As New FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder}

            f = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fic.FileInfosList.Add(f)
            FileSystem.FileCopy(fic, False)


            ' The path comes from the Paths indexer with the same resource key that named the
            ' copy, so it points at the file just copied. The database is opened non-exclusively
            ' with an empty password.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exp As Exception
            ' En cas d'erreur, lance une exception
            Dim objNewExcep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            objNewExcep.ErrorNumber = enuExceptionNumber.AU1x8113_init_error
            Trace.TraceError("Error : " + objNewExcep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw (objNewExcep)
        Finally
            ' Runs on every path, including the early return, and drops the reference to the file
            ' descriptor.
            f = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Opens the target table in editable datasheet view and takes a baseline of its fields and row
    ''' count, which PreTest uses to detect structural or data changes.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ''code à la fin de l'initialisation du plugin
            '' si on a besoin de travailler de facon plus fine sur le modele
            result = My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            'set focus on window
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            'ouverture de la table en mode édition
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
            'initialisation tableau champs table 
            Me.initFieldTable = Me.common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)
            'comptage  
            Me.countRecord = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount
            'filter activé
            My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.FilterOn = True

            result = My.Component.InitComplete.FinalTasks()
            If (result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exp As Exception
            ' En cas d'erreur, lance une exception
            Dim objNewExcep As New WindowsApplicationException _
            ("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, exp)
            objNewExcep.ErrorNumber = enuExceptionNumber.AU1x8113_initcomplete_error
            Trace.TraceError("Error : " + objNewExcep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw (objNewExcep)
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.InitComplete
    End Function
    ''' <summary>
    ''' Runs a chain of guards in a fixed order, and the first one that fails stops the chain and
    ''' returns its state. The environment checks come first, then the table and view checks, then
    ''' the comparison with the baseline from InitComplete. These guards cover the open database,
    ''' the table and its datasheet view, which Test later reads through Screen.ActiveDatasheet.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        'On est susceptible d'avoir besoin 
        'de personnaliser une action qui est faite 
        'de façon systématique
        Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' CommonTasks runs before the application is activated, and its failure skips every
            ' other check.
            result = My.Component.PreTest.CommonTasks()

            If result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If
            ' active application
            My.Component.ApplicationManager.Activate()

            ' Checks that the working copy opened in Init, not some other database, is the one
            ' open in Access.
            result = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If (result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If


            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            result = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            result = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            'verif mode edit
            result = My.Component.PreTest.IsInEditMode(False)
            If (result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            'verif vue datashet
            result = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet)
            If (result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            'verif structure table
            result = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Me.initFieldTable)
            If result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            'verif nb enregistrement
            result = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Me.countRecord)
            If (result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            'verif si le nombre de occurence de VILLE et TITLE 
            'n'est pas le meme que le nombre d"elment renvoyé par le filtre
            result = FindTownTitle()
            If result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If


            ' FinalTasks runs only after all checks passed.
            result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If


        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exp As Exception
            ' En cas d'erreur, lance une exception
            Dim objNewExcep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            objNewExcep.ErrorNumber = enuExceptionNumber.AU1x8113_pretest_error
            Trace.TraceError("Error : " + objNewExcep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw (objNewExcep)
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Always returns an Ok ReadyState, and the grade travels back through the ByRef result, which
    ''' is replaced on entry. Each failed check sets its own response message and leaves Score at
    ''' its default. Only a filter that fully matches sets Score to 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim filter As String = String.Empty
        Dim filterInverse As String = String.Empty
        ' Replaces any Result the caller passed in, so no value from an earlier call leaks into
        ' this one.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try
            ' verifie si la table contient bien un filtre
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.FilterOn = False OrElse _
                My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "").IndexOf(My.Component.Resources.AuResources.GetStringValue("Var_FilterTitle")) = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' verifie si la table contient bien un filtre Titre
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "").IndexOf(My.Component.Resources.AuResources.GetStringValue("Var_FilterTitle") & "=" & """" & My.Component.Resources.AuResources.GetStringValue("Var_Title") & """") = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' verifie si la table contient bien un filtre Ville
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "").IndexOf(My.Component.Resources.AuResources.GetStringValue("Var_FilterVille") & """" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & """") = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If


            ' Builds the two accepted whole-filter strings, one for each order of the town and
            ' title conditions. With placeholders A for FilterVille, B for Ville, C for
            ' FilterTitle and D for Title, filter becomes (((A"B"))) AND (C="D") and filterInverse
            ' becomes (((C="D"))) AND (A"B").
            filter = "(((" & My.Component.Resources.AuResources.GetStringValue("Var_FilterVille") & """" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & """" & "))) AND (" & My.Component.Resources.AuResources.GetStringValue("Var_FilterTitle") & "=" & """" & My.Component.Resources.AuResources.GetStringValue("Var_Title") & """" & ")"
            filterInverse = "(((" & My.Component.Resources.AuResources.GetStringValue("Var_FilterTitle") & "=" & """" & My.Component.Resources.AuResources.GetStringValue("Var_Title") & """" & "))) AND (" & My.Component.Resources.AuResources.GetStringValue("Var_FilterVille") & """" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & """" & ")"

            ' Passes only when the bracket-stripped filter equals one of the two strings, ignoring
            ' case. Extra spaces, extra conditions or different parentheses give response D, even
            ' though the earlier substring checks passed.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "").ToLower <> filter.ToLower And My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "").ToLower <> filterInverse.ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Reached only after all four checks passed, so this is the only path that sets a
            ' score.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exp As Exception
            Dim objNewExcep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            objNewExcep.ErrorNumber = enuExceptionNumber.AU1x8113_test_error
            Trace.TraceError("Error : " + objNewExcep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw (objNewExcep)
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes what the earlier phases set up, in order: it restores the database parameters, closes
    ''' the working copy and any other files, restores the user parameters, then closes the files in
    ''' the working folder before finalTasks.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Dim result As AssignedUnit.ReadyState
        Try
            result = My.Component.TestComplete.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Only a None state from CommonTasks triggers the fallback close of the working
                ' folder. If that close fails, its state is returned instead of the original one.
                ' Other non-Ok states are returned without it.
                If (result.ReadyState = AssignedUnit.ReadyState.enuReadyState.None) Then
                    ' Tente une fermeture complète de tous les fichiers
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If (closeResult.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            ' restauration
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)
            'close all other files
            result = My.Component.TestComplete.CloseOtherFiles()
            If result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            'restore User parameters
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' ferme les fichiers du dossier et suppression si aucune erreur
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If result.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return result
            End If

            'reactivation des shift
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exp As Exception
            ' En cas d'erreur, lance une exception
            Dim objNewExcep As New WindowsApplicationException _
            ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            objNewExcep.ErrorNumber = enuExceptionNumber.AU1x8113_testcomplete_error
            Trace.TraceError("Error : " + objNewExcep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw (objNewExcep)
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Private Function"
    ''' <summary>
    ''' Opens a snapshot of the table and counts, across all rows, those whose town field equals
    ''' Var_Ville and, separately, those whose title field equals Var_Title, using FindFirst and
    ''' FindNext until NoMatch. Either count differing from its expected resource value gives Ko
    ''' with a warning box, which PreTest returns. For example, an expected town count of 3 against
    ''' 4 matching rows sets countTown to 4 and returns Ko.
    ''' </summary>
    Private Function FindTownTitle() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim message As New MessageBoxContent
        Dim AccessRecordset As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim countTown As Integer = 0
        Dim countTitle As Integer = 0
        Dim filterTown As String = String.Empty
        Dim filterTitle As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try
            AccessRecordset = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)
            ' The criteria wraps the field in brackets and the value in single quotes, giving
            ' [Field]='Value' as the DAO FindFirst syntax expects.
            filterTown = "[" & My.Component.Resources.AuResources.GetStringValue("Var_FieldVille") & "]='" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & "'"
            AccessRecordset.FindFirst(filterTown)
            ' Each FindNext resumes after the current match, so every matching row is counted
            ' exactly once. An empty table or no match leaves the count at 0.
            While AccessRecordset.NoMatch = False
                countTown += 1
                AccessRecordset.FindNext(filterTown)
            End While

            filterTitle = "[" & My.Component.Resources.AuResources.GetStringValue("Var_FieldTitle") & "]='" & My.Component.Resources.AuResources.GetStringValue("Var_Title") & "'"
            ' FindFirst starts again from the beginning of the snapshot, so the title count does
            ' not depend on where the town loop stopped.
            AccessRecordset.FindFirst(filterTitle)
            While AccessRecordset.NoMatch = False
                countTitle += 1
                AccessRecordset.FindNext(filterTitle)
            End While

            ' Or evaluates both sides, so a mismatch in either count fails. CInt throws when a
            ' resource value is not numeric, and that error is wrapped by the generic catch.
            If countTitle <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_CountTitle")) Or countTown <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_CountVille")) Then
                message.Message = My.Component.Resources.AuResources.GetStringValue("General_Message_D")
                message.Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                message.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "ShowDialogAndStartAgain")
                ' The Ko state carries a warning box with only an OK button, built from the
                ' resource message and title.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ko, message)
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exp As Exception
            ' En cas d'erreur, lance une exception
            Dim objNewExcep As New WindowsApplicationException _
            ("Une erreur est survenue durant la fonction FindTownTitle du point 113", exp)
            objNewExcep.ErrorNumber = enuExceptionNumber.AU1x8113_FindTownTitle
            Trace.TraceError("Error : " + objNewExcep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw (objNewExcep)
        Finally
            ' Runs on every path, including the returns inside Try, so the recordset is closed
            ' whether the counts match, differ or an exception occurs.
            If AccessRecordset IsNot Nothing Then AccessRecordset.Close()
            AccessRecordset = Nothing
        End Try
    End Function
#End Region

End Class
