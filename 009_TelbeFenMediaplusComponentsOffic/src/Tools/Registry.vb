Imports Microsoft.Win32
Imports System.Text.RegularExpressions
Namespace Tools
''' <summary>
''' Provides methods to clean Microsoft Office History registry values
''' </summary>
Public Class Registry

    ''' <summary>
    ''' These are paths under the current user hive for Office 15.0. The last two names are subkeys
    ''' looked up under per-account keys.
    ''' </summary>
    Private Const WORD_FILE_MRU As String = "Software\Microsoft\Office\15.0\Word\File MRU"
    Private Const WORD_PLACE_MRU As String = "Software\Microsoft\Office\15.0\Word\Place MRU"
    Private Const USER_MRU As String = "Software\Microsoft\Office\15.0\Word\User MRU"
    Private Const RECENT_TEMPLATES As String = "Software\Microsoft\Office\15.0\Word\Recent Templates"
    Private Const FILE_MRU As String = "File MRU"
    Private Const PLACE_MRU As String = "Place MRU"

    ''' <summary>
    ''' Each public Clean method sets this before calling CleanProcess, because RestoreKey numbers
    ''' template values differently.
    ''' </summary>
    Private workingKey As Keys
    Private systemVersion As OsVersion

    ' Windows OS version
    Private Enum OsVersion
        WIN_7
        WIN_8
    End Enum

    ' Registry keys to handle
    Private Enum Keys
        RECENT_TEMPLATES_MRU_FILE = 0
        USER_MRU_FILE = 1
        USER_MRU_PLACE = 2
    End Enum


    ''' <summary>
    ''' This holds one registry value split into prefix and number. FullName joins them back, so
    ''' "Item " and 3 give "Item 3".
    ''' </summary>
    Private Class RegistryValue

        Private _type As RegistryValueKind
        Private _name As String
        Private _value As Object
        Private _number As Integer
        Private _fullName As String

        Public Sub New(ByVal name As String, ByVal num As Integer, ByVal type As RegistryValueKind, ByVal value As Object)
            Me.Name = name
            Me.Number = num
            Me.Type = type
            Me.Value = value
        End Sub

        Public Property Type() As RegistryValueKind
            Get
                Return _type
            End Get
            Set(value As RegistryValueKind)
                _type = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        Public Property Value() As Object
            Get
                Return _value
            End Get
            Set(value As Object)
                _value = value
            End Set
        End Property

        Public Property Number() As Integer
            Get
                Return _number
            End Get
            Set(value As Integer)
                _number = value
            End Set
        End Property

        Public ReadOnly Property FullName() As String
            Get
                Return Name & Number
            End Get
        End Property

    End Class


    Public Sub New()

        ' Version 6.1 maps to WIN_7 and 6.2 to WIN_8. Any other version leaves the field at its
        ' default, WIN_7.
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
    ''' Removes recent files entries containing specified string
    ''' </summary>
    ''' <param name="fileName">String to search in registry in order to remove entries</param>
    Public Sub CleanRecentFiles(ByVal fileName As String)

        Dim RegKey As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "CleanRecentFiles")

        ' Exceptions never leave this method; they are only written to the trace.
        Try

            workingKey = Keys.USER_MRU_FILE

            ' Both the File MRU key itself and its copy under an AD_ or LiveId_ subkey are
            ' cleaned. Either one may be absent.
            RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(WORD_FILE_MRU, True)

            If RegKey IsNot Nothing Then

                CleanProcess(RegKey, fileName)

            End If

            RegKey = Nothing

            RegKey = GetSubKey(USER_MRU, FILE_MRU)

            If RegKey IsNot Nothing Then

                CleanProcess(RegKey, fileName)

            End If

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "CleanRecentFiles")

        Catch ex As Exception

            Trace.TraceError("Error : " & ex.Message)

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "CleanRecentFiles")

        End Try

    End Sub


    ''' <summary>
    ''' Removes recent folders entries containing specified string
    ''' </summary>
    ''' <param name="folderName">String to search in registry in order to remove entries</param>
    Public Sub CleanRecentFolders(ByVal folderName As String)

        Dim RegKey As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "CleanRecentFolders")

        Try

            workingKey = Keys.USER_MRU_PLACE


            RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(WORD_PLACE_MRU, True)

            If RegKey IsNot Nothing Then

                CleanProcess(RegKey, folderName)

            End If

            RegKey = Nothing

            RegKey = GetSubKey(USER_MRU, PLACE_MRU)

            If RegKey IsNot Nothing Then

                CleanProcess(RegKey, folderName)

            End If

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "CleanRecentFolders")

        Catch ex As Exception

            Trace.TraceError("Error : " & ex.Message)

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "CleanRecentFolders")

        End Try

    End Sub


    ''' <summary>
    ''' Removes recent templates entries containing specified string
    ''' </summary>
    ''' <param name="templateName">String to search in registry in order to remove entries</param>
    Public Sub CleanRecentTemplates(ByVal templateName As String)

        Dim RegKey As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "CleanRecentTemplates")

        Try

            workingKey = Keys.RECENT_TEMPLATES_MRU_FILE

            ' On WIN_7 the template values are read from the key itself; on WIN_8 they come from
            ' the File MRU subkey under an AD_ or LiveId_ key.
            If systemVersion = OsVersion.WIN_7 Then
                RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RECENT_TEMPLATES, True)
            End If

            If systemVersion = OsVersion.WIN_8 Then
                RegKey = GetSubKey(RECENT_TEMPLATES, FILE_MRU)
            End If


            If RegKey IsNot Nothing Then

                CleanProcess(RegKey, templateName)

            End If

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "CleanRecentTemplates")

        Catch ex As Exception

            Trace.TraceError("Error : " & ex.Message)

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "CleanRecentTemplates")

        End Try

    End Sub

    ''' <summary>
    ''' Tries to remove targeted registry entries
    ''' </summary>
    ''' <param name="targetKey">Registry key to explore</param>
    ''' <param name="itemName">String to search in registry in order to remove entries</param>
    Private Sub CleanProcess(ByVal targetKey As RegistryKey, ByVal itemName As String)

        Dim oldValues As List(Of RegistryValue)
        Dim removeItem As Boolean = False

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "CleanProcess")

        Try

            If targetKey IsNot Nothing Then

                oldValues = GetKeyValues(targetKey, itemName, removeItem)

                ' The key is rewritten only when a matching entry was found; otherwise it is left
                ' as is.
                If removeItem Then

                    ' All Item values are deleted, and the kept ones are then written back in
                    ' their original order, renumbered from 1 without gaps.
                    ClearKey(targetKey)

                    oldValues.Sort(AddressOf CompareItemNumber)
                    RestoreKey(targetKey, oldValues)

                End If

                targetKey.Close()

            End If

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "CleanProcess")

        Catch ex As Exception

            Trace.TraceError("Error : " & ex.Message)

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "CleanProcess")

        End Try

    End Sub


    ''' <summary>
    ''' The parent is opened read-only and the target writable. Every subkey starting with AD_ or
    ''' LiveId_ is checked, and the result comes from the last one, so it is Nothing if that subkey
    ''' lacks the target. Nothing is also returned when no subkey qualifies or an error occurs.
    ''' </summary>
    Private Function GetSubKey(ByVal parentKeyPath As String, ByVal targetKeyName As String) As RegistryKey

        Dim parentKey As RegistryKey = Nothing
        Dim adSubkey As RegistryKey = Nothing
        Dim targetKey As RegistryKey = Nothing
        Dim subKeyNames As String()
        Dim i As Integer

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "GetSubKey")

        Try

            parentKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(parentKeyPath)

            If parentKey IsNot Nothing Then

                subKeyNames = parentKey.GetSubKeyNames()

                For i = 0 To subKeyNames.Length - 1

                    If subKeyNames(i).StartsWith("AD_") OrElse subKeyNames(i).StartsWith("LiveId_") Then

                        adSubkey = parentKey.OpenSubKey(subKeyNames(i))

                        If adSubkey IsNot Nothing Then

                            If targetKey IsNot Nothing Then targetKey.Close()
                            targetKey = adSubkey.OpenSubKey(targetKeyName, True)
                            adSubkey.Close()

                        End If

                    End If

                Next

            End If

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "GetSubKey")

            Return targetKey

        Catch ex As Exception

            Trace.TraceError("Error : " & ex.Message)

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "GetSubKey")

            Return targetKey

        Finally

            If parentKey IsNot Nothing Then parentKey.Close()

        End Try


    End Function

    Private Function GetKeyValues(ByVal targetKey As RegistryKey, ByVal itemName As String, ByRef isItemFound As Boolean) As List(Of RegistryValue)

        ' extract registrykey value & it's number
        Dim match As Match
        ' The name is split into a non-digit prefix and a trailing number: "Item 7" gives "Item "
        ' and 7. Names without that shape, such as "Item7", are ignored.
        Dim regex As Regex = New Regex("^(Item\D+)(\d+)$")
        Dim result As New List(Of RegistryValue)

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "GetKeyValues")

        Try

            Dim value As String
            Dim name As String

            For Each name In targetKey.GetValueNames()

                match = regex.Match(name)

                If match.Success Then

                    value = targetKey.GetValue(name).ToString()

                    ' This is a case-insensitive substring test. Matching values are dropped and
                    ' flagged; the rest keep their original number. An empty itemName matches
                    ' every value.
                    If value.ToLower().Contains(itemName.ToLower()) Then
                        isItemFound = True
                    Else
                        result.Add(New RegistryValue(match.Groups(1).Value, Convert.ToInt32(match.Groups(2).Value), targetKey.GetValueKind(name), targetKey.GetValue(name)))
                    End If

                End If

            Next

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "GetKeyValues")

            Return result

        Catch ex As Exception

            ' On error, the values collected so far are returned.
            Trace.TraceError("Error : " & ex.Message)

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "GetKeyValues")

            Return result

        End Try

    End Function

    Private Sub ClearKey(ByVal targetKey As RegistryKey)

        Dim name As String

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "ClearKey")

        Try

            For Each name In targetKey.GetValueNames()

                ' Every value whose name starts with Item is removed, including names the
                ' GetKeyValues pattern ignores.
                If name.StartsWith("Item") Then

                    targetKey.DeleteValue(name)

                End If

            Next

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "ClearKey")

        Catch ex As Exception

            Trace.TraceError("Error : " & ex.Message)

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "ClearKey")

        End Try

    End Sub

    Private Sub RestoreKey(ByVal targetKey As RegistryKey, ByVal oldValues As List(Of RegistryValue))

        Dim currentValueSet As RegistryValue
        Dim i As Integer
        Dim itemNumber As Integer = 0
        Dim itemNumbers As New Dictionary(Of String, Integer)

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "RestoreKey")

        Try

            For i = 0 To oldValues.Count - 1

                ' For templates, the number advances only every second value: sorted values
                ' numbered 2,2,5,5 are written back as 1,1,2,2. Other keys number each prefix on
                ' its own, so Item 2, Item Metadata 2, Item 5, Item Metadata 5 become 1,1,2,2.
                If workingKey = Keys.RECENT_TEMPLATES_MRU_FILE Then
                    If i Mod 2 = 0 Then
                        itemNumber += 1
                    End If
                Else
                    itemNumbers.TryGetValue(oldValues(i).Name, itemNumber)
                    itemNumber += 1
                    itemNumbers(oldValues(i).Name) = itemNumber

                End If

                currentValueSet = oldValues(i)


                targetKey.SetValue(currentValueSet.Name & itemNumber, currentValueSet.Value)

            Next i

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "RestoreKey")

        Catch ex As Exception

            Trace.TraceError("Error : " & ex.Message)

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "RestoreKey")

        End Try

    End Sub

    ''' <summary>
    ''' This orders values by the number parsed from the value name, restoring their original list
    ''' order.
    ''' </summary>
    Private Function CompareItemNumber(ByVal Item1 As RegistryValue, ByVal Item2 As RegistryValue) As Integer

        Return Item1.Number.CompareTo(Item2.Number)

    End Function

    Private Function CompareItemName(ByVal Item1 As RegistryValue, ByVal Item2 As RegistryValue) As Integer

        Return Item1.Name.CompareTo(Item2.Name)

    End Function


End Class

End Namespace
