' Prepares and tears down a Word test session for one assigned unit. PreInit checks the
' application, empties the unit folder, saves the user parameters, deletes a custom dictionary
' file and rewrites the current user's Office custom dictionary registry list without the entry
' naming that file. Init copies the source document into the working folder and opens it in Word.
' PreTest runs a chain of checks that stops at the first state other than Ok, and TestComplete
' restores the user's settings, closes files and quits Word. The calls must run in that order:
' userParameters is filled in PreInit and document in Init, and later phases read both.
#Region " Imports "

Imports System.Text
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Win32

#End Region ' Imports


Partial Friend Class AU3x8310
    Inherits AssignedUnitModel


#Region " Nested Types "


    ''' <summary>
    ''' Error numbers stored on the WindowsApplicationException built in the catch block of the
    ''' matching method, one value per method.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU3x8310_PreInit_Error = 74521562
        AU3x8310_Init_Error = 74521563
        AU3x8310_InitComplete_Error = 74521564
        AU3x8310_PreTest_Error = 74521565
        AU3x8310_Test_Error = 74521566
        AU3x8310_TestComplete_Error = 74521567
        AU3x8310_GetDicRegistryValues_Error = 74521568
        AU3x8310_ClearDicRegistryValues_Error = 74521569
        AU3x8310_SetNewDicRegistryValues_Error = 74521570
        AU3x8310_DeleteDicoWords_Error = 74521571
    End Enum


#End Region ' Nested Types


#Region " Attributes "

    ''' <summary>
    ''' Filled by PreInit and read by Init (SaveParamDocument) and TestComplete
    ''' (RestoreParamDocument, RestoreUserParameters); it stays Nothing until PreInit has run.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Set in Init to the copy opened from the working folder; PreTest hands it to the document,
    ''' active-state, bookmark and paragraph checks.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Handed only to the paragraph numbering check in PreTest.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Both lists are created in PreInit only when the registry key exists, so they stay Nothing
    ''' otherwise; this one keeps the names exactly as they were read.
    ''' </summary>
    Private registryOldDictionnaries As List(Of RegistryValue)
    Private registryNewDictionnaries As List(Of RegistryValue)

    ''' <summary>
    ''' Opened under HKEY_CURRENT_USER; each value of this key is one custom dictionary entry, and
    ''' the entries are renumbered in SetNewDicRegistryValues.
    ''' </summary>
    Private Const CUSTOM_DICTIONARY As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"

    ''' <summary>
    ''' Resolved once per instance from the roaming application data folder; DeleteDictionaryCreated
    ''' looks for the dictionary file here.
    ''' </summary>
    Private uProofPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\UProof")

#End Region ' Attributes


#Region " Properties "


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths with the Word component's Paths type by casting pioPaths; CType throws
    ''' if pioPaths holds another type.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property


#End Region ' Properties


#Region " Methods "


#Region " Public Methods "

    ''' <summary>
    ''' Order matters here: the dictionary file is deleted and the registry list is rewritten only
    ''' after the application check passes. Any early non-Ok return skips every step after it and
    ''' also skips MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim ret As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ret
            End If

            ' Clears the unit folder given by Paths(Resources, False) so that files left from an
            ' earlier run are not picked up.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

            Me.DeleteDictionaryCreated()

            ' Opened writable because values are deleted and written back; if the key does not
            ' exist, no registry step runs and PreInit still succeeds.
            Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(AU3x8310.CUSTOM_DICTIONARY, True)

            If Not regKey Is Nothing Then
                Try

                ' New lists on each PreInit, so a repeated call does not keep entries from an
                ' earlier read.
                Me.registryOldDictionnaries = New List(Of RegistryValue)
                Me.registryNewDictionnaries = New List(Of RegistryValue)

                ' Get must come first: Clear deletes every value, and Set rebuilds the key only
                ' from the list Get filled. If Set fails after Clear, the key is left with only
                ' the values written so far.
                Me.GetDicRegistryValues(regKey)
                Me.ClearDicRegistryValues(regKey)
                Me.SetNewDicRegistryValues(regKey)
                Finally
                    ' Closes the key even when one of the three registry steps throws.
                    regKey.Close()
                End Try
            End If

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type were built and numbered lower down, so they are
            ' rethrown unchanged after the trace is closed.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with this phase's error number and traced before it
            ' is thrown.
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exApp.ErrorNumber = enuExceptionNumber.AU3x8310_PreInit_Error
            Trace.TraceError("Error : " & exApp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exApp
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base implementation runs only when every step above has succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from the source folder into the working folder as
    ''' File_DestinationName_1, then opens that copy in Word rather than the source.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            Dim folderInfo As FolderInfos
            folderInfo = New FolderInfos
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.WorkingFolder(Resources)

            Dim fileInfo As FileInfos
            fileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo)

            ' The path is built from the same resource name as the copy above; if they differ,
            ' Open fails and the error is wrapped as an Init error.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            Me.document.Activate()

            My.Component.Init.ManageInitialView(Paths)

            ' Uses the parameters saved in PreInit, so Init called without PreInit passes Nothing.
            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exApp.ErrorNumber = enuExceptionNumber.AU3x8310_Init_Error
            Trace.TraceError("Error : " & exApp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exApp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Each check returns its own non-Ok state at once. The later checks assume the earlier ones
    ''' passed; for example, the bookmark check expects the document found by GetDocument.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim ret As ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ret
            End If

            My.Component.ApplicationManager.Activate()

            ' Me.document is passed so the check can work with the document opened in Init.
            ret = My.Component.PreTest.GetDocument(Resources, Me.document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ret
            End If

            ret = My.Component.PreTest.IsDocumentActive(Resources, Me.document)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ret
            End If

            ret = My.Component.PreTest.ViewIncorrect(Resources)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ret
            End If

            ' All three bookmarks named here are checked in the document.
            ret = My.Component.PreTest.BookmarkExists(Resources, Me.document, "e01", "s01", "s02")
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ret
            End If

            ret = My.Component.PreTest.IsNumberparagraphOK(Resources, Me.document, Me.documentManager)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ret
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exApp.ErrorNumber = enuExceptionNumber.AU3x8310_PreTest_Error
            Trace.TraceError("Error : " & exApp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exApp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Runs the cleanup in a fixed order: document settings are restored while the working file is
    ''' still open, files are closed, user parameters are restored, and Word is quit before
    ''' FinalTasks. A non-Ok state at any step returns at once and skips the steps after it.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim ret As ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only None closes the files in the working folders before returning; a failed
                ' close is returned in its place. Any other state is returned without cleanup.
                If ret.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeRet As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If closeRet.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeRet
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ret
            End If

            ' Must run before CloseWorkingFile, since it applies settings saved by Init from
            ' userParameters.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources)

            ret = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ret
            End If

            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ret = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ret
            End If

            ' Comes after every file close, so Word is not asked to quit with working files still
            ' open.
            My.Component.ApplicationManager.QuitApplication()

            ret = My.Component.TestComplete.FinalTasks(Resources)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ret
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exApp.ErrorNumber = enuExceptionNumber.AU3x8310_TestComplete_Error
            Trace.TraceError("Error : " & exApp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exApp
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region ' Public Methods

#Region " Private Methods "

    ''' <summary>
    ''' Reads the whole file as UTF-16 and writes it back with every occurrence of each word
    ''' removed, in array order. An empty string in WordsToDelete makes String.Replace throw, which
    ''' is wrapped as a DeleteDicoWords error.
    ''' </summary>
    Private Sub DeleteDicoWords(ByVal FileDico As String, ByVal WordsToDelete As String())
        'Suppression des mots supplémentaires insérés dans le dictionnaire par l'utilisateur avant le début du test
        Dim dicContent As String = String.Empty

        TraceHelp.DebutTrace(Me.GetType().ToString(), "DeleteDicoWords")

        Try
            'Condition nécessaire pour supprimer le fichier dictionnaire sinon exception de lecture incorrecte
            If Not IO.File.Exists(FileDico) Then
                Exit Sub
            End If
            ' Encoding.Unicode is UTF-16 little-endian, and the file is written back with the same
            ' encoding.
            Using myReader As New IO.StreamReader(FileDico, System.Text.Encoding.Unicode)
                dicContent = myReader.ReadToEnd()
            End Using

            'Suppression des mots
            For idx As Integer = 0 To WordsToDelete.Length - 1
                ' Removes only the word text, so the line break that followed the word stays in
                ' the file.
                dicContent = dicContent.Replace(WordsToDelete(idx), String.Empty)
            Next
            ' Append is False, so the file is overwritten with the filtered text.
            Using myWriter As New IO.StreamWriter(FileDico, False, System.Text.Encoding.Unicode)
                myWriter.Write(dicContent)
            End Using

            TraceHelp.FinTrace(Me.GetType().ToString(), "DeleteDicoWords")

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "DeleteDicoWords")
            Throw

        Catch ex As Exception
            Dim exApp As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du DeleteDicoWords de la classe : " & Me.GetType().ToString(), ex)
            exApp.ErrorNumber = enuExceptionNumber.AU3x8310_DeleteDicoWords_Error
            Trace.TraceError("Error : " & exApp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "DeleteDicoWords")
            Throw exApp
        Finally
            ' Drops the reference to the file text whether the method succeeds or throws.
            dicContent = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the file named by Var_CustomDictionary from uProofPath if it exists; a missing file
    ''' is not an error.
    ''' </summary>
    Private Sub DeleteDictionaryCreated()
        If My.Computer.FileSystem.FileExists(uProofPath & "\" & Resources.GetStringValue("Var_CustomDictionary")) Then
            My.Computer.FileSystem.DeleteFile(uProofPath & "\" & Resources.GetStringValue("Var_CustomDictionary"))
        End If
    End Sub

    ''' <summary>
    ''' Copies every value of the key into both lists, so later renaming in the new list does not
    ''' change the old list.
    ''' </summary>
    Private Sub GetDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetDicRegistryValues")

        Try
            Dim myValues As String() = regKey.GetValueNames()
            For Each valueName As String In myValues
                ' Two separate New calls, so each list holds its own RegistryValue for the same
                ' name, kind and data.
                registryOldDictionnaries.Add(New RegistryValue(valueName, regKey.GetValueKind(valueName), regKey.GetValue(valueName)))
                registryNewDictionnaries.Add(New RegistryValue(valueName, regKey.GetValueKind(valueName), regKey.GetValue(valueName)))
            Next

            TraceHelp.FinTrace(Me.GetType().ToString(), "GetDicRegistryValues")

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetDicRegistryValues")
            Throw

        Catch ex As Exception
            Dim exApp As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " & Me.GetType.ToString(), ex)
            exApp.ErrorNumber = enuExceptionNumber.AU3x8310_GetDicRegistryValues_Error
            Trace.TraceError("Error : " & exApp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetDicRegistryValues")
            Throw exApp
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every value of the key, leaving the key itself in place, so names written by
    ''' SetNewDicRegistryValues cannot clash with stale ones.
    ''' </summary>
    Private Sub ClearDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "ClearDicRegistryValues")

        Try
            Dim myValues As String() = regKey.GetValueNames()
            For Each valueName As String In myValues
                regKey.DeleteValue(valueName)
            Next

            TraceHelp.FinTrace(Me.GetType().ToString(), "ClearDicRegistryValues")

        Catch ex As Exception
            ' Every exception is wrapped here, WindowsApplicationException included, since this
            ' method has no catch that rethrows it.
            Dim exApp As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction ClearDicRegistryValues du point : " & Me.GetType.ToString(), ex)
            exApp.ErrorNumber = enuExceptionNumber.AU3x8310_ClearDicRegistryValues_Error
            Trace.TraceError("Error : " & exApp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "ClearDicRegistryValues")
            Throw exApp
        End Try

    End Sub

    ''' <summary>
    ''' Comparison delegate for List.Sort. It orders by leading number when both names have one and
    ''' the numbers differ, otherwise by name. For example, "10" against "2" gives 10 and 2, so "2"
    ''' comes first, while "2" against "2_x" ties on 2 and falls back to names, putting "2" first.
    ''' </summary>
    Private Function CompareRegistre(ByVal Registre1 As RegistryValue, ByVal Registre2 As RegistryValue) As Integer

        TraceHelp.DebutTrace(Me.GetType().ToString(), "CompareRegistre")

        ' The trace is closed before the comparison runs, so the end entry does not mark the end
        ' of the work.
        TraceHelp.FinTrace(Me.GetType().ToString(), "CompareRegistre")

        Dim number1 As Integer = LeadingNumber(Registre1.Name)
        Dim number2 As Integer = LeadingNumber(Registre2.Name)
        If number1 >= 0 AndAlso number2 >= 0 AndAlso number1 <> number2 Then
            Return number1.CompareTo(number2)
        End If
        ' Used for equal numbers and for names without a leading number; String.CompareTo compares
        ' using the current culture.
        Return (Registre1.Name.CompareTo(Registre2.Name))

    End Function

    ''' <summary>
    ''' Returns the number formed by the leading digits of a name, or -1 if there is none.
    ''' </summary>
    Private Function LeadingNumber(ByVal name As String) As Integer
        Dim digits As Integer = 0
        While digits < name.Length AndAlso Char.IsDigit(name(digits))
            digits += 1
        End While
        Dim number As Integer
        ' Char.IsDigit also accepts non-ASCII digits that Integer.TryParse rejects, and a run
        ' longer than Int32 can hold overflows. Both cases give -1, the same as no digits: "12_a"
        ' gives 12, "a12" gives -1.
        If digits = 0 OrElse Not Integer.TryParse(name.Substring(0, digits), number) Then
            Return -1
        End If
        Return number
    End Function

    ''' <summary>
    ''' Rewrites the cleared key from the sorted new list, leaving out the string value naming the
    ''' custom dictionary and every binary value sharing its number, and shifting later entries down
    ''' by one. For example, values 1=a.dic, 2=custom, 2_x (binary), 3=b.dic and 3_y (binary) are
    ''' written back as 1=a.dic, 2=b.dic and 2_y.
    ''' </summary>
    Private Sub SetNewDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)

        Dim myValue As RegistryValue
        Dim splitDicIndex As String()
        Dim sb As StringBuilder = New StringBuilder()
        Dim dicFound As Boolean = False
        Dim dicIndex As Integer = 0

        TraceHelp.DebutTrace(Me.GetType().ToString(), "SetNewDicRegistryValues")

        Try

            ' Sorting by leading number, then by name, makes the dictionary entry come up
            ' before the entries that follow it. Only the new list is sorted and renamed; the
            ' old list keeps the names as they were read.
            Me.registryNewDictionnaries.Sort(AddressOf Me.CompareRegistre)

            For Each myValue In Me.registryNewDictionnaries
                Select Case myValue.Type
                    Case Microsoft.Win32.RegistryValueKind.String
                        ' The match ignores case, so a value holding the dictionary name in upper
                        ' case is removed as well.
                        If myValue.Value.ToString.ToLower = Resources.GetStringValue("Var_CustomDictionary").ToLower Then
                            dicFound = True
                            ' The leading number of the name is the dictionary number. For
                            ' example, a matching value named "2" gives dicIndex = 2. The value
                            ' naming the dictionary is then skipped, so it is not written back.
                            If LeadingNumber(myValue.Name) >= 0 Then
                                dicIndex = LeadingNumber(myValue.Name)
                                Continue For
                            Else
                                Continue For
                            End If
                        ElseIf dicFound Then

                            ' A purely numeric name after the dictionary: a name equal to dicIndex
                            ' is skipped, and any other is lowered by one, so "3" becomes "2".
                            If Integer.TryParse(myValue.Name, 0) Then
                                If CInt(myValue.Name.ToString()) = dicIndex Then
                                    Continue For
                                Else
                                    myValue.Name = (CInt(myValue.Name) - 1).ToString()
                                End If
                            ElseIf myValue.Name.IndexOf("_") <> -1 Then
                                ' Names like "3_a_b" split on the underscore; only the first part
                                ' is lowered, and the rest is joined back with underscores, giving
                                ' "2_a_b". A first part that is not a number leaves the name
                                ' unchanged.
                                splitDicIndex = myValue.Name.Split("_")
                                If Integer.TryParse(splitDicIndex(0), 0) Then
                                    splitDicIndex(0) = (CInt(splitDicIndex(0)) - 1).ToString
                                    sb.Length = 0
                                    For i As Integer = 1 To splitDicIndex.GetUpperBound(0)
                                        sb.Append("_")
                                        sb.Append(splitDicIndex(i))
                                    Next

                                    myValue.Name = splitDicIndex(0) & sb.ToString()
                                End If
                            End If
                        End If
                    Case Microsoft.Win32.RegistryValueKind.Binary

                        ' Binary values whose leading number equals dicIndex belong to the
                        ' removed dictionary and are not written back. The other binary values
                        ' are renumbered only after the dictionary has been found.
                        If LeadingNumber(myValue.Name) = dicIndex Then
                            Continue For
                        Else
                            If dicFound Then
                                splitDicIndex = myValue.Name.Split("_")
                                If Integer.TryParse(splitDicIndex(0), 0) Then
                                    splitDicIndex(0) = (CInt(splitDicIndex(0)) - 1).ToString
                                    sb.Length = 0
                                    For i As Integer = 1 To splitDicIndex.GetUpperBound(0)
                                        sb.Append("_")
                                        sb.Append(splitDicIndex(i))
                                    Next
                                    myValue.Name = splitDicIndex(0) & sb.ToString()
                                End If
                            End If
                        End If
                End Select
                ' Values of other kinds, and string values read before the dictionary is found,
                ' are written with their name and data unchanged.
                regKey.SetValue(myValue.Name, myValue.Value, myValue.Type)
            Next

            TraceHelp.FinTrace(Me.GetType().ToString(), "SetNewDicRegistryValues")

        Catch ex As Exception
            Dim exApp As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction SetNewDicRegistryValues du point : " & Me.GetType.ToString(), ex)
            exApp.ErrorNumber = enuExceptionNumber.AU3x8310_SetNewDicRegistryValues_Error
            Trace.TraceError("Error : " & exApp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "SetNewDicRegistryValues")
            Throw exApp
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when each entry of Words equals a whole line of the file. A missing or
    ''' unreadable file gives False, not an exception.
    ''' </summary>
    Private Function HasWordsAdded(ByVal DicoFile As String, ByVal Words As String()) As Boolean
        Dim sr As IO.StreamReader = Nothing
        Dim strWord As String = String.Empty
        ' Holds one flag per word; an empty Words array gives an empty flag array.
        Dim arrWordAdded(Words.Length - 1) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString(), "HasWordsAdded")
        Try
            sr = New System.IO.StreamReader(DicoFile)
            strWord = sr.ReadLine()
            ' ReadLine returns Nothing at end of file, and VB compares Nothing equal to
            ' String.Empty, so reading stops at the end of the file or at the first blank line.
            Do While strWord <> String.Empty
                For i As Integer = 0 To Words.Length - 1
                    If strWord = Words(i) Then
                        arrWordAdded(i) = True
                        ' Only the first matching index is marked, so a word listed twice in Words
                        ' leaves its second flag False and the result False.
                        Exit For
                    End If
                Next
                strWord = sr.ReadLine()
            Loop
            sr.Close()
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasWordsAdded")
            ' TrueForAll is True for an empty array, so an empty Words returns True once the file
            ' opens.
            Return Array.TrueForAll(arrWordAdded, AddressOf WordValid)

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasWordsAdded")
            Return False
        Finally
            If sr IsNot Nothing Then sr.Dispose()
            sr = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Identity predicate, letting Array.TrueForAll check that every flag is True.
    ''' </summary>
    Private Function WordValid(ByVal Word As Boolean) As Boolean
        Return Word
    End Function
#End Region ' Private Methods


#End Region ' Methods


End Class
