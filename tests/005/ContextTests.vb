' Part 005's context initializers, called as the client calls them: MustInitialize, then
' InitializeContext. The run's HOME is a temporary folder (README.md), so the documents folder and
' the registry start empty.
Imports JALRALOR.Editions.Mediaplus.Client.Plugin.Context
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component.XmlConfig
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component

Public Class ContextTests

    Private Shared Function Options(ParamArray keyValues As String()) As List(Of CustomOption)
        Dim list As New List(Of CustomOption)
        For i As Integer = 0 To keyValues.Length - 1 Step 2
            list.Add(New CustomOption(keyValues(i), keyValues(i + 1)))
        Next
        Return list
    End Function

    Private Shared Function ExerciseFolder(name As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), name)
    End Function

    Private Shared Sub DeleteFolder(folder As String)
        If Directory.Exists(ExerciseFolder(folder)) Then Directory.Delete(ExerciseFolder(folder), True)
    End Sub

    ''' <summary>MustInitialize is True while the folder is missing; InitializeContext creates it.</summary>
    Private Shared Sub AssertCreatesFolder(context As IContextInitializer, options As List(Of CustomOption), folder As String)
        DeleteFolder(folder)
        Assert.True(context.MustInitialize(options))
        context.InitializeContext(options)
        Assert.True(Directory.Exists(ExerciseFolder(folder)))
        Assert.False(context.MustInitialize(options))
    End Sub

    <Fact>
    Public Sub Word2007Context_CreatesTheExerciseFolderOfTheLanguage()
        AssertCreatesFolder(New Word2007Context(), Options("Language", "es"), "JALRALOR ejercicio")
    End Sub

    <Fact>
    Public Sub Word2010Context_CreatesTheExerciseFolderOfTheLanguage()
        AssertCreatesFolder(New Word2010Context(), Options("language", "DE"), "JALRALOR Übungen")
    End Sub

    <Fact>
    Public Sub UnknownOrMissingLanguage_KeepsTheFolderChosenLast()
        ' A new instance keeps its default, the French folder.
        AssertCreatesFolder(New Word2007Context(), Options("Other", "en"), "JALRALOR Exercice")
        ' An unknown code keeps the folder of the previous call on the same instance.
        DeleteFolder("JALRALOR Exercise")
        Dim context As New Word2010Context()
        Assert.True(context.MustInitialize(Options("Language", "nl")))
        Assert.True(context.MustInitialize(Options("Language", "xx")))
        context.InitializeContext(Options("Language", "xx"))
        Assert.True(Directory.Exists(ExerciseFolder("JALRALOR Exercise")))
    End Sub

    <Fact>
    Public Sub Word2013Context_RunsWordOnceUntilItHasWrittenItsSettings()
        Dim word As String = Path.Combine(Path.GetDirectoryName(GetType(Microsoft.Office.StandIn.OfficeProcess).Assembly.Location), "winword-2013")
        Dim wordOptions As List(Of CustomOption) = Options("WordPath", word)
        Dim context As New Word2013Context()
        Assert.True(context.MustInitialize(wordOptions))
        context.InitializeContext(wordOptions)
        Assert.Empty(Process.GetProcessesByName("WINWORD"))
        Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Word")
            Assert.NotNull(key.GetValue("WordName"))
        End Using
        Assert.False(context.MustInitialize(wordOptions))
    End Sub

End Class
