' Shared helpers for an Access automation component. They read table, field and index metadata
' from the current database through DAO, empty a folder tree on disk, and read, change and restore
' the TrustBar value under the current user's Office TrustCenter registry key. They also convert
' and join strings and inspect controls on a form section. The DAO helpers reach the running
' Access application through My.Component.ApplicationManager.Application and keep no state of
' their own. getRegTrustedBarValue returns a regState that setRegTrustedBarValue and
' restoreTrustCenterRegKey both accept, so a caller can record the state, change it, and later
' hand the recorded value back.
Imports System.Runtime.InteropServices.Marshal
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Win32
Imports System.Threading

Namespace Tools
    Public Class Common

#Region " Enumerations"
        Enum enuObjectType
            Forms
            Tables
        End Enum
        ''' <summary>
        ''' Chooses what getFields and getFields103 collect: getFields adds names only for name, and
        ''' getFields103 adds entries only for nameAndSize.
        ''' </summary>
        Public Enum paramField
            name
            nameAndSize
        End Enum
        ''' <summary>
        ''' la clé "Software\Microsoft\Office\15.0\Common\TrustCenter" se trouve dans la ruche K_CURRENT_USER 
        ''' ce champs peut prendre les valeurs : 
        ''' pas de clé
        ''' pas de valeurs 
        ''' qui peut etre visible 
        ''' ou masqué   
        ''' </summary>
        Public Enum regState
            ''' <summary>
            ''' Each of the four members is one possible result of getRegTrustedBarValue.
            ''' </summary>
            NoKey = 0
            NoValue = 1
            Visible = 2
            NotVisible = 3
        End Enum
#End Region

#Region " Chaînes de caractère"
        ''' <summary>
        ''' Declares the kernel32 export with no body; the runtime binds it to the native function,
        ''' which returns the locale identifier for the current user.
        ''' </summary>
        <System.Runtime.InteropServices.DllImportAttribute("kernel32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
        Public Shared Function GetUserDefaultLCID() As Integer
        End Function

        ''' <summary>
        ''' Retourne l'identifiant du language.
        ''' </summary>
        Public Function getUserLocaleLCID() As Integer
            Return GetUserDefaultLCID()
        End Function

#End Region

#Region " Module Tables et Champs"

#Region " Méthodes privées"
        ''' <summary>
        ''' Reads the field size through the DAO _Field interface. It makes up to 30 attempts with a
        ''' 100 ms pause after each failure, about 3 s in all, then returns 0. A real size of 0 and
        ''' a read that kept failing therefore look the same.
        ''' </summary>
        Private Function fieldSize(ByVal field As Microsoft.Office.Interop.Access.Dao.Field) As Integer
            For i As Integer = 1 To 30
                Try
                    Return CType(field, Microsoft.Office.Interop.Access.Dao._Field).Size
                Catch ex As Exception
                    Thread.Sleep(100)
                End Try
            Next
            Return 0
        End Function

        ''' <summary>
        ''' Reads the field name with the same 30 × 100 ms retry as fieldSize. It returns an empty
        ''' string after the last failure, so callers cannot tell a failed read from a real name.
        ''' </summary>
        Private Function fieldName(ByVal field As Microsoft.Office.Interop.Access.Dao.Field) As String
            For i As Integer = 1 To 30
                Try
                    Return CType(field, Microsoft.Office.Interop.Access.Dao._Field).Name
                Catch ex As Exception
                    Thread.Sleep(100)
                End Try
            Next
            Return String.Empty
        End Function

        ''' <summary>
        ''' Counts the tables of the current database with the same retry. After 30 failures it
        ''' returns 0, the same value as a database with no tables.
        ''' </summary>
        Function tablesCount() As Integer
            For i As Integer = 1 To 30
                Try
                    Return My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Count
                Catch ex As Exception
                    Thread.Sleep(100)
                End Try
            Next
            Return 0
        End Function

        ''' <summary>
        ''' Counts the columns of a table with the same retry. Because it returns 0 after repeated
        ''' failures, a loop bounded by it simply runs no iterations.
        ''' </summary>
        Private Function fieldsCount(ByVal table As Microsoft.Office.Interop.Access.Dao.TableDef) As Integer
            For i As Integer = 1 To 30
                Try
                    Return CType(table, Microsoft.Office.Interop.Access.Dao._TableDef).Fields.Count
                Catch ex As Exception
                    Thread.Sleep(100)
                End Try
            Next
            Return 0

        End Function

        ''' <summary>
        ''' Fetches the field at a zero-based index with the same retry, and returns Nothing when
        ''' all 30 attempts throw.
        ''' </summary>
        Private Function getField(ByVal table As Microsoft.Office.Interop.Access.Dao.TableDef, ByVal index As Integer) As Microsoft.Office.Interop.Access.Dao.Field
            For i As Integer = 1 To 30
                Try
                    Return CType(table, Microsoft.Office.Interop.Access.Dao._TableDef).Fields.Item(index)
                Catch ex As Exception
                    Thread.Sleep(100)
                End Try
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Looks up a table definition by name in the current database with the same retry. A
        ''' missing name keeps throwing, so the caller waits about 3 s and then gets Nothing.
        ''' </summary>
        Private Function getTable(ByVal tableName As String) As Microsoft.Office.Interop.Access.Dao.TableDef
            For i As Integer = 1 To 30
                Try
                    Return My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(tableName)
                Catch ex As Exception
                    Thread.Sleep(100)
                End Try
            Next
            Return Nothing
        End Function
#End Region

        ''' <summary>
        ''' Returns the column names of a table in index order. It returns an empty list when the
        ''' table is not found or when parameter is not name.
        ''' </summary>
        Function getFields(ByVal tableName As String, ByVal parameter As paramField, Optional ByVal testInitComplete As Boolean = False) As MyListOfString
            ' liste des champs 
            Dim listeChamps As New MyListOfString
            Dim field As Microsoft.Office.Interop.Access.Dao.Field
            ' table où l'on va les déclarer 
            Dim tableDef As Microsoft.Office.Interop.Access.Dao.TableDef = Me.getTable(tableName)
            If tableDef IsNot Nothing Then
                ' The upper bound is evaluated once, so the column count is read a single time per
                ' call.
                For i As Integer = 0 To Me.fieldsCount(tableDef) - 1
                    ' With testInitComplete, a column that getField returns as Nothing is asked
                    ' for again up to 30 times. Each getField call can itself wait about 3 s, so
                    ' one stubborn column can take about 30 × (3 s + 0.1 s) ≈ 93 s before it is
                    ' skipped.
                    If testInitComplete Then
                        ' il faut tester l'initialisation avant de creer la classe 
                        For nbRetry As Integer = 1 To 30
                            field = Me.getField(tableDef, i)
                            If field IsNot Nothing Then
                                Select Case parameter
                                    Case paramField.name
                                        listeChamps.Add(Me.fieldName(field))
                                    Case Else
                                End Select
                                ' Leaves only the retry loop, so the outer loop goes on to the
                                ' next column.
                                Exit For
                            End If

                            Thread.Sleep(100)
                        Next
                    Else
                        ' Without the extra retry, a column that getField cannot return is skipped
                        ' and leaves no entry, so the list can be shorter than the column count.
                        field = Me.getField(tableDef, i)
                        If field IsNot Nothing Then
                            Select Case parameter
                                Case paramField.name
                                    listeChamps.Add(Me.fieldName(field))
                                Case Else
                            End Select
                        End If
                    End If

                Next
            End If
            Return listeChamps
        End Function

        ''' <summary>
        ''' Same traversal as getFields, but each entry is a two-element array of name (String) and
        ''' size (Integer). Entries are added only when parameter is nameAndSize; otherwise the list
        ''' is empty.
        ''' </summary>
        Function getFields103(ByVal tableName As String, ByVal parameter As paramField, Optional ByVal testInitComplete As Boolean = False) As List(Of Object())
            Dim listeChamps As New List(Of Object())
            ' liste des champs 
            Dim field As Microsoft.Office.Interop.Access.Dao.Field
            ' table où l'on va les déclarer, récupérer la table 
            Dim tableDef As Microsoft.Office.Interop.Access.Dao.TableDef = Me.getTable(tableName)
            If Not tableDef Is Nothing Then
                For i As Integer = 0 To Me.fieldsCount(tableDef) - 1
                    If testInitComplete Then
                        ' Same outer retry as getFields: up to 30 calls to getField per column,
                        ' with a 100 ms pause between them.
                        For nbRetry As Integer = 1 To 30
                            field = Me.getField(tableDef, i)
                            If Not field Is Nothing Then
                                Select Case parameter
                                    Case paramField.nameAndSize
                                        ' Name and size are read by separate retrying calls. If
                                        ' either read keeps failing, the entry still holds an
                                        ' empty name or a size of 0.
                                        listeChamps.Add(New Object() {Me.fieldName(field), Me.fieldSize(field)})
                                    Case Else
                                End Select
                                Exit For
                            End If
                            Thread.Sleep(100)
                        Next
                    Else
                        field = Me.getField(tableDef, i)
                        If Not field Is Nothing Then
                            Select Case parameter
                                Case paramField.nameAndSize
                                    listeChamps.Add(New Object() {Me.fieldName(field), Me.fieldSize(field)})
                                Case Else
                            End Select
                        End If
                    End If
                Next
            End If
            Return listeChamps
        End Function

#End Region

#Region " Module fichiers"

        ''' <summary>
        ''' Deletes every file in the folder and in all its subfolders, and removes each subfolder
        ''' once it holds no files. The folder passed in is kept. A path that does not exist does
        ''' nothing, and each file or subfolder that fails is skipped without stopping the rest.
        ''' </summary>
        Public Sub emptyTheFolder(ByVal pathDirectory As String)
            TraceHelp.DebutTrace("Common", "emptyTheFolder")
            If System.IO.Directory.Exists(pathDirectory) Then
                Dim fileEntries As String() = System.IO.Directory.GetFiles(pathDirectory, "*.*", IO.SearchOption.TopDirectoryOnly)
                For Each fileName As String In fileEntries
                    Try
                        Dim recordFile As New System.IO.FileInfo(fileName)
                        If recordFile.Exists Then
                            recordFile.Delete()
                        End If
                    Catch ex As Exception
                    End Try
                Next

                ' Subfolders are handled after the files at this level. Each one is emptied
                ' recursively first, so the deepest folders are removed before their parents.
                Dim directoryEntries As String() = System.IO.Directory.GetDirectories(pathDirectory)
                If directoryEntries.Length > 0 Then
                    For Each folderName As String In directoryEntries
                        emptyTheFolder(folderName)
                        'suppression du sous dossier 
                        Try
                            Dim recordFolder As New System.IO.DirectoryInfo(folderName)
                            If recordFolder.Exists Then
                                ' Only files are counted here. A subfolder that still holds a
                                ' folder of its own makes Delete throw, which the Catch below
                                ' absorbs.
                                If recordFolder.GetFiles.Length = 0 Then
                                    Dim shellWins As SHDocVw.ShellWindows
                                    shellWins = New SHDocVw.ShellWindows
                                    ' The shell windows collection also lists browser windows.
                                    ' Only windows whose host program is explorer and that show a
                                    ' location are compared with the folder.
                                    For Each browser As SHDocVw.InternetExplorer In shellWins
                                        Dim browserFileName As String = System.IO.Path.GetFileNameWithoutExtension(browser.FullName).ToLower
                                        If browserFileName = "explorer" AndAlso Not String.IsNullOrEmpty(browser.LocationURL) Then
                                            Dim browserUri As New Uri(browser.LocationURL)
                                            Dim uriDirectoryToDelete As New Uri(recordFolder.FullName)
                                            ' Both sides are turned into absolute URIs and
                                            ' lowercased, so a window showing the same path with
                                            ' different letter case still matches. Only the first
                                            ' matching window is closed.
                                            If browserUri.AbsoluteUri.ToLower = uriDirectoryToDelete.AbsoluteUri.ToLower Then
                                                browser.Quit()
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    recordFolder.Delete()
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If
            TraceHelp.FinTrace("Common", "emptyTheFolder")
        End Sub

#End Region

#Region " Module Word"

        ''' <summary>
        ''' Reports the TrustBar state read-only. NoKey means the key is absent, NoValue means the
        ''' value is absent or the read threw, NotVisible means the value reads as "1", and Visible
        ''' covers any other value, for example 0.
        ''' </summary>
        Function getRegTrustedBarValue() As regState
            Dim okTrustCenter As RegistryKey = Nothing
            Dim okKeyTrustBar As RegistryKey = Nothing
            TraceHelp.DebutTrace("Common", "getRegTrustedBarValue")
            Try
                okTrustCenter = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\TrustCenter", False)
                If okTrustCenter Is Nothing Then
                    TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
                    Return regState.NoKey
                Else
                    If okTrustCenter.GetValue("TrustBar") Is Nothing Then
                        TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
                        Return regState.NoValue
                    Else
                        ' The value is compared through ToString, so a DWORD holding 1 and the
                        ' string "1" both give NotVisible.
                        If okTrustCenter.GetValue("TrustBar").ToString = "1" Then
                            TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
                            Return regState.NotVisible
                        Else
                            TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
                            Return regState.Visible
                        End If
                    End If
                End If
            Catch ex As Exception
                TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
                ' Any exception while reading is reported as NoValue, the same result as a key
                ' without a TrustBar value.
                Return regState.NoValue
            Finally
                If okTrustCenter IsNot Nothing Then
                    okTrustCenter.Close()
                End If
                TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
            End Try
        End Function

        ''' <summary>
        ''' Undoes setRegTrustedBarValue from a recorded regState. NoKey deletes the whole key,
        ''' NoValue removes only the TrustBar value, and Visible writes 0. NotVisible changes
        ''' nothing, because in that case the value was already 1.
        ''' </summary>
        Sub restoreTrustCenterRegKey(ByVal eRegState As regState)
            Dim okTrustCenter As RegistryKey = Nothing
            Dim okKey As RegistryKey = Nothing
            TraceHelp.DebutTrace("Common", "restoreTrustCenterRegKey")
            If eRegState = regState.NoKey Then
                okTrustCenter = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\TrustCenter", True)
                If okTrustCenter IsNot Nothing Then
                    ' The key is deleted by path from the current user hive while the handle
                    ' opened above is still held, and that handle is closed afterwards.
                    Registry.CurrentUser.DeleteSubKey("Software\Microsoft\Office\15.0\Common\TrustCenter")
                    okTrustCenter.Close()
                End If
            End If

            If eRegState = regState.NoValue Then
                okTrustCenter = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\TrustCenter", True)
                If okTrustCenter IsNot Nothing Then
                    If okTrustCenter.GetValue("TrustBar") IsNot Nothing Then
                        okTrustCenter.DeleteValue("TrustBar")
                    End If
                    okTrustCenter.Close()
                End If
            End If

            If eRegState = regState.Visible Then
                okTrustCenter = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\TrustCenter", True)
                If okTrustCenter IsNot Nothing Then
                    ' The string "0" is stored with DWord kind, so it is written as the number 0,
                    ' which getRegTrustedBarValue reports as Visible.
                    okTrustCenter.SetValue("TrustBar", "0", RegistryValueKind.DWord)
                End If
                okTrustCenter.Close()
            End If
            TraceHelp.FinTrace("Common", "restoreTrustCenterRegKey")
        End Sub

        ''' <summary>
        ''' Writes TrustBar = 1, which getRegTrustedBarValue then reads as NotVisible. When the
        ''' recorded state is NoKey, the key is created first; for every other state it is opened
        ''' for writing.
        ''' </summary>
        Sub setRegTrustedBarValue(ByVal eRegState As regState)
            Dim okTrustCenter As RegistryKey = Nothing
            TraceHelp.DebutTrace("Common", "setRegTrustedBarValue")
            If eRegState = regState.NoKey Then
                okTrustCenter = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Common\TrustCenter", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Else
                okTrustCenter = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\TrustCenter", True)
            End If

            ' NotVisible already means the value is 1, so nothing is written in that case.
            If eRegState <> regState.NotVisible Then
                okTrustCenter.SetValue("TrustBar", "1", RegistryValueKind.DWord)
            End If
            okTrustCenter.Close()
            TraceHelp.FinTrace("Common", "setRegTrustedBarValue")
        End Sub

#End Region

#Region " Méthodes partagées "
        ''' <summary>
        ''' Replaces every "." with the current culture's decimal separator. For example, "3.14"
        ''' becomes "3,14" where the separator is a comma. Every dot is replaced, so "1.000.5"
        ''' becomes "1,000,5".
        ''' </summary>
        Function convertDecimalSeparator(ByVal decimalNumber As String) As String
            Dim decimalSeparator As String = String.Empty
            ' recupere le séparateur du chiffre après la virgule
            decimalSeparator = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            Return decimalNumber.Replace(".", decimalSeparator)
        End Function

        ''' <summary>
        ''' Returns an empty string instead of throwing when startIndex or length falls outside the
        ''' text. For example, ("abc", 1, 5) gives "".
        ''' </summary>
        Public Function safeSubstring(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer) As String
            Try
                Return text.Substring(startIndex, length)
            Catch ex As ArgumentOutOfRangeException
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Joins path segments onto a base. A base with the file scheme uses "\" as separator and
        ''' any other scheme uses "/". For example, a base ending in "/a/" with segments "b" and
        ''' "/c" ends in "/a/b/c".
        ''' </summary>
        Public Function CombineUrl(ByVal baseUrl As String, ByVal ParamArray paths As String()) As String
            Dim url As String = baseUrl
            Dim pathSeparator As Char = "/"c
            ' Trailing "/" and then "\" are trimmed from the base, so the separator added below is
            ' never doubled at the join.
            url = url.TrimEnd("/"c).TrimEnd("\"c)
            ' The scheme is read from the untrimmed base, so it must parse as an absolute URI; a
            ' relative path makes the Uri constructor throw.
            Dim uri As Uri = New Uri(baseUrl)
            If uri.Scheme = Uri.UriSchemeFile Then
                pathSeparator = "\"c
            End If
            For Each path As String In paths
                ' Only leading separators of each segment are trimmed; a trailing separator on a
                ' segment stays in the result.
                url = String.Format("{0}{2}{1}", url, path.TrimStart(pathSeparator), pathSeparator)
            Next
            Return url
        End Function

        ''' <summary>
        ''' Returns True when both lists have the same number of arrays and each string matches at
        ''' the same position. The inner loop runs over the length of list1's array.
        ''' </summary>
        Function CompareList(ByVal list1 As List(Of String()), _
                             ByVal list2 As List(Of String())) As Boolean
            TraceHelp.DebutTrace("Common", "CompareList")
            If list1.Count <> list2.Count Then
                Return False
            End If
            For i As Integer = 0 To list1.Count - 1
                For j As Integer = 0 To list1(i).Length - 1
                    If list1(i)(j).ToString <> list2(i)(j).ToString Then
                        Return False
                    End If
                Next
            Next
            TraceHelp.FinTrace("Common", "CompareList")
            Return True
        End Function

        ''' <summary>
        ''' Returns the column names of the table's first primary index, in index order. When the
        ''' table has no primary index, the list is empty.
        ''' </summary>
        Function getListOfPrimaryFields(ByVal table As TableDef) As MyListOfString
            Dim lisPrimaryField As New MyListOfString
            Dim colIndex As New List(Of Index)
            Dim colIndexPrimary As List(Of Index)
            TraceHelp.DebutTrace("Common", "getListOfPrimaryFields")
            ' The indexes are copied into a generic list so that FindAll with findPrimaryIndex can
            ' filter them.
            For Each index As Index In CType(table, _TableDef).Indexes
                colIndex.Add(index)
            Next
            colIndexPrimary = colIndex.FindAll(AddressOf findPrimaryIndex)
            If colIndexPrimary.Count = 0 Then
                'liste contenant un liste vide;
                Return lisPrimaryField
            End If

            For Each fld As Field In CType(colIndexPrimary(0), _Index).Fields
                lisPrimaryField.Add(CType(fld, _Field).Name)
            Next
            TraceHelp.FinTrace("Common", "getListOfPrimaryFields")
            Return lisPrimaryField
        End Function

        Private Function findPrimaryIndex(ByVal index As Index) As Boolean
            Return CType(index, _Index).Primary
        End Function
#End Region

#Region " Fonctions liées aux contrôles "
        ''' <summary>
        ''' Reads ControlType by late binding through reflection on the control's runtime type. The
        ''' result is converted through its string form to Integer, and 0 is returned when the call
        ''' or the conversion throws.
        ''' </summary>
        Function getControlType(ByVal control As Microsoft.Office.Interop.Access.Control) As Integer
            TraceHelp.DebutTrace("Common", "getControlType")
            Try
                getControlType = CType(control.GetType().InvokeMember("ControlType", System.Reflection.BindingFlags.GetProperty, Nothing, control, New Object() {}).ToString, Integer)
            Catch ex As Exception
                TraceHelp.FinTrace("Common", "getControlType")
                getControlType = 0
            End Try
            TraceHelp.FinTrace("Common", "getControlType")
        End Function

        ''' <summary>
        ''' Scans the section's controls by position and compares names case-insensitively by
        ''' lowercasing both sides. It returns True at the first match.
        ''' </summary>
        Function FindControlName(ByVal section As Microsoft.Office.Interop.Access.Section, ByVal nameControl As String) As Boolean
            TraceHelp.DebutTrace("Common", "FindControlName")
            For i As Integer = 0 To CType(section, Microsoft.Office.Interop.Access._Section).Controls.Count - 1
                If DirectCast(CType(section, Microsoft.Office.Interop.Access._Section).Controls(i), Microsoft.Office.Interop.Access._Control).Name.ToLower = nameControl.ToLower Then
                    TraceHelp.FinTrace("Common", "FindControlName")
                    Return True
                End If
            Next
            TraceHelp.FinTrace("Common", "FindControlName")
            Return False
        End Function
#End Region

        ''' <summary>
        ''' Looks up a named object of the current database. Tables and queries come from
        ''' CurrentData, and forms and reports come from CurrentProject. Any other object type, no
        ''' open database, or any exception, such as an unknown name, returns Nothing.
        ''' </summary>
        Friend Shared Function getObjectInCurrentDb(ByVal sNameObject As String, ByVal eTypeObject As Microsoft.Office.Interop.Access.AcObjectType) As Microsoft.Office.Interop.Access.AccessObject
            TraceHelp.DebutTrace("ApplicationManager", "getObjectInCurrentDb")
            Try
                If Not My.Component.ApplicationManager.Application.CurrentDb Is Nothing Then
                    Select Case eTypeObject
                        Case Microsoft.Office.Interop.Access.AcObjectType.acTable
                            TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
                            Return My.Component.ApplicationManager.Application.CurrentData.AllTables(sNameObject)

                        Case Microsoft.Office.Interop.Access.AcObjectType.acQuery
                            TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
                            Return My.Component.ApplicationManager.Application.CurrentData.AllQueries(sNameObject)

                        Case Microsoft.Office.Interop.Access.AcObjectType.acForm
                            TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
                            Return My.Component.ApplicationManager.Application.CurrentProject.AllForms(sNameObject)

                        Case Microsoft.Office.Interop.Access.AcObjectType.acReport
                            TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
                            Return My.Component.ApplicationManager.Application.CurrentProject.AllReports(sNameObject)

                        Case Else
                            TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
                            Return Nothing
                    End Select
                Else
                    TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
                    Return Nothing
                End If

            Catch ex As Exception
                TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
                Return Nothing
            End Try
        End Function

    End Class
End Namespace
