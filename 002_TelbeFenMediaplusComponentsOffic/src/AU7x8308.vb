' Runs an Outlook contacts assessment unit whose graded action is grouping the folder view by
' category and giving the contact tagged "contact-9" the first configured category. PreInit, Init
' and InitComplete check the host and save registry values and user parameters. They also create
' the contacts folder, its items and three categories, then remove any category grouping so the
' user starts from an ungrouped view. PreTest re-checks the folder, item and category, Test scores
' the result 0 or 100 with a resource message, and TestComplete clears item categories and
' restores the saved registry values. Each phase stops at the first helper that returns a non-Ok
' ReadyState, rethrows WindowsApplicationException unchanged and wraps any other exception with
' that phase's number from enuExceptionNumber.
Option Explicit On

Imports System.Xml
Imports office = Microsoft.Office.Core
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports word = Microsoft.Office.Interop.Word
Imports System.Threading
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Friend Class AU7x8308
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and read back in TestComplete, so
    ''' this one instance must survive across the whole lifecycle.
    ''' </summary>
    Private userParameters As New UserParameters
    Private jalralorManager As New JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New DialogBox

#Region "Properties"

    ''' <summary>
    ''' Read by restoreInitViews. Each entry must have the shape that getListViews builds: name,
    ''' XML, save option and a list of folder names.
    ''' </summary>
    Private initListViews As List(Of Object())

#End Region 'Properties

#Region "public methods"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so callers in this class get the component-specific Paths type; the
    ''' getter casts whatever the base holds and the setter stores it back unchanged.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    '''<summary>
    ''' Overriding Pre-Init method for initialising the AU7x8308
    '''</summary>
    Public Overrides Function PreInit() As ReadyState

        ' The checks run in a fixed order, and each one returns its non-Ok state at once, so later
        ' steps such as saving registry values only happen once the resources, application and
        ' dialog checks have passed.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim res As ReadyState
            res = My.Component.PreInit.initAU(Me.Resources)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res
            res = My.Component.PreInit.IsValidApplication()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res
            res = My.Component.PreInit.IsDialogBoxClosed()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res
            'sauvegarde les valeurs de registre pour ne pas déclencher de boîte de dialogue
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Receives the application process name and this unit's Paths; a non-Ok result stops
            ' PreInit before the account check and before the user parameters are saved.
            res = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            res = My.Component.PreInit.isCorrectAccount()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            ' Saved only after every earlier check passes, so TestComplete restores parameters
            ' that were captured for an accepted session.
            My.Component.PreInit.SaveParamUser(userParameters)
            ' Opens the default Contacts folder in a maximized explorer before FinalTasks runs.
            common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderContacts, OutlookInterop.OlWindowState.olMaximized)


            res = My.Component.PreInit.FinalTasks()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Simplement propagé pour le moment afin de préserver 
            ' l'unicité du process
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8308_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok, so the base PreInit has the final say on the
        ' ready state.
        Return MyBase.PreInit()
    End Function

    '''<summary>
    ''' Overriding Init method for initialising the AU7x8308
    '''</summary>
    Public Overrides Function Init() As ReadyState
        Dim myFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            Dim res As ReadyState
            ' On a non-Ok result nothing is created in Outlook: the folder, categories and items
            ' all come after this check.
            res = My.Component.Init.CommonTasks()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return res
            End If
            ' The folder info is filled from Paths but is not passed to any call later in this
            ' method.
            Dim infos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            infos.SourceFolder = Me.Paths.SourceFilePath
            infos.DestinationFolder = Me.Paths.Workingfolder

            'creation du dossier JALRALOR principal + sous dossiers
            myFolder = jalralorManager.createJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)

            ' Counts down from 3 to 1 and looks up resource keys "category_name_3" to
            ' "category_name_1". Only a name that is missing from the default store's Categories
            ' is added, so a second Init does not create duplicates. Index 1 gets red, 2 green and
            ' 3 blue.
            For i As Integer = 3 To 1 Step -1
                If (My.Component.ApplicationManager.Application.GetNamespace("MAPI").Defaultstore.Categories.Item(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString))) Is Nothing Then
                    If (i = 1) Then My.Component.ApplicationManager.Application.GetNamespace("MAPI").Defaultstore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString), OutlookInterop.OlCategoryColor.olCategoryColorRed)
                    If (i = 2) Then My.Component.ApplicationManager.Application.GetNamespace("MAPI").Defaultstore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString), OutlookInterop.OlCategoryColor.olCategoryColorGreen)
                    If (i = 3) Then My.Component.ApplicationManager.Application.GetNamespace("MAPI").Defaultstore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString), OutlookInterop.OlCategoryColor.olCategoryColorBlue)
                    ' Pauses 100 ms after each category actually added; names that already exist
                    ' skip the pause.
                    Thread.Sleep(100)
                End If
            Next

            'creation des items
            jalralorManager.createJalralorItems(myFolder, Me.Paths)

            ' Makes the created folder available as an Outlook address book before it is
            ' displayed.
            myFolder.ShowAsOutlookAB = True
            'Affichage du dossier
            common.displayFolder(myFolder)

            ' The result of FinalTasks is ignored here, unlike the other phases; Init goes on to
            ' the base Init whatever it returns.
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' Simplement propagé pour le moment afin de préserver 
            ' l'unicité du process
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8308_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Only reached when CommonTasks returned Ok and no exception occurred.
        Return MyBase.Init()
    End Function

    '''<summary>
    ''' Overriding InitComplete Init method for initialising the AU7x8308
    '''</summary>
    Public Overrides Function InitComplete() As ReadyState

        ' Runs after Init, which left the created folder displayed in the active explorer.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim res As ReadyState
            res = My.Component.InitComplete.CommonTasks()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If
            ' Removes or resets every table view of the folder that groups by categories, so the
            ' grouping that Test looks for has to be made by the user.
            disableCategoryGroup()

            ' Applies the view to the active explorer's current folder rather than to a looked-up
            ' folder, so it relies on the folder that Init displayed still being current.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.contactPeopleView, JalralorFolderManager.sort.byReceivedDate, False)

            res = My.Component.InitComplete.FinalTasks(True)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' Simplement propagé pour le moment afin de préserver 
            ' l'unicité du process
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8308_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check needs the previous one to pass: an explorer must exist before its type is
    ''' checked, and the folder must exist before it is checked for being active, for its item count
    ''' and for the "contact-9" item. Category 1 must still be defined.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim myFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim res As ReadyState
            res = My.Component.PreTest.CommonTasks()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return res
            End If

            res = My.Component.PreTest.hasExplorer()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return res
            End If

            ' Activates the application before the active explorer is read, so the explorer
            ' checked next is the one in front.
            My.Component.ApplicationManager.Activate(False)
            ' Passes only if the active explorer is showing contact items.
            res = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, OutlookInterop.OlItemType.olContactItem)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return res
            End If

            'Verifie l'existance de l'item et du dossier 
            myFolder = jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
            ' getJalralorExerciseFolder may return Nothing; FolderExists turns that into a non-Ok
            ' state before the folder is used further.
            res = My.Component.PreTest.FolderExists(myFolder)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return res
            End If

            'is folder active?
            res = My.Component.PreTest.isFolderActive(myFolder)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return res
            End If

            'nombre d'item correct?
            res = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(myFolder)
            ' The item count is checked before the specific item, so a folder that has lost or
            ' gained items stops here.
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return res
            End If

            'item present?
            res = My.Component.PreTest.hasCorrectItemInFolder("contact-9", myFolder, True)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return res
            End If

            'Verifie la présence des catégories
            '1ere ctégorie
            res = My.Component.PreTest.hasStillCategory(My.Component.Resources.AuResources.GetStringValue("category_name_1"))
            ' Only category 1 is checked, because it is the one Test requires on the contact;
            ' categories 2 and 3 are not checked.
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return res
            End If


            res = My.Component.PreTest.FinalTasks()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' Simplement propagé pour le moment afin de préserver 
            ' l'unicité du process
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8308_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is ByRef and is replaced with a new Result before anything else. The caller therefore
    ''' always gets a fresh object, even on the early returns that still report ReadyState Ok with a
    ''' score of 0.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim myItem As OutlookInterop.ContactItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' The view grouping is checked first: if the current view is not grouped by category,
            ' the score is 0 with the SRF message whatever the contact's categories are.
            If (Not IsGroupByCategory()) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Looks up the "contact-9" contact through an open inspector; Nothing means the user
            ' closed it, or closed it without saving.
            myItem = CType(common.getObjectTaggedFromInspector("contact-9", OutlookInterop.OlItemType.olContactItem), OutlookInterop.ContactItem)

            ' Cas ou l'utilisateur a fermé l'item replié dans l'inspecteur ou fermé l'item non sauvegardé
            If myItem Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' An inspector object can exist while its window is not open; that case is scored like
            ' a missing item, with message A.
            If (myItem.GetInspector IsNot Nothing) Then
                If Not common.isInspectorOpened(myItem.GetInspector) Then
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Brings the contact's inspector to the front before its categories are read.
            myItem.GetInspector.Activate()

            ' Le contact n'ont pas de catégorie 
            If myItem.Categories Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Outlook keeps the categories of an item in one string joined by the culture's list
            ' separator. With a separator of ",", a value of "A, B" splits into "a" and " b", so
            ' more than one part means the contact has several categories.
            If (myItem.Categories.ToLower.Split(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator).Length > 1) Then
                'Si la categorie n'est pas present dans la liste des categories, 0
                Dim categories As New List(Of String)
                ' Because of the space after each separator, parts after the first keep a leading
                ' space. That is why the check below accepts the category name either with or
                ' without a leading space.
                categories.AddRange(myItem.Categories.ToLower.Split(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator))
                'Si la categorie n'est pas present dans la liste des categories, 0
                If Not categories.Contains(My.Component.Resources.AuResources.GetStringValue("category_name_1").ToLower) And Not categories.Contains(" " & My.Component.Resources.AuResources.GetStringValue("category_name_1").ToLower) Then
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Else
                ' With a single category, the whole lower-cased string must equal the category
                ' name exactly, so surrounding spaces make it fail.
                If myItem.Categories.ToLower <> My.Component.Resources.AuResources.GetStringValue("category_name_1").ToLower Then
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Reached only when the view is grouped by category, the contact is open and it has
            ' category 1, possibly among others.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' Simplement propagé pour le moment afin de préserver 
            ' l'unicité du process
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8308_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    '''<summary>
    ''' Overriding TestCompleted Init method for testing the AU7x8308
    '''</summary>
    Public Overrides Function TestComplete() As ReadyState

        Dim myFolder As OutlookInterop.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim res As ReadyState
            ' A non-Ok result skips the cleanup below. Registry values are restored unless the
            ' state asks for a dialog and manual action, in which case userParameters still holds
            ' the saved values.
            res = My.Component.TestComplete.CommonTasks()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If res.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)

                End If

                Return res
            End If

            ' User parameters are restored before the items are touched, and the registry values
            ' after the view is handled.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            myFolder = jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
            If Not myFolder Is Nothing Then
                ' Every contact in the folder is reset, not only "contact-9", and each is saved at
                ' once so the cleared categories are kept. Items of other types are skipped.
                For Each item As Object In myFolder.Items
                    If TypeOf item Is OutlookInterop.ContactItem Then
                        CType(item, OutlookInterop.ContactItem).Categories = String.Empty
                        CType(item, OutlookInterop.ContactItem).Save()
                    End If
                Next
                myFolder = Nothing
            End If

            ' The folder is looked up again here, because myFolder was set to Nothing after the
            ' loop.
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts))

            ' Registry values are restored on the success path here, matching the restore done
            ' above on the early-return path.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            res = My.Component.TestComplete.FinalTasks(Me.Paths)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Simplement propagé pour le moment afin de préserver 
            ' l'unicité du process
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8308_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Method which allows you to check if the explorer is group by category
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsGroupByCategory() As Boolean

        ' Inspects the XML of the current view: it returns True only when the view is a TableView
        ' with exactly one group-by level and that level's field matches the
        ' "var_CategoryField_Name" resource, compared case-insensitively.
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsGroupByCategory")
        Dim itemView As OutlookInterop.TableView
        Dim groupBy As XmlNode
        Try
            If (TypeOf My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView Is OutlookInterop.TableView) Then
                itemView = CType(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView, OutlookInterop.TableView)
                Dim doc As New XmlDocument
                ' With no resolver, LoadXml does not fetch any external resources referenced by
                ' the view XML.
                doc.XmlResolver = Nothing
                doc.LoadXml(itemView.XML)
                ' Only a "groupby" element directly under the root is considered; a view with no
                ' grouping yields Nothing and returns False.
                groupBy = doc.DocumentElement.SelectSingleNode("groupby")

                If (groupBy IsNot Nothing) Then
                    ' Two grouping levels, for example categories then company, give a child count
                    ' of 2 and return False, even if one level is categories.
                    If (groupBy.ChildNodes.Count <> 1) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
                        Return False
                    Else
                        ' Reads the text of the first child of the single grouping element and
                        ' compares it with the resource field name after lower-casing both sides.
                        If (groupBy.ChildNodes(0).ChildNodes(0).InnerText.ToLower = My.Component.Resources.AuResources.GetStringValue("var_CategoryField_Name").ToLower) Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
                            Return True
                        Else
                            TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
                            Return False
                        End If
                    End If
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
                    Return False
                End If

            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
                Return False
            End If
        Catch ex As Exception
            ' After an exception the function falls through to its end and returns the Boolean
            ' default, False, so Test scores it as not grouped.
            TraceHelp.FinTrace(Me.GetType.ToString, "IsGroupByCategory")
        Finally
            itemView = Nothing
            groupBy = Nothing
        End Try
    End Function

#End Region 'public methods

#Region "private methods"
    ''' <summary>
    ''' Takes a snapshot of each table view in the folder: its name, XML, SaveOption, and the names
    ''' of the Contacts subfolders whose current view has that name. The result has the same shape
    ''' that restoreInitViews expects in initListViews.
    ''' </summary>
    Private Function getListViews() As List(Of Object())
        Dim folder As OutlookInterop.MAPIFolder = Me.jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
        Dim listViews As New List(Of Object())
        For Each v As OutlookInterop.View In folder.Views
            If (v.ViewType = OutlookInterop.OlViewType.olTableView) Then
                Dim view As OutlookInterop.TableView = CType(v, OutlookInterop.TableView)
                Dim listFolders As New List(Of String)
                For Each fold As OutlookInterop.MAPIFolder In My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderContacts).Folders
                    ' Looks at the subfolders of the default Contacts folder, not the subfolders
                    ' of the folder whose views are being read.
                    If (fold.CurrentView.Name = view.Name) Then listFolders.Add(fold.Name)
                Next
                ' Stored as an untyped array, so readers must index it as 0 name, 1 XML, 2 save
                ' option, 3 folder list and cast each element back.
                listViews.Add(New Object() {view.Name, view.XML, view.SaveOption, listFolders})
            End If
        Next
        Return listViews
    End Function

    ''' <summary>
    ''' For each saved entry, overwrites the XML of a table view with the same name if one exists.
    ''' Otherwise it recreates the view on the Contacts folder and applies it to the listed
    ''' subfolders.
    ''' </summary>
    Private Sub restoreInitViews()
        Dim folder As OutlookInterop.MAPIFolder = Me.jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
        If (folder IsNot Nothing) Then
            For Each views As Object() In initListViews
                Dim identical As Boolean = False
                For Each v As OutlookInterop.View In folder.Views
                    ' Names are matched exactly and only against table views, so a non-table view
                    ' with the same name does not count and the view is added instead.
                    If (v.ViewType = OutlookInterop.OlViewType.olTableView AndAlso v.Name = views(0)) Then
                        identical = True
                        restoreView(v, CStr(views(1)))
                        Exit For
                    End If
                Next
                ' The integer saved from SaveOption is passed on as-is and cast back to
                ' OlViewSaveOption in addview.
                If Not identical Then addview(CStr(views(0)), CStr(views(1)), CType(views(2), Integer), CType(views(3), List(Of String)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replaces the view's full definition with the saved XML and saves it; the view keeps its name
    ''' and identity.
    ''' </summary>
    Private Sub restoreView(ByVal tableView As OutlookInterop.View, ByVal xmlTableView As String)
        tableView = CType(tableView, OutlookInterop.TableView)
        tableView.XML = xmlTableView
        tableView.Save()
    End Sub

    ''' <summary>
    ''' Creates the view on the default Contacts folder with the saved XML and save option. It then
    ''' applies the view by name in each direct subfolder whose name is in listFolders.
    ''' </summary>
    Private Sub addview(ByVal nameView As String, ByVal xmlTableView As String, ByVal saveOption As Integer, ByVal listFolders As List(Of String))
        Dim mapifolder As OutlookInterop.MAPIFolder = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI"), OutlookInterop._NameSpace).GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
        Dim tableView As OutlookInterop.TableView = CType(mapifolder.Views.Add(nameView, OutlookInterop.OlViewType.olTableView, CType(saveOption, OutlookInterop.OlViewSaveOption)), OutlookInterop.TableView)
        tableView.XML = xmlTableView
        tableView.Save()
        ' Views.Item(nameView) is looked up in each matching subfolder, so the view must be
        ' visible from that subfolder under the same name.
        For Each mfolder As OutlookInterop.MAPIFolder In mapifolder.Folders
            For Each val As String In listFolders
                If (mfolder.Name = val) Then
                    mfolder.Views.Item(nameView).Apply()
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Goes through every table view of the folder and acts on any view that groups by the Keywords
    ''' field, which is Outlook's Categories field.
    ''' </summary>
    Private Sub disableCategoryGroup()
        Dim folder As OutlookInterop.MAPIFolder = Me.jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
        For Each view As OutlookInterop.View In folder.Views
            If (view.ViewType = OutlookInterop.OlViewType.olTableView) Then
                For Each order As OutlookInterop.OrderField In CType(view, OutlookInterop.TableView).GroupByFields
                    ' The field is identified by its schema name, so the match does not depend on
                    ' the language of the field's display name.
                    If (order.ViewXMLSchemaName = "urn:schemas-microsoft-com:office:office#Keywords") Then
                        Try
                            ' First resets the view to its default definition and saves it; the
                            ' grouping is kept only if the default itself groups by categories.
                            view.Reset()
                            view.Save()
                            ' If the reset view still groups by categories, the view is deleted.
                            ' Any error in the reset, save or delete is ignored for that view, and
                            ' the loop goes on to the next one.
                            For Each order2 As OutlookInterop.OrderField In CType(view, OutlookInterop.TableView).GroupByFields
                                If (order2.ViewXMLSchemaName = "urn:schemas-microsoft-com:office:office#Keywords") Then
                                    view.Delete()
                                End If
                            Next
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        Next
    End Sub

#End Region 'private methods

    ''' <summary>
    ''' Error numbers set on the wrapped exceptions, one per lifecycle phase, in the order the
    ''' phases run.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Only the first value is explicit; each following member takes the next integer, so the
        ''' six numbers are consecutive.
        ''' </summary>
        AU7x8308_PreInit_Error = 74541951
        AU7x8308_Init_Error
        AU7x8308_InitComplete_Error
        AU7x8308_PreTest_Error
        AU7x8308_Test_Error
        AU7x8308_TestComplete_Error
    End Enum

End Class
