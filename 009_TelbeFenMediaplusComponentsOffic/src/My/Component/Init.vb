#Region "Imports"
Imports System.IO
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop.Word
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.Component
#End Region

Namespace My.Component
#Disable Warning BC42105 ' La fonction ne renvoie pas encore de valeur sur tous les chemins de code
#Disable Warning BC42105 ' La fonction ne renvoie pas encore de valeur sur tous les chemins de code
#Disable Warning BC42105 ' La fonction ne renvoie pas encore de valeur sur tous les chemins de code
    Friend NotInheritable Class Init
        ''' <summary>
        ''' One code per method of this class, so the ErrorNumber of a raised error identifies the
        ''' failing step.
        ''' </summary>
        Private Enum enuExceptionNumber
            Init_FinalTasks_Error = 74522419

            Init_SaveParamDocument_Error = 74522420

            Init_ManageInitialView_Error = 74522422
        End Enum

#Enable Warning BC42105 ' La fonction ne renvoie pas encore de valeur sur tous les chemins de code
#Enable Warning BC42105 ' La fonction ne renvoie pas encore de valeur sur tous les chemins de code
#Enable Warning BC42105 ' La fonction ne renvoie pas encore de valeur sur tous les chemins de code

        ''' <summary>
        ''' mise à jour du dossier par défaut des documents avec le dossier personnel
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' 25/03/2014     Creation
        ''' </history>
        Friend Shared Sub FinalTasks(ByVal resources As AssignedUnit.ResourceManager, ByVal path As Paths)

            ' Every exit path calls FinTrace once, including both catch branches.
            TraceHelp.DebutTrace("Init", "FinalTasks")

            Try

                ' ToLower makes the comparison case-insensitive, and GetFullPath turns a relative
                ' folder into an absolute one. The option is only written when it differs. An
                ' empty or Nothing PersonalFolder makes GetFullPath throw, and that is reported as
                ' Init_FinalTasks_Error.
                If Not ApplicationManager.Application.Options.DefaultFilePath(WdDefaultFilePath.wdDocumentsPath).ToLower() = System.IO.Path.GetFullPath(path.PersonalFolder).ToLower() Then
                    ApplicationManager.Application.Options.DefaultFilePath(WdDefaultFilePath.wdDocumentsPath) = System.IO.Path.GetFullPath(path.PersonalFolder)
                End If

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace("Init", "FinalTasks")

                ' An error already wrapped is rethrown as is, so its ErrorNumber is kept and it is
                ' not wrapped twice.
                Throw

            Catch ex As Exception

                ' Any other error is wrapped so callers receive one exception type. The number set
                ' below tells which init step failed.
                Dim CommoneExceptionOfWord As New WindowsApplicationException(("Une erreur est survenue durant l'appel de finalisation de l'init de la question"), ex)

                Trace.TraceError("Error : " & CommoneExceptionOfWord.ToString())
                CommoneExceptionOfWord.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error

                TraceHelp.FinTrace("Init", "FinalTasks")

                Throw CommoneExceptionOfWord

            End Try

            TraceHelp.FinTrace("Init", "FinalTasks")

        End Sub

        ''' <summary>
        ''' save parameters user document
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' 25/03/2014     Creation
        ''' </history>
        Friend Shared Sub SaveParamDocument(ByVal userparameters As UserParameters)

            TraceHelp.DebutTrace("Init", "SaveParamDocument")

            Try

                'sauvegarde des paramètres au niveau application
                If ApplicationManager.Application.Windows.Count > 0 Then

                    'sauvegarde des paramètres liés à la fenêtre car si pas ouverte, cela génère une erreur
                    userparameters.DisplayScreenTips = ApplicationManager.Application.ActiveWindow.DisplayScreenTips
                    ' Window settings are read only when a window exists; the document settings
                    ' below are read only when a document is open.
                    userparameters.ShowPicturePlaceHolder = ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders

                End If
                'sauvegarde des paramètres liés au document
                If ApplicationManager.Application.Documents.Count > 0 Then

                    'sauvegarde des paramètres liés au document car si pas ouvert, cela génère une erreur
                    userparameters.ShowSpelling = ApplicationManager.Application.ActiveDocument.ShowSpellingErrors
                    userparameters.ShowGrammatical = ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors
                    userparameters.DefaultEnvelopeSize = ApplicationManager.Application.ActiveDocument.Envelope.DefaultSize
                    ' Stored as an Integer so the saved value does not depend on the Word interop
                    ' enum type.
                    userparameters.MailMergeMainDocumentType = CInt(ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType)

                End If

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace("Init", "SaveParamDocument")

                Throw

            Catch ex As Exception

                Dim CommoneExceptionOfWord As New WindowsApplicationException(("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés au document"), ex)

                Trace.TraceError("Error : " & CommoneExceptionOfWord.ToString())
                CommoneExceptionOfWord.ErrorNumber = enuExceptionNumber.Init_SaveParamDocument_Error

                TraceHelp.FinTrace("Init", "SaveParamDocument")

                Throw CommoneExceptionOfWord

            End Try

            TraceHelp.FinTrace("Init", "SaveParamDocument")

        End Sub

        ''' <summary>
        ''' creation, ouverture du ducument
        ''' modification de la vue, ouverture du ducument
        ''' modification de la vue, puis fermeture
        ''' </summary>
        ''' <history>
        ''' 15/03/2016     ajout d'un pourcentage de zoom
        ''' 11/08/2016     nettoyage des documents récent au démarage
        ''' 21/01/2017     set du zoom à 100 au lancement
        ''' </history>
        ''' <remarks>
        ''' </remarks>
        Friend Shared Sub ManageInitialView(ByVal path As Paths)

            TraceHelp.DebutTrace("Init", "ManageInitialView")

            Try

                ' The view is captured when no view or no zoom percent is recorded yet (-1);
                ' once both are recorded this block is skipped.
                If ApplicationManager.currentView = -1 Or ApplicationManager.currentZoomPercent = -1 Then

                    If ApplicationManager.Application.Documents.Count = 0 Then

                        ' With no document open there is no active window to read, so the
                        ' reference document is opened only to read its view and zoom.
                        Dim doc As Document = ApplicationManager.Application.Documents.Open(System.IO.Path.Combine(path.SourceFilePath, "JALRALOR.docx"))
                        With doc
                            ApplicationManager.currentView = CInt(.ActiveWindow.View.Type)
                            ApplicationManager.currentZoomPercent = .ActiveWindow.View.Zoom.Percentage
                            ' False closes without saving and without a prompt, so the reference
                            ' file on disk is never modified.
                            .Close(False)
                        End With

                        ' Releases the wrapper so Word is not held by this reference; doc must not
                        ' be used after this line.
                        If System.Runtime.InteropServices.Marshal.IsComObject(doc) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(doc)

                        ' ActiveWindow, View and Zoom each created a COM wrapper that is not
                        ' released explicitly; the collect and finalizer wait is done twice so
                        ' those are released too.
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        GC.Collect()
                        GC.WaitForPendingFinalizers()

                    Else

                        'sauvegarde de la vue
                        ApplicationManager.currentView = CInt(ApplicationManager.Application.ActiveDocument.ActiveWindow.View.Type)
                        ' A document is already open, so the view and zoom are read from its
                        ' window and no reference file is opened.
                        ApplicationManager.currentZoomPercent = ApplicationManager.Application.ActiveDocument.ActiveWindow.View.Zoom.Percentage

                    End If

                End If
                Dim reg As New Registry
                ' Runs on every call, even when the reference document was not opened above.
                reg.CleanRecentFiles("JALRALOR.docx")

                ' Reading ActiveWindow with no window open raises an error. After the reference
                ' document is closed there may be none, and the maximize, print layout and 100%
                ' zoom settings are then skipped.
                If ApplicationManager.Application.Windows.Count > 0 Then
                    'fenêtre agrandie
                    ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
                    'mode page
                    ApplicationManager.Application.ActiveWindow.View.Type = WdViewType.wdPrintView
                    'zoom à 100
                    ApplicationManager.Application.ActiveWindow.ActivePane.View.Zoom.Percentage = 100
                End If

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace("Init", "ManageInitialView")

                Throw

            Catch ex As Exception

                Dim CommoneExceptionOfWord As New WindowsApplicationException(("Une erreur est survenue durant l'appel de finalisation de l'init de la question"), ex)

                Trace.TraceError("Error : " & CommoneExceptionOfWord.ToString())
                CommoneExceptionOfWord.ErrorNumber = enuExceptionNumber.Init_ManageInitialView_Error

                TraceHelp.FinTrace("Init", "ManageInitialView")

                Throw CommoneExceptionOfWord

            End Try

            TraceHelp.FinTrace("Init", "ManageInitialView")

        End Sub

    End Class
#Enable Warning BC42105 ' La fonction ne renvoie pas encore de valeur sur tous les chemins de code
#Enable Warning BC42105 ' La fonction ne renvoie pas encore de valeur sur tous les chemins de code
#Enable Warning BC42105 ' La fonction ne renvoie pas encore de valeur sur tous les chemins de code

End Namespace
