' Drives one Access exercise through the host's phase sequence: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each overriding AssignedUnitModel. Init copies a source database
' into the working folder and opens it. InitComplete opens the exercise form and records the field
' names of two tables and the controls of the form and of its subform. PreTest then checks that
' the learner's database still holds those objects, record sources, fields and controls, using
' shared PreTest helpers and the three check methods of this class, which compare against what
' InitComplete recorded. Test grades the subform control's link fields, and TestComplete restores
' the settings handed to userParameters in PreInit before handing the working folder to
' finalTasks. Each phase and check method reports a failed step by returning a non-Ok ReadyState,
' rethrows WindowsApplicationException unchanged and wraps any other exception with a number from
' enuExceptionNumber.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports AccessInterop = Microsoft.Office.Interop.Access

''' <summary>
''' Classe de l'AssignedUnit 1 du cours Access 2016
''' Administration de la base de données
''' 8306 Insérer une sous-feuille de données
''' </summary>
''' <remarks>
''' période de définition 12/07/2018
''' </remarks>
Friend Class AU1x8306
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Passed to SaveRegistryValues, SaveParamUser and FinalTasks in PreInit and to
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete; keeping one instance on the
    ''' object is what carries what PreInit hands over through to TestComplete.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Shared helper instance: it empties the working folder in PreInit, reads table field names in
    ''' InitComplete and compares the subform control lists in ControlSubFormOK.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New DialogBox

    ''' <summary>
    ''' Field-name lists of the Var_TableCommandes and Var_TableClients tables, taken in
    ''' InitComplete and checked by FieldTableOK in PreTest against the tables as they then stand.
    ''' </summary>
    Private initFieldTable1 As New MyListOfString
    Private initFieldTable2 As New MyListOfString
    ''' <summary>
    ''' One {control name, type name} pair per control of Var_Form, in Controls index order,
    ''' recorded in InitComplete. ControlFormOK306 rebuilds the same pairs and CompareList306
    ''' matches them position by position.
    ''' </summary>
    Private initControlForm As New List(Of String())
    ''' <summary>
    ''' The same kind of pairs for Var_SubForm, recorded in InitComplete while it is opened on its
    ''' own, and compared in ControlSubFormOK through common.CompareList.
    ''' </summary>
    Private initControlSubForm As New List(Of String())

#Region "Propriétés de la resource manager"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Typed view of the inherited pioPaths. WorkingFolder, SourceFilePath and the indexer keyed by
    ''' a resource name such as File_DestinationName_1 are read through it in most phases.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Les phases"
    ''' <summary> 
    ''' Phase de pré-initialisation de l'unité d'apprentissage 
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreInit() As MediaPlus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Order matters here. The shared unit setup and the application check must both pass
        ' before anything on disk is touched. Only then is the working folder emptied and the
        ' current settings handed to userParameters, before the common and final tasks run. A
        ' non-Ok state from either check is returned as is, so the base PreInit is reached only
        ' when every step succeeds.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit") '_KO_
        Try
            'Appel de la méthode commune initAU de la classe PreInit 
            Dim oRS_Ret As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If (oRS_Ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oRS_Ret
            End If

            'Appel de la méthode commune pour vérifier si l'application est valide  
            oRS_Ret = My.Component.PreInit.IsValidApplication()
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oRS_Ret
            End If

            ' Clears what an earlier run left behind, so the copy made in Init lands in an empty
            ' working folder.
            common.emptyTheFolder(Paths.WorkingFolder)
            'Sauvegarde des valeurs qui ont été modifiée dans le registre
            My.Component.PreInit.SaveRegistryValues(userParameters)
            ' CommonTasks runs after the registry values are saved and before the user parameters
            ' are saved; userParameters carries both to TestComplete.
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' An exception of this type is only traced and rethrown unchanged, keeping the error
            ' number it was raised with.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with AU1x8306_preinit_error, logged through
            ' Trace.TraceError and thrown, so failures inside the Try reach the caller as
            ' WindowsApplicationException.
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x8306_preinit_error
            Trace.TraceError("Error : " + bex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw bex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") '_OK_
        ' Reached only when every step above succeeded; the base class then gives the phase's
        ' final ready state.
        Return MyBase.PreInit()


    End Function

    ''' <summary> 
    ''' Phase d'Initialisation de l'unité d'apprentissage 
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Init() As MediaPlus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init") '_OK_
        ' Declared outside the Try so the Finally block can drop the reference whether the copy
        ' succeeds, fails or an early return leaves the phase.
        Dim fileToCopy1 As Base.Component.FileInfos
        Try

            'Appel de la méthode commune CommonTasks de la classe Init 
            Dim oRS_Ret As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' If the shared Init tasks report anything but Ok, the phase stops before copying, so
            ' no working database is opened.
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return oRS_Ret
            End If

            'copy du fichier source dans le répertoire de travail
            Dim FilesToCopy As Base.Component.FolderInfos = New Base.Component.FolderInfos
            ' Source and destination folders, plus one FileInfos pair whose names come from the
            ' unit resources File_SourceName_1 and File_DestinationName_1. The same destination
            ' key is later given to the Paths indexer to open the copy, to check it in PreTest and
            ' to close it in TestComplete.
            FilesToCopy.SourceFolder = Me.Paths.SourceFilePath
            FilesToCopy.DestinationFolder = Me.Paths.WorkingFolder
            fileToCopy1 = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            FilesToCopy.FileInfosList.Add(fileToCopy1)
            ' The copy must finish before the database is opened from the working folder just
            ' below. OpenCurrentDatabase is called with exclusive access off, and the shared
            ' FinalTasks run last.
            Base.Component.FileSystem.FileCopy(FilesToCopy, False)

            'ouvrir le fichier copié
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)

            'Appel de la méthode commune FinalTasks de la classe Init 
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x8306_init_error
            Trace.TraceError("Error : " + bex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw bex
        Finally
            fileToCopy1 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init") ' _OK_

        ' The base Init gives the phase's result only after the database is open and the shared
        ' tasks have run.
        Return MyBase.Init()


    End Function



    ''' <summary> 
    ''' Phase d'initialisation complémentaire de l'unité d'apprentissage 
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function InitComplete() As MediaPlus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Access objects held only while the controls are recorded below, and cleared in Finally.
        Dim frm As AccessInterop.Form = Nothing
        Dim subfrm As AccessInterop.Form = Nothing
        Dim ctl As AccessInterop.Control = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete") '_KO_
        Try
            'Appel de la méthode commune CommonTasks de la classe InitComplete 
            Dim oRS_Ret As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return oRS_Ret
            End If
            ' Var_Form is selected in the database window and then opened. It must be open for
            ' Forms(Var_Form) below to find it, since the Access Forms collection holds only open
            ' forms.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)

            'lancer le formulaire
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            'récupérer les champs de la table utiliser dans le formulaire
            initFieldTable1 = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), Tools.Common.paramField.name, True)
            ' Field names of both tables are captured now, before the learner works, as the
            ' reference that FieldTableOK checks in PreTest.
            initFieldTable2 = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), Tools.Common.paramField.name, True)

            ' Each control of the opened form is recorded as {Name, GetType().Name} in index
            ' order. ControlFormOK306 builds its list the same way, so the two lists line up
            ' position by position; a form holding a label and then a text box yields two pairs in
            ' that order.
            frm = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            For i As Integer = 0 To CType(frm, AccessInterop.Form).Controls.Count - 1
                ctl = CType(frm, AccessInterop.Form).Controls(i)
                initControlForm.Add({ctl.Name, ctl.GetType().Name})
            Next
            'ouvrir le sous-formulaire
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_SubForm"))

            'récupérer le sous-formulaire et ses contrôles
            subfrm = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_SubForm"))

            ' The subform's controls are recorded the same way while it is open on its own, and it
            ' is then closed again. SourceSubFormOK and ControlSubFormOK treat an open standalone
            ' subform differently from one reached through the main form, so leaving it open would
            ' change which path they take.
            For i As Integer = 0 To CType(subfrm, AccessInterop.Form).Controls.Count - 1
                ctl = CType(subfrm, AccessInterop.Form).Controls(i)
                initControlSubForm.Add({ctl.Name, ctl.GetType.Name})
            Next
            'fermer le sous-formulaire
            My.Component.ApplicationManager.Application.DoCmd.Close(AccessInterop.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_SubForm"))

            '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------

            'Appel de la méthode commune FinalTasks de la classe InitComplete 
            oRS_Ret = My.Component.InitComplete.FinalTasks()
            ' A non-Ok state from the shared final tasks ends the phase before the base
            ' InitComplete runs.
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return oRS_Ret
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x8306_initcomplete_error
            Trace.TraceError("Error : " + bex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw bex
        Finally
            frm = Nothing
            subfrm = Nothing
            ctl = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete") '_OK_
        Return MyBase.InitComplete()


    End Function

    ''' <summary> 
    ''' Phase de pré-test de l'unité d'apprentissage 
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreTest() As MediaPlus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Runs a fixed chain of checks. Each returns at the first non-Ok state, carrying that
        ' state's message, and the base PreTest is reached only when all of them pass. The order
        ' goes from coarse to fine: database open, objects present, form open and active, edit and
        ' view modes, record sources, then the field and control lists recorded in InitComplete.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest") '_OK_
        Try
            'Appel de la méthode commune CommonTasks de la classe PreTest 
            Dim oRS_Ret As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            'activer Access
            My.Component.ApplicationManager.Activate()

            'vérifier si le fichier est ouvert
            oRS_Ret = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' The working copy opened in Init must still be the current database; Paths is passed
            ' along with the path for File_DestinationName_1.
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            'vérifie si la table Commandes existe
            oRS_Ret = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), AccessInterop.AcObjectType.acTable)
            ' Both tables and both forms must exist before any later check reads them by name.
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            'vérifie si la table Clients existe
            oRS_Ret = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), AccessInterop.AcObjectType.acTable)
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            'vérifie si le formulaire Commandes existe
            oRS_Ret = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcObjectType.acForm)
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            'vérifie si le sous-formulaire existe
            oRS_Ret = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_SubForm"), AccessInterop.AcObjectType.acForm)
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            'vérifie si le formulaire Commandes et ouvert
            oRS_Ret = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcObjectType.acForm)
            ' The form must be open and active, since the control checks below read it through the
            ' Forms collection, which holds only open forms.
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            'vérifie si le formulaire Commandes est actif
            oRS_Ret = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcObjectType.acForm)
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            'vérifie si Access n'est pas en mode édition
            oRS_Ret = My.Component.PreTest.IsInEditMode(False)
            ' This check and the IsValidMode calls below act on the current Access state; the
            ' IsValidMode calls cover the form and each of the two tables in turn.
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            'vérifie si Access n'est pas en mode créer, création ou filtrer
            oRS_Ret = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcObjectType.acForm)
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            oRS_Ret = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), AccessInterop.AcObjectType.acTable)
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            oRS_Ret = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), AccessInterop.AcObjectType.acTable)
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            ' Record sources: the shared SourceFormOK checks the main form against Var_SourceForm,
            ' and SourceSubFormOK in this class checks the subform against Var_SourceSubForm,
            ' wherever that subform is found.
            oRS_Ret = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SourceForm"))
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            oRS_Ret = Me.SourceSubFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm"), My.Component.Resources.AuResources.GetStringValue("Var_SourceSubForm"))
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            ' Each table's current fields are checked against the list taken in InitComplete:
            ' initFieldTable1 for Var_TableCommandes and initFieldTable2 for Var_TableClients.
            oRS_Ret = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableCommandes"), initFieldTable1)
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            oRS_Ret = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_TableClients"), initFieldTable2)
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            ' Controls of the main form, then of the subform, are compared with the lists recorded
            ' in InitComplete. These fields must not yet have been set to Nothing by TestComplete.
            oRS_Ret = Me.ControlFormOK306(My.Component.Resources.AuResources.GetStringValue("Var_Form"), initControlForm)
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            oRS_Ret = Me.ControlSubFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SubForm"), initControlSubForm)
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

            'Appel de la méthode commune FinalTasks de la classe PreTest 
            oRS_Ret = My.Component.PreTest.FinalTasks()
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRS_Ret
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x8306_pretest_error
            Trace.TraceError("Error : " + bex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw bex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") '_OK_
        Return MyBase.PreTest()


    End Function


    ''' <summary> 
    ''' Phase de test de l'apprenant sur l'unité d'apprentissage 
    ''' </summary>
    ''' <param name="result">A valoriser pour renvoyer un score 
    '''   et/ou message suite à l'analyse de l'action de l'apprenant
    ''' </param>
    ''' <returns></returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As MediaPlus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Holds the SubForm control found on Var_Form. It stays Nothing when no control qualifies,
        ' which selects the Html_Response_SRF answer.
        Dim frm As AccessInterop.Form = Nothing
        Dim subfrm As AccessInterop.SubForm = Nothing

        ' result is replaced at once, so whatever the caller passed in is discarded, and Score
        ' keeps the new object's default unless the answer is right.
        result = New AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test") '_OK_
        Try
            ' Var_Form is read through the Forms collection, so PreTest's check that it is open is
            ' what keeps this lookup valid.
            frm = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            ' Scans every control for a SubForm whose name equals Var_SubForm and whose
            ' SourceObject matches it ignoring case. The loop does not stop at a match, so with
            ' several qualifying controls the last one is graded. The two tests are joined by And
            ' rather than AndAlso, so SourceObject is read even when the name does not match.
            For i As Integer = 0 To CType(frm, AccessInterop.Form).Controls.Count - 1
                If (TypeOf CType(frm, AccessInterop.Form).Controls(i) Is AccessInterop.SubForm) AndAlso (CType(CType(frm, AccessInterop.Form).Controls(i), AccessInterop.SubForm).Name = My.Component.Resources.AuResources.GetStringValue("Var_SubForm") And CType(CType(frm, AccessInterop.Form).Controls(i), AccessInterop.SubForm).SourceObject.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_SubForm").ToLower()) Then
                    subfrm = CType(frm, AccessInterop.Form).Controls(i)

                End If
            Next

            ' With no qualifying subform control, the learner gets Html_Response_SRF, the state is
            ' still Ok and no score is set.
            If subfrm Is Nothing Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                ' The learner passes only when LinkChildFields and LinkMasterFields both equal
                ' Var_FieldCode; any other
                ' value, including an empty link, gives Html_Response_B. The phase still
                ' returns YES. A wrong answer is reported through result.Message, and Score
                ' keeps its default.
                If CType(subfrm, AccessInterop.SubForm).LinkChildFields <> My.Component.Resources.AuResources.GetStringValue("Var_FieldCode") Or CType(subfrm, AccessInterop.SubForm).LinkMasterFields <> My.Component.Resources.AuResources.GetStringValue("Var_FieldCode") Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Reached only with a subform control whose LinkChildFields and LinkMasterFields both
            ' equal Var_FieldCode. If both properties read exactly the text of Var_FieldCode,
            ' Score becomes 100; a matching master field with a blank child field falls into the
            ' branch above instead.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x8306_test_error
            Trace.TraceError("Error : " + bex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw bex
        Finally
            frm = Nothing
            subfrm = Nothing
        End Try

        ' A correct answer also returns a fresh Ok state rather than the base Test result.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

    ''' <summary> 
    ''' Phase post-test de l'unité d'apprentissage 
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function TestComplete() As MediaPlus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Undoes the exercise in a fixed order. After the shared checks it restores database
        ' settings, closes the working database and the other open files, restores user settings,
        ' closes files under the working folder and finally hands that folder to finalTasks.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete") '_KO_
        Try
            'Appel de la méthode commune CommonTasks de la classe 
            Dim oRS_Ret As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the shared tasks still closes files under the working folder
                ' before that state is returned. If the close itself is not Ok, its state is
                ' returned instead; for any other non-Ok value nothing is closed.
                If oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oRS_Close As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If Not oRS_Close.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oRS_Close
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oRS_Ret
            End If
            'Restaure la base initial (si modifiée)
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' Database settings are restored before the working file is closed, and user settings
            ' only after the other open files are closed; a non-Ok CloseOtherFiles skips the
            ' user-settings restore.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            oRS_Ret = My.Component.TestComplete.CloseOtherFiles
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oRS_Ret
            End If
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' Closes whatever is still open under the working folder; this must report Ok before
            ' finalTasks works on that folder.
            oRS_Ret = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If Not oRS_Ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oRS_Ret
            End If
            'Supprime les fichiers créés pour l'AU 
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x8306_testcomplete_error
            Trace.TraceError("Error : " + bex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw bex
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        initFieldTable1 = Nothing
        initFieldTable2 = Nothing
        initControlForm = Nothing
        initControlSubForm = Nothing

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") '_KO_
        Return MyBase.TestComplete()


    End Function
#End Region

    ''' <summary>
    ''' Compares the current controls of formName with a list recorded in InitComplete. The current
    ''' list is built the same way, as {Name, GetType().Name} in Controls index order, and
    ''' CompareList306 decides. A mismatch returns Ko with a warning built from General_Message_N,
    ''' #1 replaced by the form name. The parameter shadows the field of the same name, so the
    ''' caller chooses which list is compared.
    ''' </summary>
    Public Function ControlFormOK306(ByVal formName As String, ByVal initControlForm As List(Of String())) As MediaPlus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim mesgBoxContent As Base.V1.Forms.MessageBoxContent = New Base.V1.Forms.MessageBoxContent()
        Dim tmplist As List(Of String()) = New List(Of String())
        Dim frm As AccessInterop.Form = Nothing
        Dim ctl As AccessInterop.Control = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "ControlFormOK306") 'OK

        Try
            ' Forms lists only open forms, so formName must be open; PreTest checks this before
            ' calling here.
            frm = My.Component.ApplicationManager.Application.Forms(formName)
            'récupération des controles une les controles sont récupérer dans les deux listes on les compares
            For i As Integer = 0 To CType(frm, AccessInterop.Form).Controls.Count - 1
                ctl = CType(frm, AccessInterop.Form).Controls(i)
                tmplist.Add({ctl.Name, ctl.GetType().Name})
            Next

            ' Controls added after InitComplete do not fail this check as long as the recorded
            ' ones keep their positions, names and types; see CompareList306.
            If Not CompareList306(initControlForm, tmplist) Then

                mesgBoxContent.Message = My.Component.Resources.AuResources().GetStringValue("General_Message_N").Replace("#1", formName)
                mesgBoxContent.Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                mesgBoxContent.Buttons = Windows.Forms.MessageBoxButtons.OK
                mesgBoxContent.Icon = Windows.Forms.MessageBoxIcon.Exclamation
                TraceHelp.FinTrace(Me.GetType().ToString(), "ControlFormOK306", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, mesgBoxContent)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "ControlFormOK306")
            Throw
        Catch ex As Exception
            ' Unlike the phase methods, the wrapped error is not written with Trace.TraceError
            ' before it is thrown.
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune ControlFormOK306 de pré-test d'une AU", ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x8306_controlformok306_error
            TraceHelp.FinTrace(Me.GetType().ToString(), "ControlFormOK306")
            Throw bex
        Finally
            tmplist = Nothing
            frm = Nothing
            ctl = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "ControlFormOK306", "Ok") 'OK
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Checks the subform's record source against sourceSubForm, ignoring case, wherever the
    ''' subform can be found. It looks first for an open standalone form, then for a SubForm control
    ''' on formName, and last opens Var_SubForm on its own. Every failing branch returns Ko with the
    ''' same warning, General_Message_M with #1 replaced by subFormName, so the warning is built
    ''' before any check.
    ''' </summary>
    Public Function SourceSubFormOK(ByVal formName As String, ByVal subFormName As String, ByVal sourceSubForm As String) As MediaPlus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim mesgBoxContent As Base.V1.Forms.MessageBoxContent = New Base.V1.Forms.MessageBoxContent()
        Dim IsOpen As Boolean = False
        Dim BoolOK As Boolean = False


        TraceHelp.DebutTrace(Me.GetType().ToString(), "SourceSubFormOK")

        Try
            mesgBoxContent.Message = Me.Resources.GetStringValue("General_Message_M").Replace("#1", subFormName)
            mesgBoxContent.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
            mesgBoxContent.Buttons = Windows.Forms.MessageBoxButtons.OK
            mesgBoxContent.Icon = Windows.Forms.MessageBoxIcon.Exclamation

            'verifie sir le sous formulaire existe et si il est ouvert
            For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Count - 1
                ' The name comparison ignores case, so a standalone form open as SF_X matches
                ' sf_x. When found, its RecordSource decides at once: a match ends the loop and a
                ' mismatch returns Ko.
                If My.Component.ApplicationManager.Application.Forms(i).Name.ToLower = subFormName.ToLower Then
                    IsOpen = True
                    If My.Component.ApplicationManager.Application.Forms(i).RecordSource.ToLower() = sourceSubForm.ToLower() Then
                        Exit For
                    Else
                        TraceHelp.FinTrace(Me.GetType().ToString(), "SourceSubFormOK", "ShowDialogAndStartAgain") 'OK
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, mesgBoxContent)
                    End If
                End If
            Next

            'si le sous formulaire n'est pas ouvert
            If Not IsOpen Then
                ' Reached only when the subform is not open on its own. The main form's SubForm
                ' controls are searched by name, ignoring case, and BoolOK records that one was
                ' found. The loop stops only when a record source matches, so among several
                ' controls of that name the first one with a mismatch returns Ko.
                For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms(formName).Controls.Count - 1
                    If (TypeOf My.Component.ApplicationManager.Application.Forms(formName).Controls(i) Is AccessInterop.SubForm) AndAlso CType(My.Component.ApplicationManager.Application.Forms(formName).Controls(i), AccessInterop.SubForm).Name.ToLower = subFormName.ToLower Then
                        BoolOK = True
                        ' A SourceObject that starts with the Var_Report text, both in lower case,
                        ' skips the record-source check entirely, and BoolOK stays set so the
                        ' method passes. Otherwise the embedded form's RecordSource must equal
                        ' sourceSubForm.
                        If Not CType(My.Component.ApplicationManager.Application.Forms(formName).Controls(i), AccessInterop.SubForm).SourceObject.ToLower.StartsWith(My.Component.Resources.AuResources.GetStringValue("Var_Report").ToLower()) Then
                            If CType(My.Component.ApplicationManager.Application.Forms(formName).Controls(i), AccessInterop.SubForm).Form.RecordSource.ToLower = sourceSubForm.ToLower Then
                                Exit For
                            Else
                                TraceHelp.FinTrace(Me.GetType().ToString(), "SourceSubFormOK", "ShowDialogAndStartAgain") 'OK
                                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, mesgBoxContent)
                            End If
                        End If
                    End If
                Next
                ' With no SubForm control of that name either, Var_SubForm is opened on its own
                ' and its RecordSource is checked. PreTest passes Var_SubForm as subFormName, so
                ' this is the same form the earlier searches looked for.
                If Not BoolOK Then
                    'Ouvrir le sous-formulaire
                    My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_SubForm"))

                    If Not My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_SubForm")).RecordSource.ToLower() = sourceSubForm.ToLower() Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "SourceSubFormOK", "ShowDialogAndStartAgain") 'OK
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, mesgBoxContent)
                    End If
                End If
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "SourceSubFormOK")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune SourceSubFormOK de pré-test d'une AU", ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x8306_sourcesubformok_error
            TraceHelp.FinTrace(Me.GetType().ToString(), "SourceSubFormOK")
            Throw bex
        Finally
            ' Fermer le sous-formulaire
            If Not IsOpen And Not BoolOK Then
                ' Closes Var_SubForm whenever neither search found it, which covers the case where
                ' it was opened just above. A form the learner had open, or one shown through the
                ' main form, is left as it is. This also runs on the Ko returns and after an
                ' exception, as long as both flags are still False.
                My.Component.ApplicationManager.Application.DoCmd.Close(AccessInterop.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_SubForm"))
            End If

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "SourceSubFormOK", "Ok") 'OK
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Treats the recorded list as a prefix of the current one. list2 may be longer, but every
    ''' entry of list1 must match the entry at the same index in list2, element by element. With {A,
    ''' T1}, {B, T2} recorded, the current {A, T1}, {B, T2}, {C, T3} gives True, {B, T2}, {A, T1}
    ''' gives False because the positions differ, and a single current entry gives False because
    ''' that list is shorter.
    ''' </summary>
    Public Function CompareList306(ByVal list1 As List(Of String()), ByVal list2 As List(Of String())) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "CompareList306") 'OK

        ' A shorter current list fails at once, before any entry is read.
        If list2.Count < list1.Count Then
            Return False
        ElseIf list2.Count = list1.Count Or list2.Count > list1.Count Then
            For i As Integer = 0 To list1.Count - 1
                ' Each inner array is walked to the length of list1's array. list2(i) has to be at
                ' least as long, which holds when both lists hold the two-element pairs built in
                ' this class.
                For j As Integer = 0 To list1(i).Length - 1
                    If list1(i)(j).ToString() <> list2(i)(j).ToString() Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "CompareList306") 'OK
                        Return False
                    End If
                Next
            Next
        End If
        TraceHelp.FinTrace(Me.GetType().ToString(), "CompareList306") 'OK
        Return True
    End Function

    ''' <summary>
    ''' Collects the subform's current controls as {Name, GetType().Name} pairs from wherever it can
    ''' be found, and passes them with the InitComplete list to common.CompareList. A mismatch
    ''' returns Ko with General_Message_L, #1 replaced by subFormName. The search order is the same
    ''' as in SourceSubFormOK: an open standalone form, then a SubForm control on formName, then
    ''' opening Var_SubForm, which the Finally block closes again.
    ''' </summary>
    Public Function ControlSubFormOK(ByVal formName As String, ByVal subFormName As String, ByVal initControlForm As List(Of String())) As MediaPlus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim mesgBoxContent As Base.V1.Forms.MessageBoxContent = New Base.V1.Forms.MessageBoxContent()
        Dim tmplist As List(Of String()) = New List(Of String())
        Dim ctl As AccessInterop.Control = Nothing
        Dim IsOpen As Boolean = False
        Dim BoolOk As Boolean = False

        TraceHelp.DebutTrace(Me.GetType().ToString(), "ControlSubFormOK")

        Try
            mesgBoxContent.Message = My.Component.Resources.AuResources().GetStringValue("General_Message_L").Replace("#1", subFormName)
            mesgBoxContent.Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
            mesgBoxContent.Buttons = Windows.Forms.MessageBoxButtons.OK
            mesgBoxContent.Icon = Windows.Forms.MessageBoxIcon.Exclamation

            'verifie s'il le sous formulaire existe et si il est ouvert
            For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Count - 1
                ' Found open on its own, its controls are listed through the Forms collection, the
                ' same way InitComplete recorded them.
                If My.Component.ApplicationManager.Application.Forms(i).Name.ToLower = subFormName.ToLower Then

                    IsOpen = True
                    For j As Integer = 0 To My.Component.ApplicationManager.Application.Forms(subFormName).Controls.Count - 1
                        ctl = My.Component.ApplicationManager.Application.Forms(subFormName).Controls(j)
                        tmplist.Add({ctl.Name, ctl.GetType.Name})
                    Next

                End If
            Next

            'Si le sous formulaire n'est pas ouvert
            If Not IsOpen Then
                'Vérifie si le sous-formulaire existe
                For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms(formName).Controls.Count - 1
                    If (TypeOf My.Component.ApplicationManager.Application.Forms(formName).Controls(i) Is AccessInterop.SubForm) Then
                        ' On the main form, a SubForm control counts only when both its name and
                        ' its SourceObject equal subFormName, ignoring case. A control of that
                        ' name that shows another object leaves BoolOk False and leads to the
                        ' branch that opens the form below.
                        If CType(My.Component.ApplicationManager.Application.Forms(formName).Controls(i), AccessInterop.SubForm).Name.ToLower = subFormName.ToLower AndAlso CType(My.Component.ApplicationManager.Application.Forms(formName).Controls(i), AccessInterop.SubForm).SourceObject.ToLower = subFormName.ToLower Then
                            BoolOk = True
                            ' Controls are read through the control's Form property, which is the
                            ' form as embedded in the main form.
                            For j As Integer = 0 To CType(My.Component.ApplicationManager.Application.Forms(formName).Controls(i), AccessInterop.SubForm).Form.Controls.Count - 1
                                ctl = CType(My.Component.ApplicationManager.Application.Forms(formName).Controls(i), AccessInterop.SubForm).Form.Controls(j)
                                tmplist.Add({ctl.Name, ctl.GetType.Name})
                            Next
                        End If
                    End If
                Next
                ' When the subform is neither open nor embedded with that source, Var_SubForm is
                ' opened so its controls can be read, and the Finally block closes it.
                If Not BoolOk Then
                    'l'ouvrir le sous-formulaire
                    My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources().GetStringValue("Var_SubForm"))

                    For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms(subFormName).Controls.Count - 1
                        ctl = My.Component.ApplicationManager.Application.Forms(subFormName).Controls(i)
                        tmplist.Add({ctl.Name, ctl.GetType.Name})
                    Next
                End If
            End If

            ' The comparison is left to the shared common.CompareList. The entries follow the
            ' Controls order of whichever form was read.
            If Not common.CompareList(initControlForm, tmplist) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "ControlSubFormOK", "ShowDialogAndStartAgain") 'OK
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, mesgBoxContent)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "ControlSubFormOK")
            Throw
        Catch ex As Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune ControlSubFormOK de pré-test d'une AU", ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x8306_controlsubformok_error
            TraceHelp.FinTrace(Me.GetType().ToString(), "ControlSubFormOK")
            Throw bex
        Finally
            'fermer le sous-formulaire
            If Not IsOpen And Not BoolOk Then
                ' Closing runs whenever both flags are still False, including after an exception
                ' raised before either was set.
                My.Component.ApplicationManager.Application.DoCmd.Close(AccessInterop.AcObjectType.acForm, My.Component.Resources.AuResources().GetStringValue("Var_SubForm"))
            End If
            tmplist = Nothing
            ctl = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "ControlSubFormOK", "Ok") 'OK
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#Region "Énumération de numérotation des messages d'erreur"
    'Numérotation affectée aux erreurs "traitées" des AU

    ''' <summary>
    ''' Classe des erreurs levées par la classe AU1x8306
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber


        'Erreurs "Traité"
        AU1x8306_preinit_error = 74685410
        ''' <summary>
        ''' Numbers go up by one per member: first the six phases in the order they run, then one
        ''' per check method in the order these methods appear in the class. Each is used by the
        ''' matching Catch block only.
        ''' </summary>
        AU1x8306_init_error = 74685411
        AU1x8306_initcomplete_error = 74685412
        AU1x8306_pretest_error = 74685413
        AU1x8306_test_error = 74685414
        AU1x8306_testcomplete_error = 74685415
        AU1x8306_controlformok306_error = 74685416
        AU1x8306_sourcesubformok_error = 74685417
        AU1x8306_controlsubformok_error = 74685418

    End Enum

#End Region

End Class
