' Helpers for an Access add-in: retry wrappers that read DAO table and field metadata from the
' current database, a recursive folder cleanup that closes Explorer windows showing a folder
' before removing it, reading and writing the Office TrustBar registry value, and small string,
' list, form-control and object lookups. The DAO helpers share one pattern: each read is tried up
' to 30 times with a 100 ms pause after a failure. If every try fails they return 0, an empty
' string or Nothing, so callers get a neutral value instead of an exception. getTable,
' fieldsCount, getField, fieldName and fieldSize feed getFields and getFields103. The regState
' returned by getRegTrustedBarValue is the same value that setRegTrustedBarValue and
' restoreTrustCenterRegKey take as input.
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Namespace Tools
  ''' <remarks>
  ''' contient les fonctions propres à l'applicatif
  ''' </remarks>
  Public Class Common

    ''' <summary>
    ''' Windows API call that returns the current user's default locale identifier; Auto lets the
    ''' runtime pick the ANSI or Unicode entry point.
    ''' </summary>
    Declare Auto Function GetUserDefaultLCID Lib "kernel32.dll" () As Integer

    ''' <summary>
    ''' getFields only adds entries for name and getFields103 only for nameAndSize, so passing the
    ''' other value to either method yields an empty list.
    ''' </summary>
    Public Enum paramField
      name
      nameAndSize
    End Enum

    ''' <summary>
    ''' NoKey means the TrustCenter key is absent, NoValue means it has no TrustBar value or could
    ''' not be read, NotVisible means TrustBar reads "1", and Visible covers any other value.
    ''' </summary>
    Public Enum regState
      NoKey
      NoValue
      Visible
      NotVisible
    End Enum

    Public Enum enuObjectType
      Forms
      Tables
    End Enum

    Public Function getUserLocaleLCID() As Integer
      Return GetUserDefaultLCID()
    End Function

#Region "tableDef/fields"

    ''' <summary>
    ''' Tries up to 30 times, about 3 seconds at most, and returns 0 when every attempt throws;
    ''' fieldName, tablesCount, fieldsCount, getField and getTable follow the same retry shape.
    ''' </summary>
    Private Function fieldSize(ByVal field As Dao.Field) As Integer
      For i As Integer = 1 To 30
        Try
          Return field.Size
        Catch ex As Exception
          Threading.Thread.Sleep(100)
          Continue For
        End Try
      Next
      Return 0
    End Function

    ''' <summary>
    ''' When all attempts fail the empty string is returned, and callers add it to their list like
    ''' any other name.
    ''' </summary>
    Private Function fieldName(ByVal field As Dao.Field) As String
      For i As Integer = 1 To 30
        Try
          Return field.Name
        Catch ex As Exception
          Threading.Thread.Sleep(100)
          Continue For
        End Try
      Next
      Return String.Empty
    End Function

    ''' <summary>
    ''' TableDefs also lists the database's system tables, so the count is larger than the number of
    ''' user tables.
    ''' </summary>
    Public Function tablesCount() As Integer
      For i As Integer = 1 To 30
        Try
          Return My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Count
        Catch ex As Exception
          Threading.Thread.Sleep(100)
          Continue For
        End Try
      Next
      Return 0
    End Function
    ''' <summary>
    ''' A result of 0 after repeated failures makes the caller's loop from 0 to count - 1 run zero
    ''' times.
    ''' </summary>
    Private Function fieldsCount(ByVal table As Dao.TableDef) As Integer
      For i As Integer = 1 To 30
        Try
          Return table.Fields.Count
        Catch ex As Exception
          Threading.Thread.Sleep(100)
          Continue For
        End Try
      Next
      Return 0
    End Function
    ''' <summary>
    ''' An index that is out of range throws on every attempt, so it returns Nothing only after the
    ''' full 30 retries.
    ''' </summary>
    Private Function getField(ByVal table As Dao.TableDef, ByVal index As Integer) As Dao.Field
      For i As Integer = 1 To 30
        Try
          Return table.Fields(index)
        Catch ex As Exception
          Threading.Thread.Sleep(100)
          Continue For
        End Try
      Next
      Return Nothing
    End Function
    ''' <summary>
    ''' An unknown table name also throws each time, so a missing table costs about 3 seconds before
    ''' Nothing is returned.
    ''' </summary>
    Private Function getTable(ByVal tableName As String) As Dao.TableDef
      For i As Integer = 1 To 30
        Try
          Return My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(tableName)
        Catch ex As Exception
          Threading.Thread.Sleep(100)
          Continue For
        End Try
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Builds the list of field names of a table in field order; a table that cannot be found gives
    ''' an empty list. For example, a table with fields Id, Code and Label and parameter name
    ''' returns Id, Code, Label.
    ''' </summary>
    Public Function getFields(ByVal tableName As String, ByVal parameter As paramField, Optional ByVal testInitComplete As Boolean = False) As MyListOfString
      Dim l As New MyListOfString
      Dim table As Dao.TableDef = getTable(tableName)

      If table IsNot Nothing Then

        ' The field count is read once, when the loop starts.
        For y As Integer = 0 To fieldsCount(table) - 1
          If testInitComplete Then
            ' With testInitComplete, a Nothing from getField leads to another call after 100 ms,
            ' up to 30 calls, and each call itself makes up to 30 attempts; Exit For stops at the
            ' first field obtained.
            For i As Integer = 1 To 30
              Dim f As Dao.Field = getField(table, y)
              If f IsNot Nothing Then
                Select Case parameter
                  Case paramField.name
                    l.Add(fieldName(f))
                End Select
                Exit For
              Else
                Threading.Thread.Sleep(100)
                Continue For
              End If
            Next
          Else
            ' Without testInitComplete, a field that cannot be read is skipped, so the list can be
            ' shorter than the field count.
            Dim f As Dao.Field = getField(table, y)
            If f IsNot Nothing Then
              Select Case parameter
                Case paramField.name
                  l.Add(fieldName(f))
              End Select
            End If
          End If
        Next
      End If

      Return l
    End Function

    ''' <summary>
    ''' Same traversal as getFields, but each entry is a two-item array of name and size. For
    ''' example, a text field Code of size 10 gives {"Code", 10}.
    ''' </summary>
    Public Function getFields103(ByVal tableName As String, ByVal parameter As paramField, Optional ByVal testInitComplete As Boolean = False) As List(Of Object())
      Dim table As Dao.TableDef = Nothing
      Dim result As New List(Of Object())

      table = getTable(tableName)

      If table IsNot Nothing Then
        For y As Integer = 0 To fieldsCount(table) - 1
          If testInitComplete Then
            For i As Integer = 1 To 30
              Dim f As Dao.Field = getField(table, y)
              If f IsNot Nothing Then
                Select Case parameter
                  Case paramField.nameAndSize
                    result.Add(New Object() {fieldName(f), fieldSize(f)})
                End Select
                Exit For
              Else
                Threading.Thread.Sleep(100)
                Continue For
              End If
            Next
          Else
            Dim f As Dao.Field = getField(table, y)
            If f IsNot Nothing Then
              Select Case parameter
                Case paramField.nameAndSize
                  result.Add(New Object() {fieldName(f), fieldSize(f)})
              End Select
            End If
          End If
        Next
      End If

      Return result
    End Function
#End Region

#Region "Gestion des dossiers/fichiers"

    ''' <summary>
    ''' Supprime les fichiers contenus dans le dossier spécifié
    ''' Supprime le dossier s'il est vide
    ''' supprime également les sous-dossiers
    ''' </summary>
    ''' <param name="pathDirectory">Chemin du dossier à traiter</param>
    Public Sub emptyTheFolder(ByVal pathDirectory As String)
      TraceHelp.DebutTrace("Common", "emptyTheFolder")
      Dim dirInfo As System.IO.DirectoryInfo
      ' Only the contents are removed: files at this level, then each subfolder, which is deleted
      ' only once it is empty. pathDirectory itself is kept.
      If System.IO.Directory.Exists(pathDirectory) = True Then

        'Suppression les fichiers contenus dans le répertoire
        For Each fileName As String In System.IO.Directory.GetFiles(pathDirectory, "*.*", System.IO.SearchOption.TopDirectoryOnly)
          ' A file that cannot be deleted, for example because it is locked, is skipped silently
          ' and the loop goes on.
          Try
            Dim delFile As New System.IO.FileInfo(fileName)
            If delFile.Exists = True Then
              delFile.Delete()
            End If
          Catch ex As Exception

          End Try
        Next

        'Traitement des sous-dossiers
        Dim subFolders() As String = System.IO.Directory.GetDirectories(pathDirectory)
        If subFolders.Length > 0 Then
          For Each subFolder As String In subFolders
            ' Recursing first clears the subfolder's files and its own empty subfolders before its
            ' file count is checked.
            emptyTheFolder(subFolder)
            Try
              dirInfo = New System.IO.DirectoryInfo(subFolder)
              If dirInfo.Exists = True Then
                ' Only files are checked here; a non-recursive Delete throws if subfolders remain,
                ' and the Catch below swallows that exception.
                If dirInfo.GetFiles.Length = 0 Then
                  ' Open shell windows are listed, and the first Explorer window whose location
                  ' matches the folder is closed, because an Explorer window open on a folder can
                  ' block its deletion.
                  Dim windows As SHDocVw.ShellWindows = New SHDocVw.ShellWindowsClass()
                  For Each window As SHDocVw.InternetExplorer In windows
                    If System.IO.Path.GetFileNameWithoutExtension(window.FullName).ToLower = "explorer" _
                     AndAlso Not String.IsNullOrEmpty(window.LocationURL) _
                     AndAlso New System.Uri(window.LocationURL).AbsoluteUri.ToLower = New System.Uri(dirInfo.FullName).AbsoluteUri.ToLower Then
                      window.Quit()
                      Exit For
                    End If
                  Next
                  dirInfo.Delete()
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

#Region "Tools.Gestion de la barre de sécurité d'office"
    ''' <summary>
    ''' Renvoie l'état de la clé de registre concernant l'affichage de la barre de sécurité.
    ''' Retourne NotVisible si la clé TrustBar (si elle existe) = 1
    ''' </summary>
    ''' <returns>regState</returns>
    Public Function getRegTrustedBarValue() As regState
      ' Opens the key read-only. Comparing the string form of TrustBar makes a DWORD 1 and a
      ' string "1" both count as NotVisible. Any exception is reported as NoValue, and the Finally
      ' block closes the key on every path.
      Dim key As Microsoft.Win32.RegistryKey = Nothing
      TraceHelp.DebutTrace("Common", "getRegTrustedBarValue")
      Try
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\TrustCenter", False)
        ' si la clé n'existe pas
        If key Is Nothing Then
          TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
          Return regState.NoKey
          'si la clé TrustBar n'a pas de valeur
        ElseIf key.GetValue("TrustBar") Is Nothing Then
          TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
          Return regState.NoValue
          'La clé TrustBar existe et elle est =1: La barre est désactivé
        ElseIf key.GetValue("TrustBar").ToString() = "1" Then
          TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
          Return regState.NotVisible
        Else
          TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
          'Sinon
          Return regState.Visible
        End If
      Catch ex As Exception
        TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
        Return regState.NoValue
      Finally
        If key IsNot Nothing Then key.Close()
        TraceHelp.FinTrace("Common", "getRegTrustedBarValue")
      End Try


    End Function
    ''' <summary>
    ''' Restore la clé TrustBar de la clé de registre identifiée par TrustCenter, suivant 
    ''' le paramétre eRegState.
    ''' si eRegState est égale à regState.NoKey alors la clé TrustCenter est supprimée 
    ''' du registre
    ''' si eRegState est égale à regState.NoValue alors la clé TrustBar est supprimée 
    ''' de la clé TrustCenter.
    ''' si eRegState est égale à regState.Visible alors la clé TrustBar est positionnée 
    ''' à 0
    ''' </summary>
    ''' <param name="eRegState"></param>
    Public Sub restoreTrustCenterRegKey(ByVal eRegState As regState)
      ' Each branch opens the key for writing and does nothing if it is absent; NotVisible matches
      ' no branch and leaves the registry unchanged.
      Dim key As Microsoft.Win32.RegistryKey = Nothing
      TraceHelp.DebutTrace("Common", "restoreTrustCenterRegKey")
      If eRegState = regState.NoKey Then
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\TrustCenter", True)
        If key IsNot Nothing Then
          ' DeleteSubKey throws if TrustCenter has subkeys of its own.
          Microsoft.Win32.Registry.CurrentUser.DeleteSubKey("Software\Microsoft\Office\16.0\Common\TrustCenter")
          key.Close()
        End If
      End If
      If eRegState = regState.NoValue Then
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\TrustCenter", True)
        If key IsNot Nothing Then
          If key.GetValue("TrustBar") IsNot Nothing Then key.DeleteValue("TrustBar")
          key.Close()
        End If
      End If
      If eRegState = regState.Visible Then
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\TrustCenter", True)
        If key IsNot Nothing Then
          ' With RegistryValueKind.DWord, the string "0" is converted to the integer 0 before it
          ' is written.
          key.SetValue("TrustBar", "0", Microsoft.Win32.RegistryValueKind.DWord)
          key.Close()
        End If
      End If
      TraceHelp.FinTrace("Common", "restoreTrustCenterRegKey")
    End Sub

    ''' <summary>
    ''' eRegState describes the registry state before the change. For NoKey the key is created
    ''' first; for the other states it is opened and expected to exist. TrustBar is then set to 1
    ''' unless it was already NotVisible. Passing the same state to restoreTrustCenterRegKey
    ''' afterwards deletes the key, removes the value or writes 0.
    ''' </summary>
    Public Sub setRegTrustedBarValue(ByVal eRegState As regState)
      Dim key As Microsoft.Win32.RegistryKey = Nothing
      TraceHelp.DebutTrace("Common", "setRegTrustedBarValue")
      If eRegState = regState.NoKey Then
        key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Common\TrustCenter", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
      Else
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\TrustCenter", True)
      End If
      If eRegState <> regState.NotVisible Then key.SetValue("TrustBar", "1", Microsoft.Win32.RegistryValueKind.DWord)
      key.Close()
      TraceHelp.FinTrace("Common", "setRegTrustedBarValue")
    End Sub


#End Region


#Region "convertir le sépartaeur décimal selon la culture courante"

    ''' <summary>
    ''' Convertir le séparateur décimal "." selon la culture courante
    ''' </summary>
    Public Function convertDecimalSeparator(ByVal decimalNumber As String) As String
      ' Only "." is replaced, and other characters are left as they are; "3.14" becomes "3,14"
      ' under fr-FR and stays unchanged under en-US.
      Dim separator As String = String.Empty
      separator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
      Return decimalNumber.Replace(".", separator)
    End Function
#End Region

#Region "fonctions"

    ''' <summary>
    ''' Returns an empty string when startIndex or length falls outside text; for example ("abc", 1,
    ''' 5) gives "". A null text is not caught.
    ''' </summary>
    Public Function safeSubstring(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer) As String
      Try
        Return text.Substring(startIndex, length)
      Catch rangeError As ArgumentOutOfRangeException
        Return String.Empty
      End Try
    End Function

    Public Function CombineUrl(ByVal baseUrl As String, ByVal ParamArray paths() As String) As String
      Dim url As String = baseUrl
      Dim separator As Char = "/"c

      url = url.TrimEnd("/"c).TrimEnd("\"c)

      Dim baseUri As New Uri(baseUrl)
      ' A file URI switches the separator to a backslash, for both joining and trimming the parts.
      If baseUri.Scheme = Uri.UriSchemeFile Then
        separator = "\"c
      End If

      For Each path As String In paths
        url = String.Format("{0}{2}{1}", url, path.TrimStart(separator), separator)
      Next

      Return url
    End Function

#End Region

#Region "Comparisons"

    ''' <summary>
    ''' The lists match when they have the same count and each item of list1(i) has the same string
    ''' form as the item at the same position in list2(i). Only list1's row lengths drive the inner
    ''' loop, so {"a","b"} against {"a","b","c"} counts as a match.
    ''' </summary>
    Public Function CompareList(list1 As List(Of String()), ByVal list2 As List(Of String())) As Boolean
      TraceHelp.DebutTrace("Common", "CompareList")
      If list1.Count <> list2.Count Then Return False

      For i As Integer = 0 To list1.Count - 1
        For j As Integer = 0 To list1(i).Length - 1
          If Not list1(i)(j).ToString() = list2(i)(j).ToString() Then
            Return False
          End If
        Next
      Next
      TraceHelp.FinTrace("Common", "CompareList")
      Return True
    End Function

#End Region

#Region "find primary fields"

    Public Function getListOfPrimaryFields(ByVal table As Dao.TableDef) As MyListOfString
      Dim lFields As New MyListOfString
      Dim listOfIndexes As New List(Of Dao.Index)
      TraceHelp.DebutTrace("Common", "getListOfPrimaryFields")
      ' The COM Indexes collection is copied into a List so that FindAll can use findPrimaryIndex
      ' as its predicate.
      For Each idx As Dao.Index In table.Indexes
        listOfIndexes.Add(idx)
      Next

      Dim idxStarted As List(Of Dao.Index) = listOfIndexes.FindAll(AddressOf findPrimaryIndex)

      If idxStarted.Count = 0 Then
        Return lFields
      Else
        ' Takes the fields of the first primary index, in index order; a table without a primary
        ' key returns an empty list.
        For Each fld As Dao.Field In idxStarted(0).Fields
          lFields.Add(fld.Name)
        Next
        TraceHelp.FinTrace("Common", "getListOfPrimaryFields")
        Return lFields
      End If

    End Function

    Private Function findPrimaryIndex(ByVal index As Dao.Index) As Boolean
      Return index.Primary
    End Function

#End Region

#Region "Form Functions"

    Public Function getControlType(ByVal control As Microsoft.Office.Interop.Access.Control) As Integer
      TraceHelp.DebutTrace("Common", "getControlType")
      Dim controlType As Integer
      Try
        ' ControlType is read by late-bound reflection on the COM control and converted through
        ' its string form to Integer; any failure gives 0.
        controlType = CInt(control.GetType().InvokeMember("ControlType", Reflection.BindingFlags.GetProperty, Nothing, control, New Object() {}).ToString())
      Catch ex As Exception
        TraceHelp.FinTrace("Common", "getControlType")
        controlType = 0
      End Try
      TraceHelp.FinTrace("Common", "getControlType")
      Return controlType
    End Function


    Public Function FindControlName(ByVal section As Section, ByVal nameControl As String) As Boolean
      TraceHelp.DebutTrace("Common", "FindControlName")
      For boucle As Integer = 0 To section.Controls.Count - 1
        ' Compares by lowercasing both names, so the search ignores case, and it stops at the
        ' first control that matches.
        If CType(CType(section, Section).Controls.Item(boucle), Microsoft.Office.Interop.Access.Control).Name.ToLower() = nameControl.ToLower() Then
          TraceHelp.FinTrace("Common", "FindControlName")
          Return True
        End If
      Next
      TraceHelp.FinTrace("Common", "FindControlName")
      Return False
    End Function

#End Region

#Region "GetObject"

    ''' <summary>
    ''' Returns Nothing when no database is open, for object types other than table, query, form and
    ''' report, or when the lookup throws, for example on an unknown name. Tables and queries come
    ''' from CurrentData, while forms and reports come from CurrentProject.
    ''' </summary>
    Friend Shared Function getObjectInCurrentDb(ByVal sNameObject As String, ByVal eTypeObject As AcObjectType) As AccessObject
      TraceHelp.DebutTrace("ApplicationManager", "getObjectInCurrentDb")
      Try
        If My.Component.ApplicationManager.Application.CurrentDb Is Nothing Then
          TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
          Return Nothing
        End If
        Select Case eTypeObject
          Case AcObjectType.acTable
            TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
            Return My.Component.ApplicationManager.Application.CurrentData.AllTables.Item(sNameObject)
          Case AcObjectType.acQuery
            TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
            Return My.Component.ApplicationManager.Application.CurrentData.AllQueries.Item(sNameObject)
          Case AcObjectType.acForm
            TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
            Return My.Component.ApplicationManager.Application.CurrentProject.AllForms.Item(sNameObject)
          Case AcObjectType.acReport
            TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
            Return My.Component.ApplicationManager.Application.CurrentProject.AllReports.Item(sNameObject)
          Case Else
            TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
            Return Nothing
        End Select
      Catch ex As Exception
        TraceHelp.FinTrace("ApplicationManager", "getObjectInCurrentDb")
        Return Nothing
      End Try
    End Function
#End Region

  End Class

End Namespace
