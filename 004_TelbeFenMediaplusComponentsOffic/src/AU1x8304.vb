' This class runs one graded Access exercise in six phases: PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. PreInit checks the application and saves the user's settings into
' auUserParameters, and TestComplete restores them. Init copies the source database into the
' working folder and opens it. InitComplete opens the form in design view and records the table's
' field names and the form's controls, so InitComplete must run before PreTest, whose checks
' compare against those records. Test scores the form, and each phase returns early on a non-Ok
' ReadyState, rethrows WindowsApplicationException unchanged, and wraps any other exception with
' that phase's error number.
Imports System.Math
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access

''' <summary>
''' The shared state in the fields only carries over between phases if the same instance runs every
''' phase.
''' </summary>
Friend Class AU1x8304
    Inherits AssignedUnitModel

#Region "Field(s)"

    ''' <summary>
    ''' Paramètres utilisateur sauvegardés puis restaurés par l'AU.
    ''' </summary>
    Private auUserParameters As New UserParameters

    ''' <summary>
    ''' Classe contenant les différentes méthodes utiles pour les AU.
    ''' </summary>
    Private commonTool As New Tools.Common

    ''' <summary>
    ''' Classe contenant les différentes messages utiles pour les AU.
    ''' </summary>
    Private dialogBoxTool As New DialogBox

    ''' <summary>
    ''' Variable définissant les différents champs de la table à l'initialisation
    ''' </summary>
    Private initFieldTable As New MyListOfString

    ''' <summary>
    ''' Variable définissant les différents controles du formulaire à l'initialisation.
    ''' </summary>
    Private InitControlForm As New List(Of String())

    ''' <summary>
    '''     Nummérote les différentes erreurs pouvant rencontrées dans l'AU
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase has its own number, set on the wrapping exception so a logged error shows
        ''' which phase failed; the values are consecutive in phase order.
        ''' </summary>
        AU1x8304_preinit_error = 74685398
        AU1x8304_init_error = 74685399
        AU1x8304_initcomplete_error = 74685400
        AU1x8304_pretest_error = 74685401
        AU1x8304_test_error = 74685402
        AU1x8304_testcomplete_error = 74685403

    End Enum

#End Region

#Region "Property(ies)"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Dim theReturn As Guid
            Return theReturn
        End Get

    End Property
#End Region

#Region "Protected Property(ies)"
    ''' <summary>
    ''' Shadows the base Paths so callers get the Access-specific Paths type; both the getter and
    ''' the setter use the inherited pioPaths field.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            ' DirectCast throws an InvalidCastException if pioPaths holds any other type; going
            ' through CObj lets the cast compile whatever type pioPaths is declared with.
            Return DirectCast(CObj(Me.pioPaths), TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Method(s)"

    Public Overrides Function PreInit() As ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Resource setup comes first; if it is not Ok, the version check and the saving of
            ' settings never run.
            Dim myReturn As ReadyState = My.Component.PreInit.initAU(Resources)

            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return myReturn
            End If

            '--------------------------
            'contrôle de la version
            '--------------------------
            myReturn = My.Component.PreInit.IsValidApplication()

            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return myReturn
            End If

            ' on vide le répertoire OEM
            commonTool.emptyTheFolder(Paths.WorkingFolder)
            ' Registry values go into auUserParameters, which TestComplete later hands to
            ' RestoreParamDatabase and RestoreParamUser.
            My.Component.PreInit.SaveRegistryValues(auUserParameters)
            '--------------------------
            'tâches communes à chaque AU
            '--------------------------
            My.Component.PreInit.CommonTasks()

            ' The user parameters are saved only after CommonTasks has run, into the same
            ' auUserParameters instance.
            My.Component.PreInit.SaveParamUser(auUserParameters)
            '--------------------------
            'tâches terminales
            '--------------------------
            My.Component.PreInit.FinalTasks(auUserParameters)
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            ' A plain Throw keeps the original stack trace and the ErrorNumber already set by a
            ' lower layer.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with a message naming the class and gets this phase's
            ' number, so callers only ever see WindowsApplicationException.
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8304_preinit_error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the result comes from the base class, not from the helper ReadyState values
        ' checked above.
        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As ReadyState
        DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can reach it.
        Dim myFolderInfo As Client.Plugin.Base.Component.FileInfos
        Try
            Dim myReturn As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            ' Si ce n'est pas OK
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "Init")
                Return myReturn
            End If
            ' Builds a single copy job: SourceFilePath to WorkingFolder, with one file pair whose
            ' names are read from the File_SourceName_1 and File_DestinationName_1 resources.
            Dim myFolderInfos As New Client.Plugin.Base.Component.FolderInfos
            myFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Me.Paths.WorkingFolder
            myFolderInfo = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFolderInfo)
            ' Copie du fichier utile dans le répertoire OEM
            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos, False)
            ' on ouvre la base de données
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

            ' FinalTasks runs only after the copied database has been opened.
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8304_init_error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' The Finally block runs whether or not an exception was thrown.
            myFolderInfo = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        ' As in PreInit, success returns the base class's ReadyState.
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Récupère les informations juste après le chargement du sif
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        ' Declared Nothing before the Try so the Finally block can drop both COM references on
        ' every path.
        Dim mFo_Formation As Microsoft.Office.Interop.Access.Form = Nothing
        Dim controle As Microsoft.Office.Interop.Access.Control = Nothing
        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim myreturn As ReadyState = My.Component.InitComplete.CommonTasks()
            If myreturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "InitComplete")
                Return myreturn
            End If


            ' The form is selected in the database window, then opened in design view, before its
            ' controls are read.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            'ouverture du formulaire en mode création
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcFormView.acDesign)

            ' This snapshot of field names from the exercise table is what FieldTableOK in PreTest
            ' compares the table against.
            initFieldTable = commonTool.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'récupération du formulaire
            mFo_Formation = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            'récupération de la liste des controles du formulaire
            For myIndex As Integer = 0 To mFo_Formation.Controls.Count - 1
                ' Controls are read by index, 0 to Count - 1, from the form opened above.
                controle = mFo_Formation.Controls(myIndex)
                ' Each control is stored as a two-item array, its name then its runtime type name;
                ' ControlFormOK in PreTest compares the form against this list. Entries are added
                ' on each call.
                InitControlForm.Add(New String() {controle.Name, controle.GetType.Name})
            Next

            ' Unlike in Init, the FinalTasks result is checked and returned if it is not Ok.
            myreturn = My.Component.InitComplete.FinalTasks()
            If myreturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "InitComplete")
                Return myreturn
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8304_initcomplete_error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        Finally
            mFo_Formation = Nothing
            controle = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As ReadyState
        DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim myReturn As ReadyState = My.Component.PreTest.CommonTasks()
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If
            ' The application is activated before any of the state checks below.
            My.Component.ApplicationManager.Activate()
            ' Checks that the working copy opened in Init, named by the File_DestinationName_1
            ' path, is the open database.
            myReturn = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If
            ' la table doit exister
            myReturn = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If
            ' le formulaire doit exister
            myReturn = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If
            ' le formulaire doit être ouvert
            myReturn = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If

            ' le formulaire doit être actif
            myReturn = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If
            ' on vérifie le mode édition
            myReturn = My.Component.PreTest.IsInEditMode(False)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If
            ' Vérification du mode pour le formulaire principal
            myReturn = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If
            ' Vérification du mode pour la table
            myReturn = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If

            ' Comparaison du formulaire source
            myReturn = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_SourceForm"))
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If
            ' Comparaison de la table
            myReturn = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If
            ' Vérification de la structure du formulaire
            myReturn = My.Component.PreTest.ControlFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), InitControlForm)
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If
            ' The final tasks run only when every structural check has passed.
            myReturn = My.Component.PreTest.FinalTasks()
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return myReturn
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8304_pretest_error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        ' A passing PreTest ends with the base class's ReadyState.
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        ' Declared before the Try so the Finally block can release the reference.
        Dim myFo_Formation As Microsoft.Office.Interop.Access.Form = Nothing
        ' result is ByRef and is replaced on entry, so the caller gets a new Result even when an
        ' exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' The form is looked up by name in the open Forms collection; PreTest has already
            ' checked that it exists, is open and is active.
            myFo_Formation = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            Dim myIntIndex As Integer

            '1er cas pour le formulaire
            For myIntIndex = 0 To myFo_Formation.Controls.Count - 1

                ' F2 les champs sont modifiables
                Dim myTextBox As Microsoft.Office.Interop.Access.TextBox = TryCast(myFo_Formation.Controls.Item(myIntIndex), Microsoft.Office.Interop.Access.TextBox)
                ' TryCast returns Nothing for every control that is not a TextBox, so only text
                ' boxes are judged. The first enabled one ends the test with the Html_Response_SRF
                ' message and without setting Score. For example, with controls label, disabled
                ' text box, enabled text box, the loop stops on the third. A form with no enabled
                ' text box, or with no controls at all, goes on to score 100.
                If myTextBox IsNot Nothing AndAlso myTextBox.Enabled Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    ' A failed exercise still returns Ok: the ReadyState reports that the test
                    ' ran, and result carries the verdict.
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            'S'il n'a pas détecter d'erreur
            result.Score = 100
            ' Reached only when the loop found no enabled text box.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            ' As in the other phases, WindowsApplicationException passes through unchanged.
            Throw
        Catch ex As Exception
            ' This phase joins the message with & rather than String.Concat; the result is the
            ' same text.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8304_test_error
            Trace.TraceError("Error : " & wae.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            myFo_Formation = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test returns its own Ok state rather than the base class's result.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Tâches communes à toutes les AU, exceptés les spécifiques PPP.
            Dim myReturn As ReadyState = My.Component.TestComplete.CommonTasks()
            ' When CommonTasks is not Ok, the restore steps below are skipped.
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only in the None state are the working-folder files still closed. A failure
                ' while closing is returned in place of the CommonTasks state, and otherwise the
                ' CommonTasks state itself is returned.
                If myReturn.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim myCloseReturn As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If myCloseReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return myCloseReturn
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReturn
            End If
            ' Database parameters come from the auUserParameters instance saved in PreInit, and
            ' are restored before the working file is closed.
            My.Component.TestComplete.RestoreParamDatabase(auUserParameters)
            ' Fermeture de la base
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            ' fermer toutes les autres feuilles
            myReturn = My.Component.TestComplete.CloseOtherFiles()
            ' The user parameters below are only restored if the other files closed with an Ok
            ' state.
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReturn
            End If

            ' User parameters are restored after the working database and the other files are
            ' closed, and before the final folder cleanup.
            My.Component.TestComplete.RestoreParamUser(auUserParameters)
            ' fermer les fichiers dans les répertoires Jalralor
            myReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' A failure here returns before the final tasks run on the working folder.
            If myReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReturn
            End If
            ' tâches terminales
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x8304_testcomplete_error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        ' A full cleanup ends with the base class's ReadyState, as PreInit does.
        Return MyBase.TestComplete()
    End Function

#End Region
End Class
