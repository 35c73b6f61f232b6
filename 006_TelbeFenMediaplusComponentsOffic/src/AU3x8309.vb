' Runs a Word exercise as phases meant to run in the order PreInit, Init, InitComplete, PreTest,
' TestComplete, because each phase reads state that an earlier one stored in fields. PreInit saves
' the user's Office parameters, and Init and TestComplete pass them back to the shared component
' helpers. Init rewrites the per-user custom dictionary registry key from one read of its values.
' That read fills two lists: one keeps the original names for restoring, and the other is renamed
' in place to shift entries down. InitComplete records the paragraph count that PreTest later
' checks. Each phase returns the first ReadyState that is not Ok, and it wraps unexpected
' exceptions in a WindowsApplicationException that carries a per-phase error number.
Imports Microsoft.Office.Interop.Word
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

''' <summary>
''' One exercise step for Word. Init puts JALRALOR.DIC first in the user's custom dictionary
''' list and opens a copy of the practice file. InitComplete turns spelling and grammar checking
''' on. PreTest checks bookmarks and the paragraph count. TestComplete puts the user's settings
''' and dictionary list back and quits Word.
''' </summary>
Friend Class AU3x8309 : Inherits AssignedUnitModel

#Region "Constants"
    ''' <summary>
    ''' Registry subkey under HKEY_CURRENT_USER whose values list the user's custom dictionaries.
    ''' Init and ResetRegistry both open it writable, and when it is absent neither of them touches
    ''' the registry.
    ''' </summary>
    Private Const CUSTOM_DICTIONARY As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"
#End Region

#Region "Declarations"
    ''' <summary>
    ''' Filled by PreInit before any Office option is changed and passed to SaveParamDocument in
    ''' Init. TestComplete hands it to RestoreParamDocument and RestoreUserParameters to put the
    ''' user's settings back.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Snapshot of every value under the dictionary key with its original name, kind and data,
    ''' which RestoreDicRegistryValues writes back. It stays Nothing when Init did not find the key.
    ''' </summary>
    Private registryOldDictionnaries As List(Of RegistryValue)
    ''' <summary>
    ''' The same values read a second time into separate objects, so SetNewDicRegistryValues can
    ''' rename these in place without altering the names kept in registryOldDictionnaries.
    ''' </summary>
    Private registryNewDictionnaries As List(Of RegistryValue)

    ''' <summary>
    ''' Practice document opened in Init; InitComplete reads its paragraph count and the PreTest
    ''' checks receive it.
    ''' </summary>
    Private document As Document = Nothing
    ''' <summary>
    ''' Carries the paragraph count stored in InitComplete over to IsNumberparagraphOK during
    ''' PreTest.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager
#End Region


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths field; the CType conversion throws if that field
    ''' holds an object of another type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
    End Property


    ''' <summary>
    ''' PréInitialisation de la classe.
    ''' </summary>
    ''' <remarks>La préinitialisation est effectuée avant que les paths soient créés.</remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim retour As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' The application check comes first, and any state other than Ok is returned at once,
            ' before the folder is emptied or the user parameters are saved.
            retour = My.Component.PreInit.IsValidApplication(Resources)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retour
            End If

            'Vidage du répertoire ...
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Me.Resources, False))

            Dim applicationProcessName As String = Me.Resources.ApplicationProcessName()
            My.Component.PreInit.CommonTasks(applicationProcessName, Me.Resources, Nothing)
            ' Saved here, before Init and InitComplete change any Word options, so that
            ' TestComplete has the user's values to restore.
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            'Ne pas trapper l'erreur dans la sub appelante

            'Raffinement de l'erreur
            Dim myEx As New WindowsApplicationException( _
                   "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8309_PreInit_Error

            Trace.TraceError("Error : " & myEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            'On envoie le flux à la fonction appelante
            Throw myEx
        End Try
        ' Reached only when the application check passed and the folder, common tasks and
        ' parameter saving all succeeded.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Error numbers for each phase and helper. Only the first value is fixed and each following
    ''' member counts up by one, so AU3x8309_Init_Error is 74521552 and AU3x8309_ResetRegistry_Error
    ''' is 74521561.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8309_PreInit_Error = 74521551
        AU3x8309_Init_Error
        AU3x8309_InitComplete_Error
        AU3x8309_PreTest_Error
        AU3x8309_Test_Error
        AU3x8309_TestComplete_Error
        AU3x8309_GetDicRegistryValues_Error
        AU3x8309_ClearDicRegistryValues_Error
        AU3x8309_SetNewDicRegistryValues_Error
        AU3x8309_RestoreDicRegistryValues_Error
        AU3x8309_ResetRegistry_Error
    End Enum

#Region "INIT"
    ''' <summary>
    ''' Initialisation de la classe.
    ''' </summary>
    ''' <remarks>L'initialisation est effectuée avant la liste d'attente.</remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can release it on every path out of the
        ' method, including the rethrow paths.
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            'Copie du fichier vierge du Work vers le WorkingFolder.
            Dim FolderInfos As New Client.Plugin.Base.Component.FolderInfos
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths.WorkingFolder(Me.Resources)

            ' One source and destination name pair read from Resources. The destination name is
            ' reused to open the working copy below and to find it again in PreTest.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(fileInfos)

            ' The copy must be complete before Documents.Open below reads it from the working
            ' folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            ' Code du 30 janvier 2010 - delete DIC

            DeleteJalralorDictionary()

            ' Opened writable because the key is both read and rewritten. If the key does not
            ' exist, both lists stay Nothing and the registry is left alone.
            Dim regKey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CUSTOM_DICTIONARY, True)
            If regKey IsNot Nothing Then
                Try
                ' Both lists are created fresh on each call, because GetDicRegistryValues only
                ' appends. A repeated Init therefore snapshots whatever the key holds at that
                ' moment.
                registryOldDictionnaries = New List(Of AU3x8309.RegistryValue)
                registryNewDictionnaries = New List(Of AU3x8309.RegistryValue)

                ' Order matters here. The snapshot must be taken before the key is cleared, and
                ' clearing must come before the shifted names are written; otherwise old names
                ' such as "2" would remain beside their shifted copies.
                GetDicRegistryValues(regKey)
                ClearDicRegistryValues(regKey)
                SetNewDicRegistryValues(regKey)

                Finally
                    ' Closes the key even when one of the three registry steps throws; that
                    ' exception then reaches the outer handlers of Init.
                    regKey.Close()
                End Try
            End If

            ' Opens the copied file in the working folder, not the source file, so the exercise
            ' edits the copy.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' InitComplete sets its spelling flags through ActiveDocument rather than through this
            ' field, so this activation is what directs those flags at the practice document.
            Me.document.Activate()

            My.Component.Init.ManageInitialView(Paths)

            'Sauvegarde les paramêtres d'affichage du document
            My.Component.Init.SaveParamDocument(Me.userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            'Ne pas trapper l'erreur dans la sub appelante
            'Raffinement de l'erreur
            Dim myEx As New WindowsApplicationException( _
                   "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8309_Init_Error

            Trace.TraceError("Error : " & myEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'On envoie le flux à la fonction appelante
            Throw myEx
        Finally

            'Libère la mémoire
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Initialisation complète de la classe.
    ''' </summary>
    ''' <remarks>L'initialisation complète est effectuée après la liste d'attente.</remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Stored before the user edits anything. PreTest passes documentManager to
            ' IsNumberparagraphOK, which can compare the current document against this count.
            Me.documentManager.ParagraphsCount = Me.document.Paragraphs.Count

            ' Spelling and grammar marks are switched on for the document, and the as-you-type
            ' options for Word as a whole. PreInit saved the user parameters beforehand so
            ' TestComplete can put them back.
            My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = True
            My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = True
            My.Component.ApplicationManager.Application.Options.CheckSpellingAsYouType = True
            My.Component.ApplicationManager.Application.Options.CheckGrammarAsYouType = True
            ' ResetIgnoreAll clears the words that were marked Ignore All. SpellingChecked = False
            ' makes Word treat the document as not yet checked, so earlier sessions do not hide
            ' errors in the practice text.
            My.Component.ApplicationManager.Application.ResetIgnoreAll()
            My.Component.ApplicationManager.Application.ActiveDocument.SpellingChecked = False

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            'Ne pas trapper l'erreur dans la sub appelante
            'Raffinement de l'erreur
            Dim myEx As New WindowsApplicationException( _
                   "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8309_InitComplete_Error

            Trace.TraceError("Error : " & myEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'On envoie le flux à la fonction appelante
            Throw myEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PRE TEST"
    ''' <summary>
    ''' PréTest de la classe.
    ''' </summary>
    ''' <remarks>Le pretest est effectué avant que la classe ne soit testée.</remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim retour As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            '---------------------------------------------------------------------------------------------
            'Etape commune à la plupart des UT
            '---------------------------------------------------------------------------------------------
            retour = My.Component.PreTest.CommonTasks(Resources, False)
            ' Every check in PreTest follows the same rule: the first ReadyState that is not Ok is
            ' returned as it is and the later checks are skipped. MyBase.PreTest is reached only
            ' when all of them pass.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            ' Brings Word forward before the document lookup and the activity check.
            My.Component.ApplicationManager.Activate()

            ' Finds the working copy by the same destination name that Init used when copying and
            ' opening it.
            retour = My.Component.PreTest.GetDocument(Resources, Me.document, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If
            retour = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            '-----------------------------------------------------------------------------------------
            retour = My.Component.PreTest.ViewIncorrect(Resources)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            '-----------------------------------------------------------------------------------------
            retour = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01", "s02"})
            ' If BookmarkExists reports that one of "e01", "s01" or "s02" fails its check, that
            ' state is returned and the paragraph count is never compared.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            '-----------------------------------------------------------------------------------------
            retour = My.Component.PreTest.IsNumberparagraphOK(Resources, document, Me.documentManager)
            ' The comparison relies on the count that InitComplete stored in documentManager, so
            ' InitComplete must have run first.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            '-----------------------------------------------------------------------------------------


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            'Ne pas trapper l'erreur dans la sub appelante
            'Raffinement de l'erreur
            Dim myEx As New WindowsApplicationException( _
                   "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8309_PreTest_Error

            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'On envoie le flux à la fonction appelante
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "TEST COMPLETE"
    ''' <summary>
    ''' Test complet de la classe
    ''' </summary>
    ''' <remarks>Le test complet est effectué une fois que la classe a été testée.</remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim retour As Client.Plugin.Base.AssignedUnit.ReadyState


        Try

            retour = My.Component.TestComplete.CommonTasks(Resources, False)
            ' A state that is not Ok takes one of two paths: None gets the cleanup below before
            ' returning, and any other state returns straight away.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For None, open files are closed first. If that step itself fails, its own state
                ' is returned, and neither the dictionary file nor the registry is restored.
                If retour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'je dois supprimer les documents ouverts sans les sauvegarder 
                    Dim closeRetour As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If closeRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeRetour
                    End If
                    ' Runs only after the files are closed. The original None state is then
                    ' returned rather than Ok, and Word is not quit on this path.
                    DeleteJalralorDictionary()
                    ResetRegistry()
                End If
                ' On any other early return the dictionary file and registry entries stay as
                ' Init left them.
                Return retour
            End If

            'Restaure les paramêtres d'affichage du document
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'Ferme le document de travail sans sauvegarder
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' A failure here stops the method before the user parameters are restored.
            retour = My.Component.TestComplete.CloseOtherFiles(Resources)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If
            'Restaure les paramètres utilisateur d'Office modifiés dans la classe
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' This second close runs after the user parameters are restored. A failure here
            ' returns before the dictionary file and the registry are cleaned up.
            retour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If


            'Code du 8 août 2010

            DeleteJalralorDictionary()

            ' Runs after the dictionary file is removed and before Word quits, so the key holds
            ' the user's original list by the time Word closes.
            ResetRegistry()

            ' Word is quit only on this full path; FinalTasks then decides which state is
            ' returned.
            My.Component.ApplicationManager.QuitApplication()

            retour = My.Component.TestComplete.FinalTasks(Resources)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            'Ne pas trapper l'erreur dans la sub appelante
            'Raffinement de l'erreur
            Dim myEx As New WindowsApplicationException( _
                   "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8309_TestComplete_Error

            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'On envoie le flux à la fonction appelante
            Throw myEx
        Finally

        End Try
        ' Reached only when FinalTasks returns Ok.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Class privates fonctions"

    ''' <summary>
    ''' Undoes Init's registry change using the snapshot in registryOldDictionnaries. When the key
    ''' is missing, nothing is done and no error is raised.
    ''' </summary>
    Private Sub ResetRegistry()
        Dim regKey As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "ResetRegistry")
        Try
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CUSTOM_DICTIONARY, True)
            If regKey IsNot Nothing Then
                ' Clearing first removes JALRALOR.DIC and the shifted names. Restore then
                ' writes only the original entries.
                ClearDicRegistryValues(regKey)
                ' Writes the snapshot only after the key has been emptied, so an entry shifted to
                ' a new name such as "4_X" cannot remain beside the restored "3_X".
                RestoreDicRegistryValues(regKey)

                regKey.Close()
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "ResetRegistry")
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ResetRegistry")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue dans la fonction ResetRegistry du point : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8309_ResetRegistry_Error

            Trace.TraceError("Error : " & myEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "ResetRegistry")
            Throw myEx
        Finally
            ' Also closes the key when Clear or Restore throws before the close inside the Try can
            ' run.
            If regKey IsNot Nothing Then
                regKey.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads every value under the key into both lists. It appends to their contents, so Init
    ''' creates the lists new just before calling it.
    ''' </summary>
    Private Sub GetDicRegistryValues(ByVal regKey As RegistryKey)
        Dim name As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "GetDicRegistryValues")
        Try
            For Each name In regKey.GetValueNames()
                ' Two RegistryValue objects are built for each name, so renaming entries in the
                ' new list leaves the old list intact. For example, values "1" and "2_X" give each
                ' list two entries.
                Me.registryOldDictionnaries.Add(New RegistryValue(name, regKey.GetValueKind(name), regKey.GetValue(name)))
                Me.registryNewDictionnaries.Add(New RegistryValue(name, regKey.GetValueKind(name), regKey.GetValue(name)))
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8309_GetDicRegistryValues_Error

            Trace.TraceError("Error : " & myEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            'On envoie le flux à la fonction appelante
            Throw myEx
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Deletes every value under the key, and an empty key leaves nothing to do. It runs both
    ''' before the shifted list is written and before the original list is restored.
    ''' </summary>
    Private Sub ClearDicRegistryValues(ByVal regKey As RegistryKey)
        Dim name As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "ClearDicRegistryValues")
        Try
            ' GetValueNames returns an array taken before the loop starts, so deleting values
            ' during the loop does not disturb the enumeration.
            For Each name In regKey.GetValueNames()
                regKey.DeleteValue(name)
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "ClearDicRegistryValues")
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ClearDicRegistryValues du point : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8309_ClearDicRegistryValues_Error

            Trace.TraceError("Error : " & myEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "ClearDicRegistryValues")
            'On envoie le flux à la fonction appelante
            Throw myEx
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Makes JALRALOR.DIC entry 1 and moves every numbered user entry one place down. For
    ''' example, "1" becomes "2" and "3_X" becomes "4_X". Relative order is kept because every
    ''' numeric prefix moves by the same step.
    ''' </summary>
    Private Sub SetNewDicRegistryValues(ByVal regKey As RegistryKey)
        Dim myRegistryValue As RegistryValue
        Dim largeDictionaryEntry As String()
        Dim sb As New Text.StringBuilder
        TraceHelp.DebutTrace(Me.GetType.ToString, "SetNewDicRegistryValues")
        Try
            ' Written before the loop. The user's own "1" is renamed "2" inside the loop, so the
            ' two entries do not share a name.
            regKey.SetValue("1", "JALRALOR.DIC", RegistryValueKind.String)
            ' Walks the copy list, changing Name on each object before writing it back under the
            ' new name.
            For Each myRegistryValue In Me.registryNewDictionnaries
                ' Only String and Binary values are renamed. Values of any other kind are written
                ' back under their original name.
                Select Case myRegistryValue.Type
                    Case RegistryValueKind.String
                        Dim keyID As String
                        Dim numID As Integer = 0
                        keyID = myRegistryValue.Name
                        'Premier type de Key JALRALOR.DIC : (1), (2), (3) ...
                        If Integer.TryParse(keyID, numID) Then
                            numID = CInt(myRegistryValue.Name) + 1
                            myRegistryValue.Name = numID.ToString
                        Else
                            '-------------------------------------------------
                            'Problème avec les gros dictionnaires :
                            'JALRALOR.DIC_n
                            'JALRALOR.DIC_nn
                            'Dans ce cas là il convient d'incrémenter le numéro avant le "_"
                            If myRegistryValue.Name.IndexOf("_") <> -1 Then
                                ' Splitting "3_X" on "_" gives {"3", "X"}; only the first part has
                                ' to be a number.
                                largeDictionaryEntry = myRegistryValue.Name.Split(CChar("_"))
                                keyID = largeDictionaryEntry(0)
                                numID = 0
                                ' When the text before the first "_" is not a number, the name is
                                ' kept; for example, "A_X" stays "A_X". A non-numeric String name
                                ' with no "_" is kept as well.
                                If Integer.TryParse(keyID, numID) Then
                                    largeDictionaryEntry(0) = (CInt(largeDictionaryEntry(0)) + 1).ToString

                                    ' The builder is shared across iterations, so it is emptied
                                    ' before each name is rebuilt.
                                    sb.Length = 0
                                    ' Rejoins the remaining parts with "_", so extra underscores
                                    ' survive. "3_A_B" splits to {"3", "A", "B"} and becomes
                                    ' "4_A_B", and "3__B" becomes "4__B" through its empty middle
                                    ' part.
                                    For idx As Integer = 1 To largeDictionaryEntry.GetUpperBound(0)
                                        sb.Append("_")
                                        sb.Append(largeDictionaryEntry(idx))
                                    Next

                                    myRegistryValue.Name = largeDictionaryEntry(0) + sb.ToString
                                End If

                            End If
                        End If
                    Case RegistryValueKind.Binary
                        'Deuxième type de Key  JALRALOR.DIC_n[n] : (1_JALRALOR.DIC), (2_JALRALOR.DIC), (3_JALRALOR.DIC) ...
                        largeDictionaryEntry = myRegistryValue.Name.Split(CChar("_"))
                        ' Binary names go through the same prefix shift without the IndexOf check.
                        ' A name without "_" splits into one part, so a numeric Binary name "2"
                        ' becomes "3".
                        Dim keyID As String = largeDictionaryEntry(0)
                        Dim numID As Integer = 0
                        If Integer.TryParse(keyID, numID) Then
                            largeDictionaryEntry(0) = (CInt(largeDictionaryEntry(0)) + 1).ToString

                            sb.Length = 0
                            For idx As Integer = 1 To largeDictionaryEntry.GetUpperBound(0)
                                sb.Append("_")
                                sb.Append(largeDictionaryEntry(idx))
                            Next

                            myRegistryValue.Name = largeDictionaryEntry(0) + sb.ToString
                        End If
                End Select

                ' ...and write the name-value pair.
                regKey.SetValue(myRegistryValue.Name, myRegistryValue.Value, myRegistryValue.Type)

            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "SetNewDicRegistryValues")
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction SetNewDicRegistryValues du point : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8309_SetNewDicRegistryValues_Error

            Trace.TraceError("Error : " & myEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "SetNewDicRegistryValues")
            'On envoie le flux à la fonction appelante
            Throw myEx
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Writes each original name, kind and data back to the key. It follows ClearDicRegistryValues
    ''' in ResetRegistry, so the renamed entries are already gone.
    ''' </summary>
    Private Sub RestoreDicRegistryValues(ByVal regKey As RegistryKey)
        TraceHelp.DebutTrace(Me.GetType.ToString, "RestoreDicRegistryValues")
        Try
            Dim registryValueToRestore As RegistryValue
            ' The list is Nothing when Init never found the key, and then nothing is written even
            ' though the key was just cleared.
            If Me.registryOldDictionnaries IsNot Nothing Then
                For Each registryValueToRestore In Me.registryOldDictionnaries
                    regKey.SetValue(registryValueToRestore.Name, registryValueToRestore.Value, registryValueToRestore.Type)
                Next
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "RestoreDicRegistryValues")
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction RestoreDicRegistryValues du point : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8309_RestoreDicRegistryValues_Error

            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "RestoreDicRegistryValues")
            'On envoie le flux à la fonction appelante
            Throw myEx
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Removes JALRALOR.DIC from the UProof folder under the roaming application data folder.
    ''' Called at the start of Init and at the end of TestComplete. A missing file is skipped
    ''' without error.
    ''' </summary>
    Private Sub DeleteJalralorDictionary()
        ' Path.Combine gives no trailing separator, so "\" is added before the file name below.
        ' Exceptions from DeleteFile are not caught here; they reach the calling phase's handler
        ' and carry that phase's error number.
        Dim officeUserSettingsPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\UProof")

        If My.Computer.FileSystem.FileExists(officeUserSettingsPath + "\JALRALOR.DIC") Then
            My.Computer.FileSystem.DeleteFile(officeUserSettingsPath + "\JALRALOR.DIC")
        End If
    End Sub


#Region "CLASSES"
    ''' <summary>
    ''' Mutable holder for one registry value. Name has a setter because SetNewDicRegistryValues
    ''' renames entries in place before writing them.
    ''' </summary>
    Private Class RegistryValue
        Property Type() As RegistryValueKind
            Set(ByVal value As RegistryValueKind)
                pieType = value
            End Set
            Get
                Return pieType
            End Get
        End Property

        Property Name() As String
            Set(ByVal value As String)
                pisName = value
            End Set
            Get
                Return pisName
            End Get
        End Property

        ''' <summary>
        ''' Keeps the data object it is given; the assignment copies only the reference.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal type As RegistryValueKind, ByVal value As Object)
            Me.Name = name
            Me.Type = type
            Me.Value = value
        End Sub

        Property Value() As Object
            Set(ByVal value As Object)
                pioValue = value
            End Set
            Get
                Return pioValue
            End Get
        End Property

        Private pieType As RegistryValueKind
        Private pisName As String
        Private pioValue As Object
    End Class

#End Region

#End Region


End Class
