''' <summary>
''' Reads and writes per-user settings in HKEY_CURRENT_USER, one subkey per Section under the
''' application's key.
''' </summary>
Public Class Registry

    Private keyValue As String

    Sub New()
        ' The trailing backslash lets Section be appended directly to form the subkey path.
        keyValue = REGISTRY_KEY
    End Sub

    ''' <summary>
    ''' Any missing section or value is created and filled with DefaultValue, so a first read also
    ''' persists the default. DefaultValue must not be Nothing, because SetValue rejects null and
    ''' the log calls ToString on it.
    ''' </summary>
    Public Function ReadRegistry(ByVal Section As String, _
                                  ByVal Key As String, _
                                  ByVal DefaultValue As Object) As Object
        Dim sectionKey As String = keyValue & Section
        Dim reg As Microsoft.Win32.RegistryKey

        ' Opened writable because a missing value may have to be written here.
        reg = My.Computer.Registry.CurrentUser.OpenSubKey(sectionKey, True)
        If reg Is Nothing Then
            ' key does not exist, so create it (will succeed even if it exists already)
            My.Computer.Registry.CurrentUser.CreateSubKey(sectionKey).Close()
            ' reopen it
            reg = My.Computer.Registry.CurrentUser.OpenSubKey(sectionKey, True)
            ' set the default value; GetValue() returns this argument if key does not exist
            reg.SetValue(Key, DefaultValue)
            ' Immediately close this key so that it can be safely reopened for read operations: 
            reg.Close()
            My.Computer.Registry.CurrentUser.Close()
            Log.logMsg(MessageType.Warning, "REG: created new key [" & Section & "] [" & Key & " / " & DefaultValue.ToString & "].")
            Return DefaultValue
        Else
            ' check if the argument is there, and fix if necessary
            If reg.GetValue(Key) Is Nothing Then
                reg.SetValue(Key, DefaultValue)
                ' Flush makes the newly written default reach storage before the value is read
                ' back.
                My.Computer.Registry.CurrentUser.Flush()
                Log.logMsg(MessageType.Warning, "REG: created new key [" & Section & "] [" & Key & "] value [" & DefaultValue.ToString & "].")
            End If
            ' The returned type follows what is stored. A value written as a String comes back as
            ' a String even when an Integer default is passed.
            ReadRegistry = reg.GetValue(Key, DefaultValue)    ' if Key is not found, return the default value
            reg.Close()
        End If

    End Function

    ''' <summary>
    ''' Creates the section if needed. Value must not be Nothing, because SetValue rejects null.
    ''' </summary>
    Public Sub WriteRegistry(ByVal Section As String, _
                             ByVal Key As String, _
                             ByVal Value As Object)

        Dim sectionKey As String = keyValue & Section
        Dim reg As Microsoft.Win32.RegistryKey

        reg = My.Computer.Registry.CurrentUser.OpenSubKey(sectionKey, True)
        If reg Is Nothing Then
            ' key does not exist, so create it (will succeed even if it exists already)
            My.Computer.Registry.CurrentUser.CreateSubKey(sectionKey).Close()
            ' reopen it
            reg = My.Computer.Registry.CurrentUser.OpenSubKey(sectionKey, True)
            ' set the default value; GetValue() returns this argument if key does not exist
            reg.SetValue(Key, Value)
            ' Immediately close this key so that it can be safely reopened for read operations: 
            reg.Close()
            My.Computer.Registry.CurrentUser.Close()
            Log.logMsg(MessageType.Warning, "REG: created new key [" & Section & "] [" & Key & "] value [" & Value.ToString & "].")
            Exit Sub
        Else
            ' write the new value
            reg.SetValue(Key, Value)
        End If
        reg.Close()
        My.Computer.Registry.CurrentUser.Close()

    End Sub

    ''' <summary>
    ''' When Section is Nothing, Key is ignored and the whole application tree is removed.
    ''' </summary>
    Public Sub DeleteRegistry(Optional ByVal Section As String = Nothing, Optional ByVal Key As String = Nothing)

        '1 parameter (Section): just delete the subkey and all values 
        '2 parameters (Section, Key): delete the specific value 
        '0 parameters: just delete all the settings created by this application 
        Dim sectionKey As String = keyValue & Section
        Dim reg As Microsoft.Win32.RegistryKey

        reg = My.Computer.Registry.CurrentUser.OpenSubKey(sectionKey, True)
        ' An absent key makes every delete a no-op instead of an error.
        If reg Is Nothing Then Exit Sub
        If Section IsNot Nothing Then
            If Key IsNot Nothing Then
                ' Passing False means a missing value does not throw.
                reg.DeleteValue(Key, False)
                Log.logMsg(MessageType.Warning, "REG: deleted key: [" & Section & "] [" & Key & "].")
            Else
                ' DeleteSubKey throws if the section has child subkeys.
                My.Computer.Registry.CurrentUser.DeleteSubKey(sectionKey)
                Log.logMsg(MessageType.Warning, "REG: deleted key: [" & Section & "].")
            End If
        Else
            My.Computer.Registry.CurrentUser.DeleteSubKeyTree(keyValue)
            Log.logMsg(MessageType.Warning, "REG: deleted all key: [" & keyValue & "].")
        End If
        reg.Close()
        My.Computer.Registry.CurrentUser.Close()
    End Sub

    Private Sub WriteString(ByVal Section As String, _
                            ByVal Key As String, _
                            ByVal Value As String)

        Dim sectionKey As String = keyValue & Section
        Dim reg As Microsoft.Win32.RegistryKey

        reg = My.Computer.Registry.CurrentUser.OpenSubKey(sectionKey, True)
        If reg Is Nothing Then
            ' key does not exist, so create it (will succeed even if it exists already)
            My.Computer.Registry.CurrentUser.CreateSubKey(sectionKey).Close()
            My.Computer.Registry.CurrentUser.Close()
            reg = My.Computer.Registry.CurrentUser.OpenSubKey(sectionKey, True)
            ' set the default value; GetValue() returns this argument if key does not exist
            Log.logMsg(MessageType.Warning, "REG: created new key: [" & Section & "] [" & Key & "] value [" & Value & "].")
        End If
        reg.SetValue(Key, Value)
        reg.Close()
        My.Computer.Registry.CurrentUser.Close()


    End Sub

    Private Sub WriteInteger(ByVal Section As String, _
                              ByVal Key As String, _
                              ByVal Value As Integer)

        Dim sectionKey As String = keyValue & Section
        Dim reg As Microsoft.Win32.RegistryKey

        reg = My.Computer.Registry.CurrentUser.OpenSubKey(sectionKey, True)
        If reg Is Nothing Then
            ' key does not exist, so create it (will succeed even if it exists already)
            My.Computer.Registry.CurrentUser.CreateSubKey(sectionKey).Close()
            My.Computer.Registry.CurrentUser.Close()
            reg = My.Computer.Registry.CurrentUser.OpenSubKey(sectionKey, True)
            ' set the default value; GetValue() returns this argument if key does not exist
            Log.logMsg(MessageType.Warning, "REG: created new key [" & Section & "] [" & Key & "] value [" & Value.ToString & "].")
        End If
        reg.SetValue(Key, Value)
        reg.Close()
        My.Computer.Registry.CurrentUser.Close()

    End Sub

End Class
