' Test helper: the user's recent files as an Office application lists them under its File MRU key,
' each path as "Item N" and its metadata as "Item Metadata N".
Imports Microsoft.Win32

Public Module RecentFiles

    ''' <summary>Writes the files, in order, as the pairs Item 1 / Item Metadata 1, Item 2 / …</summary>
    Public Sub Write(ByVal keyName As String, ByVal files As String())
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(keyName)
            For i As Integer = 1 To files.Length
                key.SetValue("Item " & i, "[F00000000][T01D5A0B1C2D3E4F0][O00000000]*" & files(i - 1))
                key.SetValue("Item Metadata " & i, "<Metadata><AppSpecific><id>" & files(i - 1) & "</id></AppSpecific></Metadata>")
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Asserts that of the three files written, the second is gone and the third is pair 2, its
    ''' path and its metadata numbered alike.
    ''' </summary>
    Public Sub AssertSecondRemoved(ByVal keyName As String, ByVal files As String())
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(keyName)
            Assert.Equal({"Item 1", "Item 2", "Item Metadata 1", "Item Metadata 2"}, key.GetValueNames().OrderBy(Function(n) n).ToArray())
            Assert.EndsWith(files(2), CStr(key.GetValue("Item 2")))
            Assert.Contains(files(2), CStr(key.GetValue("Item Metadata 2")))
        End Using
    End Sub

End Module
