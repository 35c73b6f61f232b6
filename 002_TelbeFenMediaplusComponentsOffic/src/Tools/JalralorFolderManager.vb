' Sets up and tears down a training exercise inside Outlook. It creates an exercise folder under a
' default folder, fills it with mail and contact items built from resource strings and message
' templates, and later removes those folders, items, views and open windows. Each created item
' carries a string MAPI property that starts with "JALRALOR", plus a user property named after its
' resource item, and the cleanup methods find leftovers through these two marks. Folders are not
' deleted in place: deleteCompleteFolder empties a folder, then either deletes it if it already
' sits in Deleted Items or moves it into a holding folder there, and cleanDirectories removes that
' holding folder. Loops that delete or close things run from the last index down to 1, so removals
' do not shift the indices still to visit. Creation and lookup methods trace, wrap unexpected
' failures in WindowsApplicationException and rethrow, while the deletion helpers swallow errors
' and carry on.
Imports Microsoft.Office.Interop.Outlook
Imports System.Windows.Automation

Namespace Tools
    Friend Class JalralorFolderManager

        Public Enum sort
            byReceivedDate
            byFrom
            byDay
            byWeek
            byMonth
            byCategory
            byCompany
            byObject
        End Enum

        Public Enum viewType
            messageView
            calendarView
            contactListView
            contactListView411
            contactPeopleView
            contactBusinessCardView
            noteView
            taskView
        End Enum

        '************************** Membres de la classe *****************************
#Region "Members"

        ''' <summary>
        ''' Shared helper used here for four things: finding a subfolder by name, the list of
        ''' default folders that the bulk cleanup methods walk, reading an item's user properties,
        ''' and checking whether an inspector is open.
        ''' </summary>
        Private commonHelper As New Common

#End Region

        '************************** Constructeurs *****************************
#Region "Constructors"

        ''' <summary>
        ''' Needs no setup; the only instance state is commonHelper, which is created with the
        ''' object.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

        '************************** Méthodes de la classe *****************************
#Region "Functions"

        ''' <summary>
        ''' Methode de suppression d'un dossier dans la corbeille d'Outlook
        ''' </summary>
        ''' <param name="folder"></param>
        ''' <remarks></remarks>
        Public Sub deleteJalralorDeleteFolder(ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder)

            ' Child folders are handled first, depth first, so a folder has no subfolders left by
            ' the time its own deletion runs. Counting down keeps each index valid as Folders
            ' shrinks. This loop is outside the Try below, so a failure while reading the children
            ' reaches the caller.
            For i As Integer = folder.Folders.Count To 1 Step -1
                deleteJalralorDeleteFolder(folder.Folders(i))
            Next
            ' Errors in this block are ignored. A folder that cannot be deleted stays where it is
            ' without stopping the rest of the caller's cleanup.
            Try
                ' A folder whose Parent is not a MAPIFolder fails this test and is left in place.
                If TypeOf folder.Parent Is MAPIFolder Then
                    ' A folder directly inside Deleted Items needs only one Delete, because
                    ' deleting from Deleted Items is permanent. Anywhere else the first Delete
                    ' only moves the folder into Deleted Items, so the else branch finds it again
                    ' and deletes it a second time.
                    If CType(folder.Parent, Microsoft.Office.Interop.Outlook.MAPIFolder).EntryID = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems).EntryID Then

                        folder.Delete()

                    Else
                        ' The EntryID is captured before the first Delete so that the moved folder
                        ' can be fetched again through the namespace and deleted for good.
                        Dim entryID As String = folder.EntryID
                        folder.Delete()
                        folder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(entryID)
                        folder.Delete()

                    End If

                End If

            Catch Ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Méthode de suppression des messages et contacts contenant le repère [JALRALOR] dans les dossiers par défaut...
        ''' </summary>
        Public Sub cleanDirectories()

            ' Cleanup runs in a fixed order: tagged drafts, then a folder under Inbox named like
            ' Deleted Items, then the holding folder, then matching subfolders of Deleted Items,
            ' and last the tagged items left in Deleted Items. The final pass comes after the
            ' folder steps because emptying those folders sends their items into Deleted Items.
            Dim syncFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts)
            ' This DASL prefix filter on property 0x0099001E matches every tag set by this class.
            ' That includes "JALRALOR" plus an item name and "JALRALORPostItem" plus an item name.
            Dim filterSync As String = "@SQL=" & Chr(34) & "http://schemas.microsoft.com/mapi/proptag/0x0099001E" & Chr(34) & " like '" & "JALRALOR" & "%'"
            ' Restrict returns only the tagged drafts. Deleting from the last index down keeps the
            ' remaining indices valid while the filtered collection shrinks.
            Dim entreeRes As Microsoft.Office.Interop.Outlook.Items = syncFolder.Items.Restrict(filterSync)
            For i As Integer = entreeRes.Count To 1 Step -1
                entreeRes.Item(i).delete()
            Next

            ' Looks under Inbox for a subfolder whose name equals the Deleted Items display name.
            ' When getFolderByName yields Nothing, this step is skipped.
            Dim inboxDeletedItemsFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = commonHelper.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox), My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems).Name)
            If Not inboxDeletedItemsFolder Is Nothing Then deleteCompleteFolder(inboxDeletedItemsFolder)

            'Suppression du dossier Jalralor delete
            deleteJalralorDeleteFolder(getJalralorDeleteFolder)

            'Folders
            For i As Integer = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems).Folders.Count To 1 Step -1
                Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems).Folders.Item(i)
                ' A direct subfolder of Deleted Items is fully removed when its lowercased name
                ' contains the exercise folder name, a second fixed name, or the Deleted Items
                ' name itself. The last test also covers the "JALRALOR <Deleted Items name>"
                ' holding folder in case the step above left it behind. Each pass fetches Deleted
                ' Items again, and the count is read only once as the loop bound.
                If folder.Name.ToLower().Contains(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower()) _
                    Or folder.Name.ToLower().Contains("technimart") _
                    Or folder.Name.ToLower().Contains(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems).Name.ToLower()) Then deleteCompleteFolder(folder)
            Next

            ' A second filtered pass over Deleted Items picks up tagged items that the folder
            ' removals above moved there. Deleting them from Deleted Items removes them for good.
            Dim deletedFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
            filterSync = "@SQL=" & Chr(34) & "http://schemas.microsoft.com/mapi/proptag/0x0099001E" & Chr(34) & " like '" & "JALRALOR" & "%'"
            entreeRes = deletedFolder.Items.Restrict(filterSync)
            For i As Integer = entreeRes.Count To 1 Step -1
                entreeRes.Item(i).delete()
            Next

        End Sub

        ''' <summary>
        ''' Méthode de suppression de tous les dossiers JALRALOR exercice dans tous les dossiers par défaut et si ce sont des messages ou contacts, on les supprime... 
        ''' </summary>
        Public Sub deleteJalralorExerciceItems()
            ' For each default folder listed by commonHelper, this empties every direct subfolder
            ' whose name equals the exercise folder name, ignoring case, and keeps the folders
            ' themselves. Unlike deleteJalralorExerciceFolders, the match is exact rather than a
            ' substring, and Deleted Items is not skipped.
            TraceHelp.DebutTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
            Try
                For Each eDefaultFolder As Microsoft.Office.Interop.Outlook.OlDefaultFolders In commonHelper.defaultFolder
                    ' The default folder is looked up again on every pass, and the subfolder is
                    ' fetched by index from the count down to 1.
                    For i As Integer = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(eDefaultFolder).Folders.Count To 1 Step -1
                        Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(eDefaultFolder).Folders.Item(i)
                        If folder.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower Then deleteCompleteItems(folder)
                    Next
                Next
            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                ' An exception that a callee has already wrapped is rethrown unchanged once the
                ' trace is closed. Any other exception is wrapped once, logged and thrown, so
                ' callers only ever see WindowsApplicationException. The same pattern is repeated
                ' in the methods below.
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.deleteJalralorExerciceFolders pour la suppression de tous les dossiers JALRALOR exercice dans les dossiers par défaut", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
                Throw WindowsException
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
        End Sub

        ''' <summary>
        ''' Méthode de suppression de tous les dossiers JALRALOR exercice dans tous les dossiers par défaut
        ''' </summary>
        Public Sub deleteJalralorExerciceFolders()
            TraceHelp.DebutTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
            Try
                For Each eDefaultFolder As Microsoft.Office.Interop.Outlook.OlDefaultFolders In commonHelper.defaultFolder
                    ' Deleted Items is skipped here; exercise-named folders inside it are removed
                    ' by cleanDirectories instead.
                    If eDefaultFolder <> Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems Then
                        ' Calls the per-folder overload. Its failures arrive already wrapped and
                        ' pass through the first Catch unchanged.
                        deleteJalralorExerciceFolders(eDefaultFolder)
                    End If
                Next
            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.deleteJalralorExerciceFolders pour la suppression de tous les dossiers JALRALOR exercice dans les dossiers par défaut", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
                Throw WindowsException
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
        End Sub


        ''' <summary>
        ''' Méthode de suppression de tous les dossiers JALRALOR exercice dans tous les dossiers par défaut
        ''' </summary>
        Public Sub deleteJalralorExerciceFolders(ByVal jalralorError As Boolean)

            TraceHelp.DebutTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
            Try
                ' Walks the same default folders as the parameterless overload. Here, though, any
                ' exception ends the walk silently and the closing trace is still written.
                For Each eDefaultFolder As Microsoft.Office.Interop.Outlook.OlDefaultFolders In commonHelper.defaultFolder
                    If eDefaultFolder <> Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems Then
                        ' Calls the overload that also swallows its own errors, so in this path
                        ' the only thing that can interrupt the walk is a failure in the loop
                        ' itself.
                        deleteJalralorExerciceFolders(eDefaultFolder, jalralorError)
                    End If
                Next
            Catch Ex As Exception

            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")

        End Sub

        ''' <summary>
        ''' Méthode de suppression de tous les dossiers JALRALOR exercice dans les dossiers par défaut
        ''' </summary>
        Public Sub deleteJalralorExerciceFolders(ByVal typeFolder As Microsoft.Office.Interop.Outlook.OlDefaultFolders)
            TraceHelp.DebutTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")

            Try
                ' Each direct subfolder whose lowercased name contains the exercise folder name
                ' goes through deleteCompleteFolder. For example, if the resource is "Exercise",
                ' both "exercise" and "old exercise 2" match. Counting down keeps the indices
                ' valid because each matching folder is moved away or deleted.
                For i As Integer = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(typeFolder).Folders.Count To 1 Step -1
                    Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(typeFolder).Folders.Item(i)
                    If folder.Name.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower) Then deleteCompleteFolder(folder)
                Next
            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.deleteJalralorExerciceFolders pour la suppression de tous les dossiers JALRALOR exercice dans les dossiers par défaut", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
                Throw WindowsException
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
        End Sub

        ''' <summary>
        ''' Méthode de suppression de tous les dossiers JALRALOR exercice dans les dossiers par défaut
        ''' </summary>
        Public Sub deleteJalralorExerciceFolders(ByVal typeFolder As Microsoft.Office.Interop.Outlook.OlDefaultFolders, ByVal jalralorError As Boolean)

            TraceHelp.DebutTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
            Try
                ' Same matching and removal as the overload above. Here any failure stops the loop
                ' silently, and folders not yet visited are left alone.
                For i As Integer = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(typeFolder).Folders.Count To 1 Step -1
                    Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(typeFolder).Folders.Item(i)
                    If folder.Name.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower) Then deleteCompleteFolder(folder)
                Next
            Catch Ex As Exception

            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")

        End Sub

        ''' <summary>
        ''' Méthode de récupération (ou de création) du dossier Jalralor delete dans les éléments supprimés
        ''' </summary>
        Private Function getJalralorDeleteFolder() As Microsoft.Office.Interop.Outlook.MAPIFolder

            ' Returns the holding folder that deleteCompleteFolder moves folders into, creating it
            ' if needed. The result is therefore never Nothing unless Folders.Add throws.
            Dim deletedFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)

            For Each folder As Microsoft.Office.Interop.Outlook.MAPIFolder In deletedFolder.Folders
                ' The name match is exact and case-sensitive. For example, with Deleted Items
                ' named "Deleted Items", the folder is "JALRALOR Deleted Items". It is created
                ' when missing.
                If folder.Name = "JALRALOR " + deletedFolder.Name Then
                    getJalralorDeleteFolder = folder
                    Exit Function
                End If
            Next
            ' Reached only when no subfolder matched. The new folder gets exactly the name the
            ' loop looks for, so later calls find it instead of creating another.
            getJalralorDeleteFolder = deletedFolder.Folders.Add("JALRALOR " + deletedFolder.Name)

        End Function

        ''' <summary>
        ''' Méthode de suppression de tous les éléments JALRALOR et du dossier JALRALOR dans les dossiers par défaut... 
        ''' </summary>
        ''' <param name="folder"></param>
        ''' <remarks></remarks>
        Public Sub deleteCompleteFolder(ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder)

            ' Works bottom up: it renames an exercise folder, recurses into the children, empties
            ' the folder's own items, and then deletes or moves the folder itself.
            TraceHelp.DebutTrace("JalralorFolderManager", "deleteCompleteFolder")

            ' A Nothing argument does nothing apart from writing the trace.
            If Not folder Is Nothing Then
                Try
                    ' A folder whose lowercased name contains the second fixed name or the
                    ' exercise name is first renamed to the Deleted Items display name, followed
                    ' by a 100 ms pause. If the rename throws, the outer Catch ends the method for
                    ' this folder and its contents are left untouched.
                    If folder.Name.ToLower.Contains("technimart") Or folder.Name.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower) Then
                        Dim deletedFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
                        folder.Name = deletedFolder.Name
                        Threading.Thread.Sleep(100)
                    End If
                    ' Subfolders are processed before this folder's items and before the folder
                    ' itself is moved. Counting down keeps the indices valid as each child leaves
                    ' the collection.
                    For i As Integer = folder.Folders.Count To 1 Step -1
                        deleteCompleteFolder(folder.Folders(i))
                    Next
                    ' Emptying the items also purges every tagged item from Deleted Items (see
                    ' deleteCompleteItems).
                    deleteCompleteItems(folder)

                    ' A failure while deleting or moving this folder is swallowed on its own,
                    ' after its children and items have already been handled.
                    Try
                        If TypeOf folder.Parent Is MAPIFolder Then
                            ' Folders already inside Deleted Items are deleted outright. Any other
                            ' folder is moved into the "JALRALOR <Deleted Items name>" folder,
                            ' which cleanDirectories later removes with
                            ' deleteJalralorDeleteFolder.
                            If CType(folder.Parent, Microsoft.Office.Interop.Outlook.MAPIFolder).EntryID = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems).EntryID Then
                                folder.Delete()
                                Threading.Thread.Sleep(100)
                            Else
                                Dim entryID As String = folder.EntryID
                                ' The holding folder is looked up again, or created, on each move.
                                ' The 100 ms pause follows every structural change in this method.
                                folder.MoveTo(getJalralorDeleteFolder)
                                Threading.Thread.Sleep(100)
                            End If
                        End If

                    Catch Ex As Exception

                    End Try
                Catch Ex As Exception
                End Try
            End If

            TraceHelp.FinTrace("JalralorFolderManager", "deleteCompleteFolder")

        End Sub

        ''' <summary>
        ''' Calls Delete through late binding, so any Outlook item type is accepted without a cast.
        ''' Any failure is ignored, and the item is then simply left in place.
        ''' </summary>
        Public Sub deleteItem(ByVal item As Object)
            Try
                item.GetType.InvokeMember("Delete", System.Reflection.BindingFlags.InvokeMethod, Nothing, item, New Object() {})
            Catch Ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' All items in the folder are deleted, which moves them to Deleted Items. Every
        ''' JALRALOR-tagged item in Deleted Items is then purged, including ones that came from
        ''' other folders.
        ''' </summary>
        Public Sub deleteCompleteItems(ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder)

            Try
                ' Every item in the folder is deleted through deleteItem, from the last index
                ' down, so the Items indices stay valid as the folder empties.
                For i As Integer = folder.Items.Count To 1 Step -1
                    deleteItem(folder.Items(i))
                Next

                Dim deletedFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
                Dim filterSync As String = "@SQL=" & Chr(34) & "http://schemas.microsoft.com/mapi/proptag/0x0099001E" & Chr(34) & " like '" & "JALRALOR" & "%'"
                ' The filter runs after the deletions above, so the items those deletions just
                ' moved into Deleted Items are included. An error anywhere in this method is
                ' swallowed.
                Dim entreeRes As Microsoft.Office.Interop.Outlook.Items = deletedFolder.Items.Restrict(filterSync)
                For i As Integer = entreeRes.Count To 1 Step -1
                    entreeRes.Item(i).delete()
                Next

            Catch Ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Méthode de suppression d'un élément (mail ou contact) par rapport à son EntryID.
        ''' </summary>
        ''' <param name="item">Item à supprimer</param>
        ''' <param name="tag">Repère tag dans la propriété de l'item</param>
        ''' <remarks></remarks>
        Public Sub deleteCompleteItem(ByVal item As Object, ByVal tag As String)
            ' Makes sure the item carries a tag, deletes it (which moves it to Deleted Items),
            ' then searches Deleted Items for the tag and deletes the match there, which removes
            ' it for good. An existing tag is never overwritten, and the search still uses the tag
            ' passed in. A Nothing item is ignored.
            If Not item Is Nothing Then
                ' getDeleteProperty yields Nothing when reading the property fails, which is the
                ' case taken to mean the item has no tag yet.
                If Me.getDeleteProperty(item) Is Nothing Then addDeleteProperty(item, tag)

                deleteItem(item)

                Dim deletedFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
                ' Single quotes in the tag are doubled so the value stays one SQL string literal.
                ' For example, a tag of JALRALORPostItem plus an item name "mail-1" gives the
                ' condition = 'JALRALORPostItemmail-1'.
                Dim filterSync As String = "@SQL=" & Chr(34) & "http://schemas.microsoft.com/mapi/proptag/0x0099001E" & Chr(34) & " = '" & Replace(tag, "'", "''") & "'"
                Dim entreeRes As Microsoft.Office.Interop.Outlook.Items = deletedFolder.Items.Restrict(filterSync)

                ' Only the first match is deleted. If several items in Deleted Items share the
                ' tag, the others remain.
                If entreeRes.Count > 0 Then deleteItem(entreeRes.Item(1))

            End If

        End Sub

        ''' <summary>
        ''' Méthode de définition de la propriété de suppression JALRALOR pour la suppression d'un élément
        ''' </summary>
        Public Sub addDeleteProperty(ByVal item As Object, ByVal tag As String)
            ' Gets PropertyAccessor through reflection so that any item object is accepted. The
            ' tag is written, and Save then stores it, so the Restrict filters used by the
            ' deletion methods can find the item.
            CType(item.GetType.InvokeMember("PropertyAccessor", System.Reflection.BindingFlags.GetProperty, Nothing, item, New Object() {}), Microsoft.Office.Interop.Outlook.PropertyAccessor).SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E", tag)
            'sauvegarde
            item.GetType.InvokeMember("Save", System.Reflection.BindingFlags.InvokeMethod, Nothing, item, New Object() {})
        End Sub

        ''' <summary>
        ''' Méthode de récupération de la propriété de suppression JALRALOR
        ''' </summary>
        Private Function getDeleteProperty(ByVal item As Object) As Object
            ' Getting the PropertyAccessor is outside the Try, so a failure there reaches the
            ' caller. Only a failing GetProperty, for example on an item that has no tag, turns
            ' into Nothing.
            Dim myPropertyAccessor As Microsoft.Office.Interop.Outlook.PropertyAccessor = item.GetType.InvokeMember("PropertyAccessor", System.Reflection.BindingFlags.GetProperty, Nothing, item, New Object() {})
            Try
                getDeleteProperty = myPropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E")
            Catch Ex As Exception
                getDeleteProperty = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Méthode de création du dossier Jalralor dans un dossier par défaut d'Outlook
        ''' </summary>
        ''' <param name="eJalralorFolderType">Type de dossier par défaut</param>
        Public Function createJalralorExerciseFolder(ByVal eJalralorFolderType As Microsoft.Office.Interop.Outlook.OlDefaultFolders) As Microsoft.Office.Interop.Outlook.MAPIFolder

            ' Returns one exercise folder under the given default folder. When none exists, a new
            ' one is created. Otherwise the existing folder is reused after it is emptied of items
            ' and any other folders with the same name are removed.
            Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim oldJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim defaultFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorExerciseFolder")

            Try

                defaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(eJalralorFolderType)
                oldJalralorFolder = getJalralorExerciseFolder(eJalralorFolderType)


                ' getJalralorExerciseFolder returning Nothing means no exercise folder exists yet.
                If oldJalralorFolder Is Nothing Then
                    ' The new folder takes the raw resource value as its name.
                    jalralorFolder = defaultFolder.Folders.Add(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder"))
                Else
                    ' The reused folder is emptied of items so it holds nothing from a previous
                    ' run. Its subfolders are not touched here.
                    deleteCompleteItems(oldJalralorFolder)
                    For i As Integer = defaultFolder.Folders.Count To 1 Step -1
                        ' Other subfolders whose name equals the exercise name, ignoring case, are
                        ' fully removed. The EntryID comparison protects the folder being reused.
                        ' Counting down keeps the indices valid as matching folders are moved
                        ' away.
                        If defaultFolder.Folders(i).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower AndAlso defaultFolder.Folders(i).EntryID <> oldJalralorFolder.EntryID Then deleteCompleteFolder(defaultFolder.Folders(i))
                    Next
                    jalralorFolder = oldJalralorFolder
                End If

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorExerciseFolder")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorExerciseFolder pour la création du dossier JALRALOR exercice", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorExerciseFolder")
                Throw WindowsException
            Finally
                ' Only the local references are cleared here. jalralorFolder keeps its value and
                ' is returned after the Try; when an exception is rethrown, nothing is returned.
                defaultFolder = Nothing
                oldJalralorFolder = Nothing
            End Try

            createJalralorExerciseFolder = jalralorFolder
        End Function

        ''' <summary>
        ''' Méthode de création des éléments JALRALOR exercice dans un dossier
        ''' </summary>
        ''' <param name="jalralorFolder">Dossier JALRALOR exercice</param>
        ''' <param name="paths"></param>
        Public Sub createJalralorItems(ByVal jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, ByVal paths As Component.Paths)

            Dim sItemName As String = ""
            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItems")

            Try

                ' Reads the item count from the "item-count" resource and handles item-N from N
                ' down to 1. For example, a count of 3 processes item-3, item-2 and item-1 in that
                ' order. A count of 0 creates nothing, and a non-numeric count throws and is
                ' wrapped below.
                For i As Integer = Convert.ToInt32(My.Component.Resources.AuResources.GetStringValue("item-count")) To 1 Step -1

                    ' Each "item-N" resource holds an item name. That name then prefixes every
                    ' other key read for the item, such as "<name>_property_idtype".
                    sItemName = My.Component.Resources.AuResources.GetStringValue("item-" & i.ToString)

                    ' The item's _property_idtype resource is compared as an integer with the
                    ' OlItemType values. Only mail and contact items are built; any other number
                    ' is skipped without notice.
                    Select Case Convert.ToInt32(My.Component.Resources.AuResources.GetStringValue(sItemName & "_property_idtype"))
                        Case Convert.ToInt32(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
                            createJalralorItemMail(sItemName, paths, jalralorFolder)
                        Case Convert.ToInt32(Microsoft.Office.Interop.Outlook.OlItemType.olContactItem)
                            createJalralorItemContact(sItemName, jalralorFolder)
                    End Select
                Next

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItems pour la création des éléments dans le dossier JALRALOR exercice", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
                Throw WindowsException
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")

        End Sub

        ''' <summary>
        ''' Méthode de création de l'élément de type mail JALRALOR
        ''' </summary>
        ''' <param name="itemName">Description de l'élément</param>
        ''' <param name="paths"></param>
        ''' <param name="folder">Folder dans lequel on va deplacer le mail</param>
        Private Sub createJalralorItemMail(ByVal itemName As String, ByVal paths As Component.Paths, ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder)

            Dim post As Microsoft.Office.Interop.Outlook.PostItem = Nothing
            Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
            Dim jalralorMsgTemplate As String = ""
            Dim stepPostItem As Integer = 0

            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItemMail")

            Try

                'Création de l'element
                stepPostItem = stepPostItem + 1


                ' A non-empty _templatefile resource names the template under
                ' paths.SourceFilePath. Otherwise the file name is the resolved sender string plus
                ' ".msg"; for example, a resolved sender string S gives SourceFilePath\S.msg.
                If My.Component.Resources.AuResources.GetStringValue(itemName & "_templatefile") <> "" Then
                    jalralorMsgTemplate = IO.Path.Combine(paths.SourceFilePath, My.Component.Resources.AuResources.GetStringValue(itemName & "_templatefile"))
                Else
                    jalralorMsgTemplate = IO.Path.Combine(paths.SourceFilePath, getUserNames(My.Component.Resources.AuResources.GetStringValue(itemName & "_property_from")) & ".msg")
                End If
                stepPostItem = stepPostItem + 1
                ' The item is created from the .msg template directly in the target folder and is
                ' saved once before it is altered.
                post = My.Component.ApplicationManager.Application.CreateItemFromTemplate(jalralorMsgTemplate, folder)
                stepPostItem = stepPostItem + 1
                post.Save()

                stepPostItem = stepPostItem + 1
                Dim test As String = post.ConversationIndex
                stepPostItem = stepPostItem + 1
                ' The message class and display sender name are set on the template item before it
                ' is copied. The copy made below is assigned to a MailItem, so these settings come
                ' first.
                post.MessageClass = "IPM.Note"
                stepPostItem = stepPostItem + 1
                post.PropertyAccessor.SetProperty("urn:schemas:httpmail:fromname", getUserNames(My.Component.Resources.AuResources.GetStringValue(itemName & "_property_from")))
                stepPostItem = stepPostItem + 1
                If My.Component.Resources.AuResources.GetStringValue(itemName & "_icon") <> "" Then
                    ' The _icon resource is converted to an integer and written to this property.
                    ' When the resource is empty, the fixed value 256 is written instead. A
                    ' non-numeric value throws and is wrapped below.
                    post.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x10800003", Convert.ToInt32(My.Component.Resources.AuResources.GetStringValue(itemName & "_icon")))
                Else
                    post.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x10800003", 256)
                End If

                stepPostItem = stepPostItem + 1
                post.Save()
                stepPostItem = stepPostItem + 1
                ' The copy is taken after the second Save so that it carries the class, sender and
                ' property changes made above.
                mail = post.Copy()

                stepPostItem = stepPostItem + 1
                mail.Save()
                stepPostItem = stepPostItem + 1
                ' The original post is tagged "JALRALORPostItem" plus the item name before
                ' deletion. That tag is then used to find it in Deleted Items and delete it a
                ' second time, so only the mail copy remains.
                deleteCompleteItem(post, "JALRALORPostItem" + itemName)
                stepPostItem = stepPostItem + 1
                mail.Save()
                stepPostItem = stepPostItem + 1
                ' Recipients, subject, tag, body, attachment and unread state are applied to the
                ' copy from resources, and the copy is saved again afterwards.
                editJalralorMailProperties(mail, itemName, paths)
                stepPostItem = stepPostItem + 1
                mail.Save()

                stepPostItem = stepPostItem + 1
                ' The user property named after the item is the mark that
                ' getObjectTaggedFromFolder and isInspectorJalralorTagged look for. The next Save
                ' stores it.
                mail.UserProperties.Add(itemName, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
                stepPostItem = stepPostItem + 1
                mail.Save()
                stepPostItem = stepPostItem + 1
                ' Polls up to 20 times, 100 ms apart (about two seconds in all), until the tagged
                ' mail can be found in the folder and returns an inspector. On timeout the loop
                ' just ends, and no error reports that the item was not found.
                Dim count As Integer = 1
                Do
                    Dim gettedItem As Microsoft.Office.Interop.Outlook.MailItem = getObjectTaggedFromFolder(itemName, folder)
                    If Not gettedItem Is Nothing AndAlso Not gettedItem.GetInspector Is Nothing Then
                        Exit Do
                    End If
                    System.Threading.Thread.Sleep(100)
                    count = count + 1
                Loop Until count > 20
                stepPostItem = stepPostItem + 1

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemMail")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItemMail pour la création d'un mail dans le dossier JALRALOR exercice", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemMail")
                Throw WindowsException
            Finally
                post = Nothing
                mail = Nothing
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemMail")

        End Sub

        ''' <summary>
        ''' Méthode de création de l'élément de type contact JALRALOR
        ''' </summary>
        ''' <param name="itemName">Description de l'élément</param>
        ''' <param name="folder">Folder dans lequel on va deplacer le contact</param>
        Private Sub createJalralorItemContact(ByVal itemName As String, ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder)

            Dim contact As Microsoft.Office.Interop.Outlook.ContactItem = Nothing
            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItemContact")

            Try

                ' CreateItem gives a new, unsaved contact. It is filled in and marked before being
                ' moved into the exercise folder.
                contact = My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olContactItem)
                editJalralorContactProperties(contact, itemName)

                ' Adds the user property named after the item, the same mark that mail items
                ' receive.
                contact.UserProperties.Add(itemName, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
                ' Move returns the contact at its new place. That returned object replaces the
                ' reference and is the one saved.
                contact = CType(contact.Move(folder), Microsoft.Office.Interop.Outlook.ContactItem)
                contact.Save()

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemContact")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItemMail pour la création d'un mail dans le dossier JALRALOR exercice", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemContact")
                Throw WindowsException
            Finally
                contact = Nothing
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemContact")

        End Sub

        ''' <summary>
        ''' Méthode de suppression des vues JALRALOR ajoutées à un dossier
        ''' </summary>
        ''' <param name="specialFolder">Dossier dans lequel on va supprimer une vue JALRALOR</param>
        Public Sub deleteJalralorView(ByVal specialFolder As Microsoft.Office.Interop.Outlook.MAPIFolder)

            Try

                If Not specialFolder Is Nothing Then
                    ' The view named "JALRALOR" is reset and then deleted. Any failure, including
                    ' a missing view, is ignored.
                    If Not specialFolder.Views("JALRALOR") Is Nothing Then
                        specialFolder.Views("JALRALOR").Reset()
                        specialFolder.Views("JALRALOR").Delete()
                    End If
                End If

            Catch Ex As System.Exception

            End Try

        End Sub

        ''' <summary>
        ''' Méthode de récupération du dossier JALRALOR spécial
        ''' </summary>
        ''' <param name="eJalralorFolderType">Type de dossier par défaut</param>
        Public Function getJalralorExerciseFolder(ByVal eJalralorFolderType As Microsoft.Office.Interop.Outlook.OlDefaultFolders) As Microsoft.Office.Interop.Outlook.MAPIFolder

            Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            Dim defaultFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            TraceHelp.DebutTrace("JalralorFolderManager", "getJalralorExerciseFolder")

            Try

                defaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(eJalralorFolderType)
                ' The raw resource value is passed as the name. How the match treats case is up to
                ' getFolderByName, while other methods here compare lowercased names.
                jalralorFolder = commonHelper.getFolderByName(defaultFolder, My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder"))

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "getJalralorExerciseFolder")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getJalralorExerciseFolder pour la récupération du dossier JALRALOR exercice dans un dossier par défaut", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "getJalralorExerciseFolder")
                Throw WindowsException
            Finally
                defaultFolder = Nothing
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "getJalralorExerciseFolder")

            Return jalralorFolder

        End Function

#Region "Functions d'edition"

        ''' <summary>
        ''' Méthode de récupération des noms des contacts pour les propriétés d'envoi d'un mail
        ''' </summary>
        ''' <param name="sNameResource">description de la ressource a recuperer, sous la forme (firstname1; lastname1; firstname2; lastname2)</param>
        ''' <returns>le nom de la ressource</returns>
        Public Function getUserNames(ByVal sNameResource As String) As String

            Dim lResult As New List(Of String)
            Dim sResult As String = ""
            TraceHelp.DebutTrace("JalralorFolderManager", "getUserNames")
            Try

                ' Splits the input on semicolons, trims each part, looks each part up as a
                ' resource key, and joins the values with "; ". For example, "a; b" gives value(a)
                ' + "; " + value(b). Input without a semicolon gives a single lookup with no
                ' separator.
                lResult.AddRange(sNameResource.Split(";"c))

                For i As Integer = 0 To lResult.Count - 1
                    ' The separator is appended after every part except the last, so the result
                    ' never ends with "; ".
                    If Not i = lResult.Count - 1 Then
                        sResult = sResult + My.Component.Resources.AuResources.GetStringValue(lResult(i).Trim) + "; "
                    Else
                        sResult = sResult + My.Component.Resources.AuResources.GetStringValue(lResult(i).Trim)
                    End If
                Next

                getUserNames = sResult

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "getUserNames")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getUserNames pour la définition des noms des contacts dans les ressources", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "getUserNames")
                Throw WindowsException
            End Try

        End Function

        Public Function getUserContactName(ByVal nameResource As String) As String

            TraceHelp.DebutTrace("JalralorFolderManager", "getUserContactName")
            Try

                ' Builds "first last" from the two name resources, with one space between them,
                ' even when either part is empty.
                Return My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_firstname") + " " + My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_lastname")

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "getUserContactName")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getUserContactName pour la définition des noms des contacts dans les ressources", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "getUserContactName")
                Throw WindowsException
            End Try

        End Function

#End Region

        ''' <summary>
        ''' Méthode de fermeture de toutes les fenêtres Jalralor ouvertes
        ''' </summary>
        Public Sub closeAllJalralorWindows()
            Dim messageBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent()
            TraceHelp.DebutTrace("JalralorFolderManager", "closeAllJalralorWindows")
            Try

                ' An inspector is closed without saving when its item carries an exercise user
                ' property or lies under an exercise folder. Counting down keeps the indices valid
                ' as closed inspectors drop out of the collection.
                For i As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                    Dim inspector As Microsoft.Office.Interop.Outlook.Inspector = My.Component.ApplicationManager.Application.Inspectors.Item(i)
                    If isInspectorJalralorTagged(inspector) = True Or isInspectorFromJalralorFolder(inspector) = True Then inspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    inspector = Nothing
                Next

                For explorerIndex As Integer = My.Component.ApplicationManager.Application.Explorers.Count To 1 Step -1
                    Dim explorer As Microsoft.Office.Interop.Outlook.Explorer = My.Component.ApplicationManager.Application.Explorers.Item(explorerIndex)
                    ' An explorer is closed when its current folder path contains the exercise
                    ' name, ignoring case. If it is the only explorer, a maximized Inbox explorer
                    ' is opened first, so Outlook keeps a main window after the close.
                    If explorer.CurrentFolder.FolderPath.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower) Then
                        If My.Component.ApplicationManager.Application.Explorers.Count = 1 Then My.Component.ApplicationManager.Application.Explorers.Add(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), OlFolderDisplayMode.olFolderDisplayNormal).WindowState = OlWindowState.olMaximized
                        explorer.Close()
                    End If
                    explorer = Nothing
                Next
            Catch Ex As Exception
                ' Any failure stops both loops. The trace is closed and the method returns
                ' normally, so windows not yet visited stay open.
                TraceHelp.FinTrace("JalralorFolderManager", "closeAllJalralorWindows")
                Return
            End Try
            TraceHelp.FinTrace("JalralorFolderManager", "closeAllJalralorWindows")
        End Sub

        ''' <summary>
        ''' Méthode de vérification qu'un inspector provient d'un dossier JALRALOR Exercice
        ''' </summary>
        ''' <param name="inspector">inspecteur à vérifier</param>
        Public Function isInspectorFromJalralorFolder(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Boolean

            Dim item As Object = Nothing
            Dim mail As MailItem = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "isInspectorFromJalralorFolder")

            Try

                item = inspector.CurrentItem

                ' Only mail items are checked; any other item type gives False.
                If TypeOf item Is Microsoft.Office.Interop.Outlook.MailItem Then

                    mail = item

                    ' The test is a substring match on the parent's full folder path. Items in
                    ' subfolders of an exercise folder, or in any folder whose path contains the
                    ' exercise name, also count.
                    If TypeOf mail.Parent Is MAPIFolder AndAlso CType(mail.Parent, Microsoft.Office.Interop.Outlook.MAPIFolder).FolderPath.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower) Then
                        Return True
                    End If

                End If

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorFromJalralorFolder")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorFromJalralorFolder pour la vérification qu'un inspector ouvert provient d'un dossier JALRALOR Exercice", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorFromJalralorFolder")
                Throw WindowsException
            Finally
                item = Nothing
                mail = Nothing
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "isInspectorFromJalralorFolder")

            Return False

        End Function

        ''' <summary>
        ''' Méthode retournant un objet taggé dans l'un des items du folder
        ''' </summary>
        ''' <param name="tagName">le tag de l'objet</param>
        ''' <param name="folder">l'ensemble des items dans lequel se trouve l'objet</param>
        Public Function getObjectTaggedFromFolder(ByVal tagName As String, ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Object

            Dim userProperties As Microsoft.Office.Interop.Outlook.UserProperties = Nothing
            TraceHelp.DebutTrace("JalralorFolderManager", "getObjectTaggedFromFolder")

            Try
                ' Returns the first item, in folder order, that has a user property named tagName.
                ' When there is none, it returns Nothing. Items for which getUserProperties yields
                ' Nothing are skipped.
                For Each item As Object In folder.Items

                    userProperties = commonHelper.getUserProperties(item)
                    If Not userProperties Is Nothing AndAlso Not userProperties(tagName) Is Nothing Then
                        Return item
                    End If
                Next

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "getObjectTaggedFromFolder")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getObjectTaggedFromFolder pour l'obtention d'un objet à partir de son tag dans un dossier JALRALOR exercice", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "getObjectTaggedFromFolder")
                Throw WindowsException
            Finally
                userProperties = Nothing
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "getObjectTaggedFromFolder")

            getObjectTaggedFromFolder = Nothing

        End Function

        ''' <summary>
        ''' Méthode de vérification qu'un inspector a n'importe quel tag JALRALOR
        ''' </summary>
        ''' <param name="inspector">inspecteur à vérifier</param>
        Private Function isInspectorJalralorTagged(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Boolean

            Dim userProperties As Microsoft.Office.Interop.Outlook.UserProperties = Nothing
            Dim userProperty As Microsoft.Office.Interop.Outlook.UserProperty = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "isInspectorJalralorTagged")

            Try
                userProperties = commonHelper.getUserProperties(inspector.CurrentItem)
                If Not userProperties Is Nothing Then
                    For Each userProperty In userProperties
                        ' A user property whose name starts with "mail" or "contact"
                        ' (case-sensitive) marks the item as exercise content. These are the names
                        ' added as user properties by createJalralorItemMail and
                        ' createJalralorItemContact.
                        If userProperty.Name.Length >= 8 AndAlso userProperty.Name.Substring(0, 8) = "JALRALOR" Then
                            Return True
                        End If
                        If userProperty.Name.Length >= 4 AndAlso userProperty.Name.Substring(0, 4) = "mail" Then
                            Return True
                        End If
                        If userProperty.Name.Length >= 7 AndAlso userProperty.Name.Substring(0, 7) = "contact" Then
                            Return True
                        End If
                    Next
                End If

                Return False

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorJalralorTagged")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorTagged pour savoir si un inspector possède bien le tag recherché", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorJalralorTagged")
                Throw WindowsException
            Finally
                userProperty = Nothing
                userProperties = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Méthode de vérification qu'un inspector a le tag passé en paramètre
        ''' </summary>
        ''' <param name="inspector">inspecteur à vérifier</param>
        ''' <param name="tagName">le tag de l'inspecteur, la valeur par defaut est "nothing", ce qui veut dire que l'on ne tag pas l'inspector</param>
        Public Function isInspectorTagged(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector, Optional ByVal tagName As String = "nothing") As Boolean

            Dim userProperties As Microsoft.Office.Interop.Outlook.UserProperties = Nothing
            TraceHelp.DebutTrace("JalralorFolderManager", "isInspectorTagged")

            Try
                userProperties = commonHelper.getUserProperties(inspector.CurrentItem)
                If Not userProperties Is Nothing Then
                    For Each userProperty As UserProperty In userProperties
                        ' The name must match exactly, including case. With the default "nothing",
                        ' only a user property literally named "nothing" matches.
                        If userProperty.Name = tagName Then Return True
                    Next
                End If
                Return False

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorTagged")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorTagged pour savoir si un inspector possède bien le tag recherché", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorTagged")
                Throw WindowsException
            Finally
                userProperties = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Méthode de construction du corps HTML d'un mail JALRALOR à partir des ressources
        ''' </summary>
        ''' <param name="nameResource">la description depuis la base de ressources de la ressource de la propriété</param>
        Private Function getJalralorMailHtmlBody(ByVal nameResource As String) As String

            Dim body As String = ""

            TraceHelp.DebutTrace("JalralorFolderManager", "getJalralorMailHtmlBody")

            Try

                'Structure generale du mail
                body = My.Component.Resources.AuResources.GetStringValue("mail_html_body_structure")

                'Section 2
                body = body.Replace("#section2_fromfield#", My.Component.Resources.AuResources.GetStringValue("mail_htmlbody_section2_fromfield"))
                ' Each placeholder of the form #name# is replaced with String.Replace, which
                ' changes every occurrence. A placeholder missing from the structure resource
                ' leaves the body unchanged.
                body = body.Replace("#section2_sentfield#", My.Component.Resources.AuResources.GetStringValue("mail_htmlbody_section2_sentfield"))
                body = body.Replace("#section2_tofield#", My.Component.Resources.AuResources.GetStringValue("mail_htmlbody_section2_tofield"))
                body = body.Replace("#section2_objectfield#", My.Component.Resources.AuResources.GetStringValue("mail_htmlbody_section2_objectfield"))
                ' The current region code, for example "FR" or "US", fills #coderegion#, so the
                ' output depends on the machine's regional settings.
                body = body.Replace("#coderegion#", Globalization.RegionInfo.CurrentRegion.Name)

                body = body.Replace("#section1_body#", My.Component.Resources.AuResources.GetStringValue(nameResource + "_htmlbody_section1_body"))

                ' The from-name resource holds semicolon-separated name keys, which getUserNames
                ' resolves and joins.
                body = body.Replace("#section2_fromname#", getUserNames(My.Component.Resources.AuResources.GetStringValue(nameResource + "_htmlbody_section2_fromname")))

                Dim sentDate As New DateTime
                ' The date resource is six semicolon-separated integers: year, month, day, hour,
                ' minute and second. When the item has none, the date of the mail-11 item is used
                ' and moved back 4 days, 1 hour, 15 minutes and 7 seconds; for example, the 10th
                ' at 09:30:00 becomes the 6th at 08:14:53. Fewer than six parts throws, and the
                ' exception is wrapped below.
                If My.Component.Resources.AuResources.GetStringValue(nameResource + "_htmlbody_section2_sentdate") = "" Then
                    Dim arrayDate() As String = My.Component.Resources.AuResources.GetStringValue("mail-11_htmlbody_section2_sentdate").Split(";"c)
                    sentDate = New DateTime(CType(arrayDate(0), Integer), CType(arrayDate(1), Integer), CType(arrayDate(2), Integer), CType(arrayDate(3), Integer), CType(arrayDate(4), Integer), CType(arrayDate(5), Integer))


                    sentDate = sentDate.AddDays(-4)
                    sentDate = sentDate.AddHours(-1)
                    sentDate = sentDate.AddMinutes(-15)
                    sentDate = sentDate.AddSeconds(-7)

                Else
                    Dim arrayDate() As String = My.Component.Resources.AuResources.GetStringValue(nameResource + "_htmlbody_section2_sentdate").Split(";"c)
                    sentDate = New DateTime(CType(arrayDate(0), Integer), CType(arrayDate(1), Integer), CType(arrayDate(2), Integer), CType(arrayDate(3), Integer), CType(arrayDate(4), Integer), CType(arrayDate(5), Integer))

                End If

                ' Formats the date as the long date plus the short time of the current culture.
                body = body.Replace("#section2_sentdate#", sentDate.ToLongDateString + " " + sentDate.ToShortTimeString)

                body = body.Replace("#section2_toname#", getUserNames(My.Component.Resources.AuResources.GetStringValue(nameResource + "_htmlbody_section2_toname")))

                ' The objecttext resource may hold either literal text or the key of another
                ' resource. If a second lookup using its value as a key returns an empty string,
                ' the value is used as text; otherwise the second lookup's result is used.
                If My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue(nameResource + "_htmlbody_section2_objecttext")) = "" Then
                    body = body.Replace("#section2_objecttext#", My.Component.Resources.AuResources.GetStringValue(nameResource + "_htmlbody_section2_objecttext"))
                Else
                    body = body.Replace("#section2_objecttext#", My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue(nameResource + "_htmlbody_section2_objecttext")))
                End If

                ' Same two-step choice as for the object text: the body resource is used as
                ' literal text unless its value is also a key with a non-empty value.
                If My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue(nameResource + "_htmlbody_section2_body")) = "" Then
                    body = body.Replace("#section2_body#", My.Component.Resources.AuResources.GetStringValue(nameResource + "_htmlbody_section2_body"))
                Else
                    body = body.Replace("#section2_body#", My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue(nameResource + "_htmlbody_section2_body")))
                End If

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "getJalralorMailHtmlBody")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getJalralorMailHtmlBody pour la définition de la propriété Htmlbody dans un mail du dossier JALRALOR exercice", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "getJalralorMailHtmlBody")
                Throw WindowsException
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "getJalralorMailHtmlBody")

            getJalralorMailHtmlBody = body

        End Function

        ''' <summary>
        ''' Méthode d'édition des propriétés de l'élément de type mail JALRALOR
        ''' </summary>
        ''' <param name="mail">L'élément mail</param>
        ''' <param name="nameResource">la description depuis la base de ressources de la ressource de la propriété</param>
        ''' <param name="paths"></param>
        Private Sub editJalralorMailProperties(ByVal mail As Microsoft.Office.Interop.Outlook.MailItem, ByVal nameResource As String, ByVal paths As Component.Paths)

            TraceHelp.DebutTrace("JalralorFolderManager", "editJalralorMailProperties")

            Try
                ' To and CC receive resolved display names joined with "; ", built from the
                ' semicolon-separated name keys in each resource.
                mail.To = getUserNames(My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_to"))
                mail.CC = getUserNames(My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_cc"))
                mail.Subject = My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_subject")

                ' The subject resource is also written to this MAPI property, so both carry the
                ' same text.
                mail.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0070001F", My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_subject"))
                ' Sets the "JALRALOR" plus item-name tag that the "JALRALOR%" cleanup filters
                ' match.
                mail.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E", "JALRALOR" + nameResource)
                ' The received date is copied from the item's date value, so the mail shows the
                ' same sent and received time.
                Dim sentDate As DateTime = mail.PropertyAccessor.GetProperty("urn:schemas:httpmail:date")
                mail.PropertyAccessor.SetProperty("urn:schemas:httpmail:datereceived", sentDate)

                ' The HTML body is built from resources only when the flag is "true", ignoring
                ' case. Any other value, including an empty one, sets the plain body.
                If My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_ishtmlbody").ToLower = "true" Then
                    mail.HTMLBody = getJalralorMailHtmlBody(nameResource)
                Else
                    mail.Body = My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_body")
                End If

                If My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_fileattachment") <> "" Then
                    ' The attachment resource holds a key whose value is the file name, and the
                    ' file is taken from paths.Workingfolder. Adding a file that does not exist
                    ' throws, and the exception is wrapped below.
                    mail.Attachments.Add(IO.Path.Combine(paths.Workingfolder, My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_fileattachment"))))
                End If

                ' UnRead is only ever set to True here, never cleared, so other values leave the
                ' item's state as it is.
                If My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_unread").ToLower = "true" Then
                    mail.UnRead = True
                End If

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorMailProperties")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.defineJalralorMail pour la définition d'un mail JALRALOR", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorMailProperties")
                Throw WindowsException
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "editJalralorMailProperties")

        End Sub

        ''' <summary>
        ''' Méthode d'édition des propriétés de l'élément de type contact JALRALOR
        ''' </summary>
        ''' <param name="contact">L'élément contact </param>
        ''' <param name="nameResource">la description depuis la base de ressources de la ressource de la propriété</param>
        Private Sub editJalralorContactProperties(ByVal contact As Microsoft.Office.Interop.Outlook.ContactItem, ByVal nameResource As String)

            Dim sCategory As String = ""
            TraceHelp.DebutTrace("JalralorFolderManager", "editJalralorContactProperties")

            Try
                contact.CompanyName = My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_companyname")
                contact.FirstName = My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_firstname")
                contact.LastName = My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_lastname")
                contact.Title = My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_title")
                contact.BusinessTelephoneNumber = My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_phonenumber")
                contact.BusinessAddressStreet = My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_address")
                contact.BusinessAddressCity = My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_city")
                contact.BusinessAddressPostalCode = My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_zipcode")
                ' The address is built by getUserContactEmail from the same first- and last-name
                ' resources.
                contact.Email1Address = getUserContactEmail(nameResource)

                ' This is the tag matched by the "JALRALOR%" cleanup filters.
                contact.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E", "JALRALOR" + nameResource)

                'Setting the category if necessary
                sCategory = My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_category"))

                ' The category resource holds a key whose value is the category text. An empty
                ' result leaves the contact's categories untouched.
                If sCategory <> "" Then
                    contact.Categories = sCategory
                End If

            Catch WindowsException As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorContactProperties")
                Throw
            Catch Ex As Exception
                Dim WindowsException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.editJalralorContactProperties pour la définition d'un contact", Ex)
                Trace.TraceError("Error : " & WindowsException.ToString())
                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorContactProperties")
                Throw WindowsException
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "editJalralorContactProperties")

        End Sub

        ''' <summary>
        ''' Méthode de suppression de tous les rendez-vous de nom passé en paramètre
        ''' </summary>
        ''' <param name="folderCalendar">Dossier de type calendrier</param>
        ''' <param name="subjectAppointment">Nom de rendez-vous</param>
        ''' <param name="filter">filter qui permet de filtrer l'ensemble des rendez-vous</param>
        Public Sub deleteAllAppointments(ByVal folderCalendar As Microsoft.Office.Interop.Outlook.MAPIFolder, ByVal subjectAppointment As String, ByVal filter As String)

            TraceHelp.DebutTrace("DialogBox", "deleteAllAppointments")

            Try
                ' The caller's filter is passed straight to Restrict. The subject test below then
                ' narrows the matches, ignoring case.
                Dim appointmentItems As Microsoft.Office.Interop.Outlook.Items = folderCalendar.Items.Restrict(filter)

                If appointmentItems.Count > 0 Then
                    ' With IncludeRecurrences set to False, a recurring series appears as a single
                    ' item. The Sort on Start only fixes the order in which matches are visited.
                    appointmentItems.IncludeRecurrences = False
                    appointmentItems.Sort("[Start]")

                    For i As Integer = appointmentItems.Count To 1 Step -1
                        Dim appointment As AppointmentItem = appointmentItems.Item(i)
                        If appointment.Subject.ToLower() = subjectAppointment.ToLower() Then
                            ' An open inspector for the appointment is closed without saving
                            ' before the deletion.
                            If commonHelper.isInspectorOpened(appointment.GetInspector) Then appointment.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                            ' The EntryID is saved first because the first Delete only moves the
                            ' appointment to Deleted Items. It is then fetched again by that ID
                            ' and deleted a second time, which removes it for good. A 100 ms pause
                            ' follows.
                            Dim apptEntryID As String = appointment.EntryID
                            appointment.Delete()
                            Dim apptItem As Microsoft.Office.Interop.Outlook.AppointmentItem = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(apptEntryID)
                            apptItem.Delete()
                            Threading.Thread.Sleep(100)
                        End If
                    Next
                End If

                TraceHelp.FinTrace("DialogBox", "deleteAllAppointments")
            Catch ex As Exception
                ' Any failure ends the loop silently. Appointments deleted before the failure stay
                ' deleted.
                TraceHelp.FinTrace("DialogBox", "deleteAllAppointments")
            End Try
        End Sub

        ''' <summary>
        ''' Méthode de récupération des emails des contacts pour les propriétés d'envoi d'un mail
        ''' </summary>
        ''' <param name="nameResource">description de la ressource a recuperer</param>
        Private Function getUserContactEmail(ByVal nameResource As String) As String
            ' Builds the address from the first letter of the first name and the whole last name,
            ' both lowercased, plus a fixed domain. For example, first name "Ab" and last name
            ' "Cd" give the local part "acd". An empty first name makes Substring throw.
            Return My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_firstname").Substring(0, 1).ToLower + My.Component.Resources.AuResources.GetStringValue(nameResource + "_property_lastname").ToLower + "@company.example"
        End Function

        ''' <summary>
        ''' Méthode de récupération du nom résolu d'un contact
        ''' </summary>
        ''' <param name="nameResource">la description depuis la base de ressources de la ressource de la propriété</param>
        Public Function getUserContactResolveName(ByVal nameResource As String) As String
            ' Produces "first last (address)", combining the display name and the generated
            ' address.
            Return getUserContactName(nameResource) + " (" + getUserContactEmail(nameResource) + ")"
        End Function

        ''' <summary>
        ''' Clique du bouton du message "Cliquer-ici..."
        ''' </summary>
        Public Sub clikLink()
            Dim oDialbox As New DialogBox()
            Dim oHwndWindow As IntPtr = IntPtr.Zero
            Dim oHwndWindowEx As IntPtr = IntPtr.Zero
            Dim oAe As AutomationElement
            Dim oTw As TreeWalker
            Dim oInvkPattern As InvokePattern

            ' Finds the main window by the active explorer's caption and a window class, then the
            ' grid child by its caption and class, using the DialogBox helpers. A zero handle at
            ' either step ends the method without doing anything.
            oHwndWindow = oDialbox.findHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer.Caption, "rctrl_renwnd32")
            If oHwndWindow.ToInt32 <> 0 Then
                oHwndWindowEx = oDialbox.findHwndWindowEx(oHwndWindow, "Affichage Tableau", "OutlookGrid")
                If oHwndWindowEx.ToInt32 <> 0 Then
                    ' The TreeWalker only visits Button elements. It walks the grid's buttons in
                    ' order and invokes the first whose Name exactly equals one of the two French
                    ' captions, then waits one second and returns. With any other UI language
                    ' nothing matches.
                    oTw = New TreeWalker(New PropertyCondition(AutomationElement.ControlTypeProperty, ControlType.Button))
                    oAe = oTw.GetFirstChild(AutomationElement.FromHandle(oHwndWindowEx))
                    Do Until oAe Is Nothing
                        If _
                          oAe.Current.Name = "Cliquer ici pour afficher plus d'éléments de Microsoft Exchange" Or _
                          oAe.Current.Name = "Cliquer ici pour afficher des informations supplémentaires sur Microsoft Exchange" _
                        Then
                            oInvkPattern = oAe.GetCurrentPattern(InvokePattern.Pattern)
                            oInvkPattern.Invoke()
                            Threading.Thread.Sleep(1000)
                            Exit Sub
                        End If
                        oAe = oTw.GetNextSibling(oAe)
                    Loop
                End If
            End If
        End Sub

#End Region

    End Class

End Namespace
