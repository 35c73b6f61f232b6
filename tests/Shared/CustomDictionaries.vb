' Test helper: the user's custom dictionaries as Word lists them, one value a dictionary, named by
' its number.
Imports Microsoft.Win32

Public Module CustomDictionaries

    Public Const KeyName As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"

    ''' <summary>Writes the user's eleven dictionaries, 1 to 11, the exercise's own (JALRALOR.DIC), left by an earlier run, second.</summary>
    Public Sub WriteElevenWithTheExercisesSecond()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyName)
            For i As Integer = 1 To 11
                key.SetValue(i.ToString(), If(i = 2, "JALRALOR.DIC", "USER" & i & ".DIC"))
            Next
        End Using
    End Sub

    ''' <summary>Asserts that the exercise's entry is gone, and the ten others are numbered 1 to 10 in their order.</summary>
    Public Sub AssertTheOthersRenumbered()
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyName)
            Assert.Equal(Enumerable.Range(1, 10).Select(Function(i) i.ToString()), key.GetValueNames().OrderBy(Function(name) CInt(name)))
            Assert.Equal({"USER1.DIC", "USER3.DIC", "USER10.DIC", "USER11.DIC"}, {"1", "2", "9", "10"}.Select(Function(name) key.GetValue(name)))
        End Using
    End Sub

End Module
