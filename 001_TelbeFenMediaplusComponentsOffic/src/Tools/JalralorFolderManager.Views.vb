Imports MsOutlook = Microsoft.Office.Interop.Outlook

Namespace Tools

    ''' <summary>
    ''' Mise en place des vues de dossier de l'exercice (compilée aussi dans la version 2016 de ce composant).
    ''' </summary>
    Partial Friend Class JalralorFolderManager

#Region "Apply Folder View"
        ''' <summary>
        ''' Any existing view with the same name is deleted first, so Add always builds a fresh
        ''' view. A sortField that does not belong to the chosen view type is ignored. For example,
        ''' the default byReceivedDate changes nothing on calendar, contact or task views.
        ''' </summary>
        Public Sub applyFolderView(ByVal nameView As String, ByVal folder As MsOutlook.MAPIFolder, ByVal viewType As viewType, Optional ByVal sortField As sort = sort.byReceivedDate, Optional ByVal isDescending As Boolean = False)

            Dim messageView As MsOutlook.TableView = Nothing
            Dim calendarView As MsOutlook.CalendarView = Nothing
            Dim contactListView As MsOutlook.TableView = Nothing
            Dim contactPeopleView As MsOutlook.PeopleView = Nothing
            Dim contactBusinessCardView As MsOutlook.BusinessCardView = Nothing
            Dim noteView As MsOutlook.IconView = Nothing
            Dim taskView As MsOutlook.TableView = Nothing


            Select Case viewType
                Case viewType.messageView

                    ' The view is looked up by its name twice, once to test for it and once to
                    ' delete it, so nameView must be the exact name the folder uses for the view.
                    If folder.Views.Item(nameView) IsNot Nothing Then
                        folder.Views.Item(nameView).Delete()
                    End If

                    ' Views.Add returns a general View, which is converted to the type declared
                    ' for messageView, so the OlViewType passed here must match that declared
                    ' type. The view is saved for this folder and the current user only.
                    messageView = folder.Views.Add(nameView, MsOutlook.OlViewType.olTableView, MsOutlook.OlViewSaveOption.olViewSaveOptionThisFolderOnlyMe)
                    ' Every new message view shows the reading pane and groups items, whatever
                    ' sort is chosen.
                    messageView.ShowReadingPane = True
                    messageView.ShowItemsInGroups = True

                    ' RemoveAll leaves at most the one sort key added below.
                    messageView.SortFields.RemoveAll()

                    ' Only byReceivedDate and byFrom add a key. For example, sortField = byFrom
                    ' with isDescending = True sorts by sender name from Z to A, and any other
                    ' sort value leaves the view with no sort key.
                    Select Case sortField
                        Case sort.byReceivedDate
                            messageView.SortFields.Add("urn:schemas:httpmail:datereceived", isDescending)

                        Case sort.byFrom
                            messageView.SortFields.Add("urn:schemas:httpmail:fromname", isDescending)
                    End Select


                    ' Every branch saves the finished view before applying it, so the settings are
                    ' stored before the view is shown in the folder.
                    messageView.Save()
                    messageView.Apply()

                Case viewType.calendarView
                    If folder.Views.Item(nameView) IsNot Nothing Then
                        folder.Views.Item(nameView).Delete()
                    End If

                    ' No sort keys are touched on a calendar view. Here sortField chooses the
                    ' display mode instead.
                    calendarView = folder.Views.Add(nameView, MsOutlook.OlViewType.olCalendarView, MsOutlook.OlViewSaveOption.olViewSaveOptionThisFolderOnlyMe)

                    ' byDay, byWeek and byMonth each set a mode. Any other value, including the
                    ' default byReceivedDate, keeps the mode the new view was created with.
                    Select Case sortField
                        Case sort.byDay
                            calendarView.CalendarViewMode = MsOutlook.OlCalendarViewMode.olCalendarViewDay

                        Case sort.byWeek
                            calendarView.CalendarViewMode = MsOutlook.OlCalendarViewMode.olCalendarViewWeek

                        Case sort.byMonth
                            calendarView.CalendarViewMode = MsOutlook.OlCalendarViewMode.olCalendarViewMonth

                    End Select

                    calendarView.Save()
                    calendarView.Apply()

                Case viewType.contactListView
                    If folder.Views.Item(nameView) IsNot Nothing Then
                        folder.Views.Item(nameView).Delete()
                    End If

                    ' A contact list view has no sort key unless sortField is byCategory, which
                    ' sorts on the Keywords property, or byCompany, which sorts on the company
                    ' property.
                    contactListView = folder.Views.Add(nameView, MsOutlook.OlViewType.olTableView, MsOutlook.OlViewSaveOption.olViewSaveOptionThisFolderOnlyMe)
                    contactListView.SortFields.RemoveAll()
                    Select Case sortField
                        Case sort.byCategory
                            contactListView.SortFields.Add("urn:schemas-microsoft-com:office:office#Keywords", isDescending)
                        Case sort.byCompany
                            contactListView.SortFields.Add("urn:schemas:contacts:o", isDescending)

                    End Select


                    contactListView.Save()
                    contactListView.Apply()

                ' This branch builds the same list view as contactListView, then removes two
                ' columns from it.
                Case viewType.contactListView411
                    If folder.Views.Item(nameView) IsNot Nothing Then
                        folder.Views.Item(nameView).Delete()
                    End If

                    ' The sort setup matches the contactListView branch exactly, so any change to
                    ' the sort keys should be made in both branches.
                    contactListView = folder.Views.Add(nameView, MsOutlook.OlViewType.olTableView, MsOutlook.OlViewSaveOption.olViewSaveOptionThisFolderOnlyMe)
                    contactListView.SortFields.RemoveAll()
                    Select Case sortField
                        Case sort.byCategory
                            contactListView.SortFields.Add("urn:schemas-microsoft-com:office:office#Keywords", isDescending)

                        Case sort.byCompany
                            contactListView.SortFields.Add("urn:schemas:contacts:o", isDescending)

                    End Select

                    'SUPRESSION RECHERCHE TELEPHONE
                    For i As Integer = 1 To contactListView.ViewFields.Count
                        ' ViewFields is 1-based. Only the first fax number column found is
                        ' removed.
                        If contactListView.ViewFields(i).ViewXMLSchemaName = "urn:schemas:contacts:facsimiletelephonenumber" Then
                            ' Exit For must follow the removal. The loop bound was fixed when the
                            ' loop began, so going on would step past the shortened collection.
                            contactListView.ViewFields.Remove(i)
                            contactListView.Save()
                            Exit For
                        End If
                    Next

                    'SUPRESSION RECHERCHE PERSO
                    For j As Integer = 1 To contactListView.ViewFields.Count
                        ' This second loop recounts the fields after the fax column may have been
                        ' removed, and it takes out the first home phone column.
                        If contactListView.ViewFields(j).ViewXMLSchemaName = "urn:schemas:contacts:homePhone" Then
                            contactListView.ViewFields.Remove(j)
                            contactListView.Save()
                            Exit For
                        End If
                    Next


                    ' This final save also runs when neither column was found and nothing was
                    ' removed in the loops.
                    contactListView.Save()
                    contactListView.Apply()

                Case viewType.contactPeopleView
                    If folder.Views.Item(nameView) IsNot Nothing Then
                        folder.Views.Item(nameView).Delete()
                    End If

                    ' People views take no sort or column settings here, so sortField and
                    ' isDescending have no effect.
                    contactPeopleView = folder.Views.Add(nameView, MsOutlook.OlViewType.olPeopleView, MsOutlook.OlViewSaveOption.olViewSaveOptionThisFolderOnlyMe)
                    contactPeopleView.Save()
                    contactPeopleView.Apply()

                Case viewType.contactBusinessCardView
                    If folder.Views.Item(nameView) IsNot Nothing Then
                        folder.Views.Item(nameView).Delete()
                    End If

                    ' Like the people view, this branch ignores sortField and isDescending.
                    contactBusinessCardView = folder.Views.Add(nameView, MsOutlook.OlViewType.olBusinessCardView, MsOutlook.OlViewSaveOption.olViewSaveOptionThisFolderOnlyMe)
                    contactBusinessCardView.Save()
                    contactBusinessCardView.Apply()


                Case viewType.noteView
                    If folder.Views.Item(nameView) IsNot Nothing Then
                        folder.Views.Item(nameView).Delete()
                    End If

                    ' Unlike the other branches, the note view is saved for all folders of this
                    ' type, not only this folder.
                    noteView = folder.Views.Add(nameView, MsOutlook.OlViewType.olIconView, MsOutlook.OlViewSaveOption.olViewSaveOptionAllFoldersOfType)
                    ' Icons are left where they are placed rather than being arranged
                    ' automatically.
                    noteView.IconPlacement = MsOutlook.OlIconViewPlacement.olIconDoNotArrange

                    ' No key is added after RemoveAll, so note views are never sorted by this
                    ' method.
                    noteView.SortFields.RemoveAll()

                    noteView.Save()
                    noteView.Apply()
                Case viewType.taskView

                    If folder.Views.Item(nameView) IsNot Nothing Then
                        folder.Views.Item(nameView).Delete()
                    End If

                    ' Task views are saved for this folder and the current user only, like the
                    ' message and contact views.
                    taskView = folder.Views.Add(nameView, MsOutlook.OlViewType.olTableView, MsOutlook.OlViewSaveOption.olViewSaveOptionThisFolderOnlyMe)
                    taskView.SortFields.RemoveAll()


                    ' Only byCategory adds a sort key. Every other sort value leaves the task view
                    ' without one.
                    Select Case sortField
                        Case sort.byCategory
                            taskView.SortFields.Add("urn:schemas-microsoft-com:office:office#Keywords", isDescending)

                    End Select


                    taskView.Save()
                    taskView.Apply()


            End Select

        End Sub

#End Region

    End Class

End Namespace
