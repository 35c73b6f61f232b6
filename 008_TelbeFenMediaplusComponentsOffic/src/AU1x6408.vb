' Grades one Access exercise by copying a source database into a working folder, opening it,
' opening a form in design view and then inspecting that form's combo boxes and labels. The
' lifecycle overrides share state: userParameters is filled in PreInit and read back in
' TestComplete, and initFieldTable is captured in InitComplete and checked in PreTest. Init opens
' the copied database that InitComplete, PreTest and Test all work on. Each phase returns the
' first non-Ok ReadyState it meets and passes WindowsApplicationException through unchanged. Any
' other exception is wrapped with the phase's own error number from enuExceptionNumber.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports System
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools


''' <summary>
''' Each override traces its entry with DebutTrace and traces every exit path with FinTrace,
''' including early returns and both catch branches, so the two calls stay paired.
''' </summary>
Class AU1x6408
    Inherits AssignedUnitModel


#Region " Enumerations "

    ''' <summary>
    ''' These are consecutive error numbers, one for each method that wraps unexpected exceptions,
    ''' so a logged error shows which phase failed. Each value is only assigned inside the matching
    ''' method's generic Catch.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6408_PreInit_Error = 44507104
        AU1x6408_Init_Error = 44507105
        AU1x6408_InitComplete_Error = 44507106
        AU1x6408_PreTest_Error = 44507107
        AU1x6408_Test_Error = 44507108
        AU1x6408_TestComplete_Error = 44507109
        AU1x6408_CorrectList_Error = 44507110
    End Enum

#End Region

#Region " Variables "

    ''' <summary>
    ''' The same instance must live from PreInit, which saves registry values and user parameters
    ''' into it, until TestComplete, which restores the database and user parameters from it.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' This list stays empty until InitComplete replaces it with the field names of Var_Table, read
    ''' right after the database is opened. PreTest passes it to FieldTableOK, so if PreTest runs
    ''' without InitComplete it compares against an empty list.
    ''' </summary>
    Private initFieldTable As New MyListOfString
#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths and casts the base field pioPaths to Component.Paths. The setter
    ''' writes the same field, so this view and the base share one object, and CType raises
    ''' InvalidCastException if pioPaths holds an incompatible type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Two gates come first, resource initialisation and then application validity, and either one
    ''' returns its own non-Ok state before any folder or registry work is done. Only after both
    ''' pass does the method change anything on disk or in settings.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim ret As ReadyState
            ret = My.Component.PreInit.initAU(Me.Resources)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return ret
            End If

            ret = My.Component.PreInit.IsValidApplication()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then

                FinTrace(Me.GetType.ToString, "PreInit")
                Return ret
            End If

            ' The working folder is emptied here, before Init copies the exercise database into
            ' it, so this must stay after the validation gates.
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            ' Saving Registry values
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Common tasks
            My.Component.PreInit.CommonTasks()

            ' Save user parameters
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Final tasks
            My.Component.PreInit.FinalTasks(userParameters)
        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number. Only other exceptions are wrapped below with AU1x6408_PreInit_Error.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x6408_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the returned state comes from the base implementation, not from the ready
        ' state of the last check.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies one file, named by the resource keys File_SourceName_1 and File_DestinationName_1,
    ''' from the source path to the working folder, then opens the copy in Access. FinalTasks runs
    ''' only if nothing threw.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        DebutTrace(Me.GetType.ToString, "Init")
        Dim copyFile As FileInfos
        Dim copyFolder As FolderInfos

        Try
            Dim ret As ReadyState
            ret = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "Init")
                Return ret
            End If

            'copie du fichier dans un répertoire temporaire
            copyFolder = New FolderInfos
            ' copyFolder describes a single copy job: source folder to working folder, with one
            ' FileInfos entry for the source and destination file names.
            copyFolder.SourceFolder = Paths.SourceFilePath
            copyFolder.DestinationFolder = Paths.WorkingFolder
            copyFile = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                                               My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            copyFolder.FileInfosList.Add(copyFile)
            ' After the copy, the database is opened through Paths.Item("File_DestinationName_1"),
            ' the same key used for the destination name. That path must resolve to the file just
            ' copied into the working folder.
            Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(copyFolder, False)

            'Ouverture du fichier dans Access
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

            ' Appel Final Tasks
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x6408_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            ' The Finally block clears both locals on every exit, including the early return and
            ' both exception paths.
            copyFile = Nothing
            copyFolder = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Opens the form named by Var_Form in design view, then records the current field names of
    ''' Var_Table as the reference set for PreTest. Unlike PreInit and Init, this phase checks the
    ''' FinalTasks result and can return it.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim ret As ReadyState
            ret = My.Component.InitComplete.CommonTasks()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If

            'Ouverture du formulaire
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, _
                                                                        My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            ' The form is opened with acDesign right after SelectObject, so later phases find it
            ' opened and active. PreTest checks both of these.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), _
                                                                        Microsoft.Office.Interop.Access.AcFormView.acDesign)

            ' This is a snapshot of Var_Table's field names (paramField.name), taken right after
            ' the database was opened. It replaces the field's initial empty list.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' Final tasks
            ret = My.Component.InitComplete.FinalTasks()
            ' A non-Ok result from FinalTasks is returned in place of the base result.
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x6408_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first non-Ok state. The order is: database
    ''' opened, table exists, form exists, form opened, form activated, not in edit mode, table
    ''' mode, form mode, form source, and finally the table fields. Because the chain
    ''' short-circuits, each later check can assume the earlier ones passed.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim ret As ReadyState

            ret = My.Component.PreTest.CommonTasks
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' ----------------------------
            ' Début des tests spécifiques
            ' ----------------------------

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            ' Vérification de l'ouverture de la base
            ret = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            ' IsDatabaseOpened receives the working-copy path by the same key that Init used to
            ' open it.
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' Vérification de l'existence de la table
            ret = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), _
                                                  Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' Vérification de l'existence du formulaire
            ret = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), _
                                                  Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' Vérification de l'ouverture du formulaire
            ret = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), _
                                                   Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' Vérification de l'activation du formulaire
            ret = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), _
                                                      Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' Vérification si on n'est pas en mode Edition
            ret = My.Component.PreTest.IsInEditMode(False)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' Vérification du mode de la table
            ret = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), _
                                                Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            'vérification du mode du formulaire
            ret = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), _
                                                Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' Vérification de la source du formulaire
            ret = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), _
                                                 My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            'vérification de la présence des champs attendus dans la table
            ret = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares Var_Table's current fields against initFieldTable, which InitComplete
            ' captured, so this check relies on InitComplete having run.
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If


            ' Final tasks
            ret = My.Component.PreTest.FinalTasks()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x6408_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        ' The base result is returned only after every specific check and FinalTasks have returned
        ' Ok.
        Return MyBase.PreTest()


    End Function

    ''' <summary>
    ''' The caller's result is always replaced by a new Result. A failed grading check only sets a
    ''' message, Html_Response_A to F, and still returns Ok. Score is set to 100 only when all six
    ''' checks pass, and only real errors surface as exceptions.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim form As Microsoft.Office.Interop.Access.Form = Nothing
        Dim combobox As Microsoft.Office.Interop.Access.ComboBox = Nothing
        Dim label As Boolean = False
        Dim number As Integer = 0

        result = New Result

        DebutTrace(Me.GetType.ToString, "Test")
        Try
            'par défaut, il doit y avoir une seule et unique combobox
            'initialisation
            form = My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            ' One scan of the form gives three values: the number of combo boxes, through the
            ' ByRef combobox the last combo box found, and through label whether any label caption
            ' matches Var_LabelList.
            number = countComboBox(form, combobox, label)
            ' A count of 0 gives message A and more than 1 gives message B. Exactly one combo box
            ' falls through, so combobox is set for the checks below. For example, a form with two
            ' combo boxes returns 2, which takes Case Is > 1 and answers B.
            Select Case number
                Case 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                Case Is > 1
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Select

            'test du type de la combo
            If combobox.RowSourceType.ToLower <> "value list" Then
                ' The RowSourceType check is case-insensitive, so "Value List" passes and
                ' "Table/Query" gives message C.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'test si la liste est correct
            If CorrectList(combobox.RowSource) = False Then
                ' The RowSource must contain exactly the five items 1 to 5, in any order,
                ' separated by semicolons. CorrectList explains the details.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The bound field is compared case-insensitively with Var_StoredField. For example,
            ' "Statut" would match a resource value of "statut".
            If combobox.ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_StoredField").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            'test si le label caption est correct
            If label = False Then
                ' The label check runs only after all the combo box checks pass. The flag was
                ' already set during the scan, independently of which combo box was found.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' This line is reached only when the form has exactly one combo box that is a value
            ' list with a correct list, is bound to the expected field, and has a matching label
            ' somewhere on the form.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x6408_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            ' The COM wrappers are cleared on every exit path, including the early returns inside
            ' the Try block.
            form = Nothing
            combobox = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores settings and closes files in this order: database parameters, the working file,
    ''' other files, user parameters, files left in the working folder, then the final tasks on the
    ''' working folder.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'common tasks
            Dim ret As ReadyState
            ret = My.Component.TestComplete.CommonTasks()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If ret.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Only a None state from CommonTasks triggers a cleanup of files left open in
                    ' the working folder before returning. Any other non-Ok state is returned
                    ' straight away. If the cleanup itself fails, its state is returned instead of
                    ' the original.
                    Dim retClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If retClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return retClose
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If


            ' Restauration des paramètres de la base
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' Fermeture du fichier
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' Fermeture des autres fichiers
            ret = My.Component.TestComplete.CloseOtherFiles()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            ' Restauration des paramètres
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Fermeture de tous les fichiers fermés de façon suspecte
            ret = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            ' This runs only after every earlier close step has returned Ok.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x6408_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Walks every control by index from 0 to Count - 1. An empty form skips the loop and returns
    ''' 0. Each combo box increments the count and overwrites listCombo, so with several combo boxes
    ''' listCombo ends up holding the last one. With none, listCombo keeps whatever the caller
    ''' passed in.
    ''' </summary>
    Public Function countComboBox(ByVal form As Microsoft.Office.Interop.Access.Form, _
                                  ByRef listCombo As Microsoft.Office.Interop.Access.ComboBox, _
                                  ByRef hasLabelCorrect As Boolean) As Integer
        Dim number As Integer = 0
        Try
            'initialisation du label
            hasLabelCorrect = False

            ' hasLabelCorrect is reset before the scan, but listCombo is not.
            DebutTrace(Me.GetType.ToString, "countComboBox")

            For index As Integer = 0 To form.Controls.Count - 1
                ' getControlType is called separately for the combo box test and the label test. A
                ' control matching neither is simply ignored.
                If common.getControlType(form.Controls.Item(index)) = Microsoft.Office.Interop.Access.AcControlType.acComboBox Then
                    listCombo = form.Controls.Item(index)
                    number = number + 1
                End If
                If common.getControlType(form.Controls.Item(index)) = Microsoft.Office.Interop.Access.AcControlType.acLabel Then
                    ' The Label cast is done only for controls already classified as acLabel. The
                    ' comparison ignores case, and any single matching label sets the flag, which
                    ' is never cleared again during the scan. For example, controls [Label
                    ' "Choix", ComboBox, ComboBox] with Var_LabelList "choix" return 2 with the
                    ' flag True.
                    If CType(form.Controls.Item(index), Microsoft.Office.Interop.Access.Label).Caption.ToLower = _
                        My.Component.Resources.AuResources.GetStringValue("Var_LabelList").ToLower Then
                        hasLabelCorrect = True
                    End If
                End If

            Next
        Catch ex As Exception
            ' Any exception during the scan is passed on to the caller. listCombo
            ' may already have been set by then.
            FinTrace(Me.GetType.ToString, "countComboBox")
            Throw
        End Try
        FinTrace(Me.GetType.ToString, "countComboBox", number.ToString)
        Return number

    End Function

    ''' <summary>
    ''' Splits the row source on ";" and accepts it only if there are exactly five parts and each of
    ''' "1" to "5" occurs. Five parts with five required values means duplicates fail. For example,
    ''' "1;2;3;4;5" and "5;4;3;2;1" pass, "1;2;3;4;4" fails because 5 is missing, "1;2;3;4;5;" fails
    ''' with six parts, and "1; 2;3;4;5" fails because " 2" is not "2".
    ''' </summary>
    Private Function CorrectList(ByVal listSource As String) As Boolean
        Dim monTableau() As String, b1 As Boolean = False, b2 As Boolean = False, _
        b3 As Boolean = False, b4 As Boolean = False, b5 As Boolean = False

        DebutTrace(Me.GetType.ToString, "CorrectList")
        Try
            monTableau = Split(listSource, ";")
            ' The part-count check returns early, before the flags are examined.
            If monTableau.Length <> 5 Then
                FinTrace(Me.GetType.ToString, "CorrectList", "False")
                Return False
            End If
            For i As Integer = 0 To monTableau.Length - 1
                ' Parts are compared exactly after ToLower, which leaves the digits unchanged, so
                ' surrounding spaces or quotes make a part match no flag.
                If monTableau(i).ToString.ToLower = "1" Then b1 = True
                If monTableau(i).ToString.ToLower = "2" Then b2 = True
                If monTableau(i).ToString.ToLower = "3" Then b3 = True
                If monTableau(i).ToString.ToLower = "4" Then b4 = True
                If monTableau(i).ToString.ToLower = "5" Then b5 = True
            Next
            ' All five flags must be True. This uses non-short-circuit Or, so every flag is
            ' evaluated before the result is known.
            If b1 = False Or b2 = False Or b3 = False Or b4 = False Or b5 = False Then
                FinTrace(Me.GetType.ToString, "CorrectList", "False")
                Return False
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "CorrectList")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CorrectList du point : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU1x6408_CorrectList_Error
            Trace.TraceError("Error : " & e.ToString)
            FinTrace(Me.GetType.ToString, "CorrectList")
            Throw e
        End Try
        FinTrace(Me.GetType.ToString, "CorrectList", "True")
        Return True


    End Function

#End Region

End Class
