Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component

''' <summary>
''' AU 1x6401. Définition de  champ simple
''' </summary>
Friend Class AU1x6401
    Inherits AssignedUnitModel

#Region "Attributes"
    ''' <summary>
    ''' userParameters : in order to save or restore DB and user's applications
    ''' </summary>
    ''' <remarks>Should be used for the Pre end Post 
    ''' </remarks>
    Private userParameters As New Tools.UserParameters
#End Region

#Region "Implementations"
    ''' <summary>
    ''' Common methods which can be used all along the AU 
    ''' </summary>
    Private common As New Tools.Common

    ''' <summary>
    ''' Helpful methods to play with dialog boxes, launch html LearningCenter pages..
    ''' </summary>
    Private dialogbox As New Tools.DialogBox

    ''' <summary>
    ''' A list of fields of the initial table
    ''' </summary>
    Private initFieldTable As New MyListOfString
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' List of exception numbers
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase, consecutive from 44507062 to 44507067. Each wrapped exception
        ''' is tagged with the number of the phase that failed, so keep them distinct.
        ''' </summary>
        AU1x6401_PreInit_Error = 44507062
        AU1x6401_Init_Error = 44507063
        AU1x6401_InitComplete_Error = 44507064
        AU1x6401_PreTest_Error = 44507065
        AU1x6401_Test_Error = 44507066
        AU1x6401_TestComplete_Error = 44507067
    End Enum

#End Region

    '---------------------------------------------------------------------------------------
    ' Procedure : GUID
    ' Purpose   : Return identifier of AssignedUnit
    '---------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' This Shadows the base Paths with this component's Paths type. DirectCast throws
    ''' InvalidCastException if pioPaths holds another type. Code holding the object as the base
    ''' type sees the base property, not this one.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return DirectCast(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#Region "Phase methods"
    ''' <summary>
    ''' Verifies some conditions
    ''' Saves some user's parameters, 
    ''' Empties the working folder
    ''' </summary>
    ''' <returns>Result of the method, True or False, depending on the fact that the method ran accordingly to expectations or not</returns>
    ''' <remarks>
    ''' None
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Any non-Ready state from the shared initialisation or the application check is
            ' returned as is. The folder, registry and user settings below are then left
            ' untouched.
            Dim myReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            myReadyState = My.Component.PreInit.IsValidApplication()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If
            ' The working folder is emptied in PreInit so that Init copies the sample database
            ' into a folder holding no files from an earlier run.
            common.emptyTheFolder(Paths.WorkingFolder)
            ' userParameters is an instance field filled here and read back in TestComplete.
            ' Both phases must therefore run on the same AU1x6401 instance, or the restore
            ' works from an empty object.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)
        Catch exp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch sysExp As Exception
            ' The wrapped exception keeps the original as its inner exception and takes the
            ' PreInit number from enuExceptionNumber.
            Dim preInitExp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), sysExp)
            preInitExp.ErrorNumber = enuExceptionNumber.AU1x6401_PreInit_Error
            Trace.TraceError("Error : " & preInitExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw preInitExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reaching this line means every step of this class succeeded, and the final state
        ' then comes from the base class.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Common script initialization
    ''' Copies the file in the working folder
    ''' Opens the working database on the user's screen
    ''' </summary>
    ''' <returns>Result of the method, True or False, depending on the fact that the method ran accordingly to expectations or not</returns>
    ''' <remarks>
    ''' None
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim myFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim myFolderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Try
            Dim myReadyState As AssignedUnit.ReadyState
            ' On a non-Ready state the copy and the opening of the database are skipped.
            myReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return myReadyState
            End If
            myFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            myFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Me.Paths.WorkingFolder
            ' "File_DestinationName_1" is both the resource name of the copied file and the
            ' key later used with Paths.Item. Init, PreTest and TestComplete must use the same
            ' key.
            myFileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfos)
            ' The copy is described by a FolderInfos holding a single FileInfos pair, from
            ' SourceFilePath to WorkingFolder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos, False)
            ' The learner works on the copy in the working folder, never on the source file.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

            My.Component.Init.FinalTasks()
        Catch exp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch sysExp As Exception
            Dim windowsAppExp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), sysExp)
            windowsAppExp.ErrorNumber = enuExceptionNumber.AU1x6401_Init_Error
            Trace.TraceError("Error : " & windowsAppExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw windowsAppExp

        Finally
            myFileInfos = Nothing
            myFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Selects the form of the database and opens it in design view
    ''' Reads the fields of the main table
    ''' </summary>
    ''' <returns>Result of the method, True or False, depending on the fact that the method ran accordingly to expectations or not</returns>
    ''' <remarks>
    ''' None
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim myReadyState As AssignedUnit.ReadyState
            myReadyState = My.Component.InitComplete.CommonTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If
            ' The form is selected in the database window before being opened in design view.
            ' PreTest later checks that the form is open, active and still in a valid mode.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acDesign)
            ' This is the baseline list of field names for Var_Table, read right after the
            ' form opens in design view and before the learner acts. PreTest's FieldTableOK
            ' compares the table against it. If InitComplete returns early before this line,
            ' the list stays empty.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' FinalTasks can still refuse after the form has been opened and the baseline
            ' read.
            myReadyState = My.Component.InitComplete.FinalTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If
        Catch exp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch sysExp As Exception
            Dim windowsAppExp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), sysExp)
            windowsAppExp.ErrorNumber = enuExceptionNumber.AU1x6401_InitComplete_Error
            Trace.TraceError("Error : " & windowsAppExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw windowsAppExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Does some checks on database parameters
    ''' Checks some labels
    ''' Checks that the working database is opened, and his table
    ''' Makes sure that the user has not changed the form view
    ''' </summary>
    ''' <returns>Result of the method, True or False, depending on the fact that the method ran accordingly to expectations or not</returns>
    ''' <remarks>
    ''' None
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim myReadyState As AssignedUnit.ReadyState

            myReadyState = My.Component.PreTest.CommonTasks()
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' Access is brought to the front before the state checks below run against it.
            My.Component.ApplicationManager.Activate()

            ' Each check below returns at the first non-Ready state. They run in this order:
            ' database open, table and form exist, form opened and active, edit mode, then
            ' form and table views.
            myReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'INFOS Test si on est bien en mode création
            myReadyState = My.Component.PreTest.IsInEditMode(False)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'INFOS test si on est bien en mode table
            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'CONSULTANT text du label doit =  "" vide 
            myReadyState = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'CONSULTANT le nombre de champs de la table doit rester le même
            myReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.FinalTasks()
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

        Catch exp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch sysExp As Exception
            Dim windowsAppExp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), sysExp)
            windowsAppExp.ErrorNumber = enuExceptionNumber.AU1x6401_PreTest_Error
            Trace.TraceError("Error : " & windowsAppExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw windowsAppExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Check if the User giving 100% answer
    ''' </summary>
    ''' <param name="result">AssignedUnit Result object containing Score and or Response message.</param>
    ''' <returns>Result of the method, True or False, depending on the fact that the method ran accordingly to expectations or not</returns>
    ''' <remarks>
    ''' None
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim myForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim myMyForm As New MyForm
        ' A fresh Result replaces whatever the caller passed in, so no score or message from
        ' an earlier attempt can carry over.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The form is looked up in the Forms collection, which holds only open forms, so
            ' this relies on PreTest having confirmed the form is open.
            myForm = My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            'CONSULTANT on vérifie la présence d'une zone de texte portant le nom attendu
            If Not myMyForm.FindControlNameType(myForm, My.Component.Resources.AuResources.GetStringValue("Var_FieldName"), Microsoft.Office.Interop.Access.AcControlType.acTextBox) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer still returns Ready. The outcome is carried only by the
                ' message, and Score is not assigned on this path.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'CONSULTANT on vérifie le nom du champ attaché à la zone de texte
            If DirectCast(myForm.Controls(My.Component.Resources.AuResources.GetStringValue("Var_FieldName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_FieldName").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' 100 is set only when both checks pass. Every failing path leaves Score
            ' unassigned, so there is no partial score.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch exp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch sysExp As Exception
            Dim windowsAppExp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), sysExp)
            windowsAppExp.ErrorNumber = enuExceptionNumber.AU1x6401_Test_Error
            Trace.TraceError("Error : " & windowsAppExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw windowsAppExp
        Finally
            myForm = Nothing
            myMyForm = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores some user's parameters
    ''' Closes the working database
    ''' Restores the default application used by Access
    ''' </summary>
    ''' <returns>Result of the method, True or False, depending on the fact that the method ran accordingly to expectations or not</returns>
    ''' <remarks>
    ''' None
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim myReadyState As AssignedUnit.ReadyState
            myReadyState = My.Component.TestComplete.CommonTasks() ' Exiting forms, or dialog boxes
            ' NotReady from the common tasks is recovered by force-closing the files in the
            ' working folder and then carrying on. Ready carries on. Any other state aborts
            ' TestComplete before anything is restored.
            Select Case myReadyState.ReadyState
                Case AssignedUnit.ReadyState.EnuReadyState.None
                    myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return myReadyState
                    End If
                Case AssignedUnit.ReadyState.EnuReadyState.Ok
                Case Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return myReadyState
            End Select

            ' Database parameters are restored while the working file is still open, and
            ' closing it comes after. Keep this order.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' Any other files still open must close cleanly before the user's parameters are
            ' put back.
            myReadyState = My.Component.TestComplete.CloseOtherFiles()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' The working folder is closed a second time after the user settings are restored,
            ' and only then cleaned by finalTasks. A non-Ready state stops here and skips
            ' finalTasks.
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch exp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch sysExp As Exception
            Dim windowsAppExp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), sysExp)
            windowsAppExp.ErrorNumber = enuExceptionNumber.AU1x6401_TestComplete_Error
            Trace.TraceError("Error : " & windowsAppExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw windowsAppExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

End Class
