' Runs one Outlook exercise through the assigned-unit lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit checks the environment and saves registry and user
' settings into the userParameters field, and TestComplete restores them from that same instance,
' so the object must live across all phases. Init copies a file and builds a contacts folder with
' items, and InitComplete gives the item tagged "contact-9" a business-card view and layout.
' PreTest checks that the folder and the item still exist, and Test scores the card. Each phase
' stops at the first non-Ok ReadyState, passes WindowsApplicationException through unchanged, and
' wraps any other exception with a phase-specific error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports O = Microsoft.Office.Interop.Outlook
Imports System.Xml

Friend Class AU7x6409
    Inherits AssignedUnitModel
    ''' <summary>
    ''' One error number per lifecycle phase, numbered consecutively from PreInit to TestComplete.
    ''' Each is assigned to ErrorNumber only when that phase wraps an unexpected exception.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6409_PreInit_Error = 43506623
        AU7x6409_Init_Error = 43506624
        AU7x6409_InitComplete_Error = 43506625
        AU7x6409_PreTest_Error = 43506626
        AU7x6409_Test_Error = 43506627
        AU7x6409_TestComplete_Error = 43506628
    End Enum

    '********************************************************************************************************************************************************************************************
    '*  Déclaration des variables
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Shared by every phase after PreInit. It creates, finds, tags and views the exercise folder
    ''' under the default Contacts folder, so Init must have run before the later phases can find
    ''' anything.
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Provides the explorer display helpers and the inspector check used by Test.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogBox As New DialogBox

    ''' <summary>
    ''' The getter has no Return, so it yields the default Guid value.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    '********************************************************************************************************************************************************************************************
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            ' Re-exposes the base Paths under the component's own Paths type. The setter writes
            ' through to MyBase.Paths, so the base class and this class always see the same
            ' object.
            Return MyBase.Paths

        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
    '********************************************************************************************************************************************************************************************
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each check below returns at the first non-Ok state, so later side effects are skipped.
        ' For example, if the dialog-box check fails, no registry values are saved.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim ret As ReadyState
            ret = My.Component.PreInit.initAU(Resources)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ret = My.Component.PreInit.IsValidApplication()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            'Vérification que la boite de dialogue est fermée
            ret = My.Component.PreInit.IsDialogBoxClosed
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            'Sauvegarde des clés de Registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Lancement des opérations de Pre-init communes
            ret = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            ' Registry values are saved before the common tasks run, so TestComplete has the
            ' earlier values to restore even if something later changes them.
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            'Verification du compte utilisé
            ret = My.Component.PreInit.isCorrectAccount
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            'Sauvegarde des parametres utilisateurs
            '-------------------------------------------------------------------------------------------------------------------------------------------------
            My.Component.PreInit.SaveParamUser(userParameters)

            'Affichage de la vue standard et suppression du volet de lecture
            '-------------------------------------------------------------------------------------------------------------------------------------------------
            common.displayExplorer(O.OlDefaultFolders.olFolderContacts, O.OlWindowState.olMaximized)

            'Lancement des opérations de final init communes
            '-------------------------------------------------------------------------------------------------------------------------------------------------
            ret = My.Component.PreInit.FinalTasks()
            ' MyBase.PreInit is reached only when every check above returned Ok.
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ret
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim generateException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe" + " : " + Me.GetType.ToString, ex)
            generateException.ErrorNumber = enuExceptionNumber.AU7x6409_PreInit_Error

            Trace.TraceError("Error" + " : " + generateException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw generateException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
        '-------------------------------------------------------------------------------------------------------------------------------------------------
    End Function '   PreInit
    '********************************************************************************************************************************************************************************************
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim mapiFolder As O.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fsInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim fsInfo As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        ' Order matters here. The file copy and the folder creation both use Paths, and the folder
        ' object is needed by createJalralorItems, ShowAsOutlookAB and displayFolder in turn.
        Try
            Dim ret As ReadyState
            'Lancement des opérations d'init communes
            ret = My.Component.Init.CommonTasks
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return ret
            End If

            'Copy de la photo
            fsInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Both folder locations come from Paths, so Paths must already be set when Init runs.
            fsInfos.SourceFolder = Paths.SourceFilePath
            fsInfos.DestinationFolder = Paths.Workingfolder
            ' The picture is copied into the working folder before createJalralorItems runs
            ' with the same Paths.
            fsInfo = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fsInfos.FileInfosList.Add(fsInfo)
            ' Only the one source/destination pair added above is copied.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fsInfos, False)

            'Creation du dossier JALRALOR - Exercice
            mapiFolder = jalralorManager.createJalralorExerciseFolder(O.OlDefaultFolders.olFolderContacts)

            'Creation des items
            jalralorManager.createJalralorItems(mapiFolder, Paths)

            'Inserer le dossier dans le carnet d'adresses
            mapiFolder.ShowAsOutlookAB = True

            'Pré-afficher dans l'explorateur oulook
            common.displayFolder(mapiFolder)

            'Lancement des opérations de final init communes
            My.Component.Init.FinalTasks()
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim generateException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe" + " : " + Me.GetType.ToString, ex)
            generateException.ErrorNumber = enuExceptionNumber.AU7x6409_Init_Error
            Trace.TraceError("Error" + " : " + generateException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw generateException
        Finally
            ' Runs on every exit path, including the early return and both rethrows.
            fsInfos = Nothing
            fsInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
        '-------------------------------------------------------------------------------------------------------------------------------------------------
    End Function 'Init
    '********************************************************************************************************************************************************************************************
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim ret As ReadyState
            'Lancement des opérations d'initcomplete communes
            ret = My.Component.InitComplete.CommonTasks
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If


            'Chargement du dossier JALRALOR - Exercice
            Dim oFolder As O.MAPIFolder = jalralorManager.getJalralorExerciseFolder(O.OlDefaultFolders.olFolderContacts)
            ' The item is found by its "contact-9" tag rather than by name. If it is missing or is
            ' not a ContactItem, the code below fails and the failure is reported as
            ' InitComplete_Error.
            Dim oContact As O.ContactItem = CType(jalralorManager.getObjectTaggedFromFolder("contact-9", oFolder), O.ContactItem)

            'Afficher la carte de visite
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder _
                                       , JalralorFolderManager.viewType.contactBusinessCardView, JalralorFolderManager.sort.byReceivedDate, False)

            ' The card layout comes from the "var_xmlcard" resource and is saved at once. Test
            ' later reads this same property back.
            oContact.BusinessCardLayoutXml = My.Component.Resources.AuResources.GetStringValue("var_xmlcard")
            oContact.Save()

            'Lancement des opérations de final initcomplete communes
            ret = My.Component.InitComplete.FinalTasks()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim generateException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe" + " : " + Me.GetType.ToString, ex)
            generateException.ErrorNumber = enuExceptionNumber.AU7x6409_InitComplete_Error
            Trace.TraceError("Error" + " : " + generateException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw generateException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
        '-------------------------------------------------------------------------------------------------------------------------------------------------
    End Function 'InitComplete
    '********************************************************************************************************************************************************************************************
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Unlike the other phases, several early returns here do not call FinTrace.
        Dim oFolder As O.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim ret As ReadyState
            'Lancement des opérations de Pre-test communes
            ret = My.Component.PreTest.CommonTasks
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            'Verification que l'Explorateur est toujours présent
            ret = My.Component.PreTest.hasExplorer
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            'Verification que le dossier Jalralor - Exercice est présent
            oFolder = jalralorManager.getJalralorExerciseFolder(O.OlDefaultFolders.olFolderContacts)
            ret = My.Component.PreTest.FolderExists(oFolder)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            'Verification que l'item 9 est toujours présent
            ret = My.Component.PreTest.hasCorrectItemInFolder("contact-9", oFolder, True)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return ret
            End If
            ' Reached only after the explorer, the folder and the "contact-9" item have all been
            ' confirmed.
            My.Component.ApplicationManager.Activate(False)
            'Lancement des opérations de final pretest communes
            ret = My.Component.PreTest.FinalTasks
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim generateException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe" + " : " + Me.GetType.ToString, ex)
            generateException.ErrorNumber = enuExceptionNumber.AU7x6409_PreTest_Error
            Trace.TraceError("Error" + " : " + generateException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw generateException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
        '-------------------------------------------------------------------------------------------------------------------------------------------------
    End Function 'PreTest
    '********************************************************************************************************************************************************************************************
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oFolder As O.MAPIFolder

        Dim objetFichier As O.ContactItem
        Dim contenuHTML As String = String.Empty
        Dim contientImage As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result is assigned before anything can fail, so the caller never gets the previous
        ' Result object back, even when an exception is thrown.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            oFolder = jalralorManager.getJalralorExerciseFolder(O.OlDefaultFolders.olFolderContacts)
            objetFichier = CType(jalralorManager.getObjectTaggedFromFolder("contact-9", oFolder), O.ContactItem)

            ' When the contact's inspector is open, the layout is read from the item that window
            ' is editing. Otherwise it is read from the stored contact.
            If common.isInspectorOpened(objetFichier.GetInspector) = True Then
                contenuHTML = (CType(objetFichier.GetInspector.CurrentItem, O.ContactItem)).BusinessCardLayoutXml
            Else
                contenuHTML = objetFichier.BusinessCardLayoutXml
            End If

            'Verification de la présence d'un logo
            Dim reader As XmlReader = XmlReader.Create(New System.IO.StringReader(contenuHTML))
            reader.Read()
            If reader.ReadToFollowing("img") = False Then
                contientImage = False
            Else
                contientImage = True
            End If
            reader.Close()

            ' Both operands are always evaluated, because And does not short-circuit. Worked
            ' cases: no img and no picture gives 0 with Html_Response_A; a picture, with or
            ' without an img, gives 0 with Html_Response_B; an img with no picture falls through
            ' to 100.
            If contientImage = False And objetFichier.HasPicture = False Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                ' Early returns here still report Ok, because a low score is a normal result and
                ' not an error. These returns skip FinTrace.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If objetFichier.HasPicture = True Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the layout contains an img element and the contact has no picture.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim generateException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe" + " : " + Me.GetType.ToString, ex)
            generateException.ErrorNumber = enuExceptionNumber.AU7x6409_Test_Error
            Trace.TraceError("Error" + " : " + generateException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw generateException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        '-------------------------------------------------------------------------------------------------------------------------------------------------
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function 'Test
    '********************************************************************************************************************************************************************************************
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim ret As ReadyState
            'Lancement des opérations de Post-test communes
            ret = My.Component.TestComplete.CommonTasks
            ' In the ShowDialogAndWaitForManualAction state, the method returns with the registry
            ' values still saved and not restored. Any other non-Ok state restores them first. In
            ' both cases the user parameters and the folder view are left unrestored.
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If ret.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    'Restauration des clés de Registre
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return ret
            End If

            'Restauration des paramètres utilisateurs
            '-------------------------------------------------------------------------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Suppression de la vue du dossier Jalralor - Exercice
            '-------------------------------------------------------------------------------------------------------------------------------------------------------
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(O.OlDefaultFolders.olFolderContacts))

            'Restauration des clés de registre
            '-------------------------------------------------------------------------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            'Lancement des opérations de final testcomplete communes
            My.Component.TestComplete.FinalTasks(Paths)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim generateException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe" + " : " + Me.GetType.ToString, ex)
            generateException.ErrorNumber = enuExceptionNumber.AU7x6409_TestComplete_Error
            Trace.TraceError("Error" + " : " + generateException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw generateException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
        '-------------------------------------------------------------------------------------------------------------------------------------------------
    End Function 'TestComplete
End Class
