' Runs one graded Access exercise through the host's phases in a fixed order: PreInit prepares the
' user environment, Init copies the source database into the working folder and opens the copy,
' InitComplete opens the exercise form and records the fields of the initial table, PreTest checks
' the state of the open database, Test scores the result, and TestComplete restores settings and
' closes files. The field record kept in initFieldTable by InitComplete is the reference that Test
' compares against, so InitComplete must have run before Test. Each phase returns the first
' ReadyState that is not Ok. When every step succeeds, all phases except Test return the base
' class result. Unexpected exceptions are wrapped in a WindowsApplicationException tagged with
' that phase's number, while a WindowsApplicationException raised deeper is rethrown unchanged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao

Friend Class AU1x8103
    Inherits AssignedUnitModel
#Region "Classes privées"
    ''' <summary>
    ''' PreInit saves the user's settings into this instance and TestComplete restores them from it,
    ''' so the same instance must survive between those phases.
    ''' </summary>
    Private oUserParameters As New UserParameters
    ''' <summary>
    ''' Shared helper used to empty the working folder, read a table's fields and give the table
    ''' count that Test loops over.
    ''' </summary>
    Private oCommon As New Tools.Common
    Private oDialogBox As New DialogBox
#End Region

#Region " Déclaration des variables"
    ''' <summary>
    ''' Field list of the initial table, captured in InitComplete and compared in Test. It stays
    ''' Nothing until InitComplete reaches that step, and in that case Equals103 returns False.
    ''' </summary>
    Private initFieldTable As List(Of Object())
#End Region

    ''' <summary>
    ''' One error number per phase. It is stored on the wrapped exception so that a failure can be
    ''' traced back to the phase that raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8103_preinit_error = 74685223
        AU1x8103_init_error = 74685224
        AU1x8103_initcomplete_error = 74685225
        AU1x8103_pretest_error = 74685226
        AU1x8103_test_error = 74685227
        AU1x8103_testcomplete_error = 74685228
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#Region " Implémentation des propriétés "
    ''' <summary>
    ''' Typed view over the inherited pioPaths storage. CType throws InvalidCastException if the
    ''' stored object is not a Paths.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return CType(Me.pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region " Implémentation des méthodes "
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            ' Resource initialisation comes first; if it is not Ok, nothing else runs and the
            ' working folder is left as it is.
            oReadyState = My.Component.PreInit.initAU(Me.Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsValidApplication
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If


            ' vide le dossier de travail de l'utilisateur
            Call oCommon.emptyTheFolder(Me.Paths.WorkingFolder)
            ' sauvegarde les valeurs de base de la base de registre
            Call My.Component.PreInit.SaveRegistryValues(Me.oUserParameters)
            ' tâches communes
            Call My.Component.PreInit.CommonTasks()
            ' Sauvegarde d'un paramètre par fichier temp
            Call My.Component.PreInit.SaveParamUser(Me.oUserParameters)
            ' tâches à effectuer à la fin
            Call My.Component.PreInit.FinalTasks(Me.oUserParameters)

        Catch exApp As WindowsApplicationException
            ' An already wrapped exception is rethrown as it is, so the error number set deeper is
            ' not replaced by this phase's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes a WindowsApplicationException that keeps the original as
            ' its inner exception and carries the PreInit number.
            Dim exApp As WindowsApplicationException
            exApp = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU1x8103_preinit_error
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is reached only when both checks are Ok and every preparation step
        ' returned without throwing.
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try block so that the Finally clause can clear it on every exit
        ' path.
        Dim oFileInfos As FileInfos
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            ' Common initialisation receives the exercise resources; a non-Ok state stops Init
            ' before any file is copied.
            oReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return oReadyState
            End If

            ' The copy goes from the configured source path into the user's working folder, which
            ' PreInit emptied.
            Dim oFolderInfos As FolderInfos = _
            New FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath, _
                                    .DestinationFolder = Me.Paths.WorkingFolder}

            ' Both file names come from resource keys. The database opened afterwards is looked up
            ' with the same destination key, so the copy has to finish before that open call.
            oFileInfos = New FileInfos( _
            My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
            My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The second argument is passed as False here.
            FileSystem.FileCopy(oFolderInfos, False)

            ' ouverture de la base de données cible
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"))

            'tâches à effectuer à la fin
            My.Component.Init.FinalTasks()

        Catch exApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exApp As WindowsApplicationException
            exApp = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU1x8103_init_error
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exApp
        Finally
            oFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim oReadyState As AssignedUnit.ReadyState
            ' Only after CommonTasks returns Ok are the form opened and the init table's fields
            ' captured with names and sizes. An early return here leaves initFieldTable as
            ' Nothing, and Test then reports a field mismatch.
            oReadyState = My.Component.InitComplete.CommonTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If


            'Sélectionne le formulaire
            My.Component.ApplicationManager.Application.DoCmd.SelectObject( _
            AcObjectType.acForm, _
            My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            'Ouvre le formulaire
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            'récupére les champs des tables
            Me.initFieldTable = oCommon.getFields103(My.Component.Resources.AuResources.GetStringValue("Var_NameInitTable"), Tools.Common.paramField.nameAndSize, True)

            'tâches à effectuer à la fin
            oReadyState = My.Component.InitComplete.FinalTasks()
            ' FinalTasks is checked after the capture, so a non-Ok state here still leaves
            ' initFieldTable filled.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch exApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exApp As WindowsApplicationException
            exApp = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU1x8103_initcomplete_error
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim oReadyState As AssignedUnit.ReadyState
            oReadyState = My.Component.PreTest.CommonTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The Access window is brought forward before the database checks run against it.
            My.Component.ApplicationManager.Activate()

            ' Confirms that the open database is the working copy found under the destination key.
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Checks against edit mode with False as the argument, so a table or form left open in
            ' an editing view can stop PreTest before any table is checked.
            oReadyState = My.Component.PreTest.IsInEditMode(False)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Both the initial and the final table are checked, because Test reads the names of
            ' both.
            oReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_NameInitTable"), AcObjectType.acTable)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_NameEndTable"), AcObjectType.acTable)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'tâches à effectuer à la fin
            oReadyState = My.Component.PreTest.FinalTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch exApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exApp As WindowsApplicationException
            exApp = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré-test de la classe : " & _
            Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU1x8103_pretest_error
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' The caller's Result is replaced first. Only the init-table path and the success path set
        ' Score; the other outcomes set only Message on this new object.
        result = New Result()
        ' Stays Nothing unless a table with the end-table name is found.
        Dim oTableDef As TableDef = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Dim endFieldTable As List(Of Object())
        Try

            'vérifie si le début de la table "InitTable" a été créée
            For iTestTable As Integer = 0 To oCommon.tablesCount - 1
                ' Names are compared in lower case, so a difference in case alone still matches.
                ' If the init table still exists, the score is 0 and Test returns at once, even if
                ' the end table was matched at an earlier index. The loop covers indexes 0 to
                ' oCommon.tablesCount minus 1.
                If My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(iTestTable).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_NameInitTable").ToLower Then
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                'récuperer l'objet table "EndTable"
                If My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(iTestTable).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_NameEndTable").ToLower Then
                    ' If more than one index matches, the last match is kept.
                    oTableDef = My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(iTestTable)
                End If
            Next

            'vérifie si la table "EndTable" existe
            If oTableDef Is Nothing Then
                ' Without the end table, Test stops before any field or record check.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Récupérer les champs de la table EndTable
            endFieldTable = oCommon.getFields103(My.Component.Resources.AuResources.GetStringValue("Var_NameEndTable"), Tools.Common.paramField.nameAndSize, False)
            ' Fields are read with names and sizes, as in InitComplete, but the last argument is
            ' False there where it was True. For example, a size that differs from the captured
            ' value makes Equals103 return False.
            If Not Equals103(Me.initFieldTable, endFieldTable) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The end table must contain no records to pass.
            If oTableDef.RecordCount <> 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is the only path that gives full marks: init table gone, end table present,
            ' fields matching and no records.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch exApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exApp As WindowsApplicationException
            exApp = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase du test de la classe : " & _
            Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU1x8103_test_error
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exApp
        Finally
            ' The DAO table reference and the field list are cleared on every exit, including the
            ' early returns.
            oTableDef = Nothing
            endFieldTable = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Test returns Ok for every graded outcome; the grade itself is carried only by result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            ' tâches communes commençant toutes les UA2
            oReadyState = My.Component.TestComplete.CommonTasks()
            ' When CommonTasks is not Ok and reports None, the files in the working folder are
            ' closed before leaving. If that close fails, its state is returned instead; otherwise
            ' the CommonTasks state is returned. For example, None followed by a successful close
            ' returns None.
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oState As AssignedUnit.ReadyState
                    oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' restaure les données saisies par l'utilisateur à son retour dans le composant
            Call My.Component.TestComplete.RestoreParamDatabase(Me.oUserParameters)

            ' restauration des paramètres de base avant fermeture de la base
            Call My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)

            ' vérifie si d'autres fichiers Access sont ouvert en plus de celui de JALRALOR
            oReadyState = My.Component.TestComplete.CloseOtherFiles()
            ' Other open Access files are checked only after the working file has been closed. A
            ' non-Ok state returns before RestoreParamUser and the final close run.
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' restauration des paramètres de base avant fermeture de la base
            Call My.Component.TestComplete.RestoreParamUser(Me.oUserParameters)

            ' ferme tous les fichiers JALRALOR avant de terminer l'UA
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' User settings are restored before this last close of the working folder files; a
            ' failure here skips finalTasks.
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' effectue les tâches à la fin de l'UA
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch exApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exApp As WindowsApplicationException
            exApp = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
            Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU1x8103_testcomplete_error
            Trace.TraceError("Error : " & exApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base result is reached only after every closing and restoring step has succeeded.
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Vérifie que les 2 paramètres d'entrées sont égaux
    ''' </summary>
    ''' <param name="obj1">Premier paramètre</param>
    ''' <param name="obj2">Deuxième paramètre</param>
    ''' <returns>True si égaux, false sinon</returns>
    Public Function Equals103(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        ' Counts matching values across all rows together, not per row.
        Dim iCounter As Integer = 0
        TraceHelp.DebutTrace(Me.GetType.ToString, "Equals103")

        ' A Nothing argument or an argument of another type gives False. This covers an
        ' initFieldTable that was never filled.
        If obj1 Is Nothing OrElse TypeOf (obj1) IsNot List(Of Object()) Then Return False
        Dim list1 As List(Of Object()) = CType(obj1, List(Of Object()))
        If obj2 Is Nothing OrElse TypeOf (obj2) IsNot List(Of Object()) Then Return False
        Dim list2 As List(Of Object()) = CType(obj2, List(Of Object()))

        'vérifie si les tableaux possèdent le même nombre d'items
        If list1.Count <> list2.Count Then
            Return False
        End If

        ' Row i of the first list is compared only with row i of the second, so row order matters,
        ' while values inside a row may appear in any order.
        For iReadTable As Integer = 0 To list1.Count - 1
            For iReadField1 As Integer = 0 To list1(iReadTable).Length - 1
                'vérifie si le champ existe
                For iReadField2 As Integer = 0 To list2(iReadTable).Length - 1
                    ' Values are compared by their ToString text. Exit For stops at the first hit,
                    ' so each value in the first list counts at most once, although two of its
                    ' values may match the same value in the second list.
                    If list1(iReadTable)(iReadField1).ToString = list2(iReadTable)(iReadField2).ToString Then
                        iCounter += 1
                        Exit For
                    End If
                Next
            Next
        Next

        'vérifie si tous les champs de la table initTable sont retrouvés dans la table Start
        If iCounter <> 6 Then
            ' The total must be exactly 6. For example, 3 rows of 2 values that all match give 6
            ' and True; one changed size gives 5 and False. Two identical lists holding 8 values
            ' in total also give False.
            TraceHelp.FinTrace(Me.GetType.ToString, "Equals103", "False")
            Return False
        End If

        TraceHelp.FinTrace(Me.GetType.ToString, "Equals103", "True")
        Return True
    End Function

#End Region
End Class
