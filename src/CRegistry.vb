' Wraps Microsoft.Win32 registry access behind a RootKey enum so callers can read, list, test,
' create, delete and write keys and values in any of five standard hives. Each method maps the
' enum to the matching Registry hive with Select Case, opens or creates the subkey where needed,
' and closes it in a Finally or before returning. Failures come back as a default value, an empty
' array or False rather than as exceptions. Most methods retry a failed local machine attempt in
' the current user hive. When that happens for a subkey containing one particular word,
' ForceCurrentUser is set, and from then on the string, integer, name-list and write methods send
' such subkeys straight to the current user hive on this instance.
Imports Microsoft.Win32

Public Class CRegistry
    ''' <summary>
    ''' Read by GetValueString, GetAllValueNameStrings, GetValueInt and SetValue. It starts False,
    ''' and nothing in this class clears it after it is set, so the redirect lasts for the object's
    ''' lifetime.
    ''' </summary>
    Public ForceCurrentUser As Boolean = False

    ''' <summary>
    ''' The numbers only label the Select Case branches in each method and are passed nowhere else.
    ''' </summary>
    Public Enum RootKey
        HKEY_CURRENT_USER = 0
        HKEY_LOCAL_MACHINE = 1
        HKEY_CLASSES_ROOT = 2
        HKEY_USERS = 3
        HKEY_CURRENT_CONFIG = 4
    End Enum



    ''' <summary>
    ''' Returns the entry as text, or DefaultValue on failure. A missing subkey leaves objKey as
    ''' Nothing, so the GetValue call throws and the Catch treats it like any other failure.
    ''' </summary>
    Public Function GetValueString(ByVal Key As RootKey, ByVal SubKey As String, ByVal Entry As String, ByVal DefaultValue As String) As Object
        'This function reads the registry and returns a string based on the subkey parameter given
        Dim objKey As RegistryKey = Nothing
        Try
            ' Once a machine-wide attempt has failed for a subkey that holds the word matched below
            ' (in any case), reads of such subkeys go to the current user's hive whatever Key says.
            If ForceCurrentUser And InStr(LCase(SubKey), "gameex") > 0 Then
                objKey = Registry.CurrentUser.OpenSubKey(SubKey)
            Else
                Select Case Key
                    Case RootKey.HKEY_CURRENT_USER
                        objKey = Registry.CurrentUser.OpenSubKey(SubKey)
                    Case RootKey.HKEY_LOCAL_MACHINE
                        objKey = Registry.LocalMachine.OpenSubKey(SubKey)
                    Case RootKey.HKEY_USERS
                        objKey = Registry.Users.OpenSubKey(SubKey)
                    Case RootKey.HKEY_CURRENT_CONFIG
                        objKey = Registry.CurrentConfig.OpenSubKey(SubKey)
                    Case RootKey.HKEY_CLASSES_ROOT
                        objKey = Registry.ClassesRoot.OpenSubKey(SubKey)
                End Select
            End If
            Return objKey.GetValue(Entry, DefaultValue).ToString()
        Catch
            ' Only a local machine failure is retried, in the current user hive under the same
            ' subkey path. Other hives go straight to DefaultValue.
            If Key = RootKey.HKEY_LOCAL_MACHINE Then
                Try
                    objKey = Registry.CurrentUser.OpenSubKey(SubKey)
                    ' The flag is set before the read, so it stays set even if the current user
                    ' key is also missing and DefaultValue is returned.
                    If InStr(LCase(SubKey), "gameex") > 0 Then ForceCurrentUser = True
                    ' On this path the stored object is returned as it is, without ToString, so a
                    ' number stays a number.
                    Return objKey.GetValue(Entry, DefaultValue)
                Catch
                End Try
            End If
            Return DefaultValue
        Finally
            ' Closes whichever key was opened last. On the fallback path that is the current user
            ' key.
            If Not objKey Is Nothing Then objKey.Close()
        End Try
    End Function

    'USED TO GET ALL VALUE NAMES UNDER A KEY
    Public Function GetAllValueNameStrings(ByVal Key As RootKey, ByVal SubKey As String) As String()
        ' This method honours the redirect flag but never sets it, and it has no hive fallback.
        Dim objKey As RegistryKey = Nothing
        Try
            If ForceCurrentUser And InStr(LCase(SubKey), "gameex") > 0 Then
                objKey = Registry.CurrentUser.OpenSubKey(SubKey)
            Else
                Select Case Key
                    Case RootKey.HKEY_CURRENT_USER
                        objKey = Registry.CurrentUser.OpenSubKey(SubKey)
                    Case RootKey.HKEY_LOCAL_MACHINE
                        objKey = Registry.LocalMachine.OpenSubKey(SubKey)
                    Case RootKey.HKEY_USERS
                        objKey = Registry.Users.OpenSubKey(SubKey)
                    Case RootKey.HKEY_CURRENT_CONFIG
                        objKey = Registry.CurrentConfig.OpenSubKey(SubKey)
                    Case RootKey.HKEY_CLASSES_ROOT
                        objKey = Registry.ClassesRoot.OpenSubKey(SubKey)
                End Select
            End If
            ' A missing subkey makes objKey Nothing, which throws and yields an empty array rather
            ' than Nothing, so callers can loop over the result without a check.
            Return objKey.GetValueNames()
        Catch
            Return New String() {}
        Finally
            If Not objKey Is Nothing Then objKey.Close()
        End Try
    End Function

    Public Function GetValueInt(ByVal Key As RootKey, ByVal SubKey As String, ByVal Entry As String, ByVal DefaultValue As Integer) As Integer
        'This function reads the registry and returns an integer based on the subkey parameter given
        Dim objKey As RegistryKey = Nothing
        Try
            If ForceCurrentUser And InStr(LCase(SubKey), "gameex") > 0 Then
                objKey = Registry.CurrentUser.OpenSubKey(SubKey)
            Else
                Select Case Key
                    Case RootKey.HKEY_CURRENT_USER
                        objKey = Registry.CurrentUser.OpenSubKey(SubKey)
                    Case RootKey.HKEY_LOCAL_MACHINE
                        objKey = Registry.LocalMachine.OpenSubKey(SubKey)
                    Case RootKey.HKEY_USERS
                        objKey = Registry.Users.OpenSubKey(SubKey)
                    Case RootKey.HKEY_CURRENT_CONFIG
                        objKey = Registry.CurrentConfig.OpenSubKey(SubKey)
                    Case RootKey.HKEY_CLASSES_ROOT
                        objKey = Registry.ClassesRoot.OpenSubKey(SubKey)
                End Select
            End If
            ' CType follows Visual Basic conversion rules, so a DWORD of 12 or a string entry of
            ' "12" both come back as 12. A string such as "abc" throws InvalidCastException and
            ' goes to the Catch.
            Return CType(objKey.GetValue(Entry, DefaultValue), Integer)
        Catch e As Exception
            ' Because the conversion is inside the Try, a non-numeric value in the local machine
            ' hive also sends the read to the current user hive and can set the flag.
            If Key = RootKey.HKEY_LOCAL_MACHINE Then
                Try
                    objKey = Registry.CurrentUser.OpenSubKey(SubKey)
                    If InStr(LCase(SubKey), "gameex") > 0 Then ForceCurrentUser = True
                    Return CInt(objKey.GetValue(Entry, DefaultValue))
                Catch
                End Try
            End If
            Return DefaultValue
        Finally
            If Not objKey Is Nothing Then objKey.Close()
        End Try
    End Function

    Public Function KeyExists(ByVal Key As RootKey, ByVal SubKey As String) As Boolean
        Dim objKey As RegistryKey = Nothing
        Try
            ' ForceCurrentUser is not consulted here, so this checks the hive that Key names.
            Select Case Key
                Case RootKey.HKEY_CURRENT_USER
                    objKey = Registry.CurrentUser.OpenSubKey(SubKey)
                Case RootKey.HKEY_LOCAL_MACHINE
                    objKey = Registry.LocalMachine.OpenSubKey(SubKey)
                Case RootKey.HKEY_USERS
                    objKey = Registry.Users.OpenSubKey(SubKey)
                Case RootKey.HKEY_CURRENT_CONFIG
                    objKey = Registry.CurrentConfig.OpenSubKey(SubKey)
                Case RootKey.HKEY_CLASSES_ROOT
                    objKey = Registry.ClassesRoot.OpenSubKey(SubKey)
            End Select
            If Not objKey Is Nothing Then Return True Else Return False
        Catch e As Exception
            ' Reached only when opening throws, for example on refused access. An absent local
            ' machine key returns False above without checking the current user hive.
            If Key = RootKey.HKEY_LOCAL_MACHINE Then
                Try
                    objKey = Registry.CurrentUser.OpenSubKey(SubKey)
                    If Not objKey Is Nothing Then Return True Else Return False
                Catch
                End Try
            End If
            Return False
        Finally
            If Not objKey Is Nothing Then objKey.Close()
        End Try
    End Function

    'Opens the appropriate key and creates it if it doesn't exist yet
    Public Function CreateKey(ByVal Key As RootKey, ByVal SubKey As String) As Boolean
        Dim objKey As RegistryKey = Nothing
        Try
            ' CreateSubKey opens the key if it already exists, so True means the key is present
            ' afterwards, not that it is new. A Key outside the five enum members matches no case
            ' and still returns True.
            Select Case Key
                Case RootKey.HKEY_CURRENT_USER
                    objKey = Registry.CurrentUser.CreateSubKey(SubKey)
                Case RootKey.HKEY_LOCAL_MACHINE
                    objKey = Registry.LocalMachine.CreateSubKey(SubKey)
                Case RootKey.HKEY_USERS
                    objKey = Registry.Users.CreateSubKey(SubKey)
                Case RootKey.HKEY_CURRENT_CONFIG
                    objKey = Registry.CurrentConfig.CreateSubKey(SubKey)
                Case RootKey.HKEY_CLASSES_ROOT
                    objKey = Registry.ClassesRoot.CreateSubKey(SubKey)
            End Select
            Return True
        Catch e As Exception
            ' This fallback does not set ForceCurrentUser, unlike the readers.
            If Key = RootKey.HKEY_LOCAL_MACHINE Then
                Try
                    'You can try creating the key in HKEY_CURRENT_USER instead,
                    'under the correct SubKey
                    objKey = Registry.CurrentUser.CreateSubKey(SubKey)
                    Return True
                Catch e2 As Exception
                End Try
            End If
        Finally
            If Not objKey Is Nothing Then objKey.Close()
        End Try

        ' Reached when the first attempt threw and either Key was not local machine or the current
        ' user creation also threw. The Finally has already closed any key that was opened.
        Return False
    End Function

    'deletes a subkey
    Public Function DeleteKey(ByVal Key As RootKey, ByVal SubKey As String) As Boolean
        Try
            ' DeleteSubKeyTree removes the subkey with all its children and throws when the subkey
            ' does not exist, so a missing key returns False. No fallback hive and no redirect
            ' apply here.
            Select Case Key
                Case RootKey.HKEY_CURRENT_USER
                    Registry.CurrentUser.DeleteSubKeyTree(SubKey)
                Case RootKey.HKEY_LOCAL_MACHINE
                    Registry.LocalMachine.DeleteSubKeyTree(SubKey)
                Case RootKey.HKEY_USERS
                    Registry.Users.DeleteSubKeyTree(SubKey)
                Case RootKey.HKEY_CURRENT_CONFIG
                    Registry.CurrentConfig.DeleteSubKeyTree(SubKey)
                Case RootKey.HKEY_CLASSES_ROOT
                    Registry.ClassesRoot.DeleteSubKeyTree(SubKey)
            End Select
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    Public Function SetValue(ByVal Key As RootKey, _
          ByVal SubKey As String, ByVal Item As String, ByVal Value As Object, _
          ByVal CreateIfNotExist As Boolean) As Boolean

        ' SetValue returns True only when the value was stored. Every open attempt asks for write
        ' access.
        Dim objKey As RegistryKey = Nothing
        Try
            ' Like the readers, once the flag is set writes to the subkeys they match go to the
            ' current user's hive whatever Key says.
            If ForceCurrentUser And InStr(LCase(SubKey), "gameex") > 0 Then
                objKey = Registry.CurrentUser.OpenSubKey(SubKey, True)
            Else
                Select Case Key
                    Case RootKey.HKEY_CURRENT_USER
                        objKey = Registry.CurrentUser.OpenSubKey(SubKey, True)
                    Case RootKey.HKEY_LOCAL_MACHINE
                        objKey = Registry.LocalMachine.OpenSubKey(SubKey, True)
                    Case RootKey.HKEY_USERS
                        objKey = Registry.Users.OpenSubKey(SubKey, True)
                    Case RootKey.HKEY_CURRENT_CONFIG
                        objKey = Registry.CurrentConfig.OpenSubKey(SubKey, True)
                    Case RootKey.HKEY_CLASSES_ROOT
                        objKey = Registry.ClassesRoot.OpenSubKey(SubKey, True)
                End Select
            End If
            ' A missing key gives Nothing without an exception; when CreateIfNotExist asks, it is
            ' created in the hive the write goes to, and the write is tried again.
            If objKey Is Nothing And CreateIfNotExist Then
                ' The recursive call passes CreateIfNotExist as False, so it recurses at most
                ' once. Trace: with the flag set and Key local machine, the key is created under
                ' the current user hive, and the repeat call is redirected there by the same flag.
                ' If CreateKey fails, objKey stays Nothing and the write step returns False.
                If CreateKey(If(ForceCurrentUser And InStr(LCase(SubKey), "gameex") > 0, RootKey.HKEY_CURRENT_USER, Key), SubKey) Then Return SetValue(Key, SubKey, Item, Value, False)
            End If
        Catch
            ' This branch runs only when opening throws, such as on refused access; a missing key
            ' is handled above.
            If Key = RootKey.HKEY_LOCAL_MACHINE Then
                Try
                    ' Here the flag is set before the current user key is opened. CreateIfNotExist
                    ' is not used on this path, so a missing current user key ends in False at the
                    ' write step.
                    If InStr(LCase(SubKey), "gameex") > 0 Then ForceCurrentUser = True
                    objKey = Registry.CurrentUser.OpenSubKey(SubKey, True)
                Catch e2 As Exception
                    Return False
                End Try
            ElseIf CreateIfNotExist Then
                ' For other hives, the key is created and reopened for writing. Any failure here
                ' returns False without writing.
                If CreateKey(Key, SubKey) = False Then Return False
                Try
                    Select Case Key
                        Case RootKey.HKEY_CURRENT_USER
                            objKey = Registry.CurrentUser.OpenSubKey(SubKey, True)
                        Case RootKey.HKEY_LOCAL_MACHINE
                            objKey = Registry.LocalMachine.OpenSubKey(SubKey, True)
                        Case RootKey.HKEY_USERS
                            objKey = Registry.Users.OpenSubKey(SubKey, True)
                        Case RootKey.HKEY_CURRENT_CONFIG
                            objKey = Registry.CurrentConfig.OpenSubKey(SubKey, True)
                        Case RootKey.HKEY_CLASSES_ROOT
                            objKey = Registry.ClassesRoot.OpenSubKey(SubKey, True)
                    End Select
                Catch
                    Return False
                End Try
            Else
                Return False
            End If
        End Try

        Try
            ' A missing key that was not created, or a Nothing value, writes nothing and returns False.
            If Not objKey Is Nothing And Not Value Is Nothing Then
                ' RegistryKey.SetValue picks the registry type from the .NET type. For example, an
                ' Integer such as 5 becomes a DWORD, and a String becomes a string value.
                objKey.SetValue(Item, Value)
                objKey.Close()
                Return True
            End If
        Catch e As Exception
            'This error occures when the set fails
            Try
                ' Close is wrapped because it runs inside a handler, and an exception from it
                ' would otherwise propagate to the caller.
                objKey.Close()
            Catch
            End Try
            Return False
        End Try
        ' Closes a key that was opened but not written to because Value was Nothing.
        If Not objKey Is Nothing Then objKey.Close()
        Return False
    End Function
End Class
