' Builds and tears down an Outlook exercise. A named exercise folder is created under a default
' folder and filled with mail and contact items whose content comes from resource strings; the
' same folders, items, views and open windows are later removed. Created items carry a tag,
' "JALRALOR" followed by a resource name, written into one MAPI string property, plus a user
' property named after the resource, and the cleanup methods find items through a prefix filter on
' that tag. Folders removed from outside Deleted Items are moved into a holding folder named
' JALRALOR under Deleted Items, which cleanDirectories purges at the end together with exercise
' folders and tagged leftovers. Outlook collections are one-based and shrink as members are
' deleted, moved or closed, so loops that do so count from Count down to 1. Most methods close
' their trace and wrap unexpected errors in WindowsApplicationException, while the deletion
' helpers swallow failures.
Imports MsOutlook = Microsoft.Office.Interop.Outlook
Imports word = Microsoft.Office.Interop.Word
Imports System.Windows.Forms
Imports System.Reflection
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Office.Core

Namespace Tools
    ''' <summary>
    ''' Everything here works on the Outlook application exposed by My.Component.ApplicationManager
    ''' and reads names, counts and text from My.Component.Resources.AuResources; the resource key
    ''' JalralorExercise_Folder supplies the exercise folder name wherever exercise folders are
    ''' found, matched or closed.
    ''' </summary>
    Friend Class JalralorFolderManager

        ''' <summary>
        ''' Created once in New and shared by all calls; it supplies the default folder types to
        ''' scan (defaultFolder), name lookup for the exercise folder, user property access for tag
        ''' checks, and the open-inspector test used before deleting appointments.
        ''' </summary>
        Private commonHelper As Tools.Common


#Region "Sort"
        ''' <summary>
        ''' The integer values 0 to 7 are explicit, so any code that stores or compares these
        ''' choices as numbers depends on them staying fixed.
        ''' </summary>
        Enum sort As Integer
            byReceivedDate = 0
            byFrom = 1
            byDay = 2
            byWeek = 3
            byMonth = 4
            byCategory = 5
            byCompany = 6
            byObject = 7
        End Enum

#End Region

#Region "View Type"
        Enum viewType As Integer
            messageView = 0
            calendarView = 1
            contactListView = 2
            contactListView411 = 3
            contactPeopleView = 4
            contactBusinessCardView = 5
            noteView = 6
            taskView = 7
        End Enum
#End Region

#Region "New"

        Public Sub New()
            commonHelper = New Tools.Common
        End Sub
#End Region

#Region "Delete Folder"

        ''' <summary>
        ''' Removes a folder tree bottom-up, with every subfolder handled by a recursive call before
        ''' the folder itself. A folder directly under Deleted Items gets one Delete. Elsewhere the
        ''' first Delete moves it into Deleted Items, so its EntryID is read beforehand; the folder
        ''' is then fetched again by that ID and deleted a second time to remove it from there. A
        ''' folder whose Parent is not a MAPIFolder is left alone, and any failure is swallowed
        ''' silently.
        ''' </summary>
        Public Sub deleteJalralorDeleteFolder(ByVal folder As MsOutlook.MAPIFolder)

            ' With three subfolders the recursive calls go to indexes 3, 2, then 1; removing
            ' number 3 does not shift 1 and 2.
            Dim i As Integer = folder.Folders.Count
            Do While i >= 1
                deleteJalralorDeleteFolder(folder.Folders(i))
                i = i - 1
            Loop

            Try
                If TypeOf folder.Parent Is MsOutlook.MAPIFolder Then
                    If CType(folder.Parent, MsOutlook.MAPIFolder).EntryID = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderDeletedItems).EntryID Then
                        folder.Delete()
                    Else
                        Dim entryId As String = folder.EntryID
                        folder.Delete()
                        folder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(entryId)
                        folder.Delete()
                    End If
                End If
            Catch ex As Exception

            End Try


        End Sub

#End Region

#Region "Clean Directories"

        ''' <summary>
        ''' Cleanup order: tagged drafts, then the JALRALOR holding folder with everything moved
        ''' into it, then exercise folders sitting directly under Deleted Items, then any tagged
        ''' item left in Deleted Items. The last step catches the items the earlier deletions
        ''' dropped there. Exceptions are not caught here.
        ''' </summary>
        Public Sub cleanDirectories()

            ' Holds the Drafts folder, not the holding folder; tagged drafts are removed first.
            Dim jalralorDeleteFolder As MsOutlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderDrafts)

            ' Prefix match on the tag property. It covers both "JALRALOR" plus the resource name,
            ' written by the edit methods, and the "JALRALORPostItem" tags.
            Dim myFilter As String = "@SQL=""http://schemas.microsoft.com/mapi/proptag/0x0099001E"" like 'JALRALOR%'"

            ' Only items whose tag begins with JALRALOR are returned, so untagged drafts stay.
            Dim sharedItems As MsOutlook.Items = jalralorDeleteFolder.Items.Restrict(myFilter)
            Dim i As Integer = sharedItems.Count
            Do While i >= 1
                ' The indexer returns Object, so delete is bound late and works for any item
                ' class; a failure here is not caught and stops cleanDirectories.
                sharedItems(i).delete()
                i = i - 1
            Loop

            'Deleted Items
            deleteJalralorDeleteFolder(getJalralorDeleteFolder())

            'TOUS LES DOSSIERS JALRALOR Exercise
            Dim exerciseFolder As MsOutlook.MAPIFolder
            ' Count is read once, and the Deleted Items folder is fetched again for each index. A
            ' folder matches when its lowercase name contains the lowercase resource value, so a
            ' name made of that value plus a suffix also matches.
            Dim j As Integer = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderDeletedItems).Folders.Count
            Do While j >= 1
                exerciseFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderDeletedItems).Folders(j)
                If exerciseFolder.Name.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower) Then
                    ' The parent here is Deleted Items, so deleteCompleteFolder deletes each found
                    ' folder directly instead of moving it.
                    deleteCompleteFolder(exerciseFolder)
                End If
                j = j - 1
            Loop

            Dim jalralorDeleteFolderDeletedItems As MsOutlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderDeletedItems)

            ''' VIDER Les DELETED ITEMS

            myFilter = "@SQL=""http://schemas.microsoft.com/mapi/proptag/0x0099001E"" like 'JALRALOR%'"
            Dim deletedItems As MsOutlook.Items = jalralorDeleteFolderDeletedItems.Items.Restrict(myFilter)
            Dim k As Integer = deletedItems.Count
            Do While k >= 1
                deletedItems(k).delete()
                k = k - 1
            Loop

        End Sub
#End Region

#Region "Delete Jalralor Exercice Items"

        ''' <summary>
        ''' Empties, without removing, each direct subfolder of the helper's default folder types
        ''' whose name equals the exercise name ignoring case; unlike the folder-deleting methods, a
        ''' name that only contains the value does not match. Traces are written under the label
        ''' deleteJalralorExerciceFolders, the same one used by the folder-deleting overloads.
        ''' </summary>
        Public Sub deleteJalralorExerciceItems()

            TraceHelp.DebutTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")

            Dim jalralorFolderType As MsOutlook.OlDefaultFolders
            Dim jalralorFolder As MsOutlook.MAPIFolder


            Try

                ' No type is skipped here, so if the helper's list includes Deleted Items, its
                ' exercise subfolder is emptied as well.
                For Each jalralorFolderType In commonHelper.defaultFolder

                    Dim i As Integer = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(jalralorFolderType).Folders.Count
                    Do While i >= 1
                        jalralorFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(jalralorFolderType).Folders(i)
                        If jalralorFolder.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower Then
                            ' Each call also sweeps every JALRALOR-tagged item out of Deleted
                            ' Items, so items just deleted from this folder are purged too.
                            deleteCompleteItems(jalralorFolder)
                        End If
                        i = i - 1
                    Loop

                Next

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
                Throw

            Catch ex As Exception
                ' Only WindowsApplicationException leaves this method. One raised below passes
                ' through the first Catch unchanged once the trace is closed; anything else is
                ' wrapped with a French message, written to the trace log and thrown. The other
                ' methods here with the same Catch pair follow the same rule.
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.deleteJalralorExerciceFolders pour la suppression de tous les dossiers JALRALOR exercice dans les dossiers par défaut", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
                Throw wex
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
        End Sub

#End Region

#Region "Delete Jalralor Exercice Folders"

        ''' <summary>
        ''' Runs the per-type overload for every default folder type from the helper except Deleted
        ''' Items; cleanDirectories handles exercise folders there with its own pass.
        ''' </summary>
        Public Sub deleteJalralorExerciceFolders()

            TraceHelp.DebutTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")

            Dim jalralorFolderType As MsOutlook.OlDefaultFolders

            Try

                For Each jalralorFolderType In commonHelper.defaultFolder
                    If jalralorFolderType <> MsOutlook.OlDefaultFolders.olFolderDeletedItems Then
                        ' Errors from the overload arrive already wrapped and are rethrown
                        ' unchanged, so one failing type stops the remaining types.
                        deleteJalralorExerciceFolders(jalralorFolderType)
                    End If
                Next

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.deleteJalralorExerciceFolders pour la suppression de tous les dossiers JALRALOR exercice dans les dossiers par défaut", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
                Throw wex
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
        End Sub

        ''' <summary>
        ''' Removes every direct subfolder of the given default folder whose lowercase name contains
        ''' the lowercase exercise name. For any type other than Deleted Items, deleteCompleteFolder
        ''' empties each match and moves it into the JALRALOR holding folder. For Inbox, the
        ''' exercise folder under Inbox ends up, emptied, inside Deleted Items\JALRALOR until
        ''' cleanDirectories runs.
        ''' </summary>
        Public Sub deleteJalralorExerciceFolders(ByVal typeFolder As MsOutlook.OlDefaultFolders)

            TraceHelp.DebutTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")

            Dim jalralorFolder As MsOutlook.MAPIFolder

            Try
                Dim i As Integer = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(typeFolder).Folders.Count
                Do While i >= 1
                    ' The default folder is fetched again on each pass, so the index refers to its
                    ' current subfolder list after earlier matches were moved away.
                    jalralorFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(typeFolder).Folders(i)
                    If jalralorFolder.Name.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower) Then
                        deleteCompleteFolder(jalralorFolder)
                    End If
                    i = i - 1
                Loop

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.deleteJalralorExerciceFolders pour la suppression de tous les dossiers JALRALOR exercice dans les dossiers par défaut", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
                Throw wex
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "deleteJalralorExerciceFolders")
        End Sub

#End Region
#Region "Get Special Folder"

        ''' <summary>
        ''' Finds the subfolder of Deleted Items named exactly "JALRALOR" (case-sensitive), creating
        ''' it if missing.
        ''' </summary>
        Private Function getJalralorDeleteFolder() As MsOutlook.MAPIFolder

            Dim deleteFolder As MsOutlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderDeletedItems)

            ' Only direct children of Deleted Items are searched; a JALRALOR folder nested deeper
            ' is not found, and a new one is added beside it.
            For Each jalralorDeleteFolder As MsOutlook.MAPIFolder In deleteFolder.Folders
                If jalralorDeleteFolder.Name = "JALRALOR" Then
                    Return jalralorDeleteFolder
                End If
            Next

            Return deleteFolder.Folders.Add("JALRALOR")

        End Function


#End Region

#Region "Delete Complete Folder and Items"

        ''' <summary>
        ''' Empties and removes a folder tree: subfolders first, then items, then the folder itself.
        ''' Inside Deleted Items the folder is deleted directly. Anywhere else it is moved into the
        ''' JALRALOR holding folder, which cleanDirectories later removes for good. Nothing happens
        ''' for Nothing, and every failure is swallowed at two levels.
        ''' </summary>
        Public Sub deleteCompleteFolder(ByVal folder As MsOutlook.MAPIFolder)

            TraceHelp.DebutTrace("JalralorFolderManager", "deleteCompleteFolder")

            If Not folder Is Nothing Then
                Try
                    ' Subfolders are handled before the folder's own items and the folder itself,
                    ' so each subfolder is moved out on its own. For Inbox\Exercise\Sub, Sub is
                    ' emptied and moved into the holding folder first, then Exercise, so the two
                    ' end up side by side there rather than nested.
                    Dim i As Integer = folder.Folders.Count
                    Do While i >= 1
                        deleteCompleteFolder(folder.Folders(i))
                        i = i - 1
                    Loop
                    ' Items deleted from a folder outside Deleted Items land in Deleted Items,
                    ' where the tagged sweep inside deleteCompleteItems removes those carrying a
                    ' JALRALOR tag.
                    deleteCompleteItems(folder)

                    Try
                        ' A folder whose Parent is not a MAPIFolder, such as a store root whose
                        ' parent is the namespace, is emptied but neither deleted nor moved.
                        If TypeOf folder.Parent Is MsOutlook.MAPIFolder Then
                            If CType(folder.Parent, MsOutlook.MAPIFolder).EntryID = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderDeletedItems).EntryID Then
                                folder.Delete()
                            Else
                                Dim entryid As String = folder.EntryID
                                ' getJalralorDeleteFolder creates the holding folder if it is
                                ' missing, so the move always has a target.
                                folder.MoveTo(getJalralorDeleteFolder)
                            End If
                        End If

                    Catch ex As Exception

                    End Try

                Catch ex As Exception

                End Try
            End If

            ' Both Try blocks swallow everything, so this end trace is always written once the
            ' start trace has been.
            TraceHelp.FinTrace("JalralorFolderManager", "deleteCompleteFolder")

        End Sub

#End Region

#Region "Delete Item"

        Public Sub deleteItem(ByVal item As Object)

            Try
                ' Delete is invoked by name through reflection on the COM object, so any item
                ' class exposing Delete works without a cast. Any exception is swallowed, so an
                ' item that cannot be deleted is simply left and the caller's loop continues.
                item.GetType.InvokeMember("Delete", BindingFlags.InvokeMethod, Nothing, item, Nothing)
            Catch ex As Exception

            End Try

        End Sub

#End Region
#Region "Delete Complete Items"

        ''' <summary>
        ''' Deletes every item of the folder, then purges items tagged with the JALRALOR prefix from
        ''' Deleted Items, which also removes leftovers from any other exercise folder. A Nothing
        ''' folder throws at the first Count. A failing Delete in the sweep is not caught, unlike
        ''' the first loop, which goes through deleteItem.
        ''' </summary>
        Public Sub deleteCompleteItems(ByVal folder As MsOutlook.MAPIFolder)

            'delete all items
            Dim i As Integer = folder.Items.Count
            Do While i >= 1
                ' Items is read again for each index, and because deleteItem swallows failures, an
                ' undeletable item is skipped while the countdown still reaches 1.
                deleteItem(folder.Items(i))
                i = i - 1
            Loop

            'delete shared items
            Dim jalralorFolder As MsOutlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderDeletedItems)


            Dim myFilter = "@SQL=""http://schemas.microsoft.com/mapi/proptag/0x0099001E"" like 'JALRALOR%'"

            Dim sharedItems As MsOutlook.Items = jalralorFolder.Items.Restrict(myFilter)
            i = sharedItems.Count
            Do While i >= 1
                sharedItems(i).delete()
                i = i - 1
            Loop

        End Sub
#End Region

#Region "Delete Complete Item"
        Public Sub deleteCompleteItem(ByVal item As Object, ByVal tag As String)

            If Not item Is Nothing Then
                ' A missing tag makes getDeleteProperty return Nothing, and the item is then
                ' tagged and saved before deletion. An item that already carries a tag keeps it,
                ' and the lookup below finds it only if that tag equals tag.
                If getDeleteProperty(item) Is Nothing Then
                    addDeleteProperty(item, tag)
                End If

                ' For an item outside Deleted Items this moves it there, and the tag written above
                ' is what lets the moved item be found again.
                deleteItem(item)
                Dim jalralorFolder As MsOutlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderDeletedItems)


                ' Single quotes in the tag are doubled so it stays one SQL string literal: ab'c
                ' becomes 'ab''c'. Unlike the prefix filters, this one needs the whole tag to
                ' match.
                Dim myFilter = "@SQL=""http://schemas.microsoft.com/mapi/proptag/0x0099001E"" = '" & tag.Replace("'", "''") & "'"

                Dim sharedItems As MsOutlook.Items = jalralorFolder.Items.Restrict(myFilter)
                ' Only the first exact match is deleted; further items with the same tag remain
                ' for a later prefix sweep. With no match, nothing more happens.
                If sharedItems.Count > 0 Then
                    deleteItem(sharedItems(1))
                End If

            End If
        End Sub

#End Region
#Region "Add Delete Property"

        Public Sub addDeleteProperty(ByVal item As Object, ByVal tag As String)
            ' PropertyAccessor is read through reflection so the item can be any Outlook item
            ' class. The item is saved right away so the tag is stored before the item is deleted
            ' or searched for.
            Dim myAccessor As MsOutlook.PropertyAccessor = item.GetType.InvokeMember("PropertyAccessor", BindingFlags.GetProperty, Nothing, item, Nothing)

            myAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E", tag)
            item.GetType.InvokeMember("Save", BindingFlags.InvokeMethod, Nothing, item, Nothing)

        End Sub

#End Region

#Region "Get Delete Property"

        Private Function getDeleteProperty(ByVal item As Object) As Object

            ' Reading the accessor sits outside the Try, so an object without PropertyAccessor
            ' raises to the caller. Only a GetProperty failure, which PropertyAccessor raises when
            ' the property is not set, turns into Nothing.
            Dim myAccessor As MsOutlook.PropertyAccessor = item.GetType.InvokeMember("PropertyAccessor", BindingFlags.GetProperty, Nothing, item, Nothing)
            Dim result As Object
            Try
                result = myAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E")
            Catch ex As Exception
                result = Nothing
            End Try

            Return result
        End Function

#End Region

#Region "Create Jalralor Exercice Folder with a specific folder type"
        ''' <summary>
        ''' Returns the exercise folder under the given default folder and creates it when the
        ''' helper finds none. When one exists, its items are deleted, and every sibling whose name
        ''' equals the exercise name ignoring case but whose EntryID differs is removed through
        ''' deleteCompleteFolder. For example, two siblings spelled in different case leave only the
        ''' one the helper returned, emptied.
        ''' </summary>
        Public Function createJalralorExerciseFolder(ByVal eJalralorFolderType As MsOutlook.OlDefaultFolders) As MsOutlook.MAPIFolder

            Dim JalralorExerciseFolder As MsOutlook.MAPIFolder = Nothing
            Dim parentFolder As MsOutlook.MAPIFolder = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorExerciseFolder")

            Try

                parentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(eJalralorFolderType)

                JalralorExerciseFolder = getJalralorExerciseFolder(eJalralorFolderType)

                If JalralorExerciseFolder Is Nothing Then

                    Return parentFolder.Folders.Add(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder"))

                Else

                    deleteCompleteItems(JalralorExerciseFolder)
                    Dim i As Integer = parentFolder.Folders.Count
                    Do While i >= 1
                        ' The parent's Folders collection is read again for each comparison; the
                        ' EntryID test keeps the returned folder from being removed.
                        If parentFolder.Folders(i).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower AndAlso parentFolder.Folders(i).EntryID <> JalralorExerciseFolder.EntryID Then
                            deleteCompleteFolder(parentFolder.Folders(i))
                        End If
                        i = i - 1
                    Loop
                    Return JalralorExerciseFolder

                End If

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorExerciseFolder")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorExerciseFolder pour la création du dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorExerciseFolder")
                Throw wex
            Finally
                ' The return value is evaluated before Finally runs, so clearing these locals only
                ' drops the method's own COM references and does not affect what the caller
                ' receives.
                parentFolder = Nothing
                JalralorExerciseFolder = Nothing
            End Try

        End Function
#End Region
#Region "Create Jalralor Items"
        ''' <summary>
        ''' Builds the exercise items from resources. item-count gives the number of entries, each
        ''' index maps to an entry name through the key item-&lt;index&gt;, and that name's
        ''' _property_idtype selects the builder: 0 a mail, 2 a contact, any other number nothing.
        ''' With item-count 3, entries item-3, item-2 and item-1 are built in that order. A count or
        ''' type that is not a number makes Convert.ToInt32 throw, which ends the loop with a
        ''' wrapped error and creates none of the remaining entries.
        ''' </summary>
        Public Sub createJalralorItems(ByVal jalralorFolder As MsOutlook.MAPIFolder, ByVal paths As Component.Paths)

            Dim name As String = ""

            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItems")

            Try

                For index As Integer = Convert.ToInt32(My.Component.Resources.AuResources.GetStringValue("item-count")) To 1 Step -1

                    name = My.Component.Resources.AuResources.GetStringValue("item-" & index.ToString)
                    Dim typeitem As Integer = Convert.ToInt32(My.Component.Resources.AuResources.GetStringValue(name & "_property_idtype"))

                    Select Case typeitem

                        Case 0 ' Mail
                            createJalralorItemMail(name, paths, jalralorFolder)

                        Case 2 ' Contact
                            createJalralorItemContact(name, jalralorFolder)

                    End Select

                Next

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItems pour la création des éléments dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
                Throw wex
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")

        End Sub
#End Region
#Region "Create Jalralor Item Mail"
        ''' <summary>
        ''' Turns a .msg template into a mail inside folder. The template is loaded as a post item
        ''' in that folder, its class is changed to a note, and sender display name and icon
        ''' property are set and saved. A copy becomes the final mail while the original post is
        ''' tagged and deleted. The copy then receives recipients, subject, body, tag and a user
        ''' property named after the entry before its final save.
        ''' </summary>
        Private Sub createJalralorItemMail(ByVal itemName As String, ByVal paths As Component.Paths, ByVal folder As MsOutlook.MAPIFolder)
            Dim item As MsOutlook.PostItem = Nothing
            Dim mail As MsOutlook.MailItem = Nothing
            Dim templateFile As String = ""
            Dim conversationIndex As String = ""

            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItemMail")

            Try

                ' The template file is either named by the _templatefile resource or derived from
                ' the sender. _property_from holds resource keys separated by semicolons,
                ' getUserNames turns them into display names, and .msg is appended, so two keys
                ' give a file named Name1; Name2.msg in SourceFilePath.
                If My.Component.Resources.AuResources.GetStringValue(itemName & "_templatefile") <> "" Then
                    templateFile = IO.Path.Combine(paths.SourceFilePath, My.Component.Resources.AuResources.GetStringValue(itemName & "_templatefile"))
                Else
                    templateFile = IO.Path.Combine(paths.SourceFilePath, getUserNames(My.Component.Resources.AuResources.GetStringValue(itemName & "_property_from")) & ".msg")
                End If

                ' On transforme le template de Mail en objet exploitable
                item = My.Component.ApplicationManager.Application.CreateItemFromTemplate(templateFile, folder)
                ' The first save stores the post in the target folder before its class and
                ' properties change; the later save persists those changes.
                item.Save()
                conversationIndex = item.ConversationIndex
                ' IPM.Note is the message class of ordinary mail, so from here on Outlook treats
                ' the item as a mail message rather than a post.
                item.MessageClass = "IPM.Note"

                item.PropertyAccessor.SetProperty("urn:schemas:httpmail:fromname", getUserNames(My.Component.Resources.AuResources.GetStringValue(itemName & "_property_from")))

                If My.Component.Resources.AuResources.GetStringValue(itemName & "_icon") <> "" Then
                    ' A configured icon value must parse as an integer; without one, the fixed
                    ' value 256 is written.
                    item.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x10800003", Convert.ToInt32(My.Component.Resources.AuResources.GetStringValue(itemName & "_icon")))
                Else
                    item.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x10800003", 256) 'normal JALRALOR
                End If

                item.Save()

                ' The copy is taken after the class change and both saves and is handled as a
                ' MailItem from here on.
                mail = item.Copy
                ' The post is tagged with JALRALORPostItem plus the entry name before deletion, so
                ' deleteCompleteItem can find it again in Deleted Items by exact tag. The shared
                ' prefix keeps it within reach of the cleanup sweeps if that lookup misses it.
                deleteCompleteItem(item, "JALRALORPostItem" & itemName)

                editJalralorMailProperties(mail, itemName, paths)

                ' This user property, named after the resource entry, is what isInspectorTagged
                ' and getObjectTaggedFromFolder look for. editJalralorMailProperties does not
                ' save, so the Save below stores its changes together with this property.
                mail.UserProperties.Add(itemName, MsOutlook.OlUserPropertyType.olText)

                mail.Save()

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemMail")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItemMail pour la création d'un mail dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemMail")
                Throw wex
            Finally
                item = Nothing
                mail = Nothing
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemMail")


        End Sub

#End Region
#Region "Create Jalralor Item Contact"
        ''' <summary>
        ''' CreateItem makes the contact outside folder, where it is filled in, tagged and given its
        ''' user property. Move then puts it into folder and returns the moved item, which replaces
        ''' the variable so the final Save acts on the item in its new place.
        ''' </summary>
        Private Sub createJalralorItemContact(ByVal itemName As String, ByVal folder As MsOutlook.MAPIFolder)

            Dim contact As MsOutlook.ContactItem = Nothing
            TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItemContact")

            Try
                contact = My.Component.ApplicationManager.Application.CreateItem(MsOutlook.OlItemType.olContactItem)

                editJalralorContactProperties(contact, itemName)

                contact.UserProperties.Add(itemName, MsOutlook.OlUserPropertyType.olText)

                contact = CType(contact.Move(folder), MsOutlook.ContactItem)
                contact.Save()

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemContact")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItemMail pour la création d'un mail dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemContact")
                Throw wex
            Finally
                contact = Nothing
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItemContact")

        End Sub
#End Region

#Region " Delete Jalralor Views "
        ''' <summary>
        ''' Only a view named exactly JALRALOR is reset and deleted. A null folder is ignored.
        ''' </summary>
        Public Sub deleteJalralorView(ByVal specialFolder As MsOutlook.MAPIFolder)

            If specialFolder Is Nothing = False Then
                If specialFolder.Views.Item("JALRALOR") Is Nothing = False Then
                    specialFolder.Views.Item("JALRALOR").Reset()
                    specialFolder.Views.Item("JALRALOR").Delete()
                End If

            End If

        End Sub
#End Region

#Region "Retrieve Folder from type"

        Public Function getJalralorExerciseFolder(ByVal eJalralorFolderType As MsOutlook.OlDefaultFolders) As MsOutlook.MAPIFolder

            Dim result As MsOutlook.MAPIFolder = Nothing
            Dim parentFolder As MsOutlook.MAPIFolder = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "getJalralorExerciseFolder")

            Try

                parentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(eJalralorFolderType)

                ' Nothing from the helper means no exercise folder exists under that default
                ' folder; createJalralorExerciseFolder relies on this to decide whether to add
                ' one.
                result = commonHelper.getFolderByName(parentFolder, My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder"))

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "getJalralorExerciseFolder")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getJalralorExerciseFolder pour la récupération du dossier JALRALOR exercice dans un dossier par défaut", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "getJalralorExerciseFolder")
                Throw wex
            Finally
                parentFolder = Nothing
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "getJalralorExerciseFolder")

            Return result

        End Function
#End Region

#Region "Get User Names"
        Public Function getUserNames(ByVal sNameResource As String) As String

            Dim tabUser As New List(Of String)
            Dim names = ""

            TraceHelp.DebutTrace("JalralorFolderManager", "getUserNames")

            Try

                ' Each semicolon-separated part is trimmed and used as a resource key, and the
                ' values are joined with "; " and no trailing separator: "a; b" gives the value of
                ' a, then "; ", then the value of b. A Nothing argument throws and comes back
                ' wrapped.
                tabUser.AddRange(sNameResource.Split(CChar(";")))

                For i As Integer = 0 To tabUser.Count - 1
                    If i <> tabUser.Count - 1 Then
                        names += My.Component.Resources.AuResources.GetStringValue(tabUser.Item(i).Trim) & "; "
                    Else
                        names += My.Component.Resources.AuResources.GetStringValue(tabUser.Item(i).Trim)
                    End If
                Next

                Return names
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "getUserNames")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getUserNames pour la définition des noms des contacts dans les ressources", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "getUserNames")
                Throw wex
            End Try

        End Function

#End Region

#Region "Get User Contact Names"
        ''' <summary>
        ''' Joins the entry's _property_firstname and _property_lastname resources with one space;
        ''' getUserContactResolveName appends the generated email in parentheses to this.
        ''' </summary>
        Public Function getUserContactName(ByVal nameResource As String) As String

            Dim name = ""
            TraceHelp.DebutTrace("JalralorFolderManager", "getUserContactName")

            Try
                Return My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_firstname") & " " & My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_lastname")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "getUserContactName")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getUserContactName pour la définition des noms des contacts dans les ressources", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "getUserContactName")
                Throw wex
            End Try

        End Function

#End Region

#Region "Close all Jalralor Windows"

        ''' <summary>
        ''' Closes every inspector that shows a tagged item or a mail from an exercise folder,
        ''' discarding unsaved changes. It then closes every explorer whose current folder path
        ''' contains the exercise name. Any error ends the method silently, and the windows not yet
        ''' visited stay open.
        ''' </summary>
        Public Sub closeAllJalralorWindows()
            Dim messBox As New MessageBoxContent
            Dim jalralorFolderExplorer As MsOutlook.Explorer = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "closeAllJalralorWindows")
            Try

                For idx As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                    Dim inspector As MsOutlook.Inspector = My.Component.ApplicationManager.Application.Inspectors(idx)

                    ' Or evaluates both checks even when the first is already True, so
                    ' isInspectorFromJalralorFolder runs for every inspector, and an error in it
                    ' ends the whole method.
                    If isInspectorJalralorTagged(inspector) = True Or isInspectorFromJalralorFolder(inspector) = True Then
                        inspector.Close(MsOutlook.OlInspectorClose.olDiscard)
                    End If
                    inspector = Nothing

                Next

                ' The loop bound is fixed when the loop starts, so an explorer added below is not
                ' visited.
                For explorerIdx As Integer = My.Component.ApplicationManager.Application.Explorers.Count To 1 Step -1
                    Dim explorer As MsOutlook.Explorer = My.Component.ApplicationManager.Application.Explorers(explorerIdx)

                    If explorer.CurrentFolder.FolderPath.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower) Then
                        ' When the matching explorer is the only one, a maximized Inbox explorer
                        ' is opened first so Outlook still has a main window after the close.
                        If My.Component.ApplicationManager.Application.Explorers.Count = 1 Then
                            jalralorFolderExplorer = My.Component.ApplicationManager.Application.Explorers.Add(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderInbox), MsOutlook.OlFolderDisplayMode.olFolderDisplayNormal)
                            jalralorFolderExplorer.WindowState = MsOutlook.OlWindowState.olMaximized
                        End If
                        explorer.Close()
                    End If
                    explorer = Nothing

                Next

            Catch ex As Exception
                TraceHelp.FinTrace("JalralorFolderManager", "closeAllJalralorWindows")
                Return
            End Try


            TraceHelp.FinTrace("JalralorFolderManager", "closeAllJalralorWindows")
        End Sub

#End Region

#Region "Is Inspector From Jalralor Folder"

        ''' <summary>
        ''' Only MailItems count: a mail whose parent folder path, lowercased, contains the
        ''' lowercased exercise name gives True. Contacts and other classes give False here and are
        ''' caught only through their user properties in isInspectorJalralorTagged.
        ''' </summary>
        Public Function isInspectorFromJalralorFolder(ByVal inspector As MsOutlook.Inspector) As Boolean
            Dim item As Object = Nothing
            Dim mailItem As MsOutlook.MailItem = Nothing
            Dim parentFolder As MsOutlook.MAPIFolder = Nothing
            TraceHelp.DebutTrace("JalralorFolderManager", "isInspectorFromJalralorFolder")

            Try
                item = inspector.CurrentItem

                If TypeOf item Is MsOutlook.MailItem Then
                    mailItem = CType(item, MsOutlook.MailItem)
                    If TypeOf mailItem.Parent Is MsOutlook.MAPIFolder Then
                        parentFolder = CType(mailItem.Parent, MsOutlook.MAPIFolder)
                        If parentFolder.FolderPath.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder").ToLower) Then
                            Return True
                        End If
                    End If

                End If

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorFromJalralorFolder")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorFromJalralorFolder pour la vérification qu'un inspector ouvert provient d'un dossier JALRALOR Exercice", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorFromJalralorFolder")
                Throw wex
            Finally
                item = Nothing
                mailItem = Nothing
                parentFolder = Nothing
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "isInspectorFromJalralorFolder")
            Return False


        End Function
#End Region

#Region "Is Inspector from Jalralor Folder tagged with a specific name"
        ''' <summary>
        ''' Walks the folder's items in enumeration order and returns the first whose user
        ''' properties, as returned by the helper, include tagName, or Nothing when none do. Items
        ''' for which the helper returns Nothing are skipped.
        ''' </summary>
        Public Function getObjectTaggedFromFolder(ByVal tagName As String, ByVal folder As MsOutlook.MAPIFolder) As Object

            Dim userProperties As MsOutlook.UserProperties = Nothing
            Dim result As Object = Nothing

            TraceHelp.DebutTrace("JalralorFolderManager", "getObjectTaggedFromFolder")
            Try

                For Each obj As Object In folder.Items

                    userProperties = commonHelper.getUserProperties(obj)
                    If userProperties Is Nothing = False Then
                        If userProperties.Item(tagName) Is Nothing = False Then
                            Return obj
                        End If
                    End If

                Next
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "getObjectTaggedFromFolder")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.getObjectTaggedFromFolder pour l'obtention d'un objet à partir de son tag dans un dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "getObjectTaggedFromFolder")
                Throw wex
            Finally
                userProperties = Nothing
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "getObjectTaggedFromFolder")

            Return Nothing

        End Function

#End Region

#Region "Is Inspector Jalralor Tagged"

        ''' <summary>
        ''' Returns True when any user property name begins with JALRALOR, mail or contact, compared
        ''' case-sensitively. The length checks keep Substring from throwing on short names: mail3
        ''' has length 5, passes the length-4 check and matches, while Mai fails all three checks
        ''' and is skipped.
        ''' </summary>
        Private Function isInspectorJalralorTagged(ByVal inspector As MsOutlook.Inspector) As Boolean

            Dim userProperties As MsOutlook.UserProperties = Nothing
            Dim userProperty As MsOutlook.UserProperty = Nothing
            TraceHelp.DebutTrace("JalralorFolderManager", "isInspectorJalralorTagged")

            Try

                userProperties = commonHelper.getUserProperties(inspector.CurrentItem)

                If Not userProperties Is Nothing Then

                    For Each userProperty In userProperties
                        If userProperty.Name.Length >= 8 Then ' cas des classes jalralor: enimail enicontact
                            If userProperty.Name.Substring(0, 8) = "JALRALOR" Then
                                Return True
                            End If
                        End If
                        If userProperty.Name.Length >= 4 Then ' cas des user properties: mailX 
                            If userProperty.Name.Substring(0, 4) = "mail" Then
                                Return True
                            End If
                        End If
                        If userProperty.Name.Length >= 7 Then ' cas des user properties: contactX
                            If userProperty.Name.Substring(0, 7) = "contact" Then
                                Return True
                            End If
                        End If
                    Next

                End If


            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorJalralorTagged")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorTagged pour savoir si un inspector possède bien le tag recherché", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorJalralorTagged")
                Throw wex
            Finally
                userProperty = Nothing
                userProperties = Nothing
            End Try

            Return False

        End Function


        ''' <summary>
        ''' Matches a user property name exactly and case-sensitively. Without a tagName argument,
        ''' the default string nothing is searched for literally, so such a call returns True only
        ''' for an item with a property of that name.
        ''' </summary>
        Public Function isInspectorTagged(ByVal inspector As MsOutlook.Inspector, Optional ByVal tagName As String = "nothing") As Boolean

            Dim userProperties As MsOutlook.UserProperties = Nothing
            Dim userProperty As MsOutlook.UserProperty = Nothing
            TraceHelp.DebutTrace("JalralorFolderManager", "isInspectorTagged")

            Try

                userProperties = commonHelper.getUserProperties(inspector.CurrentItem)

                If Not userProperties Is Nothing Then

                    For Each userProperty In userProperties
                        If userProperty.Name = tagName Then
                            Return True
                        End If
                    Next

                End If


            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorTagged")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Common.isInspectorTagged pour savoir si un inspector possède bien le tag recherché", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "isInspectorTagged")
                Throw wex
            Finally
                userProperty = Nothing
                userProperties = Nothing
            End Try

            Return False

        End Function

#End Region

#Region "Get Jalralor Mail Htmlbody"
        ''' <summary>
        ''' Fills the HTML template resource by replacing its #...# placeholders in turn: fixed
        ''' field labels, the current region code, the reply body, and the quoted original's sender,
        ''' date, recipients, subject and body. String.Replace changes every occurrence, and because
        ''' replacements run in order, a value inserted early that contains a later placeholder is
        ''' replaced as well.
        ''' </summary>
        Private Function getJalralorMailHtmlBody(ByVal nameResource As String) As String
            Dim htmlbodystructure As String = ""
            Dim tabSentFieldDate() As String
            Dim sentFieldDate As Date

            TraceHelp.DebutTrace("JalralorFolderManager", "getJalralorMailHtmlBody")

            Try

                htmlbodystructure = My.Component.Resources.AuResources.GetStringValue("mail_html_body_structure")

                'constantes
                htmlbodystructure = htmlbodystructure.Replace("#section2_fromfield#", My.Component.Resources.AuResources.GetStringValue("mail_htmlbody_section2_fromfield"))

                htmlbodystructure = htmlbodystructure.Replace("#section2_sentfield#", My.Component.Resources.AuResources.GetStringValue("mail_htmlbody_section2_sentfield"))
                htmlbodystructure = htmlbodystructure.Replace("#section2_tofield#", My.Component.Resources.AuResources.GetStringValue("mail_htmlbody_section2_tofield"))
                htmlbodystructure = htmlbodystructure.Replace("#section2_objectfield#", My.Component.Resources.AuResources.GetStringValue("mail_htmlbody_section2_objectfield"))
                ' RegionInfo.CurrentRegion.Name is the two-letter region code of the current
                ' system settings, such as FR.
                htmlbodystructure = htmlbodystructure.Replace("#coderegion#", RegionInfo.CurrentRegion.Name)

                'section 1 reply message
                htmlbodystructure = htmlbodystructure.Replace("#section1_body#", My.Component.Resources.AuResources.GetStringValue(nameResource & "_htmlbody_section1_body"))

                'section2 original message
                htmlbodystructure = htmlbodystructure.Replace("#section2_fromname#", getUserNames(My.Component.Resources.AuResources.GetStringValue(nameResource & "_htmlbody_section2_fromname")))


                ' With no configured date, the sent time is now minus 2 days, 1 hour, 15 minutes
                ' and 7 seconds, 49 h 15 min 7 s in all. Otherwise the resource holds six
                ' semicolon-separated integers for year, month, day, hour, minute and second;
                ' fewer parts or an invalid combination throw and are wrapped.
                If My.Component.Resources.AuResources.GetStringValue(nameResource & "_htmlbody_section2_sentdate") = "" Then
                    sentFieldDate = DateAndTime.Now.AddDays(CDbl(-2)).AddHours(CDbl(-1)).AddMinutes(CDbl(-15)).AddSeconds(CDbl(-7))
                Else
                    tabSentFieldDate = My.Component.Resources.AuResources.GetStringValue(nameResource & "_htmlbody_section2_sentdate").Split(CType(";", Char))
                    sentFieldDate = New Date(CInt(tabSentFieldDate(0)), CInt(tabSentFieldDate(1)), CInt(tabSentFieldDate(2)), CInt(tabSentFieldDate(3)), CInt(tabSentFieldDate(4)), CInt(tabSentFieldDate(5)))
                End If

                ' Long date plus short time, both formatted with the current culture.
                htmlbodystructure = htmlbodystructure.Replace("#section2_sentdate#", sentFieldDate.ToLongDateString & " " & sentFieldDate.ToShortTimeString)

                htmlbodystructure = htmlbodystructure.Replace("#section2_toname#", getUserNames(My.Component.Resources.AuResources.GetStringValue(nameResource & "_htmlbody_section2_toname")))

                ' The objecttext value is looked up twice. When the first value is itself a key
                ' whose value is not empty, that second value is used; otherwise the first value
                ' is inserted as literal text. The body below follows the same rule, so either
                ' resource may hold text or the key of another resource.
                If My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue(nameResource & "_htmlbody_section2_objecttext")) = "" Then
                    htmlbodystructure = htmlbodystructure.Replace("#section2_objecttext#", My.Component.Resources.AuResources.GetStringValue(nameResource & "_htmlbody_section2_objecttext"))
                Else
                    htmlbodystructure = htmlbodystructure.Replace("#section2_objecttext#", My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue(nameResource & "_htmlbody_section2_objecttext")))
                End If

                If My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue(nameResource & "_htmlbody_section2_body")) = "" Then
                    htmlbodystructure = htmlbodystructure.Replace("#section2_body#", My.Component.Resources.AuResources.GetStringValue(nameResource & "_htmlbody_section2_body"))
                Else
                    htmlbodystructure = htmlbodystructure.Replace("#section2_body#", My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue(nameResource & "_htmlbody_section2_body")))
                End If

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "getJalralorMailHtmlBody")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.getJalralorMailHtmlBody pour la définition de la propriété Htmlbody dans un mail du dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "getJalralorMailHtmlBody")
                Throw wex
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "getJalralorMailHtmlBody")
            Return htmlbodystructure

        End Function

#End Region

#Region "Edit JALRALOR Mail"
        Private Sub editJalralorMailProperties(ByVal mail As MsOutlook.MailItem, ByVal nameResource As String, ByVal paths As Component.Paths)

            TraceHelp.DebutTrace("JalralorFolderManager", "editJalralorMailProperties")

            Try
                mail.To = getUserNames(My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_to"))
                mail.CC = getUserNames(My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_cc"))
                mail.Subject = My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_subject")

                ' A second MAPI property receives the same subject text as Subject.
                mail.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0070001F", My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_subject"))

                ' The tag JALRALOR plus the resource name is what the prefix filters in
                ' cleanDirectories and deleteCompleteItems later match. Nothing is saved here; the
                ' caller saves the mail after adding its user property.
                mail.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E", "JALRALOR" & nameResource)

                ' Only the text true, in any case, selects the HTML body; any other value uses the
                ' plain _property_body text.
                If My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_ishtmlbody").ToLower = "true" Then
                    mail.HTMLBody = getJalralorMailHtmlBody(nameResource)

                Else
                    mail.Body = My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_body")
                End If

                ' The attachment resource is looked up twice: its value is a key whose own value
                ' is the file name, combined with paths.Workingfolder. No attachment is added when
                ' the first value is empty.
                If My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_fileattachment") <> "" Then
                    mail.Attachments.Add(IO.Path.Combine(paths.Workingfolder, My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_fileattachment"))))
                End If

                ' UnRead is only ever set to True; other values leave the read state the copy
                ' already had.
                If My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_unread").ToLower = "true" Then
                    mail.UnRead = True
                End If

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorMailProperties")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.defineJalralorMail pour la définition d'un mail JALRALOR", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorMailProperties")
                Throw wex
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "editJalralorMailProperties")
        End Sub

#End Region

#Region "Edit JALRALOR Contact"
        Private Sub editJalralorContactProperties(ByVal contact As MsOutlook.ContactItem, ByVal nameResource As String)
            Dim category As String = ""
            TraceHelp.DebutTrace("JalralorFolderManager", "editJalralorContactProperties")

            Try
                contact.CompanyName = My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_companyname")
                contact.FirstName = My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_firstname")
                contact.LastName = My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_lastname")
                contact.Title = My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_title")
                contact.BusinessTelephoneNumber = My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_phonenumber")
                contact.BusinessAddressStreet = My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_address")
                contact.BusinessAddressCity = My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_city")
                contact.BusinessAddressPostalCode = My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_zipcode")

                ' getUserContactEmail throws when the first name is empty, and that error is
                ' wrapped here.
                contact.Email1Address = getUserContactEmail(nameResource)
                contact.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E", "JALRALOR" & nameResource)

                ' Category uses the same two-step lookup as the mail text parts, but an empty
                ' second value leaves Categories unset instead of falling back to the first value.
                category = My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_category"))
                If category <> "" Then
                    contact.Categories = category
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorContactProperties")
                Throw

            Catch ex As Exception
                Dim wex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.editJalralorContactProperties pour la définition d'un contact", ex)
                Trace.TraceError("Error : " & wex.ToString)
                TraceHelp.FinTrace("JalralorFolderManager", "editJalralorContactProperties")
                Throw wex
            End Try

            TraceHelp.FinTrace("JalralorFolderManager", "editJalralorContactProperties")
        End Sub

#End Region

#Region "Delete All Appointments"
        ''' <summary>
        ''' Deletes every appointment in folderCalendar that matches the caller's Restrict filter
        ''' and whose subject equals subjectAppointment ignoring case. An open inspector on the
        ''' appointment is closed first, discarding edits. Traces use the label DialogBox, and any
        ''' exception ends the method silently, leaving the remaining matches undeleted.
        ''' </summary>
        Public Sub deleteAllAppointments(ByVal folderCalendar As MsOutlook.MAPIFolder, ByVal subjectAppointment As String, ByVal filter As String)


            TraceHelp.DebutTrace("DialogBox", "deleteAllAppointments")
            Dim itemsCalendar As MsOutlook.Items
            Dim itemCalendar As MsOutlook.AppointmentItem
            Dim itemCalendarClone As MsOutlook.AppointmentItem
            Dim tabId As String
            Try

                itemsCalendar = folderCalendar.Items.Restrict(filter)

                If itemsCalendar.Count > 0 Then
                    ' Recurrences are not expanded, so a recurring series appears as one item and
                    ' is deleted as a whole.
                    itemsCalendar.IncludeRecurrences = False
                    itemsCalendar.Sort("[Start]")
                    For idx As Integer = itemsCalendar.Count To 1 Step -1
                        itemCalendar = CType(itemsCalendar(idx), MsOutlook.AppointmentItem)
                        ' Est-ce un rendez-vous existant ?
                        If itemCalendar.Subject.ToLower = subjectAppointment.ToLower Then

                            ' S'il l'est, on va purger la totalité des fenêtres calendriers ouvertes
                            If commonHelper.isInspectorOpened(itemCalendar.GetInspector) Then
                                itemCalendar.GetInspector.Close(MsOutlook.OlInspectorClose.olDiscard)
                            End If
                            ' et on peut ensuite supprimer l'objet
                            tabId = itemCalendar.EntryID
                            ' The first Delete moves the appointment into Deleted Items. It is
                            ' fetched again by the EntryID read beforehand and deleted a second
                            ' time to remove it from there, then the loop pauses 100 ms.
                            itemCalendar.Delete()
                            itemCalendarClone = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(tabId), Microsoft.Office.Interop.Outlook.AppointmentItem)
                            itemCalendarClone.Delete()
                            Threading.Thread.Sleep(100)
                        End If
                    Next idx
                End If

                TraceHelp.FinTrace("DialogBox", "deleteAllAppointments")
            Catch ex As Exception
                TraceHelp.FinTrace("DialogBox", "deleteAllAppointments")
            End Try
        End Sub
#End Region

#Region " Get User Contact Email "
        Private Function getUserContactEmail(ByVal nameResource As String) As String
            ' The address is the lowercased first letter of the first name, then the lowercased
            ' last name and a fixed domain: first name Ab and last name Cd give acd before the @.
            Return My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_firstname").Substring(0, 1).ToLower & My.Component.Resources.AuResources.GetStringValue(nameResource & "_property_lastname").ToLower & "@jalralor.com"
        End Function
#End Region

#Region "Get User Contact ResolveName"
        Public Function getUserContactResolveName(ByVal nameResource As String) As String
            ' Produces the display name followed by the generated email in parentheses, as in
            ' First Last (address).
            Return getUserContactName(nameResource) & " (" & getUserContactEmail(nameResource) & ")"
        End Function
#End Region

    End Class

End Namespace
