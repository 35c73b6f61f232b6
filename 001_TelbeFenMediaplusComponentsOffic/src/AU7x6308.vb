Imports System.Xml
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports C = TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component
Imports R = TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component.Resources

<CLSCompliant(True)> _
Friend Class AU7x6308
    Inherits AssignedUnitModel
#Region "Déclaration..."


    ''' <summary>
    ''' One consecutive error number per step. It is set as ErrorNumber only on exceptions
    ''' wrapped by that step. A WindowsApplicationException is rethrown unchanged and keeps its
    ''' own number.
    ''' </summary>
    <CLSCompliant(False)> Friend Enum enuExceptionNumber
        AU7x6308_PreInit_Error = 42506727
        AU7x6308_Init_Error = 42506728
        AU7x6308_InitComplete_Error = 42506729
        AU7x6308_PreTest_Error = 42506730
        AU7x6308_Test_Error = 42506731
        AU7x6308_TestComplete_Error = 42506732
    End Enum

    ''' <summary>
    ''' One instance is shared between PreInit, which saves into it, and TestComplete, which
    ''' restores from it, so it must live for the whole unit.
    ''' </summary>
    Dim myUserParameters As New UserParameters

    'JalralorFolderManager
    Dim jalralorManager As New JalralorFolderManager
    'Common
    Dim myCommon As New Tools.Common
    'DialogBox
    Dim myDialogBox As New DialogBox

    ''' <summary>
    ''' Each entry has the shape built by getListViews: {name, XML, SaveOption, folder names}.
    ''' restoreInitViews reads it by those indexes.
    ''' </summary>
    Dim initListViews As List(Of Object())
#End Region
#Region "Identification..."
    ''' <summary>
    ''' Identification de l'unité d'affectation.
    ''' </summary>
    ''' <value>Du type <see cref="System.Guid">System.Guid</see></value>
    ''' <remarks>
    ''' </remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Instance du répertoire d'utilitaires de la classe
    ''' </summary>
    ''' <value>Du type <c>Outlook.Component.Paths</c></value>
    ''' <remarks>
    ''' </remarks>
    Protected Shadows Property Paths() As Outlook.Component.Paths
        Get
            ' DirectCast throws InvalidCastException when the base Paths holds another type.
            Return DirectCast(MyBase.Paths, Outlook.Component.Paths)
        End Get
        Set(ByVal value As Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region
#Region "Action..."
    ''' <summary>
    ''' Cette étape gère la pré-initialisation de l'unite d'affectation afin d'être certain que l'exercice puisse
    ''' se dérouler correctement.
    ''' </summary>
    ''' <returns>Retourne l'Ètat de l'unité apres son exécution six une erreur est survenue l'état retourné
    ''' est <see cref="ReadyState.EnuReadyState.Exceptionnal_Error">ReadyState.EnuReadyState.Exceptionnal_Error</see>
    ''' </returns>
    ''' <remarks>
    ''' <list type="">
    ''' <item>Appeler toutes les méthodes de la class <see cref="PreInit">PreInit</see></item>
    ''' 	<item>Dans les cas d'erreurs:
    ''' 	<list type="">
    ''' 	</list>
    ''' 	<item>Exception est renvoyée, ceci entraine une erreur grave  <see cref="ReadyState.EnuReadyState.Exceptionnal_Error">ReadyState.EnuReadyState.Exceptionnal_Error</see> et le bloc : 
    ''' Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit").</item>
    ''' 		<item>
    ''' 	</list>
    ''' </remarks>
    Public Overrides Function PreInit() As ReadyState

        'instrumentation de code
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim value As ReadyState

        Try
            'initialisaiton de l'au
            value = C.PreInit.initAU(Resources)
            'on teste la valeur de retour pour savoir si la suite est executable ou non
            If value.ReadyState = ReadyState.EnuReadyState.Ok Then
                'test de la validité de l'application
                value = C.PreInit.IsValidApplication
            Else
                Return value
            End If
            If value.ReadyState = ReadyState.EnuReadyState.Ok Then
                'test si la boite de dialogue user configuration est fermée
                value = C.PreInit.IsDialogBoxClosed
            Else
                Return value
            End If
            ' Registry values are captured here, before the common tasks run. TestComplete
            ' restores them with RestoreRegistryValues from the same myUserParameters.
            If value.ReadyState = ReadyState.EnuReadyState.Ok Then
                'stockage des valeurs propres
                C.PreInit.SaveRegistryValues(myUserParameters)
                'execution des taches communes
                value = C.PreInit.CommonTasks(R.AuResources.ApplicationProcessName, Paths)
            Else
                Return value
            End If
            If value.ReadyState = ReadyState.EnuReadyState.Ok Then
                'test du compte web
                value = C.PreInit.isCorrectAccount
            Else
                Return value
            End If
            If value.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' Paired with RestoreParamUser in TestComplete.
                C.PreInit.SaveParamUser(myUserParameters)

                myCommon.displayExplorer(OlDefaultFolders.olFolderContacts, OlWindowState.olMaximized)

                'taches finales
                value = C.PreInit.FinalTasks
            Else
                Return value
            End If
            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return value
            End If
        Catch MpEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'on remonte l'exception tel quelle
            Throw
        Catch ex As Exception
            Dim Mpex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            Mpex.ErrorNumber = enuExceptionNumber.AU7x6308_PreInit_Error
            Trace.TraceError("Error : " + Mpex.ToString)
            'on ajoute le bloc de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Mpex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Cette étape prépare l'unité d'affectation :
    ''' <list type="">
    ''' 		<item>Permet l'initialisation des controles</item>
    ''' </list><seealso>PreInit</seealso><seealso>InitComplete</seealso><seealso>PreTest</seealso><seealso>Test</seealso><seealso>TestComplete</seealso>
    ''' </summary>
    ''' <returns>Par défaut, la valeur de retour est <see cref="ReadyState.EnuReadyState.Correct_Completed">ReadyState.EnuReadyState.Correct_Completed</see><br/>
    ''' En cas d'erreur , l'Ètat retourné peut prendre les valeurs suivantes :
    ''' <list type="">
    ''' 	<item><see cref="ReadyState.EnuReadyState.not_correct_completed_but_can_continue">ReadyState.EnuReadyState.not_correct_completed_but_can_continue</see><br/>
    ''' Si une erreur "moyenne" s'est produite gèrée par l'étape</item>
    ''' 	<item><see cref="ReadyState.EnuReadyState.Exceptionnal_Error">ReadyState.EnuReadyState.Exceptionnal_Error</see><br/>
    ''' Si une erreur grave s'est produite</item>
    ''' </list>
    ''' </returns>
    ''' <remarks>
    ''' <list type="">
    ''' <item>Appeler toutes les méthodes de la class <see cref="Init">Init</see></item>
    ''' <item></item>
    ''' 	<item>Dans les cas d'erreurs:
    ''' 	<list type="">
    ''' 	</list>
    ''' 	<item>Exception est renvoyée, ceci entraine une erreur grave  <see cref="ReadyState.EnuReadyState.Exceptionnal_Error">ReadyState.EnuReadyState.Exceptionnal_Error</see> et le bloc : 
    ''' Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init").</item>
    ''' 	</list>
    ''' </remarks>
    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim myExerciseFolder As MAPIFolder = Nothing
        Dim objFileInfos As FileInfos
        Dim objFolderInfos, objFolderInfosModel As FolderInfos

        Try
            'execution des taches communes
            Dim value As ReadyState = C.Init.CommonTasks()

            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return value
            End If

            objFolderInfos = New FolderInfos
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Paths.Workingfolder

            myExerciseFolder = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            'creation des categories

            For i As Integer = 3 To 1 Step -1

                ' Relies on the Categories indexer returning Nothing for an unknown name
                ' rather than throwing.
                If C.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories(R.AuResources.GetStringValue("category_name_" + i.ToString())) Is Nothing Then

                    If i = 1 Then
                        C.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(R.AuResources.GetStringValue("category_name_" + i.ToString()), OlCategoryColor.olCategoryColorRed)
                    End If
                    If i = 2 Then
                        C.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(R.AuResources.GetStringValue("category_name_" + i.ToString()), OlCategoryColor.olCategoryColorGreen)
                    End If
                    If i = 3 Then
                        C.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(R.AuResources.GetStringValue("category_name_" + i.ToString()), OlCategoryColor.olCategoryColorBlue)
                    End If
                End If
            Next


            ' Items are created only after the categories exist in the store.
            jalralorManager.createJalralorItems(myExerciseFolder, Me.Paths)
            ' Makes the exercise contacts folder appear as an Outlook address book.
            myExerciseFolder.ShowAsOutlookAB = True
            myCommon.displayFolder(myExerciseFolder)

            C.Init.FinalTasks()
        Catch MpEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'on remonte l'exception tel quelle
            Throw
        Catch Ex As Exception
            Dim Mpex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, Ex)
            Mpex.ErrorNumber = enuExceptionNumber.AU7x6308_Init_Error
            Trace.TraceError("Error : " + Mpex.ToString)
            'on ajoute le bloc de trace 
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Mpex
        Finally
            objFolderInfos = Nothing
            objFileInfos = Nothing
            objFolderInfosModel = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Cette étape prépare l'unité d'affectation :
    ''' <list type="">
    ''' 		<item>Permet l'initialisation des controles à la fin du chargement de la page Html</item>
    ''' </list><seealso>PreInit</seealso><seealso>Init</seealso><seealso>PreTest</seealso><seealso>Test</seealso><seealso>TestComplete</seealso>
    ''' </summary>
    ''' <returns>Par défaut, la valeur de retour est <see cref="ReadyState.EnuReadyState.Correct_Completed">ReadyState.EnuReadyState.Correct_Completed</see><br/>
    ''' En cas d'erreur , l'Ètat retourné peut prendre les valeurs suivantes :
    ''' <list type="">
    ''' 	<item><see cref="ReadyState.EnuReadyState.not_correct_completed_but_can_continue">ReadyState.EnuReadyState.not_correct_completed_but_can_continue</see><br/>
    ''' Si une erreur "moyenne" s'est produite gèrée par l'étape</item>
    ''' 	<item><see cref="ReadyState.EnuReadyState.Exceptionnal_Error">ReadyState.EnuReadyState.Exceptionnal_Error</see><br/>
    ''' Si une erreur grave s'est produite</item>
    ''' </list>
    ''' </returns>
    ''' <remarks>
    ''' <list type="">
    ''' <item>Appeler toutes les méthodes de la class <see cref="InitComplete">InitComplete</see></item>
    ''' <item></item>
    ''' 	<item>Dans les cas d'erreurs:
    ''' 	<list type="">
    ''' 	</list>
    ''' 	<item>Exception est renvoyée, ceci entraine une erreur grave  <see cref="ReadyState.EnuReadyState.Exceptionnal_Error">ReadyState.EnuReadyState.Exceptionnal_Error</see> et le bloc : 
    ''' Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete").</item>
    ''' 	</list>
    ''' </remarks>
    Public Overrides Function InitComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim value As ReadyState = C.InitComplete.CommonTasks()

            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return value
            End If

            ' The category grouping is removed before the exercise view is applied, so a
            ' grouping seen by Test comes from the learner and not from an earlier session.
            disableCategoryGroup()

            ' The current folder here is the exercise folder that Init displayed.
            ' deleteJalralorView in TestComplete removes this view again.
            jalralorManager.applyFolderView("JALRALOR", C.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.contactPeopleView, JalralorFolderManager.sort.byReceivedDate, False)

            value = C.InitComplete.FinalTasks()

            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return value
            End If
        Catch MpEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'on remonte l'exception tel quelle
            Throw
        Catch Ex As Exception
            Dim Mpex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, Ex)
            Mpex.ErrorNumber = enuExceptionNumber.AU7x6308_InitComplete_Error
            Trace.TraceError("Error : " + Mpex.ToString)
            'on ajoute le bloc de trace 
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Mpex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Cette étape prépare l'unité d'affectation :
    ''' <list type="">
    ''' 		<item>Permet l'initialisation du test</item>
    ''' </list><seealso>PreInit</seealso><seealso>Init</seealso><seealso>InitComplete</seealso><seealso>Test</seealso><seealso>TestComplete</seealso>
    ''' </summary>
    ''' <returns>Par défaut, la valeur de retour est <see cref="ReadyState.EnuReadyState.Correct_Completed">ReadyState.EnuReadyState.Correct_Completed</see><br/>
    ''' En cas d'erreur , l'Ètat retourné peut prendre les valeurs suivantes :
    ''' <list type="">
    ''' 	<item><see cref="ReadyState.EnuReadyState.not_correct_completed_but_can_continue">ReadyState.EnuReadyState.not_correct_completed_but_can_continue</see><br/>
    ''' Si une erreur "moyenne" s'est produite gèrée par l'étape</item>
    ''' 	<item><see cref="ReadyState.EnuReadyState.Exceptionnal_Error">ReadyState.EnuReadyState.Exceptionnal_Error</see><br/>
    ''' Si une erreur grave s'est produite</item>
    ''' </list>
    ''' </returns>
    ''' <remarks>
    ''' <list type="">
    ''' <item>Appeler toutes les méthodes de la class <see cref="PreTest">PreTest</see></item>
    ''' <item></item>
    ''' 	<item>Dans les cas d'erreurs:
    ''' 	<list type="">
    ''' 	</list>
    ''' 	<item>Exception est renvoyée, ceci entraine une erreur grave  <see cref="ReadyState.EnuReadyState.Exceptionnal_Error">ReadyState.EnuReadyState.Exceptionnal_Error</see> et le bloc : 
    ''' Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest").</item>
    ''' 	</list>
    ''' </remarks>
    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim MyExerciseFolder As MAPIFolder = Nothing

        Try
            Dim value As ReadyState = C.PreTest.CommonTasks()

            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return value
            End If

            value = C.PreTest.hasExplorer
            'vérifie qu'il y a un explorateur Outlook
            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return value
            End If

            ' The application is activated before the explorer check, so ActiveExplorer refers
            ' to Outlook's own window.
            C.ApplicationManager.Activate(False)

            value = C.PreTest.hasCorrectExplorer(C.ApplicationManager.Application.ActiveExplorer, OlItemType.olContactItem)

            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return value
            End If

            'recherche le folder 
            MyExerciseFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            ' The folder may be Nothing when the learner deleted it. FolderExists reports that
            ' as a state instead of an exception.
            value = C.PreTest.FolderExists(MyExerciseFolder)

            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return value
            End If

            value = C.PreTest.isFolderActive(MyExerciseFolder)

            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return value
            End If

            ' The tag and the folder must match what Test looks up at 455.
            value = C.PreTest.hasCorrectItemInFolder("contact-9", MyExerciseFolder, True)

            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return value
            End If

            ' Test compares the contact's categories against category_name_1, so that category
            ' must still exist before scoring starts.
            value = C.PreTest.hasStillCategory(R.AuResources.GetStringValue("category_name_1"))
            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return value
            End If

            value = C.PreTest.FinalTasks()

            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return value
            End If

        Catch MpEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'on remonte l'exception tel quelle
            Throw
        Catch Ex As Exception
            Dim Mpex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, Ex)
            Mpex.ErrorNumber = enuExceptionNumber.AU7x6308_PreTest_Error
            Trace.TraceError("Error : " + Mpex.ToString)
            'on ajoute le bloc de trace 
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Mpex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()


    End Function

    ''' <summary>
    ''' Cette étape exécute le test objectif :
    ''' </summary>
    ''' <param name="result">Résultat du test rempli par celui ci 
    ''' <list type="">
    ''' <item>.Score : valeur entre 0 et 100</item>
    ''' <item>.Réponse de l'utilisateur</item>
    ''' </list></param>
    ''' <returns>Par défaut, la valeur de retour est <see cref="ReadyState.EnuReadyState.Correct_Completed">ReadyState.EnuReadyState.Correct_Completed</see><br/>
    ''' En cas d'erreur , l'Ètat retourné peut prendre les valeurs suivantes :
    ''' <list type="">
    ''' 	<item><see cref="ReadyState.EnuReadyState.not_correct_completed_but_can_continue">ReadyState.EnuReadyState.not_correct_completed_but_can_continue</see><br/>
    ''' Si une erreur "moyenne" s'est produite gèrée par l'étape</item>
    ''' 	<item><see cref="ReadyState.EnuReadyState.Exceptionnal_Error">ReadyState.EnuReadyState.Exceptionnal_Error</see><br/>
    ''' Si une erreur grave s'est produite</item>
    ''' </list>
    ''' </returns>
    ''' <remarks>
    ''' <list type="">
    ''' </list>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim objContactItem As ContactItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The caller's result is always replaced, so a Result passed in is never reused. Every
        ' outcome below sets both Score (0 or 100) and Message.
        result = New Result
        Try
            'Tester si c'est un groupby par categorie
            If Not IsGroupByCategory() Then
                ' A wrong answer is still a normal completion: the step returns
                ' Correct_Completed with score 0, and only unexpected failures raise
                ' exceptions.
                result.Score = 0
                result.Message = R.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Uses the same "contact-9" tag that PreTest already required in the exercise
            ' folder. The contact is looked up through an inspector, so it has to be open.
            objContactItem = myCommon.getObjectTaggedFromInspector("contact-9", OlItemType.olContactItem)

            If objContactItem Is Nothing Then
                result.Score = 0
                result.Message = R.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' When the item has an inspector that isShowingInspectorOpened reports as
                ' closed, the answer scores 0, as if the contact were not found.
                If Not objContactItem.GetInspector Is Nothing AndAlso Not myCommon.isInspectorOpened(objContactItem.GetInspector) Then
                    result.Score = 0
                    result.Message = R.AuResources.GetStringValue("Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If
            objContactItem.GetInspector.Activate()
            ' Nothing from Categories means no category at all and scores 0 with
            ' Html_Response_C.
            If objContactItem.Categories Is Nothing Then
                result.Score = 0
                result.Message = R.AuResources.GetStringValue("Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' Categories is split on the culture's list separator, and every piece after
                ' the first may keep a leading space. For example, with "," as separator,
                ' "Red, Green" gives "red" and " green", so the membership test at 478 checks
                ' both the bare and the space-prefixed category name.
                If objContactItem.Categories.ToLower.Split(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator).Length > 1 Then
                    Dim tabString = New List(Of String)
                    tabString.AddRange(objContactItem.Categories.ToLower.Split(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator))

                    If Not tabString.Contains(R.AuResources.GetStringValue("category_name_1").ToLower()) And Not tabString.Contains(" " + R.AuResources.GetStringValue("category_name_1").ToLower) Then
                        result.Score = 0
                        result.Message = R.AuResources.GetStringValue("Html_Response_C")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    ' With a single piece, the whole Categories string, lowercased, must equal
                    ' category_name_1, so one other category alone fails.
                    If Not objContactItem.Categories.ToLower = R.AuResources.GetStringValue("category_name_1").ToLower() Then
                        result.Score = 0
                        result.Message = R.AuResources.GetStringValue("Html_Response_C")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                End If
            End If

            result.Score = 100
            result.Message = R.AuResources.HtmlWellDone

        Catch MpEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'on remonte l'exception tel quelle
            Throw
        Catch Ex As Exception
            Dim Mpex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, Ex)
            Mpex.ErrorNumber = enuExceptionNumber.AU7x6308_Test_Error
            Trace.TraceError("Error : " + Mpex.ToString)
            'on ajoute le bloc de trace 
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Mpex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cette étape exécute le test complete
    ''' <list type="">
    ''' <item>Ferme la page internet si elle est ouverte</item>
    ''' 	<item></item></list><seealso>PreInit</seealso><seealso>Init</seealso><seealso>InitComplete</seealso>
    '''    <seealso>PreTest</seealso><seealso>Test</seealso>
    ''' </summary>
    ''' <returns>Par défaut, la valeur de retour est <see cref="ReadyState.EnuReadyState.Correct_Completed">ReadyState.EnuReadyState.Correct_Completed</see><br/>
    ''' En cas d'erreur , l'Ètat retourné peut prendre les valeurs suivantes :
    ''' <list type="">
    ''' 	<item><see cref="ReadyState.EnuReadyState.not_correct_completed_but_can_continue">ReadyState.EnuReadyState.not_correct_completed_but_can_continue</see><br/>
    ''' Si une erreur "moyenne" s'est produite gèrée par l'étape</item>
    ''' 	<item><see cref="ReadyState.EnuReadyState.Exceptionnal_Error">ReadyState.EnuReadyState.Exceptionnal_Error</see><br/>
    ''' Si une erreur grave s'est produite</item>
    ''' </list>
    ''' </returns>
    ''' <remarks>
    ''' <list type="">
    ''' <item>Efface les catégories des contacts du dossier des exercices</item>
    ''' <item>Supprime la vue du dossier des exercices</item>
    ''' <item>Remet les réglages d'Outlook comme avant l'exercice</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function TestComplete() As ReadyState
        Dim myExerciceFolder As MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim value As ReadyState = C.TestComplete.CommonTasks()

            If Not value.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' When common tasks fail with anything but Exceptionnal_Error, registry values
                ' are still put back before returning. On an exceptional error they are left
                ' as they are.
                If Not value.ReadyState = ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    C.TestComplete.RestoreRegistryValues(myUserParameters)
                End If
                Return value
            End If

            ' Restores the user parameters saved in PreInit with SaveParamUser.
            C.TestComplete.RestoreParamUser(myUserParameters)

            myExerciceFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            If Not myExerciceFolder Is Nothing Then

                ' Clearing categories on every contact in the exercise folder leaves no
                ' category set by the learner for the next run. Items that are not contacts
                ' are skipped.
                For Each element In myExerciceFolder.Items

                    If TypeOf element Is ContactItem Then
                        Dim contact As ContactItem = DirectCast(element, ContactItem)
                        contact.Categories = String.Empty
                        contact.Save()
                    End If
                Next
                myExerciceFolder = Nothing

            End If

            ' The folder is fetched again here because the earlier reference was set to
            ' Nothing. The view is deleted before the registry values are restored.
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts))
            C.TestComplete.RestoreRegistryValues(myUserParameters)

            C.TestComplete.FinalTasks(Paths)

        Catch MpEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'on remonte l'exception tel quelle
            Throw
        Catch Ex As Exception
            Dim Mpex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, Ex)
            Mpex.ErrorNumber = enuExceptionNumber.AU7x6308_TestComplete_Error
            Trace.TraceError("Error : " + Mpex.ToString)
            'on ajoute le bloc de trace 
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Mpex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function
    Function IsGroupByCategory() As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsGroupByCategory")
        Dim Xml As XmlDocument
        Dim mynode As XmlNode
        Dim myTableView As TableView
        Try
            'Test si GroupBy actif
            If TypeOf C.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView Is TableView Then


                myTableView = C.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView


                Xml = New XmlDocument
                ' With no resolver, loading the view XML cannot fetch external DTDs or
                ' entities.
                Xml.XmlResolver = Nothing
                Xml.LoadXml(myTableView.XML)
                mynode = Xml.DocumentElement.SelectSingleNode("groupby")

                If Not mynode Is Nothing Then
                    ' Exactly one group-by level is accepted. Grouping on several fields
                    ' returns False.
                    If mynode.ChildNodes.Count <> 1 Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
                        Return False
                    End If

                    ' A group-by element with no field child counts as not grouped.
                    If mynode.ChildNodes(0).ChildNodes.Count > 0 Then
                        If mynode.ChildNodes(0).ChildNodes(0).InnerText.ToLower <> R.AuResources.GetStringValue("var_CategoryField_Name").ToLower Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
                            Return False
                        End If
                    Else
                        TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
                        Return False
                    End If
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
                    Return False
                End If


            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
            Return True
        Catch Ex As Exception
            ' Any exception, for example no active explorer, ends the function without a
            ' Return, so it yields False, the Boolean default.
            TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
        Finally
            mynode = Nothing
            Xml = Nothing
            myTableView = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Snapshots the exercise folder's table views. ViewType 0 is OlViewType.olTableView. For
    ''' each one it also records which direct subfolders of the default Contacts folder
    ''' currently show a view of that name.
    ''' </summary>
    Private Function getListViews() As List(Of Object())
        Dim myContactFolder As MAPIFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)
        Dim listViews As New List(Of Object())
        Dim myView As View
        Dim folders As List(Of String)
        Dim myTableView As TableView

        For Each myView In myContactFolder.Views
            If (myView.ViewType = OlViewType.olTableView) Then
                myTableView = myView
                folders = New List(Of String)
                For Each folder As MAPIFolder In C.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts).Folders
                    If folder.CurrentView.Name = myTableView.Name Then
                        folders.Add(folder.Name)
                    End If
                Next
                ' The element order {name, XML, SaveOption, folder list} is relied on by
                ' restoreInitViews and addview.
                listViews.Add(New Object() {myTableView.Name, myTableView.XML, myTableView.SaveOption, folders})
            End If
        Next
        Return listViews
    End Function
    ''' <summary>
    ''' Existing views are overwritten with their saved XML, and views missing by name are
    ''' recreated. Nothing happens when the exercise folder is not found.
    ''' </summary>
    Private Sub restoreInitViews()
        Dim myContactFolder As MAPIFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)
        Dim find As Boolean
        If Not myContactFolder Is Nothing Then
            For Each ObjList() As Object In initListViews
                find = False
                For Each myView As View In myContactFolder.Views
                    If myView.ViewType = OlViewType.olTableView AndAlso myView.Name = ObjList(0) Then
                        find = True
                        restoreView(myView, ObjList(1))
                        Exit For
                    End If
                Next
                If Not find Then
                    addview(ObjList(0), ObjList(1), ObjList(2), ObjList(3))
                End If
            Next
        End If
    End Sub
    Private Sub restoreView(ByVal myTableView As View, ByVal xmlTableView As String)
        myTableView = DirectCast(myTableView, TableView)
        myTableView.XML = xmlTableView
        myTableView.Save()
    End Sub
    Private Sub addview(ByVal nameView As String, ByVal xmlTableView As String, ByVal saveOption As Integer, ByVal listFolders As List(Of String))
        Dim myContactFolder = C.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts)
        ' The saved SaveOption integer is passed back as the view's save option.
        Dim newView As TableView = DirectCast(myContactFolder.Views.Add(nameView, OlViewType.olTableView, saveOption), TableView)
        newView.XML = xmlTableView
        newView.Save()

        ' Reapplies the recreated view only to the direct subfolders of the default Contacts
        ' folder whose names were recorded, matched by exact name.
        For Each folder As MAPIFolder In myContactFolder.Folders
            For Each folderName As String In listFolders
                If folder.Name = folderName Then
                    folder.Views(nameView).Apply()
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Runs from InitComplete so the exercise folder's table views start without a grouping on
    ''' Keywords, the schema name behind Categories. A matching view is reset and saved first.
    ''' If it is still grouped on Keywords after the reset, it is deleted.
    ''' </summary>
    Private Sub disableCategoryGroup()
        Dim myContactFolder As MAPIFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)
        For Each myView As View In myContactFolder.Views
            If myView.ViewType = OlViewType.olTableView Then
                For Each field As OrderField In DirectCast(myView, TableView).GroupByFields
                    If field.ViewXMLSchemaName = "urn:schemas-microsoft-com:office:office#Keywords" Then
                        ' A failure on one view is swallowed so the remaining views are still
                        ' processed.
                        Try
                            myView.Reset()
                            myView.Save()
                            For Each field1 As OrderField In DirectCast(myView, TableView).GroupByFields
                                If field1.ViewXMLSchemaName = "urn:schemas-microsoft-com:office:office#Keywords" Then
                                    myView.Delete()
                                End If
                            Next
                        Catch ex As Exception

                        End Try

                    End If
                Next
            End If
        Next
    End Sub

#End Region
End Class
