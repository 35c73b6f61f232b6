Imports System.Text.RegularExpressions
Imports TelbeFen.Mediaplus.Components.Tools

Namespace Tools
  Public Class CleanRegistry
    Private Const ACCESS_FILE_MRU As String = "Software\Microsoft\Office\16.0\Access\File MRU"
    Private Const ACCESS_PLACE_MRU As String = "Software\Microsoft\Office\16.0\Access\Place MRU"
    Private Const USER_MRU As String = "Software\Microsoft\Office\16.0\Access\User MRU"
    Private Const FILE_MRU As String = "File MRU"
    Private Const PLACE_MRU As String = "Place MRU"

    Private workingKey As Keys
    Private systemVersion As OsVersion

    Public copyFile As Boolean = False
    Public existKey As Boolean = True

    Private Enum Keys
      USER_MRU_FILE
      USER_MRU_PLACE
    End Enum
    Private Enum OsVersion
      WIN_7
      WIN_8
    End Enum

    Sub New()
      ' systemVersion is set only for 6.1 and 6.2. Any other version leaves it at the enum
      ' default, WIN_7.
      If System.Environment.OSVersion.Version.Major = 6 Then
        If System.Environment.OSVersion.Version.Minor = 1 Then
          systemVersion = OsVersion.WIN_7
        End If

        If System.Environment.OSVersion.Version.Minor = 2 Then
          systemVersion = OsVersion.WIN_8
        End If
      End If
    End Sub

    ''' <summary>
    ''' Clean the registry of recents documents for an access file
    ''' </summary>
    ''' <param name="fileName">The file name to erase</param>
    Public Sub CleanRecentFiles(ByVal fileName As String)

      Dim targetKey As Microsoft.Win32.RegistryKey = Nothing

      TraceHelp.DebutTrace(Me.GetType.ToString, "CleanRecentFiles")

      Try
        ' SEARCH IN USER_MRU KEYS (win 8 / win 7 win xp, vista )

        ' Search in common key 
        ' multi account on win8 / win7
        workingKey = Keys.USER_MRU_FILE

        ' Opened writable because CleanProcess deletes and sets values on it.
        targetKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(ACCESS_FILE_MRU, True)
        ' The per-account location is used only when the direct key is missing.
        If targetKey Is Nothing Then

          ' Search in common key for windows editions without multi account info (ex XP or CURRENT_USER hive in a user profile)
          targetKey = GetSubKey(USER_MRU, FILE_MRU)

        End If

        ' existKey is cleared only when neither location exists, and it is never reset to True.
        If targetKey Is Nothing Then
          Me.existKey = False
        End If

        If targetKey IsNot Nothing Then
          ' The copyFile field is passed ByRef, so CleanProcess can set it to True.
          CleanProcess(targetKey, fileName, copyFile)
        End If

        targetKey = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "CleanRecentFiles")

      Catch ex As Exception
        Trace.TraceError("Error : " & ex.Message)
        TraceHelp.FinTrace(Me.GetType.ToString, "CleanRecentFiles")
      End Try

    End Sub

    ''' <summary>
    ''' Clean the registry of recents places for an access file
    ''' </summary>
    ''' <param name="folderName">The folder name to erase</param>
    Public Sub CleanRecentFolders(ByVal folderName As String)

      Dim targetKey As Microsoft.Win32.RegistryKey = Nothing

      TraceHelp.DebutTrace(Me.GetType.ToString, "CleanRecentFolders")

      Try

        ' Search in common key 
        ' multi account on win8 / win7
        workingKey = Keys.USER_MRU_PLACE

        targetKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(ACCESS_PLACE_MRU, True)

        If targetKey IsNot Nothing Then
          ' Unlike files, places are cleaned in both locations, not as a fallback. No copyFile is
          ' passed, so the empty-list result is discarded.
          CleanProcess(targetKey, folderName)
        End If

        targetKey = Nothing

        ' Search in common key for windows editions without multi account info (ex XP or CURRENT_USER hive in a user profile)
        targetKey = GetSubKey(USER_MRU, PLACE_MRU)

        If targetKey IsNot Nothing Then
          CleanProcess(targetKey, folderName)
        End If

        TraceHelp.FinTrace(Me.GetType.ToString, "CleanRecentFolders")

      Catch ex As Exception
        Trace.TraceError("Error : " & ex.Message)
        TraceHelp.FinTrace(Me.GetType.ToString, "CleanRecentFolders")
      End Try

    End Sub

    ''' <summary>
    '''  Searches in registry keys for items with a value with a partial name.
    '''  Clean the item if it is found.
    '''  Set the value of copyFile to true if the targetkey has no more values 
    '''  and if the item has been found
    ''' </summary>
    Private Sub CleanProcess(ByVal targetKey As Microsoft.Win32.RegistryKey, ByVal itemName As String, Optional ByRef copyFile As Boolean = False)

      Dim isItemFound As Boolean = False
      Dim currentValues As List(Of RegistryValue)

      TraceHelp.DebutTrace(Me.GetType.ToString, "CleanProcess")

      Try

        If targetKey IsNot Nothing Then

          currentValues = GetKeyValues(targetKey, itemName, isItemFound)

          ' When nothing matches, the key is left untouched.
          If isItemFound Then
            ' All "Item" values must be deleted before rewriting. The renumbered names reuse the
            ' low numbers, so without this the old highest entries would remain, e.g. removing one
            ' of three would leave a stale "Item 3".
            ClearKey(targetKey)
            ' GetValueNames gives no guaranteed numeric order. Sorting by the old number keeps the
            ' surviving entries in their original sequence.
            currentValues.Sort(AddressOf CompareItemNumber)
            RestoreKey(targetKey, currentValues)
          End If

          ' Set whenever no numbered entries remain, whether or not anything was removed. It is
          ' never set back to False here.
          If currentValues.Count = 0 Then
            copyFile = True
          End If

          ' CleanProcess owns and closes the key it is given, so callers must not use it
          ' afterwards.
          targetKey.Close()
        End If

        TraceHelp.FinTrace(Me.GetType.ToString, "CleanProcess")

      Catch ex As Exception
        Trace.TraceError("Error : " & ex.Message)
        TraceHelp.FinTrace(Me.GetType.ToString, "CleanProcess")
      End Try

    End Sub

    ''' <summary>
    ''' Retrieves the key from different possible sub-keys.
    ''' </summary>
    Private Function GetSubKey(ByVal parentKeyPath As String, ByVal targetKeyName As String) As Microsoft.Win32.RegistryKey

      Dim parentKey As Microsoft.Win32.RegistryKey = Nothing
      Dim workkey As Microsoft.Win32.RegistryKey = Nothing
      Dim targetKey As Microsoft.Win32.RegistryKey = Nothing

      TraceHelp.DebutTrace(Me.GetType.ToString, "GetSubKey")

      Try
        parentKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(parentKeyPath)

        If parentKey IsNot Nothing Then
          For Each regName As String In parentKey.GetSubKeyNames()

            ' Every account subkey is checked. If several contain the target key, the last one
            ' found is returned, and Nothing is returned when none does.
            If regName.StartsWith("AD_") OrElse regName.StartsWith("LiveId_") Then

              workkey = parentKey.OpenSubKey(regName)

              If workkey IsNot Nothing Then
                If targetKey IsNot Nothing Then
                  targetKey.Close()
                End If
                targetKey = workkey.OpenSubKey(targetKeyName, True)
                workkey.Close()
              End If

            End If
          Next
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "GetSubKey")
        Return targetKey
      Catch ex As Exception
        Trace.TraceError("Error : " & ex.Message)
        TraceHelp.FinTrace(Me.GetType.ToString, "GetSubKey")
        Return targetKey
      Finally
        If parentKey IsNot Nothing Then
          parentKey.Close()
        End If
      End Try

    End Function

    ''' <summary>
    ''' Populates a collection from the key values.
    ''' The collection excludes items to be removed and uses the corresponding flag
    ''' </summary>
    Private Function GetKeyValues(ByVal targetKey As Microsoft.Win32.RegistryKey, ByVal itemName As String, ByRef isItemFound As Boolean) As List(Of RegistryValue)

      Dim values As New List(Of RegistryValue)
      ' Splits a value name into its text prefix and trailing number, e.g. "Item 12" gives Name
      ' "Item " and Number 12. Values that don't match are neither examined nor collected.
      Dim rEx As New Regex("^(Item\D+)(\d+)$")
      Dim result As Match

      TraceHelp.DebutTrace(Me.GetType.ToString, "GetKeyValues")

      Try
        ' Viewing key's values (could also delete values with this loop)
        For Each valueName As String In targetKey.GetValueNames()

          result = rEx.Match(valueName)

          If result.Success Then

            ' Any value whose text contains itemName, ignoring case, counts as a match and is
            ' dropped, so a name that is a substring of another path also removes that path.
            If targetKey.GetValue(valueName).ToString.ToLower.Contains(itemName.ToLower) Then
              isItemFound = True
            Else
              values.Add(New RegistryValue(result.Groups(1).Value, Convert.ToInt32(result.Groups(2).Value), targetKey.GetValueKind(valueName), targetKey.GetValue(valueName)))
            End If
          End If

        Next

        TraceHelp.FinTrace(Me.GetType.ToString, "GetKeyValues")

        Return values

      Catch ex As Exception
        Trace.TraceError("Error : " & ex.Message)
        TraceHelp.FinTrace(Me.GetType.ToString, "GetKeyValues")
        Return values
      End Try

    End Function

    ''' <summary>
    ''' Delete all values in the key
    ''' </summary>
    Private Sub ClearKey(ByVal targetKey As Microsoft.Win32.RegistryKey)

      TraceHelp.DebutTrace(Me.GetType.ToString, "ClearKey")

      Try
        For Each valueName As String In targetKey.GetValueNames()

          If valueName.StartsWith("Item") Then
            targetKey.DeleteValue(valueName)
          End If

        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "ClearKey")
      Catch ex As Exception
        Trace.TraceError("Error : " & ex.Message)
        TraceHelp.FinTrace(Me.GetType.ToString, "ClearKey")
      End Try

    End Sub

    ''' <summary>
    ''' Set values from the collection to the key
    ''' </summary>
    Private Sub RestoreKey(ByVal targetKey As Microsoft.Win32.RegistryKey, ByVal oldValues As List(Of RegistryValue))

      Dim number As Integer = 0
      Dim numbers As New Dictionary(Of String, Integer)
      Dim value As RegistryValue

      TraceHelp.DebutTrace(Me.GetType.ToString, "RestoreKey")

      Try
        For i As Integer = 0 To oldValues.Count - 1

          value = oldValues(i)
          numbers.TryGetValue(value.Name, number)
          number += 1
          numbers(value.Name) = number

          ' Each entry gets its position among the sorted entries sharing its prefix as its number, e.g. kept Item 1 and
          ' Item 3 become Item 1 and Item 2.
          targetKey.SetValue(value.Name & number.ToString, value.Value)

        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "RestoreKey")
      Catch ex As Exception
        Trace.TraceError("Error : " & ex.Message)
        TraceHelp.FinTrace(Me.GetType.ToString, "RestoreKey")
      End Try

    End Sub

    ''' <summary>
    ''' Compare registry values based on the item number
    ''' </summary>
    Private Function CompareItemNumber(ByVal Item1 As RegistryValue, ByVal Item2 As RegistryValue) As Integer
      Return Item1.Number.CompareTo(Item2.Number)
    End Function

    ''' <summary>
    ''' Compare registry values based on the item name 
    ''' </summary>
    Private Function CompareItemName(ByVal Item1 As RegistryValue, ByVal Item2 As RegistryValue) As Integer
      Return Item1.Name.CompareTo(Item2.Name)
    End Function

    ''' <summary>
    ''' Define another registry value type to be able to sort the collection
    ''' </summary>
    Private Class RegistryValue

      Public Property Type() As Microsoft.Win32.RegistryValueKind
      Property Name() As String
      Property Value() As Object
      Property Number() As Integer
      ReadOnly Property FullName() As String
        Get
          Return Name & Number.ToString
        End Get
      End Property

      Sub New(ByVal name As String, ByVal num As Integer, ByVal type As Microsoft.Win32.RegistryValueKind, ByVal value As Object)
        Me.Name = name
        Me.Number = num
        Me.Type = type
        Me.Value = value
      End Sub

    End Class

  End Class
End Namespace
