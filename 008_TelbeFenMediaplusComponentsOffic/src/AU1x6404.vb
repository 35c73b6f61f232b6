Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop


''' <summary>
''' Grading unit for one Access exercise. The phases run in order: PreInit, Init, InitComplete,
''' PreTest, Test, TestComplete. State such as userParameters and initFieldTable is carried from
''' one phase to a later one, so the same instance must serve the whole run.
''' </summary>
Friend Class AU1x6404
    Inherits AssignedUnitModel

#Region "Members"
    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read back in TestComplete
    ''' by the matching Restore calls. Replacing it between phases would restore the wrong
    ''' settings.
    ''' </summary>
    Private userParameters As UserParameters
    Private common As Tools.Common
    Private dialogbox As DialogBox
    ''' <summary>
    ''' Field names of the table, taken in InitComplete before the learner works. PreTest passes
    ''' this list to FieldTableOK to compare against the table as it is now.
    ''' </summary>
    Private initFieldTable As MyListOfString
#End Region

#Region "Construcor"
    ''' <summary>
    ''' Permet d'initialiser la classe Unité affectée.
    ''' </summary>
    ''' <remarks>
    ''' Toutes les tâches d'initialisation des éléments membres, ou de la classe
    ''' Unité Affectée, doivent être exécutées dans cette méthode, et dans 
    ''' cette méthode seulement.
    ''' </remarks>
    Public Sub New()
        MyBase.New()

        userParameters = New UserParameters
        common = New Tools.Common
        dialogbox = New DialogBox
        initFieldTable = New MyListOfString

    End Sub

#End Region
#Region "Properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base class's pioPaths. The cast expects the base to hold Access
    ''' Paths.
    ''' </summary>
    Protected Property Paths As Access.Component.Paths
        Get
            Return CType(Me.pioPaths, Access.Component.Paths)
        End Get
        Set(value As Access.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region


#Region "EvaluationFunctions"
    ''' <summary>
    ''' Effectue les actions suivantes :
    '''   - Ferme Access s'il est ouvert
    '''   - Vide le dossier de travail
    '''   - Sauvegarde les valeurs de la base de registre
    '''   - Modifie les valeurs de base de registre 
    '''   - Sauvegarde les parametres de l'utilisateur
    ''' </summary>
    ''' <returns>Un état indiquant le fonctionnement correct de la méthode.</returns>
    ''' <REMARKS>
    ''' En cas d'erreur non traitable génère une exception de type <see cref="TelbeFen.Common.Exceptions.WindowsApplicationException">WindowsApplicationException</see>
    ''' Les numéros d'erreur spécifiques à cette classe sont contenus dans l'énumération <see cref="enuExceptionNumber">enuExceptionNumber</see>
    ''' </REMARKS>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim state As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            'Verifie si la Classe est compatible avec la version de Office
            state = My.Component.PreInit.IsValidApplication
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' The folder is emptied before settings are saved and before Init copies the
            ' exercise file. Init's copy therefore always lands in an empty working folder.
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            'Save registry values
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Runs between saving the registry values and saving the user parameters. Keep
            ' that order so the saved values are the ones from before any change.
            My.Component.PreInit.CommonTasks()

            'Save param user
            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrown unchanged so the ErrorNumber set deeper down is kept. Any other
            ' exception is wrapped with this class's PreInit number.
            Throw
        Catch ex As Exception
            Dim WindowsAppExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            WindowsAppExp.ErrorNumber = enuExceptionNumber.AU1x6404_PreInit_Error
            Trace.TraceError("Error : " + WindowsAppExp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WindowsAppExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step above returned Ok and nothing threw.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Effectue les actions suivantes :
    '''   - copie le fichier de travail
    '''   - doublon tempo et donne l'extension du doublon dans la base de registre 
    '''   - ouvre le fichier de travail
    '''   - crée les bons paramètres d'affichage
    ''' </summary>
    ''' <returns>Un état indiquant le fonctionnement correct de la méthode.</returns>
    ''' <REMARKS>
    ''' En cas d'erreur non traitable génère une exception de type <see cref="TelbeFen.Common.Exceptions.WindowsApplicationException">WindowsApplicationException</see>
    ''' Les numéros d'erreur spécifiques à cette classe sont contenus dans l'énumération <see cref="enuExceptionNumber">enuExceptionNumber</see>
    ''' </REMARKS>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim folderInfos As FolderInfos
        Dim fileInfos As FileInfos

        Try

            'Initialisation
            Dim state As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            'Copy working file
            folderInfos = New FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder

            ' The destination name is also the key used in Paths("File_DestinationName_1").
            ' Init opens that path, PreTest checks it and TestComplete closes it, so the
            ' resource key must stay the same in all four places.
            fileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            folderInfos.FileInfosList.Add(fileInfos)
            ' The copy is made before the database is opened, so Access works on the copy in
            ' the working folder. OpenCurrentDatabase opens it non-exclusively with an empty
            ' password.
            FileSystem.FileCopy(folderInfos, False)

            'Open working file
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WindowsAppExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            WindowsAppExp.ErrorNumber = enuExceptionNumber.AU1x6404_Init_Error
            Trace.TraceError("Error : " + WindowsAppExp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WindowsAppExp
        Finally
            folderInfos = Nothing
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Effectue les actions suivantes :
    '''   - ouvre le formulaire  
    '''   - crée les bons paramètres d'affichage 
    '''   - autres initialisations en fonction de l'exercice
    ''' </summary>
    ''' <returns>Un état indiquant le fonctionnement correct de la méthode.</returns>
    ''' <REMARKS>
    ''' En cas d'erreur non traitable génère une exception de type <see cref="TelbeFen.Common.Exceptions.WindowsApplicationException">WindowsApplicationException</see>
    ''' Les numéros d'erreur spécifiques à cette classe sont contenus dans l'énumération <see cref="enuExceptionNumber">enuExceptionNumber</see>
    ''' </REMARKS>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim state As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks

            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            ' The form is selected and then opened in design view. PreTest later requires it
            ' to be open, active and in the expected view.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acDesign)
            ' Snapshot of the table's field names. This needs the database opened in Init and
            ' must be taken before the learner edits anything, since PreTest compares against
            ' it.
            initFieldTable = common.getFields((My.Component.Resources.AuResources.GetStringValue("Var_Table")), Common.paramField.name, True)

            state = My.Component.InitComplete.FinalTasks

            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WindowsAppExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            WindowsAppExp.ErrorNumber = enuExceptionNumber.AU1x6404_InitComplete_Error
            Trace.TraceError("Error : " + WindowsAppExp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WindowsAppExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>Test if the objects exist.</summary>
    ''' <returns>Un état indiquant le fonctionnement correct de la méthode.</returns>
    ''' <REMARKS>
    ''' En cas d'erreur non traitable génère une exception de type <see cref="TelbeFen.Common.Exceptions.WindowsApplicationException">WindowsApplicationException</see>
    ''' Les numéros d'erreur spécifiques à cette classe sont contenus dans l'énumération <see cref="enuExceptionNumber">enuExceptionNumber</see>
    ''' </REMARKS>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim state As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()

            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Each check below stops at the first non-Ok state, and later checks assume the
            ' earlier ones passed. For example, the object checks assume the database is open.
            My.Component.ApplicationManager.Activate()

            'Contrôle si le fichier est ouvert
            state = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle si la table existe
            state = My.Component.PreTest.isObjectExist((My.Component.Resources.AuResources.GetStringValue("Var_Table")), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle si le formulaire existe
            state = My.Component.PreTest.isObjectExist((My.Component.Resources.AuResources.GetStringValue("Var_Form")), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle si le formulaire est ouvert
            state = My.Component.PreTest.isObjectOpened((My.Component.Resources.AuResources.GetStringValue("Var_Form")), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle si le formulaire est activé
            state = My.Component.PreTest.isObjectActivated((My.Component.Resources.AuResources.GetStringValue("Var_Form")), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle si le formulaire n'est pas en mode Edition
            state = My.Component.PreTest.IsInEditMode(False)
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle si le formulaire est en vue "Création de formulaire"
            state = My.Component.PreTest.IsValidMode((My.Component.Resources.AuResources.GetStringValue("Var_Form")), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle si la table est en vue "Base de données"
            state = My.Component.PreTest.IsValidMode((My.Component.Resources.AuResources.GetStringValue("Var_Table")), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle que le Formulaire source est valide
            state = My.Component.PreTest.SourceFormOK((My.Component.Resources.AuResources.GetStringValue("Var_Form")), (My.Component.Resources.AuResources.GetStringValue("Var_Table")))
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôle que la table source est valide
            state = My.Component.PreTest.FieldTableOK((My.Component.Resources.AuResources.GetStringValue("Var_Table")), initFieldTable)
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.FinalTasks

            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WindowsAppExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            WindowsAppExp.ErrorNumber = enuExceptionNumber.AU1x6404_PreTest_Error
            Trace.TraceError("Error : " + WindowsAppExp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WindowsAppExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>Test if the source is good.</summary>
    ''' <param name="result">the result to return.</param>
    ''' <returns>An enuReadyState to return at "1" if everything is OK</returns>
    ''' <REMARKS>
    ''' En cas d'erreur non traitable génère une exception de type <see cref="TelbeFen.Common.Exceptions.WindowsApplicationException">WindowsApplicationException</see>
    ''' Les numéros d'erreur spécifiques à cette classe sont contenus dans l'énumération <see cref="enuExceptionNumber">enuExceptionNumber</see>
    ''' </REMARKS>
    Public Overloads Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim nbOption As Integer = 0
        Dim oForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim oOptionGroup As Microsoft.Office.Interop.Access.OptionGroup = Nothing
        Dim countOptionButton As Integer = 0
        Dim nameOptiongroup As String = String.Empty
        Dim valueOptiongroup As String = String.Empty
        Dim oOptionButton As Microsoft.Office.Interop.Access.OptionButton = Nothing
        Dim htb As New Hashtable
        Dim labelOptiungroup As New List(Of String)
        Dim nbOptionGroup As Integer

        ' A fresh Result is created so that every early return carries only a message. Score
        ' is set to 100 only on the full-pass path at the end.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try

            ' Access's Forms collection lists only open forms. PreTest has already required
            ' this form to be open.
            oForm = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            'On test le nombre de groupe d'option
            nbOptionGroup = countOptionGroup(oForm, oOptionGroup)

            ' countOptionGroup also hands back, through oOptionGroup, the last group it found.
            ' The two branches here make sure it is used only when exactly one group exists.
            If nbOptionGroup = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                ' An Ok ready state means grading ran, not that the answer is right. A wrong
                ' answer is signalled by the message and by the score staying unset.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf nbOptionGroup > 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'On parcour le contenu du groupe d'option.
            For i As Integer = 0 To oOptionGroup.Controls.Count - 1
                ' Captions are lowered here and the resource texts are lowered below, so every
                ' caption comparison ignores case.
                If common.getControlType(oOptionGroup.Controls.Item(i)) = Microsoft.Office.Interop.Access.AcControlType.acLabel Then
                    labelOptiungroup.Add(CType(oOptionGroup.Controls.Item(i), Microsoft.Office.Interop.Access.Label).Caption.ToLower)
                End If
                If common.getControlType(oOptionGroup.Controls.Item(i)) = Microsoft.Office.Interop.Access.AcControlType.acOptionButton Then
                    countOptionButton = countOptionButton + 1
                    ' nameOptiongroup is not reset per button. A button without its own label
                    ' reuses the previous button's caption as its key. Hashtable.Add throws on
                    ' a duplicate key, and that exception ends in the generic catch as a
                    ' Test_Error.
                    oOptionButton = CType(oOptionGroup.Controls.Item(i), Microsoft.Office.Interop.Access.OptionButton)
                    valueOptiongroup = CType(oOptionGroup.Controls.Item(i), Microsoft.Office.Interop.Access.OptionButton).OptionValue.ToString
                    'For the Option Button, we test all the items
                    For j As Integer = 0 To oOptionButton.Controls.Count - 1
                        If TypeOf (oOptionButton.Controls.Item(j)) Is Microsoft.Office.Interop.Access.Label Then
                            nameOptiongroup = CType(oOptionButton.Controls.Item(j), Microsoft.Office.Interop.Access.Label).Caption.ToLower
                        End If
                    Next
                    'Add the Option Button into the Hashtable
                    htb.Add(nameOptiongroup, valueOptiongroup)
                End If
            Next

            ' Exactly three buttons are required. This runs after the loop, so a
            ' duplicate-caption exception from the loop happens before this count is checked.
            If countOptionButton <> 3 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' All three expected captions must appear among the labels collected directly from
            ' the group's controls.
            If (Not labelOptiungroup.Contains(My.Component.Resources.AuResources.GetStringValue("Var_Option1Label").ToLower) Or Not labelOptiungroup.Contains(My.Component.Resources.AuResources.GetStringValue("Var_Option2Label").ToLower) Or Not labelOptiungroup.Contains(My.Component.Resources.AuResources.GetStringValue("Var_Option3Label").ToLower)) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Keys are looked up with the same lowering used when they were added. Values are
            ' compared as text: OptionValue 2 was stored as "2" and must equal the resource
            ' string exactly. A missing key makes Item return Nothing, and its ToString then
            ' throws into the generic catch.
            If (Not htb.Item(My.Component.Resources.AuResources.GetStringValue("Var_Option1Label").ToLower).ToString = Resources.GetStringValue("Var_Option1Value")) Or (Not htb.Item(My.Component.Resources.AuResources.GetStringValue("Var_Option2Label").ToLower).ToString = Resources.GetStringValue("Var_Option2Value")) Or (Not htb.Item(My.Component.Resources.AuResources.GetStringValue("Var_Option3Label").ToLower).ToString = Resources.GetStringValue("Var_Option3Value")) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si la valeur par défaut de l'option group <> 1 alors on reste en erreur
            If oOptionGroup.DefaultValue <> "1" Then
                ' Reached when DefaultValue, compared as a string, is not exactly "1".
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si le controle source d'option group n'est pas le champ attendu alors on reste en erreur 
            If oOptionGroup.ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_StoredField").ToLower Then
                ' Reached when the group's bound field differs from Var_StoredField, ignoring
                ' case.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The group's own caption is checked against the same list that holds the button
            ' captions.
            If labelOptiungroup.Contains(My.Component.Resources.AuResources.GetStringValue("Var_OptionGroupLabel").ToLower) = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si tout est OK 
            result.Score = 100
            ' The only path that sets a score.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WindowsAppExp As WindowsApplicationException
            WindowsAppExp = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            WindowsAppExp.ErrorNumber = enuExceptionNumber.AU1x6404_Test_Error
            Trace.TraceError("Error : " + WindowsAppExp.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw WindowsAppExp
        Finally
            oForm = Nothing
            oOptionButton = Nothing
            oOptionGroup = Nothing
            labelOptiungroup = Nothing
            htb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Effectue les actions suivantes :
    '''   - ferme le doublon temp 
    '''   - ferme le fichier de travail 
    '''   - ferme les paramètres de la base de données
    ''' </summary>
    ''' <returns>Un état indiquant le fonctionnement correct de la méthode.</returns>
    ''' <REMARKS>
    ''' En cas d'erreur non traitable génère une exception de type <see cref="TelbeFen.Common.Exceptions.WindowsApplicationException">WindowsApplicationException</see>
    ''' Les numéros d'erreur spécifiques à cette classe sont contenus dans l'énumération <see cref="enuExceptionNumber">enuExceptionNumber</see>
    ''' </REMARKS>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim state As AssignedUnit.ReadyState

            state = My.Component.TestComplete.CommonTasks()

            ' When CommonTasks reports Error, files left open in the working folder are closed
            ' before the state is returned. Any other non-Ok state is returned as it is.
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                If state.ReadyState = Assignedunit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If Not closeResult.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Restore user parameters
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' Runs after the database settings are restored and the working file is closed.
            ' RestoreParamUser below runs only once this step returns Ok.
            state = My.Component.TestComplete.CloseOtherFiles

            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Restore params apres avoir quitter access
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Ferme tous les fichiers ouverts dans le dossier de travail
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)

            ' The working folder is emptied only after every file in it has been closed.
            If Not state.ReadyState = Assignedunit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Vide le dossier de travail
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WindowsAppExp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            WindowsAppExp.ErrorNumber = enuExceptionNumber.AU1x6404_TestComplete_Error
            Trace.TraceError("Error : " + WindowsAppExp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WindowsAppExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region

    ''' <summary>
    ''' Counts the form's controls whose type is option group. oOptionGroup receives the last
    ''' match and is left untouched when there is none. On any exception the function returns
    ''' Nothing, which as an Integer is 0, so Test reports Html_Response_A.
    ''' </summary>
    Function countOptionGroup(ByVal oForm As Microsoft.Office.Interop.Access.Form, ByRef oOptionGroup As Microsoft.Office.Interop.Access.OptionGroup) As Integer

        Dim i As Integer
        Dim nboptionGroup As Integer = 0
        ' A local Common separate from the class member, released in Finally.
        Dim common As New Tools.Common

        Try
            TraceHelp.DebutTrace(Me.GetType.ToString, "countOptionGroup")

            For i = 0 To oForm.Controls.Count - 1
                If common.getControlType(oForm.Controls.Item(i)) = Microsoft.Office.Interop.Access.AcControlType.acOptionGroup Then
                    oOptionGroup = CType(oForm.Controls.Item(i), Microsoft.Office.Interop.Access.OptionGroup)
                    nboptionGroup = nboptionGroup + 1
                End If
            Next

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "countOptionGroup", "0")
            Return (Nothing)
        Finally
            common = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "countOptionGroup", nboptionGroup.ToString)
        Return (nboptionGroup)

    End Function

    ''' <summary>
    ''' One number per phase, consecutive from 44507080. These values travel in ErrorNumber, so
    ''' each must stay distinct.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6404_PreInit_Error = 44507080
        AU1x6404_Init_Error = 44507081
        AU1x6404_InitComplete_Error = 44507082
        AU1x6404_PreTest_Error = 44507083
        AU1x6404_Test_Error = 44507084
        AU1x6404_TestComplete_Error = 44507085
    End Enum

End Class
