' Runs one Access exercise unit through the phases the base model calls in turn: PreInit prepares
' the host application and saves user settings, Init copies a source database into the working
' folder and opens the copy, InitComplete opens a form and records the starting table's fields,
' PreTest checks the database and both tables are usable, Test grades the user's work, and
' TestComplete restores settings and closes files. The phase methods other than Test return early
' with a checking helper's ReadyState when it is not Ok, and otherwise return the base class
' result. State passes between phases through the instance fields: userParameters is saved in
' PreInit and restored in TestComplete, and initFieldTable is filled in InitComplete and read in
' Test, so InitComplete must run before Test. In every phase a WindowsApplicationException is
' rethrown unchanged, and any other exception is wrapped in one that carries that phase's number
' from enuExceptionNumber.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports System.Runtime.InteropServices

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools


''' <summary>
''' Friend unit model whose overrides supply the Access-specific steps of each phase around the
''' shared helpers under My.Component.
''' </summary>
Friend Class AU1x6103
    Inherits AssignedUnitModel

#Region " Constructeurs "
    Public Sub New()
        MyBase.New()


    End Sub
#End Region ' Constructeurs 

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
#Region " Enchainement de méthodes "
    Get
        Return Nothing
    End Get
#End Region 'Enchainement de méthodes


    End Property

    ' Instance du conteneur de chemins de fichiers
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            ' Shadows the base property, so only code that holds this type sees the Access Paths
            ' type; a base-typed reference still reaches the base member. CType throws
            ' InvalidCastException if pioPaths holds a Paths object of another type.
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            ' Writes the same field the getter casts, so a value set here is also what base-class
            ' code finds in pioPaths.
            pioPaths = value

        End Set
    End Property

#End Region ' Propriétés

#Region " Méthodes publics "

#Region "module de pré-réservation"

    ''' <summary>
    ''' Order matters: nothing on disk or in the registry is touched until both the unit
    ''' initialisation and the application check report Ok, and user settings are saved before
    ''' CommonTasks so that TestComplete can restore the values from before any change.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
#Region " Enchainement de méthodes "

        ' Commencer la trace pour tracer le début et fin de la méthode en cours
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            ' Préinitialisation de l'unité
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' Any state other than Ok returns at once, before the working folder is emptied or any
            ' settings are saved.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

            ' Validation que l'application ouverte est correcte
            ReadyState = My.Component.PreInit.IsValidApplication()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

            ' Vide le dossier "working"
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            ' Sauvegarde les parametres utilisateurs de l'application
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Préparations communes
            My.Component.PreInit.CommonTasks()

            ' Sauvegarde les paramètres utilisateurs
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Tâches finales
            My.Component.PreInit.FinalTasks(userParameters)

        Catch wae As WindowsApplicationException
            ' Plain Throw keeps the original stack trace; the trace is closed first because the
            ' closing call after the Try block is never reached on this path.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with the original as inner exception and tagged with
            ' this phase's number, so callers only ever see WindowsApplicationException.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6103_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString())

            ' Affiche les valeurs de sortie
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newEx

        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every step succeeded; the base class decides the final ReadyState.
        Return MyBase.PreInit()
#End Region ' Enchainement de méthodes

    End Function

#End Region 'module pré-réservation

#Region "module d'initialisation"
    ''' <summary>
    ''' Copies one file from the source folder into the working folder and opens the copy as the
    ''' current database, so the user always works on a fresh copy and never on the source.
    ''' </summary>
    Public Overrides Function [Init]() As AssignedUnit.ReadyState
#Region " Enchainement de méthodes "

        ' Commencer la trace pour tracer le début et fin de la méthode en cours
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        ' Declared outside the Try so that the Finally block can release both, whether the method
        ' returns, succeeds or throws.
        Dim copyFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim foldersInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            ' Taches communes
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return ReadyState
            End If

            ' The source is Paths.SourceFilePath and the destination is the working folder that
            ' PreInit emptied.
            foldersInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()

            foldersInfos.SourceFolder = Me.Paths.SourceFilePath
            foldersInfos.DestinationFolder = Me.Paths.WorkingFolder

            ' Both file names come from the resource strings File_SourceName_1 and
            ' File_DestinationName_1, so the file names are set in resources and not in code.
            copyFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            foldersInfos.FileInfosList.Add(copyFileInfos)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos, False)

            ' Opens the path found under the same key as the copied file's destination name, so
            ' this must follow FileCopy; False asks Access for a non-exclusive open.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False, "")

            ' Taches finales
            My.Component.Init.FinalTasks()

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6103_Init_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newEx
        Finally
            copyFileInfos = Nothing
            foldersInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
#End Region ' Enchainement de méthodes
    End Function

    ''' <summary>
    ''' Shows the exercise form and takes the reference snapshot of the starting table that Test
    ''' compares against later.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
#Region " Enchainement de méthodes "

        ' Commencer la trace pour tracer le début et fin de la méthode en cours
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' Tâches communes
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return ReadyState
            End If

            'provoquer l'ouverture du formulaires
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            ' SelectObject with True selects the form in the database window first, and OpenForm
            ' then opens the same form named by Var_Form.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            ' Taken here, before the user can change anything, so initFieldTable keeps the
            ' starting table's field names and sizes; Test reads the answer table with the same
            ' paramField.nameAndSize so both lists hold the same kind of data.
            initFieldTable = common.getFields103(My.Component.Resources.AuResources.GetStringValue("Var_NameInitTable"), Tools.Common.paramField.nameAndSize, True)

            ' Tâches finales
            ReadyState = My.Component.InitComplete.FinalTasks()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return ReadyState
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6103_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())

            ' Affiche les valeurs de sortie
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
#End Region ' Enchainement de méthodes
    End Function
#End Region 'module d'initialisation

#Region "module de pré-test"
    ''' <summary>
    ''' Runs the checks in a fixed order and stops at the first one that does not report Ok: common
    ''' tasks, focus on the application, database opened, user not editing, then each of the two
    ''' tables in a valid mode.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
#Region " Enchainement de méthodes "

        ' Commencer la trace pour tracer le début et fin de la méthode en cours
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            ' Préparations communes
            Dim ReadyState As AssignedUnit.ReadyState
            ReadyState = My.Component.PreTest.CommonTasks()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' S'assure que le focus de l'application est sur la vue de l'animation pour ne pas selectionné un troisieme objet
            My.Component.ApplicationManager.Activate()


            ' Vérifie que la base de données est ouverte
            ReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            ' The database check uses the path found under the same key that Init used to open the
            ' copy.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' Vérifie que le user n'est pas en mode mise ajour
            ReadyState = My.Component.PreTest.IsInEditMode(False)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' Vérifie que la table est ouverte
            ReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_NameInitTable"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Both the starting table (Var_NameInitTable) and the answer table (Var_NameEndTable)
            ' are checked as acTable objects, one after the other.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' Vérifie que la tables réponse est ouverte
            ReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_NameEndTable"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' Tâches finales
            ReadyState = My.Component.PreTest.FinalTasks()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6103_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())

            ' Affiche les valeurs de sortie
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
#End Region ' Enchainement de méthodes
    End Function
#End Region 'module de pré-test

#Region "module de test"

    ''' <summary>
    ''' Grades the answer. Every graded outcome returns Ok; the grade itself goes back through
    ''' result, and only an exception signals a failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim fields As List(Of Object())
        Dim responseTable As Microsoft.Office.Interop.Access.Dao.TableDef

        responseTable = Nothing
        ' A new Result is assigned before anything else, so even an early return never hands back
        ' the caller's old result object.
        result = New AssignedUnit.Result()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            ' vérifie que la table d'initialisation n'existe plus et que la table de reponse existe
            For i As Integer = 0 To common.tablesCount() - 1
                ' Names are compared in lower case, so a table named like Var_NameInitTable but in
                ' different letter case still counts. If the starting table is still in the
                ' database, the score is 0 with message A and the method returns at once, before
                ' any later table in the loop is looked at.
                If CType(My.Component.ApplicationManager.Application.CurrentDb().TableDefs(i), Microsoft.Office.Interop.Access.Dao.TableDef).Name.ToLower() = My.Component.Resources.AuResources.GetStringValue("Var_NameInitTable").ToLower() Then
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' The loop keeps going after a match, so if two tables match the answer name, the
                ' one with the higher index is kept.
                If CType(My.Component.ApplicationManager.Application.CurrentDb().TableDefs(i), Microsoft.Office.Interop.Access.Dao.TableDef).Name.ToLower() = My.Component.Resources.AuResources.GetStringValue("Var_NameEndTable").ToLower() Then
                    responseTable = My.Component.ApplicationManager.Application.CurrentDb().TableDefs(i)
                End If
            Next

            ' Starting table gone but no answer table found: message B, and the score is not set
            ' here.
            If responseTable Is Nothing Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Example: if the user changed one field's size, that name and size pair is missing
            ' from this list and Equals103 returns False, which gives message C.
            fields = common.getFields103(My.Component.Resources.AuResources.GetStringValue("Var_NameEndTable"), Tools.Common.paramField.nameAndSize, False)

            ' Vérifie que les champs sont identiques à ceux de départ
            If Not Equals103(initFieldTable, fields) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie que la table ne contient pas de données
            If responseTable.RecordCount <> 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after all four checks pass, in the order A, B, C, D.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6103_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newEx

        Finally
            ' Runs on every exit, the early returns included.
            responseTable = Nothing
            fields = Nothing

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region 'module de test

#Region "module de post-test"

    ''' <summary>
    ''' Undoes what the earlier phases set up: database settings, then the working file, other open
    ''' files, user settings, and finally everything still open in the working folder.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'Enchainement de méthodes

        ' Commencer la trace pour tracer le début et fin de la méthode en cours
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            ' Tâches communes
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            ' A CommonTasks state of None is not treated like other failures: the working-folder
            ' files are still closed before the method returns. If that closing fails, its own
            ' state is returned in place of None.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Si  la methode CommonTasks retourne Problem, cette erreur n'est pas bloquante. (cf legende - lot 3 ). Par contre l'erreur sera bloquante pour une autre methode
                If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Fermeture de tous les fichiers existants dans le répertoire de travail contenant les fichiers de l'utilisateur avant toute modification de sa part
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)

                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If

                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                ' Every non-Ok state from CommonTasks ends here, so the later restore and close
                ' steps do not run.
                Return ReadyState

            End If

            ' Restaure les paramètres de la base
            My.Component.TestComplete.RestoreParamDatabase(Me.userParameters)

            ' Ferme le fichier courant s'il est ouvert
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            ' On ferme tous les fichiers de l'appli autres que celui de l'utilisateur (fichiers exemple)
            ReadyState = My.Component.TestComplete.CloseOtherFiles()
            ' Database settings are restored and the working file is closed before the other
            ' files, and user settings are restored only after those other files have closed.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Restaure les paramètres du user
            My.Component.TestComplete.RestoreParamUser(Me.userParameters)

            ' Fermeture de tous les fichiers existants dans le répertoire de travail contenant les fichiers de l'utilisateur avant toute modification de sa part
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' The working-folder close runs again here on the normal path, so that one step
            ' happens on both the None path and the success path.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Tâches finales
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6103_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            ' Affiche les valeurs de sortie
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region 'module de test

#End Region 'Méthodes publics


#Region " Fonctions "

    ''' <summary>
    ''' Counts matches row by row. For each element of l1(i), it scans l2(i) for any element with
    ''' the same ToString() text and counts at most one match for that element. Order within a row
    ''' does not matter: l1 row {"Nom", "50"} against l2 row {"50", "Nom"} adds 2. Each element
    ''' scans on its own, so {"50", "50"} against {"50", "X"} also adds 2. A Nothing element in
    ''' l1(i) throws NullReferenceException.
    ''' </summary>
    Public Function Equals103(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        Dim same As Integer = 0
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Equals103")

        ' A missing snapshot (Nothing, as when InitComplete never ran) or a value that is not a
        ' List(Of Object()) counts as not equal.
        If obj1 Is Nothing OrElse Not TypeOf obj1 Is List(Of Object()) Then
            Return False
        End If

        Dim l1 As List(Of Object()) = CType(obj1, List(Of Object()))

        If obj2 Is Nothing OrElse Not TypeOf obj2 Is List(Of Object()) Then
            Return False
        End If

        Dim l2 As List(Of Object()) = CType(obj2, List(Of Object()))

        ' Different row counts fail at once, before any element is compared.
        If l1.Count <> l2.Count Then
            Return False
        End If

        For i As Integer = 0 To l1.Count - 1
            For j As Integer = 0 To l1(i).Length - 1
                For y As Integer = 0 To l2(i).Length - 1
                    If l1(i)(j).ToString() = l2(i)(y).ToString() Then
                        same += 1
                        Exit For
                    End If
                Next
            Next

        Next

        ' The total must be exactly 6. Example: 3 rows of 2 elements, all found, gives 6 and True;
        ' 4 fully matching rows of 2 give 8 and False; 3 rows with one size changed give 5 and
        ' False.
        If same <> 6 Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Equals103", "False")
            Return False
        End If

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Equals103", "True")
        Return True
    End Function

#End Region 'Fonctions


#Region " Variables privées "
    ''' <summary>
    ''' Filled by PreInit when the user settings are saved, and read back by TestComplete to restore
    ''' them, so the same instance must live through all the phases.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Shared helper for this unit's table work: emptying the working folder, counting tables and
    ''' reading field lists.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Nothing until InitComplete runs; Test compares the answer table against it.
    ''' </summary>
    Private initFieldTable As List(Of Object())


#End Region ' Variables privées

#Region " Constantes privées "

    ''' <summary>
    ''' One number for each phase, set on the wrapped exception in that phase's catch block so that
    ''' a caller can tell which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6103_PreInit_Error = 44506828
        AU1x6103_Init_Error = 44506829
        AU1x6103_InitComplete_Error = 44506830
        AU1x6103_PreTest_Error = 44506831
        AU1x6103_Test_Error = 44506832
        AU1x6103_TestComplete_Error = 44506833
    End Enum
#End Region ' Constantes privées


End Class
