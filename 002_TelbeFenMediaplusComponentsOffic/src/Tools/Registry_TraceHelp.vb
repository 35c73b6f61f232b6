' Reads and rewrites Office 16.0 and Outlook settings under HKEY_CURRENT_USER, mostly in save,
' change and restore steps: a save method copies a current value into a UserParameters object,
' other code changes or deletes the value, and the matching restore method writes the copy back or
' removes the value. The MRU helpers form a chain: getMruRegKey walks from the default profile
' name to a writable profile subkey, and restoreMruValues or deleteMruValues then write or remove
' values named by the hex form of an eMruType member. Traced methods bracket their work with
' TraceHelp.DebutTrace and FinTrace, which indent and unindent the shared Trace output, so each
' exit path needs its own FinTrace to keep the nesting balanced.
Imports Microsoft.Win32

Imports office = Microsoft.Office.Interop
Namespace Tools
    ''' <summary>
    ''' The class name hides Microsoft.Win32.Registry inside this class, so every hive access below
    ''' is written fully qualified, while a bare Registry.X refers to this class.
    ''' </summary>
    Friend Class Registry
        ''' <summary>
        ''' Every path below is fixed to the 16.0 hive, so targeting another Office version means
        ''' editing each constant.
        ''' </summary>
        Private Const HKCU_OFFICE As String = "Software\Microsoft\Office\16.0"
        Private Const HKCU_OFFICE_OUTLOOK As String = "Software\Microsoft\Office\16.0\Outlook"
        Private Const HKCU_OFFICE_OUTLOOK_PREFERENCES As String = "Software\Microsoft\Office\16.0\Outlook\Preferences"
        Private Const HKCU_OFFICE_OUTLOOK_CONTACT As String = "Software\Microsoft\Office\16.0\Outlook\Contact"
        Private Const HKCU_OFFICE_COMMON_GENERAL As String = "Software\Microsoft\Office\16.0\Common\General"
        Private Const HKCU_OFFICE_OUTLOOK_EXPLORER As String = "Software\Microsoft\Office\16.0\Outlook\Office Explorer"
        Private Const HKCU_OFFICE_OUTLOOK_OPTIONS_GENERAL As String = "Software\Microsoft\Office\16.0\Outlook\Options\General"
        Private Const HKCU_OFFICE_OUTLOOK_AUTODISCOVER As String = "Software\Microsoft\Office\16.0\Outlook\AutoDiscover"
        Private Const HKCU_OFFICE_OUTLOOK_PROFILE As String = "Software\Microsoft\Office\16.0\Outlook\Profiles"

        ''' <summary>
        ''' Returns True only when ApptReminders exists and CBool accepts its string form as true: a
        ''' DWORD 1 gives "1", which becomes True, and 0 gives False. A missing key or value gives
        ''' False.
        ''' </summary>
        Function getApptReminder() As Boolean
            Dim regkey As RegistryKey = Nothing
            TraceHelp.DebutTrace((Me.GetType).ToString, "getRegistryApptReminder")

            Try
                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_PREFERENCES, False)

                If regkey IsNot Nothing Then
                    If Not regkey.GetValue("ApptReminders") Is Nothing AndAlso CBool(regkey.GetValue("ApptReminders").ToString) = True Then
                        TraceHelp.FinTrace((Me.GetType).ToString, "getRegistryApptReminder")
                        Return True
                    Else
                        TraceHelp.FinTrace((Me.GetType).ToString, "getRegistryApptReminder")
                        Return False
                    End If
                Else
                    TraceHelp.FinTrace((Me.GetType).ToString, "getRegistryApptReminder")
                    Return False
                End If

            Catch ex As Exception
                ' No Return follows the Catch, so an exception, such as CBool rejecting a
                ' non-numeric string, makes the function yield the Boolean default False.
                TraceHelp.FinTrace((Me.GetType).ToString, "getRegistryApptReminder")
            Finally

                ' Finally also runs after the Return statements above, so the key is closed on
                ' every path.
                If regkey IsNot Nothing Then
                    regkey.Close()
                End If
                regkey = Nothing

            End Try
        End Function

        ''' <summary>
        ''' With the DWord kind, True is stored as 1 and False as 0, the form getApptReminder reads
        ''' back. A missing Preferences key means nothing is written and no key is created;
        ''' exceptions are swallowed after the closing trace.
        ''' </summary>
        Sub setApptReminder(ByVal bValue As Boolean)
            Dim regkey As RegistryKey = Nothing
            TraceHelp.DebutTrace((Me.GetType).ToString, "setRegistryApptReminder")

            Try
                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_PREFERENCES, True)

                If regkey IsNot Nothing Then
                    regkey.SetValue("ApptReminders", bValue, RegistryValueKind.DWord)
                End If
                TraceHelp.FinTrace((Me.GetType).ToString, "setRegistryApptReminder")
            Catch ex As Exception
                TraceHelp.FinTrace((Me.GetType).ToString, "setRegistryApptReminder")
            Finally

                If regkey IsNot Nothing Then
                    regkey.Close()
                End If
                regkey = Nothing

            End Try
        End Sub

        ''' <summary>
        ''' Forces ConfirmName and ConfirmAddress to 0, but only when the Contact key already
        ''' exists. saveConfirmContactKey must run first, or the values it copies will already be
        ''' the zeros written here and restoreConfirmContactKey cannot put the earlier values back.
        ''' </summary>
        Sub verifyContact()
            Dim regkey As RegistryKey = Nothing
            regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_CONTACT, True)

            If regkey IsNot Nothing Then
                regkey.SetValue("ConfirmName", 0, RegistryValueKind.DWord)
                regkey.SetValue("ConfirmAddress", 0, RegistryValueKind.DWord)
                regkey.Close()
            End If

        End Sub

        ''' <summary>
        ''' Copies the two Contact values into userparam without changing the registry. A value that
        ''' is absent leaves its field untouched, so whatever the field held before, -1 included, is
        ''' what restoreConfirmContactKey later acts on.
        ''' </summary>
        Sub saveConfirmContactKey(ByVal userparam As UserParameters)

            Dim regkey As RegistryKey = Nothing
            TraceHelp.DebutTrace((Me.GetType).ToString, "saveRegistryKey")
            regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_CONTACT, True)


            If regkey IsNot Nothing Then
                If regkey.GetValue("ConfirmAddress") IsNot Nothing Then
                    userparam.confirmAddress = CInt(regkey.GetValue("ConfirmAddress"))
                End If

                If regkey.GetValue("ConfirmName") IsNot Nothing Then
                    userparam.confirmName = CInt(regkey.GetValue("ConfirmName"))
                End If
                regkey.Close()

            End If
            TraceHelp.FinTrace((Me.GetType).ToString, "saveRegistryKey")
        End Sub

        Sub restoreConfirmContactKey(ByVal userparam As UserParameters)
            Dim regkey As RegistryKey = Nothing
            TraceHelp.DebutTrace((Me.GetType).ToString, "restoreRegistryKey")

            ' -1 means no value was captured, so the else branch deletes any value present instead
            ' of writing one. This puts a value that was absent before saving back to absent.
            If userparam.confirmAddress <> -1 Then

                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_CONTACT, True)
                If regkey Is Nothing Then
                    ' The key returned by CreateSubKey is closed at once, so the key is opened again
                    ' with write access.
                    Microsoft.Win32.Registry.CurrentUser.CreateSubKey(HKCU_OFFICE_OUTLOOK_CONTACT).Close()
                    regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_CONTACT, True)
                End If
                ' The field is an Integer stored as a DWORD, matching the CInt read in
                ' saveConfirmContactKey.
                regkey.SetValue("ConfirmAddress", userparam.confirmAddress, RegistryValueKind.DWord)
                regkey.Close()

            Else

                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_CONTACT, True)
                If regkey IsNot Nothing Then
                    If regkey.GetValue("ConfirmAddress") IsNot Nothing Then
                        regkey.DeleteValue("ConfirmAddress")
                    End If
                    regkey.Close()
                End If

            End If

            ' Same rule for ConfirmName, handled on its own, so one value can be written back
            ' while the other is deleted.
            If userparam.confirmName <> -1 Then

                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_CONTACT, True)
                If regkey Is Nothing Then
                    Microsoft.Win32.Registry.CurrentUser.CreateSubKey(HKCU_OFFICE_OUTLOOK_CONTACT).Close()
                    regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_CONTACT, True)
                End If

                regkey.SetValue("ConfirmName", userparam.confirmName, RegistryValueKind.DWord)
                regkey.Close()

            Else

                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_CONTACT, True)
                If regkey IsNot Nothing Then
                    If regkey.GetValue("ConfirmName") IsNot Nothing Then
                        regkey.DeleteValue("ConfirmName")
                    End If
                    regkey.Close()
                End If

            End If
            TraceHelp.FinTrace((Me.GetType).ToString, "restoreRegistryKey")

        End Sub

        ''' <summary>
        ''' Falls back to "Signatures" when either the Common\General key or its Signatures value is
        ''' missing. The key is closed before the value is tested, because the value is already held
        ''' in a local.
        ''' </summary>
        Function getSignatureFolderName() As String
            Dim regkey As RegistryKey = Nothing
            TraceHelp.DebutTrace((Me.GetType).ToString, "getSignatureFolderName")
            regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_COMMON_GENERAL, False)
            If regkey IsNot Nothing Then
                Dim signatures As Object = regkey.GetValue("Signatures")
                regkey.Close()
                If Not signatures Is Nothing Then
                    TraceHelp.FinTrace((Me.GetType).ToString, "getSignatureFolderName")
                    Return signatures.ToString
                Else
                    TraceHelp.FinTrace((Me.GetType).ToString, "getSignatureFolderName")
                    Return "Signatures"
                End If
            Else
                TraceHelp.FinTrace((Me.GetType).ToString, "getSignatureFolderName")
                Return "Signatures"
            End If
        End Function

        ''' <summary>
        ''' When Namespaces exists, its data is moved into userparam and the value is deleted from
        ''' the key. When it is absent, the moveFolderMRU value is deleted from the current
        ''' profile's MRU key instead, and nothing is stored in userparam.
        ''' </summary>
        Sub saveNameSpaceKey(ByVal userparam As UserParameters)
            Dim regkey As RegistryKey = Nothing
            Dim com As New Common
            TraceHelp.DebutTrace((Me.GetType).ToString, "saveRegistryKey")

            regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_EXPLORER, True)

            If regkey IsNot Nothing Then
                If regkey.GetValue("Namespaces") IsNot Nothing Then
                    ' The value is kept as an untyped Object; restoreNameSpaceKey writes it back
                    ' with the Binary kind.
                    userparam.namespaces = regkey.GetValue("Namespaces")
                    regkey.DeleteValue("Namespaces")
                    regkey.Close()
                Else
                    ' getMruRegKey hands over an open key, or Nothing. deleteMruValues accepts
                    ' Nothing and does not close the key, so it is closed here.
                    Dim mruRegKey As RegistryKey = getMruRegKey()
                    deleteMruValues(mruRegKey, eMruType.moveFolderMRU)
                    If mruRegKey IsNot Nothing Then
                        mruRegKey.Close()
                    End If
                    regkey.Close()
                End If
            End If
            TraceHelp.FinTrace((Me.GetType).ToString, "saveRegistryKey")
        End Sub

        ''' <summary>
        ''' Does nothing unless saveNameSpaceKey captured a value. Otherwise it creates the Explorer
        ''' key if needed and writes the data back.
        ''' </summary>
        Sub restoreNameSpaceKey(ByVal userparam As UserParameters)
            Dim regkey As RegistryKey = Nothing
            TraceHelp.DebutTrace((Me.GetType).ToString, "restoreRegistryKey")

            If userparam.namespaces IsNot Nothing Then

                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_EXPLORER, True)
                If regkey Is Nothing Then
                    Microsoft.Win32.Registry.CurrentUser.CreateSubKey(HKCU_OFFICE_OUTLOOK_EXPLORER).Close()
                    regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_EXPLORER, True)
                End If
                regkey.SetValue("Namespaces", userparam.namespaces, RegistryValueKind.Binary)
                regkey.Close()

            End If

            TraceHelp.FinTrace((Me.GetType).ToString, "restoreRegistryKey")
        End Sub

        ''' <summary>
        ''' No return type is declared, so the result is an Object that holds the DefaultProfile
        ''' string, or Nothing when the Outlook key or the value is missing.
        ''' </summary>
        Function getCurrentProfileName()
            Dim currentProfileName As String
            Dim regKey As String = HKCU_OFFICE_OUTLOOK
            Dim regkey2 As RegistryKey = Nothing
            TraceHelp.DebutTrace((Me.GetType).ToString, "getCurrentProfileName")
            regkey2 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regKey, False)
            If regkey2 IsNot Nothing Then
                If regkey2.GetValue("DefaultProfile") IsNot Nothing Then
                    currentProfileName = regkey2.GetValue("DefaultProfile").ToString
                Else
                    currentProfileName = Nothing
                End If
                regkey2.Close()
            Else
                currentProfileName = Nothing
            End If
            TraceHelp.FinTrace((Me.GetType).ToString, "getCurrentProfileName")
            Return currentProfileName
        End Function

        ''' <summary>
        ''' Returns an open, writable key for the default profile's data subkey, or Nothing when any
        ''' step of the walk fails. The caller owns the returned key and must close it.
        ''' </summary>
        Function getMruRegKey() As RegistryKey
            Dim regKeyName As String = HKCU_OFFICE_OUTLOOK
            Dim regKey2 As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"
            Dim ssmValueDefaultProfile As String = "DefaultProfile"
            Dim DataSubKeyMRA As String = "0a0d020000000000c000000000000046"
            Dim currentProfileName As String = ""
            Dim regkey As RegistryKey = Nothing
            TraceHelp.DebutTrace((Me.GetType).ToString, "getMruRegKey")

            ' Windows versions 6.1 and later, including 10.x, read profiles under the Outlook key
            ' with a "Profiles\" prefix, as the Office 16.0 hive does. Older versions go through
            ' the Windows Messaging Subsystem profiles key.
            If ((Environment.OSVersion.Version.Major = 6 And Environment.OSVersion.Version.Minor > 0) Or Environment.OSVersion.Version.Major > 6) Then
                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regKeyName, False)
            Else
                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regKey2, False)
            End If
            ' Needs both the start key and its DefaultProfile value. For example, version 6.1
            ' opens the Outlook key and then "Profiles\<name>", while version 6.0 opens the
            ' Messaging Subsystem key and then "<name>" directly.
            If regkey IsNot Nothing AndAlso regkey.GetValue(ssmValueDefaultProfile) IsNot Nothing Then
                currentProfileName = regkey.GetValue(ssmValueDefaultProfile).ToString

                ' Each parent is closed as soon as its child is open, so at most one intermediate
                ' handle is held at a time and only the final key is left open.
                Dim parentKey As RegistryKey = regkey
                If ((Environment.OSVersion.Version.Major = 6 And Environment.OSVersion.Version.Minor > 0) Or Environment.OSVersion.Version.Major > 6) Then
                    regkey = parentKey.OpenSubKey("Profiles\" + currentProfileName, True)
                Else
                    regkey = parentKey.OpenSubKey(currentProfileName, True)
                End If
                parentKey.Close()
                If Not regkey Is Nothing Then
                    parentKey = regkey
                    regkey = parentKey.OpenSubKey(DataSubKeyMRA, True)
                    parentKey.Close()
                    If Not regkey Is Nothing Then
                        TraceHelp.FinTrace((Me.GetType).ToString, "getMruRegKey")
                        Return regkey
                    End If
                End If
            End If
            ' On a failure path, this closes the last key still held. If the walk already replaced
            ' it with Nothing, there is nothing left to close.
            If regkey IsNot Nothing Then
                regkey.Close()
            End If
            TraceHelp.FinTrace((Me.GetType).ToString, "getMruRegKey")
            Return Nothing
        End Function

        ''' <summary>
        ''' Writes back each MRU blob that userParameters holds and skips any field that is Nothing,
        ''' so those values keep their current data. The key passed in is closed here, so the caller
        ''' must not use it afterwards.
        ''' </summary>
        Sub restoreMruValues(ByRef regkey As RegistryKey, ByVal userParameters As UserParameters)
            TraceHelp.DebutTrace((Me.GetType).ToString, "restoreMruValues")

            If regkey Is Nothing Then
            Else
                If userParameters.businessCardMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.businessCardMRU), userParameters.businessCardMRU, RegistryValueKind.Binary)
                End If
                If userParameters.contactMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.contactMRU), userParameters.contactMRU, RegistryValueKind.Binary)
                End If
                If userParameters.fileOpenMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.fileOpenMRU), userParameters.fileOpenMRU, RegistryValueKind.Binary)
                End If
                If userParameters.insertMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.insertMRU), userParameters.insertMRU, RegistryValueKind.Binary)
                End If
                If userParameters.moveFolderMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.moveFolderMRU), userParameters.moveFolderMRU, RegistryValueKind.Binary)
                End If
                If userParameters.newMailMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.newMailMRU), userParameters.newMailMRU, RegistryValueKind.Binary)
                End If
                If userParameters.searchMRU IsNot Nothing Then
                    regkey.SetValue(getNameMruKey(eMruType.searchMRU), userParameters.searchMRU, RegistryValueKind.Binary)
                End If
                regkey.Close()
            End If

            TraceHelp.FinTrace((Me.GetType).ToString, "restoreMruValues")

        End Sub

        ''' <summary>
        ''' The registry value names are the hexadecimal forms of these numbers, produced by
        ''' getNameMruKey, so changing a number changes which value is read or deleted.
        ''' </summary>
        Enum eMruType
            businessCardMRU = 270468139
            contactMRU = 270468166
            fileOpenMRU = 270467984
            insertMRU = 270467932
            moveFolderMRU = 270467870
            newMailMRU = 270467934
            searchMRU = 270468165
        End Enum

        ''' <summary>
        ''' Removes a single MRU value if it is present and leaves the key open for the caller to
        ''' close. A Nothing key makes the call a no-op.
        ''' </summary>
        Sub deleteMruValues(ByRef regkey As RegistryKey, ByVal e As eMruType)
            TraceHelp.DebutTrace((Me.GetType).ToString, "deleteMruValues")

            If regkey Is Nothing Then
            Else
                If regkey.GetValue(getNameMruKey(e)) IsNot Nothing Then
                    regkey.DeleteValue(getNameMruKey(e))
                End If
            End If
            TraceHelp.FinTrace((Me.GetType).ToString, "deleteMruValues")
        End Sub

        ''' <summary>
        ''' Runs the single-value overload for each of the seven eMruType members in turn. The key
        ''' stays open afterwards.
        ''' </summary>
        Sub deleteMruValues(ByRef regkey As RegistryKey)
            TraceHelp.DebutTrace((Me.GetType).ToString, "deleteMruValues")

            If regkey Is Nothing Then
            Else
                For Each e As eMruType In [Enum].GetValues(GetType(eMruType))
                    deleteMruValues(regkey, e)
                Next
            End If
            TraceHelp.FinTrace((Me.GetType).ToString, "deleteMruValues")
        End Sub

        ''' <summary>
        ''' Hex gives uppercase digits with no leading zeros; for example, 255 would give "FF".
        ''' Windows compares value names without regard to case.
        ''' </summary>
        Function getNameMruKey(ByVal etype As eMruType) As String
            Return Hex(etype).ToString
        End Function

        ''' <summary>
        ''' UserTemplates wins when present. Otherwise Templates is taken as a folder under
        ''' AppData\Microsoft, so a value "Templates" gives "&lt;AppData&gt;\Microsoft\Templates".
        ''' If Templates is missing too, the path is AppData\Microsoft itself.
        ''' </summary>
        Function TemplatePath() As String
            Dim reg As RegistryKey = Nothing
            Dim templateFolder As String = String.Empty
            ' The trace labels here are fixed strings, not Me.GetType, so the trace shows
            ' ApplicationManager.TemplateRegistryPath for this method.
            TraceHelp.DebutTrace("ApplicationManager", "TemplateRegistryPath")

            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_COMMON_GENERAL, False)
            Dim userTemplates As Object = Nothing
            Dim templates As Object = String.Empty
            If reg IsNot Nothing Then
                userTemplates = reg.GetValue("UserTemplates")
                ' The String.Empty default makes a missing Templates value combine to
                ' AppData\Microsoft itself.
                templates = reg.GetValue("Templates", String.Empty)
                reg.Close()
            End If
            ' The trace closes before the path is built, since no registry access remains after
            ' this point.
            TraceHelp.FinTrace("ApplicationManager", "TemplateRegistryPath")

            If userTemplates Is Nothing Then
                templateFolder = templates.ToString
                Return IO.Path.Combine(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString, "Microsoft").ToString, templateFolder).ToString
            Else
                Return userTemplates.ToString
            End If


        End Function

        ''' <summary>
        ''' Acts only when HKCU\Software\Microsoft\Windows Search does not exist. It then adds
        ''' PONT_STRING to Outlook's Options\General key if the value is missing, and sets
        ''' userparam.quickSearch to record that the value was added here.
        ''' </summary>
        Sub SaveFindReplace(ByVal userparam As UserParameters)
            Dim regkey As RegistryKey = Nothing
            Dim HKCU_OFFICE_SEARCH As String = "Software\Microsoft\Windows Search"
            ' This local shares the class constant's name and copies its value; Registry here
            ' means this class, not Microsoft.Win32.Registry.
            Dim HKCU_OFFICE_OUTLOOK_OPTIONS_GENERAL As String = Registry.HKCU_OFFICE_OUTLOOK_OPTIONS_GENERAL

            ' The key is opened only to test whether it exists. Close does not set the variable to
            ' Nothing, so the test on searchKey that follows still tells whether the open
            ' succeeded.
            Dim searchKey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_SEARCH, False)
            If searchKey IsNot Nothing Then
                searchKey.Close()
            End If
            If searchKey Is Nothing Then

                regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_OPTIONS_GENERAL, True)

                If regkey IsNot Nothing Then
                    ' An existing PONT_STRING is left as it is and quickSearch is not set.
                    If regkey.GetValue("PONT_STRING") Is Nothing Then
                        userparam.quickSearch = True
                        regkey.SetValue("PONT_STRING", "60,", RegistryValueKind.String)
                    End If
                    regkey.Close()
                End If
            End If

        End Sub

        ''' <summary>
        ''' Removes PONT_STRING whenever it is present, whether or not SaveFindReplace added it;
        ''' userparam.quickSearch is not consulted here.
        ''' </summary>
        Sub deleteFindReplace()
            Dim regkey As RegistryKey = Nothing
            Dim HKCU_OFFICE_OUTLOOK_OPTIONS_GENERAL As String = Registry.HKCU_OFFICE_OUTLOOK_OPTIONS_GENERAL

            regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_OPTIONS_GENERAL, True)
            If regkey IsNot Nothing Then
                If Not regkey.GetValue("PONT_STRING") Is Nothing Then
                    regkey.DeleteValue("PONT_STRING")
                End If
                regkey.Close()
            End If
        End Sub

        ''' <summary>
        ''' True only when ZeroConfigExchange exists and its string form is "1", which matches both
        ''' a DWORD 1 and the string "1". Any other value, or a missing key or value, gives False.
        ''' </summary>
        Function automaticProfil() As Boolean
            Dim regkey As RegistryKey = Nothing
            regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_AUTODISCOVER, False)

            If regkey IsNot Nothing Then
                Dim zeroConfig As Object = regkey.GetValue("ZeroConfigExchange")
                regkey.Close()
                If zeroConfig IsNot Nothing Then
                    If zeroConfig.ToString = "1" Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Searches the current session profile's subkeys for one that holds value 00036649 and
        ''' whose 001e6750 value equals the profile name. There it swaps in setValue and returns the
        ''' old data. With no such subkey, it writes into the last subkey whose name matched and
        ''' returns four zero bytes.
        ''' </summary>
        Function KeepOffline(ByVal setValue As Byte()) As Byte()

            Dim regkey As RegistryKey = Nothing
            ' Four zero bytes are returned on every path where no old value was read, including a
            ' missing Profiles key or profile subkey.
            Dim getValue As Byte() = New Byte(3) {}

            Dim bFind As Boolean = False
            Dim regkey2SubKey As String = String.Empty

            regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HKCU_OFFICE_OUTLOOK_PROFILE, True)

            If regkey IsNot Nothing Then

                Dim regkey2 As RegistryKey = Nothing

                ' The profile subkey is named after the live Outlook session's CurrentProfileName,
                ' not the DefaultProfile registry value that getMruRegKey uses.
                regkey2 = regkey.OpenSubKey(My.Component.ApplicationManager.Application.Session.CurrentProfileName, True)

                If regkey2 IsNot Nothing Then
                    For Each subKeyName As String In regkey2.GetSubKeyNames
                        Dim regkey3 As RegistryKey = regkey2.OpenSubKey(subKeyName, True)

                        Dim bValueName1 As Boolean = False
                        Dim bValueName2 As Boolean = False

                        For Each regkey3ValueName As String In regkey3.GetValueNames
                            If regkey3ValueName = "00036649" Then
                                bValueName1 = True
                            End If

                            If regkey3ValueName = "001e6750" Then
                                Dim profileValue As Object = regkey3.GetValue(regkey3ValueName)
                                Dim profileText As String
                                ' The name may be stored as bytes or as a string. Bytes are
                                ' decoded with the system default code page and trailing NUL
                                ' characters are dropped before the case-insensitive comparison.
                                If TypeOf profileValue Is Byte() Then
                                    profileText = System.Text.Encoding.Default.GetString(CType(profileValue, Byte())).TrimEnd(ChrW(0))
                                Else
                                    profileText = profileValue.ToString
                                End If
                                If profileText.ToLower = My.Component.ApplicationManager.Application.Session.CurrentProfileName.ToLower Then
                                    ' This is recorded even when the subkey lacks 00036649. A
                                    ' later matching subkey overwrites it, so the fallback uses
                                    ' the last match.
                                    regkey2SubKey = subKeyName
                                    bValueName2 = True
                                End If
                            End If
                        Next

                        ' The old data is read before the new data is written, so the caller
                        ' receives the previous bytes.
                        If bValueName1 And bValueName2 Then
                            bFind = True
                            getValue = regkey3.GetValue("00036649")
                            regkey3.SetValue("00036649", setValue, RegistryValueKind.Binary)
                            regkey3.Close()
                            Exit For
                        End If
                        regkey3.Close()

                        If bFind Then
                            Exit For
                        End If

                    Next

                    ' In this fallback, getValue is never read, so the caller again receives the
                    ' four zero bytes.
                    If bFind = False Then
                        If regkey2SubKey IsNot String.Empty Then
                            Dim regkey3 As RegistryKey = regkey2.OpenSubKey(regkey2SubKey, True)
                            If regkey3 IsNot Nothing Then
                                regkey3.SetValue("00036649", setValue, RegistryValueKind.Binary)
                                regkey3.Close()
                            End If
                        End If
                    End If
                    regkey2.Close()
                End If
                regkey.Close()
            End If
            Return getValue
        End Function
    End Class

    ''' <summary>
    ''' Shared helpers that write DEBUT and FIN lines to System.Diagnostics.Trace. Trace's indent
    ''' level is shared by all callers, so each DebutTrace must be matched by exactly one FinTrace.
    ''' </summary>
    Public Class TraceHelp
        Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)

            ' Unindenting before writing puts the FIN line at the same depth as its DEBUT line.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)

        End Sub

        Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)

            ' The Retour line is written before unindenting, so it appears at the same depth as
            ' the traced method's own output.
            Trace.TraceInformation("Retour: " & sInfo)

            Trace.Unindent()
            Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)

        End Sub

        Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)

            Trace.WriteLine("DEBUT function " & sNomClass & "." & sNomFunction)
            ' Indenting after the DEBUT line nests all output until the matching FinTrace one
            ' level deeper.
            Trace.Indent()

        End Sub
    End Class
End Namespace
