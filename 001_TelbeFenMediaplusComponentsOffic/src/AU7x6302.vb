' Grades an Outlook exercise in which an appointment tagged JALRALOR, open in an inspector window,
' must be made recurring with a given pattern. The work runs through the assigned unit phases
' PreInit, Init, PreTest, Test and TestComplete. PreInit checks the Outlook session and account,
' saves registry and user settings into the userParameters field and shows the calendar.
' TestComplete restores those same settings, so both phases must run on one instance, in that
' order. Test scores the appointment 0 or 100 from its recurrence state and recurrence text, and
' TestComplete discards the appointment and removes the calendar view.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports Component = TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

''' <summary>
''' Au 7-1-7 : Créer une nouvelle fréquence de récurrence
''' Objectif : Créer un rendez-vous régulier tous les mois avec l'objet JALRALOR.
''' </summary>
Friend Class AU7x6302
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers, one per phase. A phase's catch block sets its number on the
    ''' WindowsApplicationException it builds around an unexpected exception, so a caller can tell
    ''' by ErrorNumber which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x6302_PreInit_Error = 42506439
        AU7x6302_Init_Error = 42506440
        AU7x6302_InitComplete_Error = 42506441
        AU7x6302_PreTest_Error = 42506442
        AU7x6302_Test_Error = 42506443
        AU7x6302_TestComplete_Error = 42506444
    End Enum

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit, and read back by RestoreParamUser
    ''' and RestoreRegistryValues in TestComplete, so it carries the saved settings from the first
    ''' phase to the last.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used only in TestComplete, to delete the exercise appointment and the calendar view.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Helper used in every phase: PreInit and Init use it to show the calendar, and the later
    ''' phases use it to find the open appointment tagged JALRALOR.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogBox As New Tools.DialogBox
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Dim toReturn As Guid
            Return toReturn
        End Get
    End Property
    ''' <summary>
    ''' Entry ID passed to getItemFromId in TestComplete, together with the StoreID of the default
    ''' Drafts folder, to locate the item to delete.
    ''' </summary>
    Private entryId As String = String.Empty

    ''' <summary>
    ''' Shadows the base Paths to expose it as Component.Paths. The getter casts the base value, so
    ''' a base value of another type makes the cast throw InvalidCastException.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#Region "PreInit"

    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns>Un Readystate</returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' Each check below returns the first ReadyState that is not Ok, so later steps,
            ' including the registry and user-setting saves, do not run for that call.
            Dim readyStateToReturn As Client.Plugin.Base.AssignedUnit.ReadyState

            'Initialisation de l'AU
            readyStateToReturn = My.Component.PreInit.initAU(Resources)
            If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return readyStateToReturn
            End If

            'On vérifie que l'application est ouverte, qu'une seule instance est ouverte et qu'on peut faire des actions dessus
            readyStateToReturn = My.Component.PreInit.IsValidApplication()
            If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return readyStateToReturn
            End If

            'Verification que la boite de dialog soit fermé
            readyStateToReturn = My.Component.PreInit.IsDialogBoxClosed()
            If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return readyStateToReturn
            End If

            'on save le navigator fermé ou pas
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Action commune pour toutes les initialisation des AUs
            readyStateToReturn = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return readyStateToReturn
            End If
            'Vérification qu'un compte Exchange V2013 est connecté
            readyStateToReturn = My.Component.PreInit.isCorrectAccount()
            If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return readyStateToReturn
            End If
            ' User settings are saved only once the account check has passed; TestComplete
            ' restores them from this same userParameters object.
            My.Component.PreInit.SaveParamUser(userParameters)
            ' Shows the default calendar folder in a maximized explorer window before the final
            ' PreInit tasks run.
            common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderCalendar, OutlookInterop.OlWindowState.olMaximized)

            'Action avant de quitter le preInit
            readyStateToReturn = My.Component.PreInit.FinalTasks()
            If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyStateToReturn
            End If

        Catch wapEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with PreInit_Error, logged and rethrown. A
            ' WindowsApplicationException passes through the catch above unchanged, so its own
            ' error number survives.
            Dim wapEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU7x6302_PreInit_Error
            Trace.TraceError("Error : " & wapEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wapEx
        End Try

        ' On a fini le PreInit !
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok; the base implementation supplies the final
        ' ReadyState.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Initialise l'AU
    ''' </summary>
    ''' <returns>La valeur d'état pour l'AU</returns>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim inboxFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileS As Client.Plugin.Base.Component.FileInfos
        Dim folS, folD As Client.Plugin.Base.Component.FolderInfos
        Try

            Dim readyStateToReturn As Client.Plugin.Base.AssignedUnit.ReadyState

            ' If the common init tasks fail, their ReadyState is returned at once and the folder
            ' display below is skipped.
            readyStateToReturn = My.Component.Init.CommonTasks()

            If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyStateToReturn
            End If

            folS = New Client.Plugin.Base.Component.FolderInfos
            folS.SourceFolder = Paths.SourceFilePath
            folS.DestinationFolder = Paths.Workingfolder

            ' Refreshes the folder shown in the active Outlook explorer, which PreInit set to the
            ' calendar unless the user has switched folders since.
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            My.Component.Init.FinalTasks()

        Catch wapEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim wapEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU7x6302_Init_Error
            Trace.TraceError("Error : " & wapEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wapEx
        Finally
            ' The locals are cleared whether the phase returns or throws.
            folS = Nothing
            fileS = Nothing
            folD = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

#End Region

#Region "Pretest"

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim inboxFolder As OutlookInterop.MAPIFolder = Nothing
        Dim addInWindow As OutlookInterop.AppointmentItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim readyStateToReturn As Client.Plugin.Base.AssignedUnit.ReadyState

            readyStateToReturn = My.Component.PreTest.CommonTasks()
            If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return readyStateToReturn
            End If

            ' Needs an Outlook explorer window to be open; a state that is not Ok ends PreTest
            ' here.
            readyStateToReturn = My.Component.PreTest.hasExplorer()
            If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return readyStateToReturn
            End If


            'Action preTest 
            My.Component.ApplicationManager.Activate(False)
            ' Looks for an open inspector whose appointment carries the JALRALOR tag. The result
            ' is Nothing when none is found, and isObjectOpened then reports that state.
            addInWindow = common.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olAppointmentItem)
            readyStateToReturn = My.Component.PreTest.isObjectOpened(addInWindow)
            If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return readyStateToReturn
            End If
            ' Reached only when isObjectOpened returned Ok. Brings the inspector window of the
            ' tagged appointment to the front.
            addInWindow.GetInspector.Activate()

            readyStateToReturn = My.Component.PreTest.FinalTasks()
            If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateToReturn
            End If
        Catch wapEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim wapEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU7x6302_PreTest_Error
            Trace.TraceError("Error : " & wapEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wapEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"

    ''' <summary>
    ''' Evalue le travail réalisé par l'étudiant
    ''' </summary>
    ''' <param name="result">Information sur le résultat de l'évaluation</param>
    ''' <returns>Information sur le déroulement de la procédure de test</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim appointmentItem As OutlookInterop.AppointmentItem = Nothing
        Dim recursPropertyValue As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result replaces whatever the caller passed in, so no score from an earlier run
        ' carries over into this one.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' When no tagged appointment is open, the RecurrenceState access below fails on
            ' Nothing, and the general catch turns that into a Test_Error exception rather than a
            ' score.
            appointmentItem = common.getObjectTaggedFromInspector( _
            "JALRALOR", OutlookInterop.OlItemType.olAppointmentItem)

            ' An appointment that does not recur scores 0 with message A, before any recurrence
            ' pattern is read.
            If appointmentItem.RecurrenceState = OutlookInterop.OlRecurrenceState.olApptNotRecurring Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                    Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reads the recurrence pattern description of the appointment through
            ' PropertyAccessor. It is a named MAPI property, ID 8232, string type 001E, in the
            ' appointment property set.
            recursPropertyValue = appointmentItem.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/id/{00062002-0000-0000-C000-000000000046}/8232001E").ToString

            ' on supprime tous les 0 et les espaces (y compris insécables) avant la comparaison
            Dim resultFromTheServer As String = recursPropertyValue.ToLower.Replace(("0"), String.Empty).Replace(Convert.ToChar(32), String.Empty).Replace(Convert.ToChar(160), String.Empty)
            ' The US reference text gets the same lowercasing and the same removal of every '0',
            ' space (32) and non-breaking space (160) as the value read. For example, 'Every 2
            ' month(s) on day 20' becomes 'every2month(s)onday2' on both sides, so wording that
            ' differs only in those characters compares equal.
            Dim expectedvalue As String = My.Component.Resources.AuResources.GetStringValue("var_propertyrecurring_valueUS").ToLower.Replace(("0"), String.Empty).Replace(Convert.ToChar(32), String.Empty).Replace(Convert.ToChar(160), String.Empty)
            ' Fails only when the raw text, ignoring case, differs from
            ' var_propertyrecurring_value and the normalized text also differs from the normalized
            ' US value; matching either form passes. VB's And evaluates both sides, but neither
            ' side changes any state.
            If ((recursPropertyValue.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_propertyrecurring_value").ToLower) And (resultFromTheServer <> expectedvalue)) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                    Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Both checks passed, so the score is full.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch wapEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            ' Exceptions from the Outlook calls, such as a missing appointment or property value,
            ' arrive here and are rethrown with Test_Error.
            Dim wapEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU7x6302_Test_Error
            Trace.TraceError("Error : " & wapEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wapEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Every scored path, pass or fail, returns Ok; the grade travels in result, not in the
        ' ReadyState.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim itemOutlook As OutlookInterop.AppointmentItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'PARTIE SPECIFIQUE

            Dim readyStateToReturn As Client.Plugin.Base.AssignedUnit.ReadyState
            readyStateToReturn = My.Component.TestComplete.CommonTasks()
            If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' When the common tasks fail, registry values are restored at once unless the
                ' state is ShowDialogAndWaitForManualAction; in that case they stay as PreInit
                ' left them. In both cases the cleanup below does not run.
                If (readyStateToReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction) Then
                    'Restaure les valeurs statiques dans la base de registre
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return readyStateToReturn
            End If

            'Restauration des valeurs de l'utilisateur dans le registre
            My.Component.TestComplete.RestoreParamUser(userParameters)

            itemOutlook = common.getObjectTaggedFromInspector( _
            "JALRALOR", OutlookInterop.OlItemType.olAppointmentItem)
            ' Closes the tagged appointment if it is still open, discarding unsaved edits, before
            ' the stored item is looked up and deleted.
            If itemOutlook IsNot Nothing Then
                itemOutlook.Close(OutlookInterop.OlInspectorClose.olDiscard)
            End If
            ' Looks up the item by entryId in the store that holds the default Drafts folder.
            itemOutlook = common.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDrafts).StoreID)
            ' Removes the item found by entryId using the "JALRALORAppointment302" tag, then
            ' removes the calendar view.
            jalralorManager.deleteCompleteItem(itemOutlook, "JALRALORAppointment302")
            jalralorManager.deleteJalralorView(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar))

            'Restaure les valeurs statique dans la registry à la fin du TC
            My.Component.TestComplete.RestoreRegistryValues(userParameters)


            'Exécution des tâches finales du TestComplete
            My.Component.TestComplete.FinalTasks(Paths)

        Catch wapEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with TestComplete_Error. Cleanup steps after the
            ' failing call, including the registry restore, are skipped.
            Dim wapEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wapEx.ErrorNumber = enuExceptionNumber.AU7x6302_TestComplete_Error
            Trace.TraceError("Error : " & wapEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wapEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached after the full cleanup and registry restore; the base implementation supplies
        ' the final ReadyState.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
