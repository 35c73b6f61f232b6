' Runs one Outlook contacts exercise through the assigned-unit lifecycle. PreInit prepares Outlook
' and saves the user's registry and parameter values. Init builds an exercise contacts folder with
' its items and three coloured categories, and InitComplete applies a named contact list view.
' PreTest checks that Outlook is in a gradable state, Test scores the categories the user gave to
' tagged contacts, and TestComplete undoes the setup. Later phases look up the folder Init created
' and the view InitComplete applied, and TestComplete restores what PreInit stored in
' userParameters, so the phases rely on running in that order.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Outlook

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools


''' <summary>
''' Everything the phases share lives either in Outlook (the exercise folder, its tagged items, the
''' view and the categories) or in the helper fields below. A failing check ends a phase early and
''' its ReadyState goes back to the caller.
''' </summary>
Friend Class AU7x6118
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds one error code per method of this class, each one more than the previous. A code is
    ''' set as ErrorNumber only when an unexpected exception is wrapped in that method's catch
    ''' block.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU7x6118_PreInit_Error = 42506572
        AU7x6118_Init_Error = 42506573
        AU7x6118_InitComplete_Error = 42506574
        AU7x6118_PreTest_Error = 42506575
        AU7x6118_Test_Error = 42506576
        AU7x6118_TestComplete_Error = 42506577
        AU7x6118_OtherChangesCategory_Error = 42506578
        AU7x6118_hasCategory_Error = 42506579

    End Enum

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit, then read back by
    ''' RestoreParamUser and RestoreRegistryValues in TestComplete, so the same instance must live
    ''' across all phases.
    ''' </summary>
    Private userParameters As Tools.UserParameters = New Tools.UserParameters
    ''' <summary>
    ''' Creates, finds, tags, views and deletes the exercise folder for the default contacts folder;
    ''' every phase from Init onwards reaches the folder only through this object.
    ''' </summary>
    Private jalralorManager As Tools.JalralorFolderManager = New Tools.JalralorFolderManager
    ''' <summary>
    ''' Used by PreInit to show the contacts explorer maximised and by Init to display the exercise
    ''' folder.
    ''' </summary>
    Private commonTools As Tools.Common = New Tools.Common
    Private dialogBox As Tools.DialogBox = New Tools.DialogBox

	
    ' Guid correspondant à l'UA
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ' Propriétés surchargées

    Protected Shadows Property Paths() As Global.TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            ' Reinterprets the base class paths as the Outlook component's Paths type so that
            ' SourceFilePath and Workingfolder are reachable; if the base holds any other type,
            ' CType throws InvalidCastException.
            Return CType(MyBase.Paths, Global.TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal value As Global.TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ' Méthodes réécrites ou surchargées de AssignedUnitModel

    ''' <summary>
    ''' Pré-initialisation de l'UA
    ''' </summary>
    ''' <remarks>Ne pas utiliser cette méthode sans son pendant à la fin</remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' The checks run in a fixed order, and each must return Ok before the next one starts.
        ' Registry values are saved before CommonTasks opens the application, and user parameters
        ' are saved only after the account check passes.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try


            Dim enReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' initialisation UA
            enReadyState = My.Component.PreInit.initAU(Me.Resources)
            If enReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'vérification de la version d'office 

                enReadyState = My.Component.PreInit.IsValidApplication()
                If enReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'vérification qu'il n'y a pas de dialogue ouvert

                    enReadyState = My.Component.PreInit.IsDialogBoxClosed
                    If enReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        'enregistrement des valeurs de registre 
                        My.Component.PreInit.SaveRegistryValues(Me.userParameters)


                        'Ouverture application, fichier
                        enReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
                        If enReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                            'vérif et paramétrage du compte utilisateur Jalralor
                            enReadyState = My.Component.PreInit.isCorrectAccount()
                            If enReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                                'Sauvegarde des paramètres utilisateurs à modifier  
                                My.Component.PreInit.SaveParamUser(Me.userParameters)

                                ' Shows the default contacts folder maximised before FinalTasks,
                                ' so the user starts the exercise from the contacts explorer.
                                commonTools.displayExplorer(OlDefaultFolders.olFolderContacts, OlWindowState.olMaximized)
                                enReadyState = My.Component.PreInit.FinalTasks()

                                ' An Ok state here leaves the nested checks and reaches the base
                                ' PreInit below; any other state is returned without calling the
                                ' base.
                                If enReadyState.ReadyState <> enReadyState.enuReadyState.Ok Then
                                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                                    Return enReadyState
                                End If
                            Else
                                Return enReadyState
                            End If

                        Else
                            Return enReadyState
                        End If


                    Else
                        Return enReadyState
                    End If
                Else
                    Return enReadyState
                End If
            Else
                Return enReadyState
            End If

           

        Catch ex As Common.Exceptions.WindowsApplicationException

            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown unchanged rather than wrapped a second time.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            Dim newEx As WindowsApplicationException
            ' Any other exception is wrapped with the class name and the PreInit error code,
            ' logged through Trace, then thrown.
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6118_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check above returned Ok, so the base pre-initialisation runs
        ' last.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialisation de l'UA
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oJalralorFolder As MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim efile As Client.Plugin.Base.Component.FileInfos
        Dim esource As Client.Plugin.Base.Component.FolderInfos
        Dim edestination As Client.Plugin.Base.Component.FolderInfos

        Try
            ' Traitements communs
            Dim enReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Only a non-Ok result from the common tasks stops Init; the folder and category steps
            ' below return no state and report failure only by throwing.
            enReadyState = My.Component.Init.CommonTasks()
            If enReadyState.ReadyState <> enReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return enReadyState
            End If

            'Travail sur les dossiers
            esource = New Client.Plugin.Base.Component.FolderInfos
            esource.SourceFolder = Paths.SourceFilePath
            esource.DestinationFolder = Paths.Workingfolder
            ' The folder is created first and then looked up again, so the reference used below
            ' comes from the same lookup PreTest, Test and TestComplete perform.
            jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            oJalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            'categories
            For i As Integer = 3 To 1 Step -1
                ' Walks the category names from 3 down to 1 and tests each against the default
                ' store's category list. Only a name whose lookup gives Nothing is added, so a
                ' category that already exists keeps its current colour.
                If My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString)) Is Nothing Then

                    ' Colours follow the resource index: name 1 red, name 2 green, name 3 blue.
                    ' Test later expects names 1 and 2 on contacts 9 to 14, and name 3 on contacts
                    ' 15 and 16.
                    If i = 1 Then
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString), OlCategoryColor.olCategoryColorRed)
                    End If

                    If i = 2 Then
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString), OlCategoryColor.olCategoryColorGreen)
                    End If

                    If i = 3 Then
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString), OlCategoryColor.olCategoryColorBlue)
                    End If
                End If
            Next i

            '  creation des items dans le dossier Jalralor dossier
            jalralorManager.createJalralorItems(oJalralorFolder, Me.Paths)

            ' Exposes the exercise folder as an Outlook address book once its items exist.
            oJalralorFolder.ShowAsOutlookAB = True

            'parametrage de la vue
            commonTools.displayFolder(oJalralorFolder)

            ' Traitements communs
            My.Component.Init.FinalTasks()


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6118_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx

        Finally
            'libération mémoire des objets
            esource = Nothing
            efile = Nothing
            edestination = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only after the common tasks returned Ok and no step threw; the result of the
        ' final tasks above is not checked before the base Init runs.
        Return MyBase.Init()



    End Function

    ''' <summary>
    ''' Post-initialisation de l'UA
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oControl As Microsoft.Office.Core.CommandBarControl
        Dim jalralorView As Microsoft.Office.Interop.Outlook.View = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try


            ' Traitements communs
            Dim enReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Only a non-Ok state from the common tasks prevents the view from being applied.
            enReadyState = My.Component.InitComplete.CommonTasks()
            If enReadyState.ReadyState <> enReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return enReadyState
            End If

            ' The view is applied to the folder shown in the active explorer, as a contact list
            ' sorted by category. PreTest later looks for this same view name, "JALRALOR".
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, tools.JalralorFolderManager.viewType.contactListView, Tools.JalralorFolderManager.sort.byCategory, False)


            ' Traitements communs
            enReadyState = My.Component.InitComplete.FinalTasks()
            ' A non-Ok state from the final tasks is returned as is; only Ok lets the base
            ' InitComplete run.
            If enReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return enReadyState
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6118_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            'Libération mémoire
            oControl = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")


        ' Same rule as the other phases: the base implementation runs only after every check here
        ' has passed.
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Pré-test de l'UA
    ''' </summary>
    ''' <remarks>Ne pas utiliser cette méthode sans son pendant à la fin</remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oCurrentContact As ContactItem = Nothing
        Dim mContent As New MessageBoxContent
        Dim jalralorFolder As MAPIFolder = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Traitements communs
            Dim enReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Each check below returns as soon as its state is not Ok. Checks further down assume
            ' the earlier ones passed; for example, the folder checks need an active contacts
            ' explorer.
            enReadyState = My.Component.PreTest.CommonTasks()
            If enReadyState.ReadyState <> enReadyState.enuReadyState.Ok Then
                Return enReadyState
            End If

            ' Needs an explorer to exist before Outlook is activated and ActiveExplorer is read on
            ' the next steps.
            enReadyState = My.Component.PreTest.hasExplorer()
            If enReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return enReadyState
            End If

            'activation d'Outlook au premier plan
            My.Component.ApplicationManager.Activate(False)

            'verifier que c'est le bon explorer
            enReadyState = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, OlItemType.olContactItem)
            ' The active explorer must display contact items; otherwise its state is returned
            ' before the exercise folder is even looked up.
            If enReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return enReadyState
            End If


            ' The folder is looked up again rather than kept from Init, so FolderExists decides
            ' whether it is still present before it is tested further.
            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)
            enReadyState = My.Component.PreTest.FolderExists(jalralorFolder)
            If enReadyState.ReadyState <> enReadyState.enuReadyState.Ok Then
                Return enReadyState
            End If

            ' Checks that the exercise folder is the one being shown, in the named table view and
            ' with the expected number of items.
            enReadyState = My.Component.PreTest.isFolderActive(jalralorFolder)
            If enReadyState.ReadyState <> enReadyState.enuReadyState.Ok Then
                Return enReadyState
            End If


            ' The name "JALRALOR" must match the view applied in InitComplete.
            enReadyState = My.Component.PreTest.isCurrentViewActive("JALRALOR", OlViewType.olTableView, jalralorFolder)
            If enReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return enReadyState
            End If

            enReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(jalralorFolder)
            If enReadyState.ReadyState <> enReadyState.enuReadyState.Ok Then
                Return enReadyState
            End If

            'Verification du contact 
            For j As Integer = 9 To 16

                ' Contacts tagged contact-9 through contact-16, eight in all, must each pass
                ' isCorrectContact before grading. The lookup result is cast straight to
                ' ContactItem.
                oCurrentContact = DirectCast(jalralorManager.getObjectTaggedFromFolder("contact-" & j.ToString, jalralorFolder), ContactItem)

                ' The first contact that fails stops the loop. A warning box with an OK button and
                ' an exclamation icon is prepared and returned as ShowDialogAndStartAgain.
                If Not My.Component.PreTest.isCorrectContact(oCurrentContact, False) Then
                    With mContent
                        .Message = My.Component.Resources.AuResources.GetStringValue("General_Message_D")
                        .Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mContent)
                End If
            Next

            'verfier qu ont a toujours les categories
            For i As Integer = 1 To 3
                ' Category names 1 to 3 must still exist in the store, because Test compares
                ' contact categories with these same resource names.
                enReadyState = My.Component.PreTest.hasStillCategory(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString))
                If enReadyState.ReadyState <> enReadyState.enuReadyState.Ok Then
                    Return enReadyState
                End If
            Next


            ' Traitements communs
            enReadyState = My.Component.PreTest.FinalTasks()
            If enReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enReadyState
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6118_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when the final tasks returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test de l'UA
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oContactSuppl As ContactItem = Nothing
        Dim oContactHenr As ContactItem = Nothing
        Dim jalralorFolder As MAPIFolder = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The Result is created before the Try block, so the ByRef argument already holds a fresh
        ' object if an exception is thrown below.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            ' Grading goes in two steps. First, if any of contacts 9 to 14 no longer carries
            ' exactly its expected category, the answer scores 0 with response B. Only then are
            ' contacts 15 and 16 examined.
            If otherChangesCategory(jalralorFolder) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Cas etape 1
            oContactSuppl = jalralorManager.getObjectTaggedFromFolder("contact-15", jalralorFolder)
            ' Contacts 15 and 16 are the two the user had to categorise; both are read before
            ' either is checked.
            oContactHenr = jalralorManager.getObjectTaggedFromFolder("contact-16", jalralorFolder)

            ' A Nothing category string on either contact scores 0 with response A. This also
            ' keeps hasCategory from calling Split on Nothing.
            If oContactSuppl.Categories Is Nothing Or oContactHenr.Categories Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Both contacts must carry category name 3 somewhere in their category list; if either
            ' lacks it, the score is 0 with response A.
            If Not hasCategory(oContactSuppl) Or Not hasCategory(oContactHenr) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Example: contacts 9 to 12 hold only name 1, contacts 13 and 14 hold only name 2, and
            ' contacts 15 and 16 each hold a list that contains name 3. All three checks then
            ' pass, and the score is 100.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6118_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        ' Every scored outcome, including a score of 0, returns Ok. The result is carried in the
        ' ByRef Result, and the base Test is not called.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' TestComplete de l'UA
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim jalralorFolder As MAPIFolder = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Traitements communs
            Dim enReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' When the common tasks do not return Ok, registry values are restored before
            ' returning. The one exception is ShowDialogAndWaitForManualAction, for which
            ' restoration is skipped.
            enReadyState = My.Component.TestComplete.CommonTasks()
            If enReadyState.ReadyState <> enReadyState.enuReadyState.Ok Then
                If enReadyState.ReadyState <> enReadyState.enuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(Me.userParameters)

                End If
                Return enReadyState


            End If

            'remettre les valeurs 
            My.Component.TestComplete.RestoreParamUser(Me.userParameters)

            '  suppression des categories des items dans le dossier Jalralor
            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)


            ' Clears the category string of every contact item in the exercise folder, if that
            ' folder is still found. Items of other types are left as they are, and the store's
            ' category list is not changed here.
            If jalralorFolder IsNot Nothing Then
                For Each item In jalralorFolder.Items
                    If TypeOf (item) Is ContactItem Then
                        ' Assigning an empty string removes all categories from the contact at
                        ' once, whatever list it held.
                        DirectCast(item, ContactItem).Categories = DirectCast(String.Empty, String)
                    End If
                Next
                jalralorFolder = Nothing
            End If

            'suppression de la vue jalralor 
            jalralorManager.deleteJalralorView(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts))

            ' suppression du dossier jalralor et des items

            jalralorManager.deleteJalralorExerciceFolders(OlDefaultFolders.olFolderContacts)

            'remettre les valeurs 
            My.Component.TestComplete.RestoreRegistryValues(Me.userParameters)

            ' Cleanup order is: user parameters, item categories, the view on the default contacts
            ' folder, the exercise folders, and lastly the registry values. The final tasks then
            ' receive the component paths.
            My.Component.TestComplete.FinalTasks(Me.Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6118_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only if none of the cleanup steps threw.
        Return MyBase.TestComplete()

    End Function
    ''' <summary>
    ''' Returns True as soon as one of contacts 9 to 14 has a category string that is Nothing or
    ''' differs from its expected single name: name 1 for contacts 9 to 12, and name 2 for contacts
    ''' 13 and 14. It returns False only when all six match.
    ''' </summary>
    Private Function otherChangesCategory(ByVal ofolder As MAPIFolder) As Boolean

        Dim oCurrentContact As ContactItem = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "otherChangesCategory")

        Try
            ' The match compares whole strings, not list entries. A contact holding name 1 plus a
            ' second category gives a longer string, which counts as a change.
            For i As Integer = 9 To 12
                oCurrentContact = jalralorManager.getObjectTaggedFromFolder("contact-" + i.ToString, ofolder)
                If oCurrentContact.Categories Is Nothing Then
                    Return True
                End If
                ' Not applies to the result of the equality test, so the branch is taken whenever
                ' the string differs from category name 1.
                If Not oCurrentContact.Categories = My.Component.Resources.AuResources.GetStringValue("category_name_1") Then
                    Return True
                End If
            Next

            ' Contacts 13 and 14 are held to category name 2 under the same whole-string rule.
            For i As Integer = 13 To 14
                oCurrentContact = jalralorManager.getObjectTaggedFromFolder("contact-" + i.ToString, ofolder)
                If oCurrentContact.Categories Is Nothing Then
                    Return True
                End If
                If Not oCurrentContact.Categories = My.Component.Resources.AuResources.GetStringValue("category_name_2") Then
                    Return True
                End If
            Next
            ' Contacts 15 and 16 are never examined here; Test checks them separately with
            ' hasCategory.
            Return False


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "otherChangesCategory")
            Throw

        Catch ex As Exception

            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du otherChangesCategory de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6118_OtherChangesCategory_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "otherChangesCategory")
            Throw newEx

        End Try

    End Function
    ''' <summary>
    ''' Unlike the exact match in otherChangesCategory, this accepts category name 3 anywhere in a
    ''' semicolon-separated list. The caller must ensure Categories is not Nothing; otherwise Split
    ''' fails and the error is wrapped with the hasCategory code.
    ''' </summary>
    Private Function hasCategory(ByVal oContact As ContactItem) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "hasCategory")

        Dim tab() As String

        Try

            ' Example: a list "A; B" splits into "A" and " B". Trimming each part before comparing
            ' lets " B" match a resource name "B".
            tab = oContact.Categories.Split(";"c)

            For i = 0 To tab.Length - 1
                ' Returns on the first entry equal to category name 3, so duplicates in the list
                ' do not matter; an empty string yields a single empty entry and the result is
                ' False.
                If tab(i).Trim = My.Component.Resources.AuResources.GetStringValue("category_name_3") Then
                    Return True
                End If
            Next

            Return False


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasCategory")
            Throw

        Catch ex As Exception

            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du hasCategory de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6118_hasCategory_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasCategory")
            Throw newEx

        End Try

    End Function

End Class
