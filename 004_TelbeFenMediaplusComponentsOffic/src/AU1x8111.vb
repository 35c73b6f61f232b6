' Runs one Access exercise through its lifecycle phases, PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, and grades how the user sorted and displayed a table. PreInit clears the
' working folder and saves user settings, and Init copies the exercise database into that folder
' and opens it. InitComplete opens the table and records its field names and record count in
' instance fields. PreTest then checks the workspace against those recorded values, and Test
' grades the sort, while TestComplete restores the saved settings and closes the files. Each phase
' stops at the first step whose ReadyState is not Ok and returns it, rethrows
' WindowsApplicationException unchanged, and wraps any other exception with an error number for
' that phase.
Imports System.IO
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports System.Reflection
Imports Microsoft.Office.Interop.Access

Friend Class AU1x8111
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read back in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser, so this same instance must last from the first
    ''' phase to the last.
    ''' </summary>
    Private userParameters As New UserParameters
    Private common As New Tools.Common
    Private dialogbox As New DialogBox
    ''' <summary>
    ''' Field names of the exercise table, taken in InitComplete. PreTest compares the live table
    ''' against this list, and DateEmpty reads the date column as entry 7, so the list must hold at
    ''' least eight names once InitComplete has run. It is empty before then.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' Record count of the exercise table, taken in InitComplete and checked again in PreTest
    ''' through CountRecord. It stays 0 if InitComplete has not run.
    ''' </summary>
    Private countRecord As Integer = 0

    'Dictionnaire contenant l'ensemble des erreurs pouvant survenir aux cours du développement
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each catch block puts one of these values into ErrorNumber on the wrapper exception it
        ''' builds, so a logged error shows which phase or helper failed.
        ''' </summary>
        AU1x8111_preinit_error = &H4739B58
        AU1x8111_init_error = &H4739B59
        AU1x8111_initcomplete_error = &H4739B5A
        AU1x8111_pretest_error = &H4739B5B
        AU1x8111_test_error = &H4739B5C
        AU1x8111_testcomplete_error = &H4739B5D
        AU1x8111_DateEmpty = &H2A71F04
    End Enum

    'Identifiant unique qui ne peut être modifié 
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base field pioPaths. DirectCast throws InvalidCastException if the base
    ''' holds another kind of paths object. Callers use its folder properties and also index it by
    ''' resource key, such as "File_DestinationName_1", to get a full file path.
    ''' </summary>
    Protected Property Paths() As Access.Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Access.Component.Paths)
        End Get
        Set(ByVal value As Access.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


    Public Overrides Function PreInit() As AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Resources must be loaded by initAU before the application check and the settings
            ' steps below, which read from it.
            Dim State As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return State
            End If

            State = My.Component.PreInit.IsValidApplication()
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return State
            End If

            ' Empties the working folder so that the copy made later in Init starts from an empty
            ' folder and no file from an earlier session is left there.
            common.emptyTheFolder(Paths.WorkingFolder)

            ' The settings saved here are the ones TestComplete puts back, so these calls must
            ' come before the user starts changing the database.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x8111_preinit_error)
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when every step above has completed.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Cette fonction est exécutée juste avant la création du document final. Elle mémorise les réglages utilisateur et 
    ''' copie le fichier dans le répertoire de travail. </summary>
    ''' <returns>AssignedUnit.ReadyState.OkState : si le fichier a bien été copié.
    ''' AssignedUnit.ReadyState.Error : ne doit pas arriver .</returns>
    ''' <remarks>Pendant la phase d'initialisation ne pas hésiter à utiliser mon_objet.ApplicationCOM.DoCmd en lieu et place de 
    ''' ApplicationCOM.DoCmd car cet objet n'est pas thread safe.</remarks>

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear it on every path.
        Dim file As Client.Plugin.Base.Component.FileInfos
        Try
            Dim State As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return State
            End If

            ' Copies one file, whose source and destination names come from resource keys, from
            ' the source folder into the working folder.
            Dim folder As New Client.Plugin.Base.Component.FolderInfos()
            folder.SourceFolder = Paths.SourceFilePath
            folder.DestinationFolder = Paths.WorkingFolder
            file = New Client.Plugin.Base.Component.FileInfos(
                  My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                  My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folder.FileInfosList.Add(file)

            Client.Plugin.Base.Component.FileSystem.FileCopy(folder, False)

            ' Opens the copy by the path keyed "File_DestinationName_1", the same key used above
            ' as the destination name, so the copy must be done first. False opens the database
            ' without exclusive access.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x8111_init_error)
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae

        Finally
            file = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            Dim State As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks

            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return State
            End If

            ' Selects the table in the navigation pane and then opens it in datasheet view with
            ' editing allowed, so the user can start working on it directly.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcView.acViewNormal, AcOpenDataMode.acEdit)

            ' Records the field names while the table is still unchanged. PreTest's FieldTableOK
            ' and DateEmpty depend on this list.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), common.paramField.name, True)
            ' Record count from the table definition, taken at the same moment as the field list.
            ' PreTest's CountRecord compares the live table against it.
            countRecord = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount

            State = My.Component.InitComplete.FinalTasks
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return State
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x8111_initcomplete_error)
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' The checks below run in order, each one relying on the one before it: the window is
            ' active, the database is open, the table exists and is open and active, the
            ' application is not in edit mode, the view is a datasheet, and the fields, record
            ' count and dates are unchanged. The first state that is not Ok is returned.
            Dim state As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state

            End If

            'Active la fenêtre 
            My.Component.ApplicationManager.Activate()

            ' Vérifie que la base est ouverte suivant un nom de fichier 

            state = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '' Vérifie si l'objet "Table" existe
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Vérifie si l'objet "Table" est ouvert 
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Vérifie si objet "Table" activé
            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Vérifie si l'application est en mode édition 
            state = My.Component.PreTest.IsInEditMode(False)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Vérifie si l'objet "Table" est dans un mode valide
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle si vue feuille de données OK 
            state = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcCurrentView.acCurViewDatasheet)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle si field table ok 
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the current fields of the table with the list saved in InitComplete.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle si record table ok
            state = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), countRecord)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle si Champ Date est vide
            state = DateEmpty()
            ' DateEmpty returns ShowDialogAndStartAgain with a warning message when any record has
            ' no date. That state is passed up unchanged.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Runs only after every check has passed.
            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x8111_pretest_error)
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Vérifie les champs de données dans la base. En cas d'erreur le test est mis en échec. </summary>
    ''' <param name="result">Fournir un objet de ce type, même si la validation échoue c'est sur cet objet que sera appelée la fonction 
    ''' Test dans la partie Corriger.</param>
    ''' <returns>AssignedUnit.ReadyState.OkState : en cas de succès. Notez que vous devez préparer les messages en fonction de result, ils 
    ''' seront affichés tels quels en haut et à gauche de votre exercice.
    ''' AssignedUnit.ReadyState.Error : en cas d'erreur, notez que le message utilisateur affiché à la suite de cet état doit être dans la
    ''' ressource UserErrorMessage et porter un numéro décrit dans l'enuHtmlAu du module AU_MessageId. Le MessageId HtmlGenericError 
    ''' catalogue l'erreur comme une erreur générique.</returns>
    ''' <remarks>La fonction testComplete est exécutée automatiquement à la suite d'un succès.
    ''' Cette fonction n'entraîne pas automatiquement la sauvegarde des fichiers ouverts au cours de la session (sauf le fichier 
    ''' avec lequel nous avons travaillé) par conséquent la fonction Test doit le faire explicitement. Pour sauvegarder vous pouvez soit
    ''' utiliser FileSystem.FileCopy ou TestComplete() (mémorise le document et les réglages de paramètres utilisateur et de 
    ''' l'application) mais cette deuxième méthode déclenche un reboot au redémarrage.
    ''' ATTENTION : si vous sauvegardez votre fichier elle s'accompagnera du déclenchement de l'exécution de testComplete().</remarks>


    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim OrderByField As String = String.Empty
        ' Replaces whatever object the caller passed in. Score is set only on the success path
        ' below, so each wrong answer returns with just a message.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Builds the sort expression the user is expected to apply. For example, with
            ' Var_Table "T" and Var_FieldDate "D", it is "[T].[D] DESC".
            OrderByField = "[" + My.Component.Resources.AuResources.GetStringValue("Var_Table") + "].[" + My.Component.Resources.AuResources.GetStringValue("Var_FieldDate") + _
                           "] DESC"

            ' First check: the date column must be visible. The control is cast to _Textbox to
            ' read ColumnHidden. If the control is of another type, the cast fails and the error
            ' is wrapped as a test error. A wrong answer still returns Ok, because it is reported
            ' through result.Message and not as an error.
            If DirectCast(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls(My.Component.Resources.AuResources.GetStringValue("Var_FieldDate")), Microsoft.Office.Interop.Access._Textbox).ColumnHidden Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Returns -1 when the expected expression is missing altogether. For example, an empty
            ' OrderBy, or "[T].[D]" sorted ascending, leads to the Html_Response_SRF message.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.OrderBy.IndexOf(OrderByField) = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the expected expression is present but OrderBy holds more than it.
            ' For example, "[T].[X], [T].[D] DESC" leads to the Html_Response_C message.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.OrderBy <> OrderByField Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score only after the column is visible and the sort matches exactly.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x8111_test_error)
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' When CommonTasks returns None, the files in the working folder are closed first, and
            ' a failure there is returned in place of the state. Any other state that is not Ok is
            ' returned straight away.
            Dim state As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' The order matters: database settings are restored while the working file is still
            ' open, then that file is closed, then other files, then user settings, and last every
            ' file in the working folder.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            state = My.Component.TestComplete.CloseOtherFiles
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Final cleanup of the working folder, done only after every file in it has been
            ' closed.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x8111_testcomplete_error)
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Scans the exercise table through a DAO table-type recordset and stops at the first record
    ''' whose date field is null. The field name is entry 7 of the list saved in InitComplete.
    ''' </summary>
    Private Function DateEmpty() As AssignedUnit.ReadyState
        Dim messageParameter As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim Empty As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "DateEmpty")
        Try
            rs = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"),
                                                                                          Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)

            ' On an empty table MoveFirst raises a DAO error, which is wrapped below with the
            ' DateEmpty number. The loop runs RecordCount times, and the last MoveNext only moves
            ' past the end.
            rs.MoveFirst()
            For J = 0 To rs.RecordCount - 1
                ' Example: with three records, where the second has no date, J=0 is not null and
                ' moves on, then J=1 finds the null, sets Empty and leaves the loop. The third
                ' record is never read.
                If IsDBNull(rs.Fields(initFieldTable(7)).Value) Then
                    Empty = True
                    Exit For
                End If
                rs.MoveNext()
            Next

            ' The warning is returned as ShowDialogAndStartAgain with an OK button, so that
            ' PreTest stops and passes the message up.
            If Empty Then
                messageParameter.Message = My.Component.Resources.AuResources.GetStringValue("General_Message_D")
                messageParameter.Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                messageParameter.Buttons = MessageBoxButtons.OK
                messageParameter.Icon = MessageBoxIcon.Warning
                TraceHelp.FinTrace(Me.GetType.ToString, "DateEmpty", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageParameter)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "DateEmpty", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "DateEmpty")
            Throw

        Catch ex As System.Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la fonction DateEmpty du point 111", ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU1x8111_DateEmpty)
            Trace.TraceError("Error : " + wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "DateEmpty")
            Throw wae
        Finally
            ' Runs on every exit path, including both early returns, so the recordset is closed
            ' before the state goes back to PreTest.
            If rs IsNot Nothing Then rs.Close()
            rs = Nothing
        End Try

    End Function


End Class
