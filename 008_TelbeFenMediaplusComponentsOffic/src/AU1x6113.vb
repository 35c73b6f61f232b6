' Runs one graded exercise point against a working copy of an Access database, in phases that must
' run in order: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit empties the
' working folder and saves registry and user settings into userParams. Init copies the source
' database into that folder and opens it. InitComplete opens the target table and records its
' field list and record count in initFieldTable and countRecord, which PreTest later checks
' against along with the datasheet state. Test grades the filter on the active datasheet, and
' TestComplete restores the userParams settings and closes the files.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports System.Windows.Forms

''' <summary>
''' Class implémentant un point spécifique d'une UT.
''' </summary>
Friend Class AU1x6113
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Enumeration des erreurs
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Members after the first take consecutive values, so Init_Error is 44506893, and so on up
        ''' to FindTownTitle at 44506898; each phase's catch block stamps its own value on the
        ''' wrapped exception.
        ''' </summary>
        AU1x6113_PreInit_Error = 44506892
        AU1x6113_Init_Error
        AU1x6113_InitComplete_Error
        AU1x6113_PreTest_Error
        AU1x6113_Test_Error
        AU1x6113_TestComplete_Error
        AU1x6113_FindTownTitle
    End Enum

#Region " Variables "

    ' instanciation des variables communes aux points de l'UT
    Private userParams As New UserParameters()
    Private commonTools As New Tools.Common()
    ''' <summary>
    ''' Replaced in InitComplete by the table's field names and passed to FieldTableOK in PreTest;
    ''' before InitComplete runs it holds an empty list.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    Private dialogBoxTools As New DialogBox
    ''' <summary>
    ''' Set in InitComplete from the table's RecordCount and compared by CountRecord in PreTest; it
    ''' stays 0 if InitComplete never ran.
    ''' </summary>
    Private countRecord As Integer = 0


#End Region

    ''' <summary>
    ''' Identifiant unique du point
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Acces protege et typé des objets Paths
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Casts the base field pioPaths to Component.Paths, so an object of another type
            ' stored there raises InvalidCastException; Shadows hides the base Paths member for
            ' callers using this class's type.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Pre-initialise le point de l'UT.
    ''' </summary>
    ''' <returns>Retourne l'état du pointer</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each exit path below, whether early return, rethrow or normal end, calls FinTrace with
        ' the same name, so every DebutTrace is paired with exactly one FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' The pattern used throughout: a non-Ok state is returned at once and no later step
            ' runs, so the working folder is not emptied unless both checks pass.
            Dim state As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            state = My.Component.PreInit.IsValidApplication()

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' Emptying the working folder here leaves no stale file when Init later copies the
            ' exercise database into it.
            commonTools.emptyTheFolder(Me.Paths.WorkingFolder)

            ' Registry values are captured into userParams before CommonTasks runs, and the user
            ' parameters are saved afterwards; TestComplete relies on both captures to put the
            ' settings back.
            My.Component.PreInit.SaveRegistryValues(userParams)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParams)
            My.Component.PreInit.FinalTasks(userParams)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception and traced
            ' before being thrown, so callers only ever see WindowsApplicationException from this
            ' phase.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x6113_PreInit_Error)
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the final state then comes from the base
        ' implementation.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Initialise le point de l'UT.
    ''' </summary>
    ''' <returns>Retourne l'état du pointer</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can release them whichever path leaves the
        ' method.
        Dim moFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim moFileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            ' Common initialisation gets the point's resource set; a non-Ok result skips the copy
            ' and the opening of the database.
            Dim state As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            moFolderInfos = New Client.Plugin.Base.Component.FolderInfos()

            ' The copy goes from SourceFilePath into the working folder that PreInit emptied.
            moFolderInfos.SourceFolder = Paths.SourceFilePath

            moFolderInfos.DestinationFolder = Paths.WorkingFolder

            ' Copie du fichier de travail
            moFileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' The file pair built from File_SourceName_1 and File_DestinationName_1 is the only
            ' entry in the copy list.
            moFolderInfos.FileInfosList.Add(moFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(moFolderInfos, False)


            ' On ouvre la base de travail
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

            ' Runs only after the working database has been opened.
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x6113_Init_Error)
            System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            ' Clearing the references here runs on success, early return and exception alike.
            moFileInfos = Nothing
            moFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Initialisation complémentaire du point de l'UT.
    ''' </summary>
    ''' <returns>Retourne l'état du pointer</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' A non-Ok result here stops the phase before the table is opened or any snapshot is
            ' taken.
            Dim state As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            ' On sélectionne et ouvre la table à filtrer
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            ' The table is selected and then opened in edit mode in datasheet view, which makes it
            ' the active datasheet whose FilterOn is set below and whose filter Test later reads.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            ' Initialisation des champs pour verifier que rien a été rajouté lors du test
            Me.initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' Récupère le "nombre" d'enregistrements
            Me.countRecord = (My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table"))).RecordCount

            ' Permet d'ouvrir la table au point 6 avec le texte du filtre déjà appliqué
            My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.FilterOn = True

            ' Closing tasks run only after the field snapshot and record count are stored, so
            ' PreTest always compares against values from this phase.
            state = My.Component.InitComplete.FinalTasks()

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x6113_InitComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Reached only when FinalTasks returned Ok.
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Prépare le test du point de l'UT.
    ''' </summary>
    ''' <returns>Retourne l'état du pointer</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' PreTest must follow InitComplete because FieldTableOK and CountRecord compare against
        ' the snapshot fields set there.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' The checks below run in a fixed order, each guarding the next: database open, table
            ' exists, table open, table active, not in edit mode, valid mode, datasheet view,
            ' fields unchanged, record count unchanged, and finally the data counts in
            ' FindTownTitle; the first non-Ok state is returned and the rest are skipped.
            Dim state As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' On place la fenêtre de l'application au premier plan
            My.Component.ApplicationManager.Activate()

            ' Checks the working copy opened in Init, located through the same
            ' File_DestinationName_1 path key.
            state = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' False is passed through unchanged to IsInEditMode; its non-Ok result ends the phase
            ' like every other check.
            state = My.Component.PreTest.IsInEditMode(False)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Compares the table's current fields with the list captured in InitComplete.
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Me.initFieldTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Compares against the RecordCount stored in InitComplete; if InitComplete was skipped
            ' the expected count is 0.
            state = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Me.countRecord)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Checks the table's data itself; a mismatch yields ShowDialogAndStartAgain rather
            ' than an exception.
            state = FindTownTitle()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x6113_PreTest_Error)
            System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Only reached when every check returned Ok.
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Test le point de l'UT.
    ''' </summary>
    ''' <returns>Retourne l'état du pointer</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Two expected filter strings are built further down, one for each order of the two
        ' conditions.
        Dim criteres As String = String.Empty
        Dim criteres2 As String = String.Empty

        ' On met result à nothing pour réinitialiser les messages précédents
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Every graded outcome returns an Ok ready state: the grade travels in result.Message and
        ' result.Score, while the ready state only reports whether the phase ran.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Square brackets are stripped before every comparison, so "[T]" and "T" match alike;
            ' a filter that is off or does not mention Var_FilterTitle at all gets response A with
            ' the score left at its default.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.FilterOn = False OrElse My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "").IndexOf(My.Component.Resources.AuResources.GetStringValue("Var_FilterTitle")) = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The title condition must appear as Var_FilterTitle, "=", then Var_Title in double
            ' quotes; IndexOf here is case-sensitive, so a difference in case alone yields
            ' response B.
            If (My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "").IndexOf(My.Component.Resources.AuResources.GetStringValue("Var_FilterTitle") & "=" & """" & My.Component.Resources.AuResources.GetStringValue("Var_Title") & """")) = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' No "=" is inserted between Var_FilterVille and the quoted Var_Ville, unlike the
            ' title check, so any operator the match needs must already be part of
            ' Var_FilterVille.
            If (My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "").IndexOf(My.Component.Resources.AuResources.GetStringValue("Var_FilterVille") & """" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & """")) = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' For a field T with value V and a town part F with value W, criteres is (((F"W")))
            ' AND (T="V") and criteres2 is (((T="V"))) AND (F"W"), so both orders of the two
            ' conditions are accepted.
            criteres = "(((" & My.Component.Resources.AuResources.GetStringValue("Var_FilterVille") & """" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & """" & "))) AND (" & My.Component.Resources.AuResources.GetStringValue("Var_FilterTitle") & "=" & """" & My.Component.Resources.AuResources.GetStringValue("Var_Title") & """" & ")"
            criteres2 = "(((" & My.Component.Resources.AuResources.GetStringValue("Var_FilterTitle") & "=" & """" & My.Component.Resources.AuResources.GetStringValue("Var_Title") & """" & "))) AND (" & My.Component.Resources.AuResources.GetStringValue("Var_FilterVille") & """" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & """" & ")"

            ' Both comparisons are lower-cased, and And evaluates both sides; response D is given
            ' only when the stripped filter matches neither accepted string exactly, for example
            ' when it carries an extra condition.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "").ToLower() <> criteres.ToLower() And My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "").ToLower() <> criteres2.ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are set only after every check above has passed.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x6113_Test_Error)
            System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Termine le test du point de l'UT.
    ''' </summary>
    ''' <returns>Retourne l'état du pointer</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' TestComplete uses userParams from PreInit and the working path from Init, so it assumes
        ' those phases have run.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim state As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still closes the files in the working folder before returning; if
                ' that close fails, its own state is returned in place of the original one.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Database parameters are restored while the working file is still open, and that file
            ' is closed before the other files are checked.
            My.Component.TestComplete.RestoreParamDatabase(userParams)
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            state = My.Component.TestComplete.CloseOtherFiles
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' User parameters are restored only after CloseOtherFiles returned Ok.
            My.Component.TestComplete.RestoreParamUser(userParams)

            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Runs last, once every file in the working folder has been closed.
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x6113_TestComplete_Error)
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Counts the rows whose title field equals Var_Title and the rows whose town field equals
    ''' Var_Ville, then compares both counts with the expected counts in the resources.
    ''' </summary>
    Private Function FindTownTitle() As AssignedUnit.ReadyState

        Dim CountTitle As Integer = 0
        Dim CountTown As Integer = 0
        Dim strSearchTitle As String = String.Empty
        Dim strSearchTown As String = String.Empty
        Dim MessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        ' Declared outside the Try so the Finally block can close the recordset on every exit
        ' path.
        Dim rsOpen As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "FindTownTitle")

        Try
            ' A snapshot recordset over the whole table is enough here, since the rows are only
            ' searched and never edited.
            rsOpen = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)

            strSearchTown = "[" & My.Component.Resources.AuResources.GetStringValue("Var_FieldVille") & "]='" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & "'"
            ' FindFirst and then FindNext until NoMatch counts every matching row: with three
            ' matching rows, three searches succeed, the fourth sets NoMatch, and CountTown ends
            ' at 3; with no match the loop body never runs and the count stays 0.
            rsOpen.FindFirst(strSearchTown)
            Do While rsOpen.NoMatch = False
                CountTown += 1
                rsOpen.FindNext(strSearchTown)
            Loop

            strSearchTitle = "[" & My.Component.Resources.AuResources.GetStringValue("Var_FieldTitle") & "]='" & My.Component.Resources.AuResources.GetStringValue("Var_Title") & "'"
            ' FindFirst starts over from the beginning, so the same recordset can be reused for
            ' the second count.
            rsOpen.FindFirst(strSearchTitle)
            Do While rsOpen.NoMatch = False
                CountTitle += 1
                rsOpen.FindNext(strSearchTitle)
            Loop

            ' The expected counts are resource strings converted with CType, so a non-numeric
            ' value throws and is wrapped as the FindTownTitle error; a mismatch on either count
            ' is enough to trigger the dialog.
            If CountTitle <> CType(My.Component.Resources.AuResources.GetStringValue("Var_CountTitle"), Integer) Or CountTown <> CType(My.Component.Resources.AuResources.GetStringValue("Var_CountVille"), Integer) Then
                With MessageBoxContent
                    .Message = My.Component.Resources.AuResources.GetStringValue("General_Message_D")
                    .Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "FindTownTitle", "ShowDialogAndStartAgain")
                ' The message box content travels inside the ready state; this method only builds
                ' it and never shows it.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageBoxContent)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "FindTownTitle", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "FindTownTitle")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la fonction FindTownTitle du point 113", ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x6113_FindTownTitle)
            System.Diagnostics.Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "FindTownTitle")
            Throw e
        Finally
            ' The recordset is closed on success, on early return and on exception, and the
            ' reference is then cleared.
            If rsOpen IsNot Nothing Then rsOpen.Close()
            rsOpen = Nothing
        End Try

    End Function

End Class ' class
