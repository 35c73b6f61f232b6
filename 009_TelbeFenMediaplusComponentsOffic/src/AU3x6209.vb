' Runs one assigned unit against a Word document through the plugin lifecycle of PreInit, Init,
' PreTest and TestComplete, each delegating to shared My.Component helpers. PreInit validates the
' application, empties the folder given by Paths(Resources, False) and captures the user's
' parameters. Init copies the source file into the working folder, opens that copy in Word and
' keeps it in the document field. PreTest checks the open document, its view, its bookmarks and
' its numbered paragraphs. TestComplete restores the saved parameters and closes every file. The
' calls must come in that order, because later phases read the fields set by earlier ones.
Option Explicit On
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Class AU3x6209
       Inherits AssignedUnitModel


#Region "Variables et propriétés"

       ''' <summary>
       ''' Error numbers attached to wrapped exceptions. Only the first member has an explicit
       ''' value, and each later member is one more than the member before it.
       ''' </summary>
       Private Enum enuExceptionNumber
           AU3x6209_PreInit_Error = 22371978
           AU3x6209_Init_Error
           AU3x6209_InitComplete_Error
           AU3x6209_PreTest_Error
           AU3x6209_Test_Error
           AU3x6209_TestComplete_Error
           AU3x6209_IsFirstTab2CmModified_Error
           AU3x6209_IsTextModified_Error
           AU3x6209_CountTab_Error
           AU3x6209_FindTabPosition_Error
           AU3x6209_CheckTabPosition_Error
       End Enum

       ''' <summary>
       ''' Filled by PreInit and read twice in TestComplete: RestoreParamDocument restores the
       ''' document parameters, then RestoreUserParameters restores the user parameters after the
       ''' files are closed.
       ''' </summary>
       Private userParameters As Tools.UserParameters
       ''' <summary>
       ''' Created with the instance and passed to the paragraph check in PreTest; IsTextModified
       ''' reads stored bookmark texts from its Bookmarks collection.
       ''' </summary>
       Private documentManager As New Tools.DocumentManager
       ''' <summary>
       ''' Stays Nothing until Init opens the working copy; PreTest passes this field to its
       ''' document checks.
       ''' </summary>
       Private document As Microsoft.Office.Interop.Word.Document = Nothing

       Public Overrides ReadOnly Property Guid As System.Guid
           Get

           End Get
       End Property

       ''' <summary>
       ''' Shadows hides the base class's Paths member, so every Paths use in this class reads and
       ''' writes the inherited pioPaths field.
       ''' </summary>
       Protected Shadows Property Paths As Component.Paths
           Get
               Return Me.pioPaths
           End Get
           Set(ByVal Value As Component.Paths)
               pioPaths = Value
           End Set
       End Property
#End Region

#Region "PreInit"
       ''' <summary>
       ''' Each exit path calls FinTrace to close the DebutTrace opened here, including the early
       ''' returns and the catch blocks.
       ''' </summary>
       Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
           Dim currentResourceState As AssignedUnit.ReadyState

           Try
               'Vérifications avant lancement pré-initialisation
               currentResourceState = My.Component.PreInit.IsValidApplication(Me.Resources)
               ' A non-Ok state from validation is returned as is, so no folder purge or parameter
               ' capture happens for an invalid application.
               If currentResourceState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return currentResourceState
               End If

               'Purge du répertoire
               TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

               ' Nothing is passed as the third argument, and the purge above runs before these
               ' common tasks.
               My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

               ' The returned parameters are kept until TestComplete restores them, so PreInit
               ' must run before Init and TestComplete.
               Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

           Catch ex As Common.Exceptions.WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw
           Catch ex As Exception
               ' Wrapping keeps the original exception as the inner exception and tags it with
               ' this phase's number before logging it.
               Dim appException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
               With appException
                   .ErrorNumber = enuExceptionNumber.AU3x6209_PreInit_Error
               End With
               Trace.TraceError("Error : " & appException.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw appException
           End Try
           Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
           ' The base result is returned only when every step succeeded without an early return.
           Return MyBase.PreInit()
       End Function
#End Region

#Region "Init"
       Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
           ' Holds a one-file copy job: the source folder and name come from SourceFilePath and
           ' File_SourceName_1, and the destination is the working folder under
           ' File_DestinationName_1.
           Dim SourceToDestination As FolderInfos
           Dim currentInfoFileCopy As FileInfos
           Try
               Try
                   SourceToDestination = New FolderInfos()
                   SourceToDestination.SourceFolder = Paths.SourceFilePath
                   SourceToDestination.DestinationFolder = Paths.WorkingFolder(Resources)
                   ' The resource keys File_SourceName_1 and File_DestinationName_1 must both be
                   ' present, because the copy and the later Open rely on them.
                   currentInfoFileCopy = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                   SourceToDestination.FileInfosList.Add(currentInfoFileCopy)
                   'COPY DES FICHIERS EN ENTREE ...
                   TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(SourceToDestination)

                   'Ouverture des fichiers 
                   document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

                   ' The opened copy is made the active document before the initial view is set.
                   ' The same document field is then checked by PreTest's GetDocument and
                   ' IsDocumentActive.
                   document.Activate()

                   My.Component.Init.ManageInitialView(Me.Paths)

                   ' Uses the parameters captured in PreInit, so Init assumes PreInit has already
                   ' run.
                   My.Component.Init.SaveParamDocument(Me.userParameters)

                   My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

               Catch ex As Common.Exceptions.WindowsApplicationException
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                   Throw
               Catch ex As Exception
                   Dim appException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                   With appException
                       .ErrorNumber = enuExceptionNumber.AU3x6209_Init_Error
                   End With
                   Trace.TraceError("Error : " & appException.ToString)
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                   Throw appException
               End Try

           Finally
               SourceToDestination = Nothing
               currentInfoFileCopy = Nothing
           End Try


           Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

           ' Reached only after the copy, the open and all three component tasks have finished.
           Return MyBase.Init
       End Function
#End Region

#Region "Pre-Test"
       Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
           Dim readyState As AssignedUnit.ReadyState

           ' The checks run one after another, and the first non-Ok state is returned at once, so
           ' later checks never see a document that failed an earlier one.
           Try
               'Vérifie les paramètres généraux 
               readyState = My.Component.PreTest.CommonTasks(Resources, False)
               If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

               ' Word is activated before the document lookup, which receives the working file
               ' path built from File_DestinationName_1.
               My.Component.ApplicationManager.Activate()

               readyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
               If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

               readyState = My.Component.PreTest.IsDocumentActive(Resources, document)
               If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

               readyState = My.Component.PreTest.ViewIncorrect(Me.Resources)
               If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

               ' All four named bookmarks must exist in the document; IsTextModified later reads
               ' the stored texts for s01 and s02 from documentManager.
               readyState = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01", "s01", "s02", "t01"})
               If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

               ' Receives documentManager along with the document, so that shared object is handed
               ' to the component here.
               readyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, document, Me.documentManager)
               If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

           Catch ex As Common.Exceptions.WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw
           Catch ex As Exception
               Dim appException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
               With appException
                   .ErrorNumber = enuExceptionNumber.AU3x6209_PreTest_Error
               End With
               Trace.TraceError("Error : " & appException.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw appException
           End Try

           Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
           ' The base PreTest runs only when all six checks returned Ok.
           Return MyBase.PreTest()
       End Function
#End Region

#Region "TestComplete"
       Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
           Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

           Try
               Dim readystate As AssignedUnit.ReadyState
               'Vérifie les paramètres généraux 
               readystate = My.Component.TestComplete.CommonTasks(Me.Resources, False)
               If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                   ' Only the None state triggers a cleanup close of the working folder and the
                   ' Paths(Resources, False) folder before returning; any other non-Ok state is
                   ' returned without closing anything.
                   If readystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                       Dim closeState As AssignedUnit.ReadyState
                       closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Me.Resources, False), Me.Resources)

                       ' A failed close takes precedence over the None state, which is returned
                       ' only if the close succeeded.
                       If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                           Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                           Return closeState
                       End If

                   End If

                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return readystate

               End If

               'Restitutions des Paramétres des documents
               My.Component.TestComplete.RestoreParamDocument(Me.userParameters)


               'Fermer les fichiers 
               My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)


               'Fermer les autres documents themes, sommaires, ...
               readystate = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

               If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return readystate
               End If

               'Restitution des User Parameters
               My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

               'Fermer les fichiers 
               readystate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Me.Resources, False), Me.Resources)
               If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return readystate
               End If

               readystate = My.Component.TestComplete.FinalTasks(Resources)
               If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return readystate
               End If

           Catch ex As Common.Exceptions.WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw
           Catch ex As Exception
               Dim appException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
               With appException
                   .ErrorNumber = enuExceptionNumber.AU3x6209_TestComplete_Error
               End With
               Trace.TraceError("Error : " & appException.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw appException
           End Try

           Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

           ' The base TestComplete is reached only after every cleanup step returned Ok.
           Return MyBase.TestComplete
       End Function
#End Region

#Region "Fonction privées"
       ''' <summary>
       ''' Returns True if either bookmark's current text no longer matches the text stored under
       ''' s01 or s02. Both texts have their tabs removed and are split at "(", then the parts
       ''' before and after the first "(" are compared. Example: stored "Titre (A)" becomes "Titre "
       ''' and "A)", current "Titre(A)" becomes "Titre" and "A)"; appending a space to "Titre"
       ''' matches, so this is not counted as a change.
       ''' </summary>
       Private Function IsTextModified(ByVal signet1 As Microsoft.Office.Interop.Word.Range, ByVal signet2 As Microsoft.Office.Interop.Word.Range) As Boolean
           Dim documentText As String
           Dim value1() As String
           Dim bookmarkSign As String
           Dim value2() As String
           ' Character code 9 is the tab character, which is stripped from both texts before
           ' comparing.
           Dim charTab As Char = Convert.ToChar(9)
           Dim charParenthese As Char = Convert.ToChar("(")

           Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsTextModified")

           Try
               bookmarkSign = Me.documentManager.Bookmarks.Item("s01").Replace(charTab, String.Empty)
               value1 = bookmarkSign.Split(charParenthese)
               documentText = signet1.Text.Replace(charTab, String.Empty)
               value2 = documentText.Split(charParenthese)

               ' The first parts differ only if the stored part matches neither the current part
               ' nor the current part with one space appended. A space on the current side alone
               ' still counts as a change.
               If value1(0) <> value2(0) And value1(0) <> value2(0) & Convert.ToChar(32) Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified", "True")
                   Return True
               End If
               ' This assumes both texts contain a "(". Without one, index 1 is out of range and
               ' the error is wrapped with the IsTextModified number.
               If value1(1) <> value2(1) Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified", "True")
                   Return True
               End If

               ' Same comparison for the second bookmark, done only when the first one matched.
               bookmarkSign = Me.documentManager.Bookmarks.Item("s02").Replace(charTab, String.Empty)
               value1 = bookmarkSign.Split(charParenthese)
               documentText = signet2.Text.Replace(charTab, String.Empty)
               value2 = documentText.Split(charParenthese)

               If value1(0) <> value2(0) And value1(0) <> value2(0) & Convert.ToChar(32) Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified", "True")
                   Return True
               End If
               If value1(1) <> value2(1) Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified", "True")
                   Return True
               End If

               ' False means both bookmarks matched on both parts.
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified", "False")
               Return False
           Catch ex As Common.Exceptions.WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified")
               Throw
           Catch ex As Exception
               Dim appException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsTextModified du point : " & Me.GetType.ToString, ex)
               With appException
                   .ErrorNumber = enuExceptionNumber.AU3x6209_IsTextModified_Error
               End With
               Trace.TraceError("Error : " & appException.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsTextModified")
               Throw appException
           End Try

       End Function

#End Region

   End Class
