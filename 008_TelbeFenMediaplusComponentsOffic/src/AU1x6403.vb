' Runs one Access exercise through its lifecycle phases. PreInit empties the working folder and
' saves registry and user settings. Init copies a source database into that folder and opens the
' copy. InitComplete opens a form in design view and records the table's field names. PreTest
' checks a chain of conditions on the database, form and table, and TestComplete restores the
' saved settings, closes files and empties the folder. The userParams field carries saved settings
' from PreInit to TestComplete, and initFieldTable carries the field list from InitComplete to
' PreTest, so the phases must run in that order on the same instance.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

''' <summary>
''' Every phase follows one pattern: it traces entry and exit, returns the first non-Ok ReadyState
''' it meets, and calls the matching base member only when all of its own steps succeed, so on
''' success the base result is what the caller sees.
''' </summary>
Friend Class AU1x6403
    Inherits AssignedUnitModel

#Region "Enumerations"
    ''' <summary>
    ''' One error number per phase, listed in the order the phases run. Each is set on the wrapped
    ''' exception's ErrorNumber so the caller can tell which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6403_PreInit_Error = &H2A71FC2
        AU1x6403_Init_Error = &H2A71FC3
        AU1x6403_InitComplete_Error = &H2A71FC4
        AU1x6403_PreTest_Error = &H2A71FC5
        AU1x6403_Test_Error = &H2A71FC6
        AU1x6403_TestComplete_Error = &H2A71FC7
    End Enum
#End Region

#Region "Variables membres"
    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser and read back in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser. It must stay the same instance between those
    ''' phases, or the restore has nothing to work from.
    ''' </summary>
    Dim userParams As New Tools.UserParameters
    Dim commonTools As New Tools.Common
    Dim dialogBoxTools As New Tools.DialogBox
    ''' <summary>
    ''' Replaced in InitComplete and compared in PreTest. If PreTest runs without InitComplete
    ''' having run first, it compares against the empty list created here.
    ''' </summary>
    Dim initFieldTable As New Tools.MyListOfString
#End Region

#Region "Methodes AssignedUnitModel"
    ''' <summary>
    ''' Returning Nothing from a Structure-typed property gives the type's default value, not a null
    ''' reference.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Wraps the inherited pioPaths. Every phase reads WorkingFolder, SourceFilePath or Item(key)
    ''' through it, so it must be set before PreInit runs.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Resource and application checks come first so that a non-Ok result returns before anything
    ''' is deleted or saved. For example, if initAU is not Ok, the working folder is left as it was
    ''' and no settings are recorded.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Dim state As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            state = My.Component.PreInit.initAU(Resources)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' Runs only after initAU succeeded, so it can rely on the loaded resources.
            state = My.Component.PreInit.IsValidApplication()
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If
            ' Nettoyage du repertoire de travail
            '
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            ' First task : sauvegarder les parametres Registry modifies par l'AU.
            '
            My.Component.PreInit.SaveRegistryValues(userParams)

            ' Second task :
            My.Component.PreInit.CommonTasks()

            ' Third task : sauvegarder les parametres de la personne dans des machines communes.
            '
            My.Component.PreInit.SaveParamUser(userParams)

            ' Fourth task.
            My.Component.PreInit.FinalTasks(userParams)

        Catch ExceptionAU As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged with Throw, which keeps its
            ' stack and its own ErrorNumber. Only other exception types are wrapped by the next
            ' handler.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' The original exception becomes the inner exception, so the real cause stays visible
            ' in the traced ToString output.
            Dim ExceptionAU As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ExceptionAU.ErrorNumber = enuExceptionNumber.AU1x6403_PreInit_Error
            Trace.TraceError("Error : " & ExceptionAU.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ExceptionAU
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every PreInit step completed without an early return.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' The copy must finish before OpenCurrentDatabase, because the database is opened through the
    ''' same File_DestinationName_1 key used to name the copied file. A non-Ok result from
    ''' CommonTasks returns before any file is copied.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim state As ReadyState
        Dim myFileInfos As FileInfos
        Dim myFolderInfos As FolderInfos

        Try
            ' S'assurer que l'application Access est chargee 
            state = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            ' Copie des fichiers necessaires dans le working dir.
            myFolderInfos = New FolderInfos
            ' The source and destination folders come from Paths, so the copy lands in the folder
            ' that PreInit emptied and TestComplete empties again.
            myFolderInfos.SourceFolder = Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Paths.WorkingFolder

            ' Pairs the resource file name to copy with the name it gets in the working folder.
            ' Only one pair is added, so only one file is copied.
            myFileInfos = New FileInfos( _
                My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1") _
            )
            myFolderInfos.FileInfosList.Add(myFileInfos)
            '
            ' Faire la copie
            '
            FileSystem.FileCopy(myFolderInfos, False)

            ' The same key is used again by PreTest IsDatabaseOpened and TestComplete
            ' CloseWorkingFile, so all three refer to the one file opened here.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))
            ' Common tasks for metrics send.
            My.Component.Init.FinalTasks()

        Catch ExceptionAU As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim ExceptionAU As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ExceptionAU.ErrorNumber = enuExceptionNumber.AU1x6403_Init_Error
            Trace.TraceError("Error : " & ExceptionAU.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ExceptionAU

        Finally
            ' Runs on every exit, including the early Return and both rethrows, so the locals are
            ' always cleared.
            myFileInfos = Nothing
            myFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' The form is selected and opened before the field list is read, and FinalTasks runs last. A
    ''' non-Ok result from either CommonTasks or FinalTasks skips the base call.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim state As ReadyState

        Try
            state = My.Component.InitComplete.CommonTasks()
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            ' Open the form
            '
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            ' Opened in design view. PreTest later checks this form with isObjectOpened,
            ' isObjectActivated and IsValidMode, so a form left closed here makes those checks
            ' fail.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), View:=AcFormView.acDesign)

            ' Il faut récupérer la liste des champs de la table à ce niveau car la table sera fermée dans PreTest
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            state = My.Component.InitComplete.FinalTasks()
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch ExceptionAU As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim ExceptionAU As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ExceptionAU.ErrorNumber = enuExceptionNumber.AU1x6403_InitComplete_Error
            Trace.TraceError("Error : " & ExceptionAU.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ExceptionAU
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' The checks run in dependency order and stop at the first non-Ok state. The database must be
    ''' open before objects are looked up, and the form must exist before its open, active and mode
    ''' states are tested. Activate gives Access the focus before any of this.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim state As ReadyState

        Try
            state = My.Component.PreTest.CommonTasks()
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Mettre automatiquement le focus sur la base de donnees.
            '
            My.Component.ApplicationManager.Activate()

            ' Database must be opened
            state = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'The table must exist
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'The form must exist
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'The form must be opened
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'The form must be activated
            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Vérification que la table n'est pas ouverte en mode édition
            state = My.Component.PreTest.IsInEditMode(False)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Vérification du mode du formulaire lors du début du test
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'La table doit être en mode table lors du début du test
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            
            ' Runs only after the form has passed the existence, open, active and mode checks, and
            ' the table the existence and mode checks.
            state = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), _
                                                        My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' controle sur le nombre de champs de la table identique au nombre de champs à la sortie du paramétrage
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' FinalTasks runs only when every check above passed. Its non-Ok result is returned
            ' like the others.
            state = My.Component.PreTest.FinalTasks()
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ExceptionAU As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim ExceptionAU As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ExceptionAU.ErrorNumber = enuExceptionNumber.AU1x6403_PreTest_Error
            Trace.TraceError("Error : " & ExceptionAU.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ExceptionAU
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Undoes the work of earlier phases in a fixed order: database registry settings, the working
    ''' database, other open files, user settings, files in the working folder, and finally the
    ''' folder contents. An early non-Ok return skips every later restore step.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim state As ReadyState

        Try
            state = My.Component.TestComplete.CommonTasks()
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, files in the working folder are still closed
                ' before returning. If that close fails, its state is returned instead. For
                ' example, None plus a successful close returns the None state, while None plus a
                ' failed close returns closeState.
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If Not closeState.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Restaurer les parametres Registry de la database dans l'etat d'entree.
            '
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            ' Fermer la base de donnee.
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' Fermer toutes les autres fichiers (Excel, Word, etc..)
            '
            state = My.Component.TestComplete.CloseOtherFiles()
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Restaurer les valeurs des paramètres utilisateur modifiées
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' close all files in the working folder
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Code execute apres le test du livre/revue.
            ' effacer tous les fichiers dans le repertoire de travail.
            '
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ExceptionAU As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim ExceptionAU As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ExceptionAU.ErrorNumber = enuExceptionNumber.AU1x6403_TestComplete_Error
            Trace.TraceError("Error : " & ExceptionAU.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ExceptionAU
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when all restore and close steps succeeded. Otherwise the state that failed
        ' was returned above.
        Return MyBase.TestComplete()

    End Function
#End Region


End Class
