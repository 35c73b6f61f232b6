' Runs one Access exercise through the six phases of an assigned unit, each returning a ReadyState
' to the caller. PreInit empties the working folder and stores the user's registry and Access
' settings in userParameters. Init copies the exercise database into that folder and opens the
' copy, and InitComplete opens the form in design view and records the table's field names in
' initFieldTable. PreTest then checks the database state step by step, Test scores where the combo
' box sits relative to the label on the form, and TestComplete restores the saved settings from
' userParameters and closes the files. In every phase the first non-Ok ReadyState is returned at
' once, a WindowsApplicationException is rethrown as is, and any other exception is wrapped with
' that phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Interop.Access

Friend Class AU1x6410
    Inherits AssignedUnitModel

#Region "Enumeration des exceptions des unités attribuées"

    ''' <summary>
    ''' Error numbers, one per phase. Each phase's generic catch block copies its own member into
    ''' ErrorNumber on the wrapping WindowsApplicationException, so a logged error shows which phase
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6410_PreInit_Error = 44507117
        AU1x6410_Init_Error = 44507118
        AU1x6410_InitComplete_Error = 44507119
        AU1x6410_PreTest_Error = 44507120
        AU1x6410_Test_Error = 44507121
        AU1x6410_TestComplete_Error = 44507122
    End Enum
#End Region

#Region "Variables Privees "
    ''' <summary>
    ''' Shared across phases: PreInit fills it through SaveRegistryValues, SaveParamUser and
    ''' FinalTasks, and TestComplete hands the same instance to RestoreParamDatabase and
    ''' RestoreParamUser. Replacing it between those phases would make the restore use values that
    ''' were never saved.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Helper used to empty the working folder in PreInit and to read the table's field names in
    ''' InitComplete.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New DialogBox
    ''' <summary>
    ''' Holds the field names captured in InitComplete and checked in PreTest. Until InitComplete
    ''' runs it is the empty list created here.
    ''' </summary>
    Private initFieldTable As New MyListOfString
#End Region

#Region "Proprietes surchargees"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim myGuid As System.Guid
            Return myGuid
        End Get
    End Property
#End Region

#Region "Proprietes"
    ''' <summary>
    ''' Exposes the base field pioPaths as the Access-specific Paths type. CType throws an
    ''' InvalidCastException if pioPaths holds some other type; the setter stores the value without
    ''' any check.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Evènements surchargés"

    ''' <summary>
    ''' Steps run in a fixed order: resources, application check, folder cleanup, saving settings,
    ''' common tasks, saving user parameters, final tasks. Only if both checks return Ok does
    ''' control reach the base implementation, whose ReadyState becomes the result.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' Initialisation des ressources de l'unité attribuée
            Dim myReturn As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Resource setup comes first, so a non-Ok state returns before any file or setting is
            ' touched.
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreInit.initAU(Resources)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myReturn
            End If

            ' Vérification que le bon logiciel iOffice est sélectionné.
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreInit.IsValidApplication
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myReturn
            End If

            'Supprime tous les fichiers du dossier "Fichiers de travail"
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Saves settings into userParameters before CommonTasks runs, so the values recorded
            ' are the ones in place before this phase changes anything.
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreInit.SaveRegistryValues(userParameters)

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreInit.CommonTasks()

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreInit.SaveParamUser(userParameters)

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreInit.FinalTasks(userParameters)

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so that the error number it
            ' already carries is kept. Only the trace is closed here.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw
        Catch exc As System.Exception

            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' with this phase's message and number. It is written to Trace.TraceError before being
            ' thrown.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), exc)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x6410_PreInit_Error)
            System.Diagnostics.Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when both ReadyState checks returned Ok and no exception was raised.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear them on every exit path,
        ' including the early return.
        Dim fileInfos As FileInfos = Nothing
        Dim sourceFolder As FolderInfos = Nothing
        Try
            ' Initialisation des ressources de l'unité attribuée
            Dim myReturn As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Common tasks use the shared AuResources. A non-Ok state returns before any file is
            ' copied.
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Init.CommonTasks(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return myReturn
            End If

            'copie des fichiers dans le dossier "Fichiers de travail"
            sourceFolder = New FolderInfos()
            ' The source file named by resource key File_SourceName_1 is copied from
            ' SourceFilePath into WorkingFolder under the name given by File_DestinationName_1.
            sourceFolder.SourceFolder = Me.Paths.SourceFilePath
            sourceFolder.DestinationFolder = Me.Paths.WorkingFolder
            fileInfos = New FileInfos(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            sourceFolder.FileInfosList.Add(fileInfos)
            ' The copy must finish before OpenCurrentDatabase, because the database is opened from
            ' Paths.Item("File_DestinationName_1"). That is the working copy, not the source file.
            FileSystem.FileCopy(sourceFolder, False)

            'Activation de la database
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Init.FinalTasks()
        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch exc As System.Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), exc)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x6410_Init_Error)
            System.Diagnostics.Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw newEx
        Finally
            ' Runs after success, early return and exception alike, dropping the local references.
            fileInfos = Nothing
            sourceFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the open database for testing and records the table's starting fields, which
    ''' PreTest later relies on.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim myReturn As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.InitComplete.CommonTasks
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return myReturn
            End If

            'Enregistrement du contenu du table cible "cible" dans un objet "initFieldTable"
            'et fermeture de la table.
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            ' Opens the form in design view. Test later looks the form up in the open Forms
            ' collection, so it must still be open then.
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.DoCmd.OpenForm(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcFormView.acDesign)
            ' Takes the field names of the table named by Var_Table as the baseline that
            ' FieldTableOK compares against in PreTest. The assignment replaces the list kept in
            ' the field.
            initFieldTable = common.getFields(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' Unlike the FinalTasks call in Init, this result is checked and any non-Ok state is
            ' returned.
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.InitComplete.FinalTasks()
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return myReturn
            End If

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw
        Catch exc As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), exc)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x6410_InitComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks run in order, and each one returns as soon as its state is not Ok. Later checks can
    ''' therefore assume that the database is open, both objects exist and the form is in the
    ''' expected mode.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim myReturn As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.CommonTasks
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' The application is activated before the database and object checks query it.
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.ApplicationManager.Activate()

            ' Verifies that the open database is the working copy named by File_DestinationName_1,
            ' with Paths passed along for the lookup.
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' Vérifie que la database contient le bon objet "cible" [Table]
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.isObjectExist(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' Vérifie que la database contient le bon objet "source" [Form]
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.isObjectExist(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            ' Stops here if the form named by Var_Form is missing from the database.
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' Vérifie que le [Form] n'est pas ouvert
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.isObjectOpened(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            ' Stops when the form is not in the open or closed state that isObjectOpened checks
            ' for, before its mode or records are examined.
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' Vérifie que le [Form] est Activé
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.isObjectActivated(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            ' Stops when the form is not in the activated state that isObjectActivated checks for.
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' Vérification que l'application est bien en mode design
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.IsInEditMode(False)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' Vérifie que l'application est bien dans le bon mode [Table] - source non modifiable- 
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.IsValidMode(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' Vérifie que l'application est bien dans le bon mode [Form]
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.IsValidMode(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' Vérifie que le [Form] - source - est ouvert sur la première enreg. 
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.SourceFormOK(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Form"), TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' Vérifie qu'un field [table] est unique. 
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.FieldTableOK(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' Vérification de l'existence de l'objet [Control] "combobox"
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.isControlExist(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Form"), TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_ComboBoxName"), AcControlType.acComboBox)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' Vérification de l'existence de l'objet [Control] "label"
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.isControlExist(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Form"), TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_LabelName"), AcControlType.acLabel)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

            ' Final step of the check chain. Its non-Ok state is returned like the others.
            myReturn = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.PreTest.FinalTasks()
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReturn
            End If

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw
        Catch exc As System.Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), exc)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x6410_PreTest_Error)
            System.Diagnostics.Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the form layout. In both the pass and the fail case the phase returns ReadyState Ok,
    ''' and the outcome is carried in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myComboBox As Microsoft.Office.Interop.Access.ComboBox = Nothing
        Dim myForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim myLabel As Microsoft.Office.Interop.Access.Label = Nothing
        ' result is ByRef, so the caller's variable holds this new Result even if an exception is
        ' raised later in the method.
        result = New Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' Forms.Item only finds open forms, so this depends on the form still being open from
            ' InitComplete.
            myForm = CType(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.ApplicationManager.Application.Forms.Item(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_Form")), Microsoft.Office.Interop.Access.Form)
            myComboBox = CType(myForm.Controls.Item(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_ComboBoxName")), Microsoft.Office.Interop.Access.ComboBox)
            myLabel = CType(myForm.Controls.Item(TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Var_LabelName")), Microsoft.Office.Interop.Access.Label)

            ' Fails when the combo box does not start strictly to the right of the label's right
            ' edge, or when their vertical ranges do not overlap. With label Left 100 and Width
            ' 500 (right edge 600), a combo at Left 600 fails and one at 601 passes. With label
            ' Top 200 and Height 300 (bottom 500), a combo at Top 450 and Height 300 (bottom 750)
            ' overlaps it, since 450 < 500 and 200 < 750. VB Or evaluates all three comparisons.
            If myComboBox.Left <= myLabel.Left + myLabel.Width Or myComboBox.Top >= myLabel.Top + myLabel.Height Or myLabel.Top >= myComboBox.Top + myComboBox.Height Then
                ' On failure Score is not set here. The message comes from resource key
                ' Html_Response_A and the method returns Ok straight away.
                result.Message = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' Score 100 is set only when the combo box is to the right of the label and on the
                ' same line.
                result.Score = 100
                result.Message = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch exc As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), exc)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x6410_Test_Error)
            System.Diagnostics.Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        Finally
            ' Clears the interop references on every path, including the early return in the
            ' failure branch.
            myForm = Nothing
            myComboBox = Nothing
            myLabel = Nothing
        End Try
        ' Reached only after the passing branch.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the user's environment after the test. Settings are restored and files are closed
    ''' in a fixed order, and a non-Ok state stops the sequence.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim myReturnState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            myReturnState = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.CommonTasks
            ' When CommonTasks returns None rather than Ok, the files in the working folder are
            ' still closed. The close result is returned if it fails, otherwise the original None
            ' state. Any other non-Ok state is returned without closing anything.
            If myReturnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If myReturnState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim returnState As ReadyState
                    returnState = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return returnState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReturnState
            End If

            ' Database parameters are restored while the working database is still open, since the
            ' next call closes it.
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' Closes the working copy identified by the same File_DestinationName_1 key used to
            ' open it in Init.
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            myReturnState = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.CloseOtherFiles()
            If myReturnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReturnState
            End If

            ' User parameters saved in PreInit are restored only after the other files are closed
            ' successfully.
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Closes whatever is still open in the working folder before the final tasks run.
            myReturnState = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If myReturnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReturnState
            End If

            ' Termine le programme "iOffice" si besoin
            TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw
        Catch exc As System.Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), exc)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x6410_TestComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every checked step in this phase returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
