Imports Microsoft.Win32
Imports System.Threading
Imports System.Text.RegularExpressions

Namespace Tools
''' <summary>
''' Removes entries from Word's recent-item lists under HKEY_CURRENT_USER. It reads every Item
''' value, deletes them all, then rewrites the remaining ones renumbered from 1.
''' </summary>
Public Class Registry

#Region "Members"

    ' The key path for the recent documents list in Word 11-15
    Private Const WORD_FILE_MRU As String = "Software\Microsoft\Office\16.0\Word\File MRU"
    Private Const WORD_PLACE_MRU As String = "Software\Microsoft\Office\16.0\Word\Place MRU"

    ' The key path for the recent documents list in Word 8-10
    Private Const USER_MRU As String = "Software\Microsoft\Office\16.0\Word\User MRU"
    Private Const RECENT_TEMPLATES As String = "Software\Microsoft\Office\16.0\Word\Recent Templates"
    Private Const USER_LOCATIONS As String = "Software\Microsoft\Office\16.0\Word\Reading Locations"

    ' The Sub Key value for the recent documents list in Word 8-10
    Private Const FILE_MRU As String = "File MRU"
    Private Const PLACE_MRU As String = "Place MRU"

    ''' <summary>
    ''' The key types (version dependent)
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum Keys
        ''' <summary>
        ''' Only RECENT_TEMPLATES_MRU_FILE changes behaviour: RestoreKey gives pairs of values a
        ''' shared number. The other two number the values of each prefix on their own.
        ''' </summary>
        RECENT_TEMPLATES_MRU_FILE   'Word 7
        USER_MRU_FILE               'Word 8-10
        USER_MRU_PLACE              'Word 11-15
    End Enum

    Private Enum OsVersion
        WIN_7
        WIN_8
    End Enum

    ''' <summary>
    ''' The registry value class
    ''' </summary>
    ''' <remarks></remarks>
    Private Class RegistryValue

        Private _type As RegistryValueKind
        Private _name As String
        Private _value As Object
        Private _number As Integer
        Private _fullName As String

        Sub New(ByVal name As String, ByVal num As Integer, ByVal type As RegistryValueKind, ByVal value As Object)
            Me.Name = name
            Me.Number = num
            Me.Type = type
            Me.Value = value
        End Sub

        Public Property Type() As RegistryValueKind
            Get
                Return _type
            End Get
            Set(ByVal value As RegistryValueKind)
                _type = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Public Property Value() As Object
            Get
                Return _value
            End Get
            Set(ByVal value As Object)
                _value = value
            End Set
        End Property

        Public Property Number() As Integer
            Get
                Return _number
            End Get
            Set(ByVal value As Integer)
                _number = value
            End Set
        End Property

        ''' <summary>
        ''' Rebuilds the original value name. For example, Name "Item " with Number 3 gives "Item
        ''' 3".
        ''' </summary>
        Public ReadOnly Property FullName() As String
            Get
                Return Name & Number
            End Get
        End Property

    End Class

    ' Class level variables
    Private workingKey As Keys
    ''' <summary>
    ''' Left at its default, WIN_7, when the OS is not 6.1 or 6.2, so any other version takes the
    ''' WIN_7 branch in CleanRecentTemplates.
    ''' </summary>
    Private systemVersion As OsVersion

#End Region

#Region "Methods"

    Public Sub New()
        ' Major 6 with Minor 1 selects WIN_7, and Minor 2 selects WIN_8. Any other version leaves
        ' the field unchanged.
        If Environment.OSVersion.Version.Major = 6 Then
            If Environment.OSVersion.Version.Minor = 1 Then
                systemVersion = OsVersion.WIN_7
            End If
            If Environment.OSVersion.Version.Minor = 2 Then
                systemVersion = OsVersion.WIN_8
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cleaning of the recent fichiers 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CleanRecentFiles(ByVal fileName As String)

        ' Define and initialize the keys variable
        Dim CurrentUserKey As Microsoft.Win32.RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "CleanRecentFiles")
        Try
            ' Set the flag to Word 8-10 instruction set
            workingKey = Keys.USER_MRU_FILE

            ' Open the MRU key needing cleaned
            CurrentUserKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(WORD_FILE_MRU, True)

            ' Make sure we have a value to work with
            If CurrentUserKey IsNot Nothing Then
                ' CleanProcess closes the key it is given, so the variable is only cleared
                ' afterwards, not closed again.
                CleanProcess(CurrentUserKey, fileName)
            End If

            ' Reset to nothing
            CurrentUserKey = Nothing

            ' Get the key and value
            CurrentUserKey = GetSubKey(USER_MRU, FILE_MRU, True)

            ' Make sure we have a value to work with
            If CurrentUserKey IsNot Nothing Then
                CleanProcess(CurrentUserKey, fileName)
            End If

            ' Reset to nothing
            CurrentUserKey = Nothing

            ' Get the key and value
            CurrentUserKey = GetSubKey(USER_MRU, FILE_MRU, False)

            ' Make sure we have a value to work with
            If CurrentUserKey IsNot Nothing Then
                CleanProcess(CurrentUserKey, fileName)
            End If

            deleteReadingLocations(USER_LOCATIONS, fileName)
            TraceHelp.FinTrace(Me.GetType().ToString(), "CleanRecentFiles")

        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString(), "CleanRecentFiles")
        End Try

    End Sub

    ''' <summary>
    ''' Cleaning of the recent folders 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CleanRecentFolders(ByVal folderName As String)

        ' Define and initialize the keys variable
        Dim CurrentUserKey As Microsoft.Win32.RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "CleanRecentFolders")
        Try
            ' Set the flag to Word 11-15 instruction set
            workingKey = Keys.USER_MRU_PLACE

            ' Open the MRU key needing cleaned
            CurrentUserKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(WORD_PLACE_MRU, True)

            ' Make sure we have a value to work with
            If CurrentUserKey IsNot Nothing Then
                CleanProcess(CurrentUserKey, folderName)
            End If

            ' Reset to nothing
            CurrentUserKey = Nothing

            ' Get the key and value
            CurrentUserKey = GetSubKey(USER_MRU, PLACE_MRU, True)

            ' Make sure we have a value to work with
            If CurrentUserKey IsNot Nothing Then
                CleanProcess(CurrentUserKey, folderName)
            End If

            ' Reset to nothing
            CurrentUserKey = Nothing

            ' Get the key and value
            CurrentUserKey = GetSubKey(USER_MRU, PLACE_MRU, False)

            ' Make sure we have a value to work with
            If CurrentUserKey IsNot Nothing Then
                CleanProcess(CurrentUserKey, folderName)
            End If

            TraceHelp.FinTrace(Me.GetType().ToString(), "CleanRecentFolders")

        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString(), "CleanRecentFolders")
        End Try

    End Sub

    ''' <summary>
    ''' Cleaning of the recent templates 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CleanRecentTemplates(ByVal templateName As String)

        ' Define and initialize the keys variable
        Dim CurrentUserKey As Microsoft.Win32.RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "CleanRecentTemplates")
        Try
            ' Set the flag to Word 7 instruction set
            workingKey = Keys.RECENT_TEMPLATES_MRU_FILE

            ' On WIN_7 the template list is read directly from Recent Templates. On WIN_8 it is
            ' read from the File MRU under the AD_ and LiveId_ user subkeys instead.
            If systemVersion = OsVersion.WIN_7 Then
                ' Get the key and value
                CurrentUserKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RECENT_TEMPLATES, True)

                ' Make sure we have a value to work with
                If CurrentUserKey IsNot Nothing Then
                    CleanProcess(CurrentUserKey, templateName)
                End If
            End If

            If systemVersion = OsVersion.WIN_8 Then
                ' Get the key and value
                CurrentUserKey = GetSubKey(RECENT_TEMPLATES, FILE_MRU, True)

                ' Make sure we have a value to work with
                If CurrentUserKey IsNot Nothing Then
                    CleanProcess(CurrentUserKey, templateName)
                End If

                ' Reset to nothing
                CurrentUserKey = Nothing

                ' Get the key and value
                CurrentUserKey = GetSubKey(RECENT_TEMPLATES, FILE_MRU, False)

                ' Make sure we have a value to work with
                If CurrentUserKey IsNot Nothing Then
                    CleanProcess(CurrentUserKey, templateName)
                End If
            End If


            TraceHelp.FinTrace(Me.GetType().ToString(), "CleanRecentTemplates")
        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString(), "CleanRecentTemplates")
        End Try

    End Sub

    ''' <summary>
    ''' Clear the lists keys of registry. 
    ''' </summary>
    ''' <param name="targetKey">The path for the key need cleaned</param>
    ''' <remarks></remarks>
    Private Sub CleanProcess(ByVal targetKey As RegistryKey, ByVal itemName As String)

        Dim isItemFound As Boolean = False

        ' A list of registry values in the MRU key
        Dim oldKeyValues As List(Of RegistryValue)


        TraceHelp.DebutTrace(Me.GetType().ToString(), "CleanProcess")

        Try
            If targetKey IsNot Nothing Then

                ' Populate the list with values from the key
                oldKeyValues = GetKeyValues(targetKey, itemName, isItemFound)

                If isItemFound Then
                    ' Clear the values from the MRU key
                    ClearKey(targetKey)

                    'sort the list
                    oldKeyValues.Sort(AddressOf CompareItemNumber)

                    ' Rebuild the MRU key from the list of values
                    RestoreKey(targetKey, oldKeyValues)
                End If

                ' Release the registry
                targetKey.Close()

            End If
            TraceHelp.FinTrace(Me.GetType().ToString(), "CleanProcess")
        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString(), "CleanProcess")
        End Try

    End Sub

    ''' <summary>
    ''' Find the user ID sub key
    ''' </summary>
    ''' <returns>The user ID sub key</returns>
    ''' <remarks></remarks>
    Private Function GetSubKey(ByVal parentKeyPath As String, ByVal targetKeyName As String, ByVal isDomain As Boolean) As RegistryKey

        ' The registry sub key for the user
        Dim CurrentUserKey As RegistryKey = Nothing
        Dim ActiveDirectoryKey As RegistryKey = Nothing
        Dim sk As RegistryKey = Nothing

        ' A list of user ID sub keys
        Dim keyNameArray() As String

        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetSubKey")

        Try
            ' Open the parent registry key
            CurrentUserKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(parentKeyPath)

            ' Make sure the registry key exists
            If CurrentUserKey IsNot Nothing Then

                ' Find the specific sub key(s) for the user
                keyNameArray = CurrentUserKey.GetSubKeyNames()

                ' Loop through all of the sub keys and find the AD ID
                For i As Integer = 0 To CInt(keyNameArray.Length) - 1
                    If (isDomain And keyNameArray(i).StartsWith("AD_")) Or (Not isDomain And keyNameArray(i).StartsWith("LiveId_")) Then

                        ActiveDirectoryKey = CurrentUserKey.OpenSubKey(keyNameArray(i))

                        If ActiveDirectoryKey IsNot Nothing Then
                            If sk IsNot Nothing Then sk.Close()
                            sk = ActiveDirectoryKey.OpenSubKey(targetKeyName, True)
                            ActiveDirectoryKey.Close()
                        End If

                    End If
                Next

                CurrentUserKey.Close()

            End If
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetSubKey")
            Return sk
        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetSubKey")
            Return sk
        End Try

    End Function

    ''' <summary>
    ''' Clear Reading Locations of user
    '''  by removing all of its Subkeys
    ''' </summary>
    ''' <param name="parentKeyPath">The path of reading location</param>
    ''' <remarks></remarks>
    Private Sub deleteReadingLocations(ByVal parentKeyPath As String, ByVal fileName As String)

        ' The registry sub key for the user
        Dim UserKey As RegistryKey = Nothing
        Dim CurrentKey As RegistryKey = Nothing

        ' A list of user ID sub keys
        Dim keyNameArray() As String

        TraceHelp.DebutTrace(Me.GetType().ToString(), "deleteReadingLocations")

        Try
            ' Open the parent registry key
            UserKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(parentKeyPath, True)

            ' Make sure the registry key exists
            If UserKey IsNot Nothing Then

                ' Find all the Subkeys
                keyNameArray = UserKey.GetSubKeyNames()

                ' Loop through all the Subkeys and find the filename
                For i As Integer = 0 To CInt(keyNameArray.Length) - 1
                    CurrentKey = UserKey.OpenSubKey(keyNameArray(i))
                    If CurrentKey IsNot Nothing Then
                        If CurrentKey.GetValue("File Path") IsNot Nothing Then
                            If CurrentKey.GetValue("File Path").ToString().ToLower().Contains(fileName.ToLower()) Then
                                ' Remove Subkey
                                Dim s As String = CurrentKey.Name.ToLower().Replace(UserKey.Name.ToLower() + "\", "")
                                ' The child key is closed before its deletion is requested.
                                CurrentKey.Close()
                                ' make a puse to avoid the register block
                                Thread.Sleep(500)
                                UserKey.DeleteSubKey(s)
                            End If
                        End If
                        CurrentKey.Close()
                    End If
                Next
                ' close
                UserKey.Close()
            End If
            TraceHelp.FinTrace(Me.GetType().ToString(), "deleteReadingLocations")
        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString(), "deleteReadingLocations")
        End Try

    End Sub

    ''' <summary>
    ''' Set the Maximum display of Recent Files 
    ''' </summary>
    ''' <param name="setValue">The new value.</param>
    ''' <remarks></remarks>
    Private Const DEFAULT_MAX_RECENT_FILES As Integer = 25
    ''' <summary>
    ''' A setValue of -1 means read. Reading returns "Max Display", or 25 when that value is absent.
    ''' Any other value, including other negatives, is written as a DWORD, and the function then
    ''' returns 0. The key is created if missing, even on a read. Errors are logged and also give 0.
    ''' </summary>
    Public Function maxDisplayRecentFiles(Optional ByVal setValue As Integer = -1) As Integer

        ' Define and initialize the keys variable
        Dim recentFileKey As Microsoft.Win32.RegistryKey = Nothing


        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetSubKey")
        Try
            ' Open the MRU key needing cleaned
            recentFileKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(WORD_FILE_MRU, True)

            'if not exist create
            If recentFileKey Is Nothing Then
                recentFileKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(WORD_FILE_MRU, RegistryKeyPermissionCheck.ReadWriteSubTree)
                ' make a puse to avoid the register block
                Thread.Sleep(500)
            End If

            ' Make sure we have a value to work with
            If recentFileKey IsNot Nothing Then
                If setValue = -1 Then
                    ' Get
                    If recentFileKey.GetValue("Max Display") IsNot Nothing Then
                        maxDisplayRecentFiles = CInt(recentFileKey.GetValue("Max Display").ToString())
                    Else
                        maxDisplayRecentFiles = DEFAULT_MAX_RECENT_FILES
                    End If
                    recentFileKey.Close()
                    Return maxDisplayRecentFiles
                Else
                    ' Set
                    recentFileKey.SetValue("Max Display", setValue, RegistryValueKind.DWord)
                    recentFileKey.Close()
                End If
            End If
            TraceHelp.FinTrace(Me.GetType().ToString(), "maxDisplayRecentFiles")
        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString(), "maxDisplayRecentFiles")
        End Try

    End Function

    ''' <summary>
    ''' Generate a list of the other values in the MRU list key
    ''' </summary>
    ''' <param name="targetKey">The registry key users want to clean</param>
    ''' <param name="itemName">The file(s)/folder(s) users want to clean</param>
    ''' <param name="isItemFound">Found or not?</param>
    ''' <returns>A list of other values</returns>
    ''' <remarks></remarks>
    Private Function GetKeyValues(ByVal targetKey As RegistryKey, ByVal itemName As String, ByRef isItemFound As Boolean) As List(Of RegistryValue)

        ' A list of values in the MRU key
        Dim keyList As New List(Of RegistryValue)
        Dim keyMatch As Match

        ' A regular expression to find the key value names
        Dim key As Regex = New Regex("^(Item\D+)(\d+)$")


        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetKeyValues")

        Try

            For Each value As String In targetKey.GetValueNames()
                keyMatch = key.Match(value)

                ' If the key matches the pattern, save its information
                If keyMatch.Success Then
                    'compare Item

                    If (targetKey.GetValue(value).ToString().ToLower().Contains(itemName.ToLower())) Then
                        isItemFound = True
                    Else
                        'create the instance
                        keyList.Add(New RegistryValue(keyMatch.Groups(1).Value, Convert.ToInt32(keyMatch.Groups(2).Value), targetKey.GetValueKind(value), targetKey.GetValue(value)))

                    End If

                End If
            Next
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetKeyValues")

            Return keyList

        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetKeyValues")
            Return keyList
        End Try

    End Function

    ''' <summary>
    ''' Take a registry key and delete all of its values.
    ''' </summary>
    ''' <param name="targetKey">The key needing cleaned</param>
    ''' <remarks></remarks>
    Private Sub ClearKey(ByVal targetKey As RegistryKey)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "ClearKey")

        Try
            ' Loop through all values in the key
            For Each value As String In targetKey.GetValueNames()
                If value.StartsWith("Item") Then
                    ' Clear out the items
                    targetKey.DeleteValue(value)
                End If
            Next
            TraceHelp.FinTrace(Me.GetType().ToString(), "ClearKey")
        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString(), "ClearKey")
        End Try

    End Sub

    ''' <summary>
    ''' Take a registry key and create a new list of values.
    ''' </summary>
    ''' <param name="targetKey">The key needing repaired</param>
    ''' <param name="oldValues">The old list of values</param>
    ''' <remarks></remarks>
    Private Sub RestoreKey(ByVal targetKey As RegistryKey, ByVal oldValues As List(Of RegistryValue))

        Dim number As Integer = 0
        Dim numbers As New Dictionary(Of String, Integer)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "RestoreKey")

        Try

            With oldValues
                ' Loop through the number of values
                For v = 0 To .Count - 1
                    ' If we are working with the recent templates it's one value for the key
                    If workingKey = Keys.RECENT_TEMPLATES_MRU_FILE Then
                        ' Each pass through the loop adds two items to the MRU list
                        ' Increment every other loop
                        If (v Mod 2 = 0) Then number += 1
                    Else
                        ' Each prefix (Item, Item Metadata) has its own count
                        numbers.TryGetValue(.Item(v).Name, number)
                        number += 1
                        numbers(.Item(v).Name) = number
                    End If

                    ' Take a key value and fill in our new MRU list
                    With .Item(v)
                        ' The name is built from the new number rather than FullName, which is
                        ' what renumbers the entries.
                        targetKey.SetValue(.Name & number, .Value)
                    End With

                Next
            End With
            TraceHelp.FinTrace(Me.GetType().ToString(), "RestoreKey")
        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString(), "RestoreKey")
        End Try

    End Sub

    ''' <summary>
    ''' Comparison function for sort list of items by his greater value
    ''' </summary>
    ''' <param name="Item1">The first itemValue to compare</param>
    ''' <param name="Item2">The second itemValue to compare</param>
    ''' <returns>0 if Item1 is equal to Item 2, greater than 0
    '''  if Item1 is less than Item 2, less than 0 if Item1 is 
    ''' greater than Item2</returns>
    ''' <remarks></remarks>
    Private Function CompareItemNumber(ByVal Item1 As RegistryValue, ByVal Item2 As RegistryValue) As Integer
        Return Item1.Number.CompareTo(Item2.Number)
    End Function

    ''' <summary>
    ''' Comparaison function for sort list of items by his name
    ''' </summary>
    ''' <param name="Item1">The first itemValue to compare</param>
    ''' <param name="Item2">The second itemValue to compare</param>
    ''' <returns>0 if Item1 is equal to Item 2, greater than 0
    ''' if Item1 is less than Item 2, less than 0 if Item1 is 
    ''' greater than Item2</returns>
    ''' <remarks></remarks>
    Private Function CompareItemName(ByVal Item1 As RegistryValue, ByVal Item2 As RegistryValue) As Integer
        Return Item1.Name.CompareTo(Item2.Name)
    End Function

#End Region
End Class
End Namespace
