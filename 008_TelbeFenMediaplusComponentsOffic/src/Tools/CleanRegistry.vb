Imports Microsoft.Win32
Imports System.Text.RegularExpressions

Namespace Tools
    ''' <summary>
    ''' Removes entries that mention a given file or folder from the Access 2013 (Office 15.0)
    ''' recent-items lists under HKEY_CURRENT_USER. The remaining entries are then renumbered from 1
    ''' in their former order. The public methods log errors instead of passing them to the caller.
    ''' </summary>
    Public Class CleanRegistry


#Region "Fields"
        'The registry keys of Access 2013
        Private Const ACCESS_FILE_MRU As String = "Software\Microsoft\Office\15.0\Access\File MRU"
        Private Const ACCESS_PLACE_MRU As String = "Software\Microsoft\Office\15.0\Access\Place MRU"
        ''' <summary>
        ''' Parent of the per-identity subkeys. GetSubKey looks for the File MRU or Place MRU list
        ''' beneath one of them.
        ''' </summary>
        Private Const USER_MRU As String = "Software\Microsoft\Office\15.0\Access\User MRU"
        Private Const FILE_MRU As String = "File MRU"
        Private Const PLACE_MRU As String = "Place MRU"
        Private workingKey As Keys
        Private systemVersion As OsVersion
#End Region


#Region "Constructor"
        ''' <summary>
        ''' Default constructor
        ''' </summary>
        Sub New()

            ' Major 6 with minor 1 maps to WIN_7 and minor 2 to WIN_8. On any other version the
            ' field keeps its default, WIN_7, the first enum member.
            If System.Environment.OSVersion.Version.Major = 6 Then

                If System.Environment.OSVersion.Version.Minor = 1 Then
                    systemVersion = OsVersion.WIN_7
                End If

                If System.Environment.OSVersion.Version.Minor = 2 Then
                    systemVersion = OsVersion.WIN_8
                End If

            End If

        End Sub
#End Region


#Region "Methods"
        ''' <summary>
        ''' CleanRecentFiles removes the specified file from recents files id registry
        ''' </summary>
        ''' <remarks>This function work combining two different parts. The first is used to manage the recent files of Windows until Vista.
        ''' The second part is for the Windows 7 and after. Both of the methods use the same utility functions to finally process
        ''' the registry keys.</remarks>
        ''' <param name="fileName">The name of the file to remove</param>
        Public Sub CleanRecentFiles(ByVal fileName As String)
            'This variable will store the found Key
            Dim currentKey As Microsoft.Win32.RegistryKey = Nothing

            TraceHelp.DebutTrace(Me.GetType.ToString(), "CleanRecentFiles")

            Try

                'First of all, we will process the registry branches used in the olders Windows versions.

                'Set the current working key. Needed for process in specific cases
                workingKey = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.CleanRegistry.Keys.USER_MRU_FILE

                'The Access 2013 parent key needs to be on the current user to open the subkey with write access
                currentKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(ACCESS_FILE_MRU, True)

                ' CleanProcess closes the key it is given, so the key is not used again after this
                ' call.
                If currentKey IsNot Nothing Then CleanProcess(currentKey, fileName)

                currentKey = Nothing

                'The Access 2013 parent key needs to be on the current user
                currentKey = GetSubKey(USER_MRU, FILE_MRU)


                ' GetSubKey returns Nothing when no identity holds a File MRU list. In that case
                ' this second pass is skipped.
                If currentKey IsNot Nothing Then CleanProcess(currentKey, fileName)

                TraceHelp.FinTrace(Me.GetType.ToString(), "CleanRecentFiles")

            Catch ex As Exception
                ' Only the message is logged. The error stops the remaining cleaning in this call
                ' and does not reach the caller.
                Trace.TraceError("Error : " & ex.Message)
                TraceHelp.FinTrace(Me.GetType.ToString(), "CleanRecentFiles")
            End Try

        End Sub

        ''' <summary>
        ''' CleanRecentFolders removes the specified directory name from recents paths
        ''' </summary>
        ''' <remarks>This function work combining two different parts. The first is used to manage the recent files of Windows until Vista.
        ''' The second part is for the Windows 7 and after. Both of the methods use the same utility functions to finally process
        ''' the registry keys.</remarks>
        ''' <param name="folderName">The name of the folder to remove</param>
        Public Sub CleanRecentFolders(ByVal folderName As String)
            'This variable will store the found Key
            Dim currentKey As Microsoft.Win32.RegistryKey = Nothing

            TraceHelp.DebutTrace(Me.GetType.ToString(), "CleanRecentFolders")

            Try

                'First of all, we will process the registry branches used in the olders Windows versions.

                'Set the current working key. Needed for process in specific cases
                workingKey = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.CleanRegistry.Keys.USER_MRU_PLACE

                'The Access 2013 parent key needs to be on the current user to open the subkey with write access
                currentKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(ACCESS_PLACE_MRU, True)

                ' Same flow as CleanRecentFiles, applied to the place list. Entries whose data
                ' contains the folder name are dropped.
                If currentKey IsNot Nothing Then CleanProcess(currentKey, folderName)

                currentKey = Nothing

                'The Access 2013 parent key needs to be on the current user
                currentKey = GetSubKey(USER_MRU, PLACE_MRU)


                If currentKey IsNot Nothing Then CleanProcess(currentKey, folderName)

                TraceHelp.FinTrace(Me.GetType.ToString(), "CleanRecentFolders")
            Catch ex As Exception
                Trace.TraceError("Error : " & ex.Message)
                TraceHelp.FinTrace(Me.GetType.ToString(), "CleanRecentFolders")
            End Try
        End Sub

        ''' <summary>
        ''' CleanRegistry combines the parent key and the item name to remove the registry key.
        ''' </summary>
        ''' <remarks>It browses the registry key finds the value names containing the item name string,
        ''' deletes them and updates the registry.
        ''' </remarks>
        ''' <param name="targetKey">The parent key containing the child keys to remove for a specific file.</param>
        ''' <param name="itemName">The Key suffix name to remove</param>
        Private Sub CleanProcess(ByVal targetKey As Microsoft.Win32.RegistryKey, ByVal itemName As String)

            'Will be used to track if the Item to remove has been found
            Dim isItemFound As Boolean = False

            TraceHelp.DebutTrace(Me.GetType.ToString(), "CleanProcess")
            Try

                ' When nothing matched, the key's values are left as they were, and the key is
                ' only closed.
                If targetKey IsNot Nothing Then
                    'Get the values of the key, regex formated
                    Dim values As List(Of RegistryValue) = GetKeyValues(targetKey, itemName, isItemFound)

                    'Update only if something has been found
                    If isItemFound Then
                        'Clear the Existing key
                        ClearKey(targetKey)

                        ' Survivors are sorted by their old number so the renumbering keeps their
                        ' relative order. For example, after Item 2 is removed, Item 1, Item 3 and
                        ' Item 4 become Item 1, Item 2 and Item 3.
                        values.Sort(New Comparison(Of RegistryValue)(AddressOf CompareItemNumber))

                        'Restore the original key content
                        RestoreKey(targetKey, values)
                    End If

                    'Close the key.
                    targetKey.Close()
                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), "CleanProcess")
            Catch ex As Exception
                Trace.TraceError("Error : " & ex.Message)
                TraceHelp.FinTrace(Me.GetType.ToString(), "CleanProcess")
            End Try

        End Sub

        ''' <summary>
        ''' GetSubKey return the searched target subkey for checking.
        ''' </summary>
        ''' <remarks>The target subkey needs to be found because each Office user key is unique and not deterministic.</remarks>
        ''' <param name="parentKeyPath">The path to the parent key.</param>
        ''' <param name="targetKeyName">The name of the searched target key.</param>
        ''' <returns>The target Microsoft.win32.RegistryKey with write access enabled.</returns>
        Private Function GetSubKey(ByVal parentKeyPath As String, ByVal targetKeyName As String) As Microsoft.Win32.RegistryKey
            'The parent key
            Dim parentKey As Microsoft.Win32.RegistryKey = Nothing
            'An intermediate key used to browse the real target
            Dim intermediateKey As Microsoft.Win32.RegistryKey = Nothing
            'The target key
            Dim returnKey As Microsoft.Win32.RegistryKey = Nothing

            TraceHelp.DebutTrace(Me.GetType.ToString(), "GetSubKey")

            Try

                Dim userSubKeys() As String
                Dim counter As Integer

                'Open the parent key of the destination key
                parentKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(parentKeyPath)

                ' The parent is opened read-only. Only the target list found below it is opened
                ' for writing.
                If parentKey IsNot Nothing Then

                    'Get the user subkeys names to operate on the right one
                    userSubKeys = parentKey.GetSubKeyNames()
                    'Process the user subkeys
                    For counter = 0 To userSubKeys.Length - 1

                        ' Only subkeys whose names start with AD_ or LiveId_ are searched. When
                        ' several match, each one overwrites returnKey, so the list under the last
                        ' one enumerated is returned.
                        If (userSubKeys(counter).StartsWith("AD_") OrElse userSubKeys(counter).StartsWith("LiveId_")) Then

                            'Open the intermediate key
                            intermediateKey = parentKey.OpenSubKey(userSubKeys(counter))

                            If intermediateKey IsNot Nothing Then
                                If returnKey IsNot Nothing Then
                                    returnKey.Close()
                                End If
                                'Open the target key
                                returnKey = intermediateKey.OpenSubKey(targetKeyName, True)
                                intermediateKey.Close()
                            End If

                        End If

                    Next
                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), "GetSubKey")
                ' Nothing when the parent, a matching identity or the target list is missing. Both
                ' callers test for this.
                Return returnKey

            Catch ex As Exception
                Trace.TraceError("Error : " & ex.Message)
                TraceHelp.FinTrace(Me.GetType.ToString(), "GetSubKey")
                Return returnKey
            Finally
                If parentKey IsNot Nothing Then
                    parentKey.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' GetKeyValues return the values of a Regex formated string
        ''' </summary>
        ''' <param name="targetKey">The parent key containing the child keys to remove for a specific file.</param>
        ''' <param name="itemName">The Key suffix name to remove</param>
        ''' <param name="isItemFound">Boolean returned value indicating if the Item to remove has been found</param>
        ''' <returns>All the values of the key which are not targeted by the itemName value as a List(Of RegistryValue).</returns>
        Private Function GetKeyValues(ByVal targetKey As Microsoft.Win32.RegistryKey, ByVal itemName As String, ByRef isItemFound As Boolean) As List(Of RegistryValue)

            'This list will store the formatted data.
            Dim returnValue As New List(Of RegistryValue)
            'This RegEx will break the key value names. For instance with "Item 1", it will store "Item " in a group and 1 in another one.
            Dim regex As Regex = New Regex("^(Item\D+)(\d+)$")
            'This variable will store the result of the regex.
            Dim matchResult As System.Text.RegularExpressions.Match

            TraceHelp.DebutTrace(Me.GetType.ToString(), "GetKeyValues")

            Try
                Dim keyValue As String
                Dim valueName As String

                'Process the key values
                For Each valueName In targetKey.GetValueNames()
                    'Check if value match regex
                    matchResult = regex.Match(valueName)

                    'Process if matchResult succeed
                    If matchResult.Success Then

                        ' Matching is a case-insensitive substring test. Any entry whose data
                        ' contains itemName anywhere is dropped, so a short name can remove
                        ' several entries.
                        keyValue = targetKey.GetValue(valueName).ToString()

                        'Check if current item data contains the targeted file name
                        If keyValue.ToLower().Contains(itemName.ToLower()) Then
                            'This item needs to be skipped
                            isItemFound = True
                        Else
                            'Store the value name, its absolute value and the value itself
                            returnValue.Add(New RegistryValue(matchResult.Groups(1).Value, Convert.ToInt32(matchResult.Groups(2).Value), targetKey.GetValueKind(valueName), targetKey.GetValue(valueName)))
                        End If

                    End If
                Next

                TraceHelp.FinTrace(Me.GetType.ToString(), "GetKeyValues")
                Return returnValue

            Catch ex As Exception
                ' After an exception part-way through, such as a number too large for Int32 in
                ' Convert.ToInt32, the values gathered so far are returned. isItemFound keeps
                ' whatever value it had reached by then.
                Trace.TraceError("Error : " & ex.Message)
                TraceHelp.FinTrace(Me.GetType.ToString(), "GetKeyValues")
                Return returnValue
            End Try

        End Function

        ''' <summary>
        ''' ClearKey removes the keys content in order to restore it correctly.
        ''' </summary>
        ''' <param name="targetKey">The targetKey to clear.</param>
        Private Sub ClearKey(ByVal targetKey As Microsoft.Win32.RegistryKey)

            Dim valueName As String

            TraceHelp.DebutTrace(Me.GetType.ToString(), "ClearKey")
            Try
                'Process the key values
                For Each valueName In targetKey.GetValueNames()
                    ' Every value whose name starts with "Item" is deleted, including any that the
                    ' regex in GetKeyValues did not capture. RestoreKey writes back only the
                    ' survivors that GetKeyValues collected. Values with other names stay in the
                    ' key.
                    If valueName.StartsWith("Item") Then
                        targetKey.DeleteValue(valueName)
                    End If
                Next
                TraceHelp.FinTrace(Me.GetType.ToString(), "ClearKey")
            Catch ex As Exception
                Trace.TraceError("Error : " & ex.Message)
                TraceHelp.FinTrace(Me.GetType.ToString(), "ClearKey")
            End Try

        End Sub

        ''' <summary>
        ''' RestoreKey is used to restore the key values in the right order.
        ''' </summary>
        ''' <remarks>This function is mandatory because it allows to recalculate the keys order otherwise the MRU
        ''' key would not follow the right order and will not work correctly.</remarks>
        ''' <param name="targetKey">The targetKey.</param>
        ''' <param name="oldValues">The oldValues used to update the key with the right order.</param>
        Private Sub RestoreKey(ByVal targetKey As Microsoft.Win32.RegistryKey, ByVal oldValues As List(Of RegistryValue))

            'Will store the item the target of the restoration
            Dim reValue As RegistryValue

            'The integer used to recalculate the keys order
            Dim sequence As Integer = 0
            Dim sequences As New Dictionary(Of String, Integer)
            TraceHelp.DebutTrace(Me.GetType.ToString(), "RestoreKey")
            Dim counter As Integer
            Try
                'Browse the value to re add to the key
                For counter = 0 To oldValues.Count - 1
                    ' Numbering restarts at 1 for each name prefix and follows list order. Sorted
                    ' survivors "Item 1" and "Item 3" are written back as "Item 1" and "Item 2".
                    ' SetValue is called without a kind, so the kind comes from the value's .NET
                    ' type. The Type held in RegistryValue is not passed.
                    reValue = oldValues(counter)
                    sequences.TryGetValue(reValue.Name, sequence)
                    sequence += 1
                    sequences(reValue.Name) = sequence

                    'New integer added to name the item
                    targetKey.SetValue(reValue.Name & sequence, reValue.Value)
                Next
                TraceHelp.FinTrace(Me.GetType.ToString(), "RestoreKey")
            Catch ex As Exception
                Trace.TraceError("Error : " & ex.Message)
                TraceHelp.FinTrace(Me.GetType.ToString(), "RestoreKey")
            End Try
        End Sub

        ''' <summary>
        ''' CompareItemNumber compares the ItemNuber of the objects RegistryValue
        ''' </summary>
        ''' <param name="Item1">In param 1</param>
        ''' <param name="Item2">In param 2</param>
        ''' <returns>A negative value if Item1 &lt; Item2, 0 if Item1 = Item2 and a positive value if Item1 &gt; Item2</returns>
        Private Function CompareItemNumber(ByVal Item1 As RegistryValue, ByVal Item2 As RegistryValue) As Integer
            ' Ascending by old item number. CleanProcess uses this order before renumbering.
            Return Item1.Number.CompareTo(Item2.Number)
        End Function

        ''' <summary>
        ''' CompareItemName compares the ItemName of the objects RegistryValue
        ''' </summary>
        ''' <param name="Item1">In param 1</param>
        ''' <param name="Item2">In param 2</param>
        ''' <returns>A negative value if Item1 &lt; Item2, 0 if Item1 = Item2 and a positive value if Item1 &gt; Item2</returns>
        Private Function CompareItemName(ByVal Item1 As RegistryValue, ByVal Item2 As RegistryValue) As Integer
            Return Item1.Name.CompareTo(Item2.Name)
        End Function

#End Region


#Region "CustomType"

        ''' <summary>
        ''' RegistryValue data structure is declared to store the registry key values
        ''' </summary>
        ''' <remarks>This custom structure is used on the "Clean" test case</remarks>
        Private Class RegistryValue
            ''' <summary>
            ''' This field stores the item type
            ''' </summary>
            ''' <remarks>This field is private and accessible
            ''' through the type getter and setter properties</remarks>
            Private _type As RegistryValueKind

            ''' <summary>
            ''' This field stores the item name
            ''' </summary>
            ''' <remarks>This field is private and accessible
            ''' through the name getter and setter properties</remarks>
            Private _name As String

            ''' <summary>
            ''' This field stores the item value
            ''' </summary>
            ''' <remarks>This field is private and accessible
            ''' through the value getter and setter properties</remarks>
            Private _value As Object

            ''' <summary>
            ''' This field stores the item number
            ''' </summary>
            ''' <remarks>This field is private and accessible
            ''' through the number getter and setter properties</remarks>
            Private _number As Integer

            ''' <summary>
            ''' This field stores the item full name
            ''' </summary>
            Private _fullName As String

            ''' <summary>
            ''' Default RegistryValue constructor.
            ''' </summary>
            ''' <param name="name">A string containing the itemName without the number.</param>
            ''' <param name="num">An intger containing the extracted number.</param>
            ''' <param name="type">The item Microsoft.Win32.RegistryValueKind</param>
            ''' <param name="value">the item value</param>
            Public Sub New(ByVal name As String, ByVal num As Integer, ByVal type As RegistryValueKind, ByVal value As Object)
                Me.Name = name
                Me.Number = num
                Me.Type = type
                Me.Value = value
            End Sub

#Region "Properties"

            ''' <summary>
            ''' Returns the Type value
            ''' </summary>
            Public Property Type As RegistryValueKind
                Get
                    Return Me._type
                End Get
                Set(ByVal value As RegistryValueKind)
                    Me._type = value
                End Set
            End Property

            ''' <summary>
            ''' Returns the Name value
            ''' </summary>
            Public Property Name As String
                Get
                    Return Me._name
                End Get
                Set(ByVal value As String)
                    Me._name = value
                End Set
            End Property

            ''' <summary>
            ''' Returns the Value value
            ''' </summary>
            Public Property Value As Object
                Get
                    Return Me._value
                End Get
                Set(ByVal value As Object)
                    Me._value = value
                End Set
            End Property

            ''' <summary>
            ''' Returns the Number value
            ''' </summary>
            Public Property Number As Integer
                Get
                    Return Me._number
                End Get
                Set(ByVal value As Integer)
                    Me._number = value
                End Set
            End Property

            ''' <summary>
            ''' Returns the FullName value
            ''' </summary>
            Public ReadOnly Property FullName As String
                Get
                    ' Prefix plus number: "Item " and 3 give "Item 3".
                    Return Me.Name & Me.Number
                End Get
            End Property

#End Region

        End Class

#End Region

#Region "enums"


        ''' <summary>
        ''' Identifies which list is being cleaned: the file list or the place (folder) list.
        ''' </summary>
        Private Enum Keys
            USER_MRU_FILE
            USER_MRU_PLACE
        End Enum

        Private Enum OsVersion
            WIN_7
            WIN_8
        End Enum

#End Region

    End Class
End Namespace
