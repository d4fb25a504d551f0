' Wraps the .NET Microsoft.Win32 registry API behind an enum of root hives. Callers get key
' checks, key creation and deletion, typed value reads and writes, and listings of a key's values
' and child keys. Each public method first resolves the enum to a base key through GetRegKey, then
' opens the named subkey below it, does its operation and closes that subkey. The value readers
' and writers call DoesKeyExist first, and the writers call CreateKey when the key is missing, so
' writing under a new path creates the path on the way. Most methods route failures through an On
' Error handler that closes the open handle and passes the captured error details to Err.Raise,
' while GetAllChildSubKeys catches and drops exceptions instead.
Imports Microsoft.Win32
''' <summary>
''' Has no fields, so each method depends only on its arguments and on the registry itself.
''' </summary>
Public Class INIRegistry


    ''' <summary>
    ''' Values 0 to 6 select a hive in the registry view that matches the process. The XorX values
    ''' start at 20, so XorX_CURRENT_USER is 22 and XorX_USERS is 26, and they select the same hives
    ''' in the opposite view, as GetRegKey shows.
    ''' </summary>
    Public Enum ERegistryPossibleRoots
        ' 32 Bit
        HKEY_CLASSES_ROOT
        HKEY_CURRENT_CONFIG
        HKEY_CURRENT_USER
        HKEY_DYNDATA
        HKEY_LOCAL_MACHINE
        HKEY_PERFORMANCE_DATA
        HKEY_USERS

        ' Immer mitüberprüfen, ob vom nativen Dateisystem auf den virtuellen Ordner umgeleitet wird.
        ' Registry verhält sich auch wie das Dateisystem
        '
        ' 32 Bit on 32 Bit - Reg32
        ' 32 Bit on 64 Bit - Reg64
        ' 64 Bit on 64 Bit - Reg64
        XorX_CLASSES_ROOT = 20
        XorX_CURRENT_CONFIG
        XorX_CURRENT_USER
        XorX_DYNDATA
        XorX_LOCAL_MACHINE
        XorX_PERFORMANCE_DATA
        XorX_USERS
    End Enum
    ''' <summary>
    ''' Turns an enum value into a base RegistryKey that callers open subkeys from, resolved afresh
    ''' on every call. A value matching no Case leaves regKey as Nothing, and the caller's next
    ''' member call on it then fails into that caller's error handler.
    ''' </summary>
    Private Function GetRegKey(lngRoot As ERegistryPossibleRoots) As RegistryKey
        On Error GoTo [Error]

        Dim regKey As RegistryKey = Nothing

        Select Case lngRoot
            Case ERegistryPossibleRoots.HKEY_CLASSES_ROOT
                regKey = Registry.ClassesRoot
                Exit Select
            Case ERegistryPossibleRoots.HKEY_CURRENT_CONFIG
                regKey = Registry.CurrentConfig
                Exit Select
            Case ERegistryPossibleRoots.HKEY_CURRENT_USER
                regKey = Registry.CurrentUser
                Exit Select
            Case ERegistryPossibleRoots.HKEY_DYNDATA
                regKey = Registry.PerformanceData
                Exit Select
            Case ERegistryPossibleRoots.HKEY_LOCAL_MACHINE
                regKey = Registry.LocalMachine
                Exit Select
            Case ERegistryPossibleRoots.HKEY_PERFORMANCE_DATA
                regKey = Registry.PerformanceData
                Exit Select
            Case ERegistryPossibleRoots.HKEY_USERS
                regKey = Registry.Users
                Exit Select
            Case ERegistryPossibleRoots.XorX_CLASSES_ROOT
                ' The XorX cases pick the view opposite to the process's bitness: a 64-bit process
                ' asking for XorX_LOCAL_MACHINE gets the Registry32 view of HKLM, while a 32-bit
                ' process gets Registry64, so each can reach keys that registry redirection would
                ' otherwise route elsewhere.
                If Environment.Is64BitProcess Then
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.ClassesRoot, Microsoft.Win32.RegistryView.Registry32)
                Else
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.ClassesRoot, Microsoft.Win32.RegistryView.Registry64)
                End If
                Exit Select

            Case ERegistryPossibleRoots.XorX_CURRENT_CONFIG
                If Environment.Is64BitProcess Then
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentConfig, Microsoft.Win32.RegistryView.Registry32)
                Else
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentConfig, Microsoft.Win32.RegistryView.Registry64)
                End If


                Exit Select

            Case ERegistryPossibleRoots.XorX_CURRENT_USER
                If Environment.Is64BitProcess Then
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryView.Registry32)
                Else
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryView.Registry64)
                End If
                Exit Select

            Case ERegistryPossibleRoots.XorX_DYNDATA
                If Environment.Is64BitProcess Then
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.DynData, Microsoft.Win32.RegistryView.Registry32)
                Else
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.DynData, Microsoft.Win32.RegistryView.Registry64)
                End If


                Exit Select

            Case ERegistryPossibleRoots.XorX_LOCAL_MACHINE
                If Environment.Is64BitProcess Then
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32)
                Else
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                End If

                Exit Select

            Case ERegistryPossibleRoots.XorX_PERFORMANCE_DATA
                If Environment.Is64BitProcess Then
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.PerformanceData, Microsoft.Win32.RegistryView.Registry32)
                Else
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.PerformanceData, Microsoft.Win32.RegistryView.Registry64)
                End If

                Exit Select

            Case ERegistryPossibleRoots.XorX_USERS
                If Environment.Is64BitProcess Then
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.Users, Microsoft.Win32.RegistryView.Registry32)
                Else
                    regKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.Users, Microsoft.Win32.RegistryView.Registry64)
                End If

                Exit Select

        End Select

        Return regKey
' Number, source and description are copied out of Err first because Err.Clear below wipes them,
' and the copies are what Err.Raise is given.
[Error]:
        Dim lngError As Integer = Err.Number
        Dim strSource As String = Err.Source
        Dim strDescription As String = Err.Description
        On Error Resume Next
        regKey = Nothing
        Err.Clear()
        Err.Raise(lngError, strSource, strDescription)
        Return regKey
    End Function
    ''' <summary>
    ''' Tries to open strKey read-only below the root; OpenSubKey yields Nothing for a missing key
    ''' instead of throwing, which gives the False case. The opened subkey is closed before
    ''' returning, so callers such as QueryValue and CreateValue open the key again themselves.
    ''' </summary>
    Public Function DoesKeyExist(lngRootKey As ERegistryPossibleRoots, strKey As String) As Boolean
        On Error GoTo [Error]

        Dim bReturn As Boolean

        Dim rkBase As RegistryKey = GetRegKey(lngRootKey)

        rkBase = rkBase.OpenSubKey(strKey, False)

        If rkBase Is Nothing Then
            bReturn = False
        Else
            bReturn = True
        End If

        If rkBase IsNot Nothing Then
            rkBase.Close()
            rkBase = Nothing
        End If
        Return bReturn
[Error]:
        Dim lng_error As Integer = Err.Number
        Dim strSource As String = Err.Source
        Dim strDescription As String = Err.Description
        On Error Resume Next
        ' rkBase can be Nothing here, for example when GetRegKey returned Nothing, and under
        ' Resume Next the failing Close is skipped so the cleanup still reaches Err.Raise.
        rkBase.Close()
        rkBase = Nothing
        Err.Clear()
        Err.Raise(lng_error, strSource, strDescription)
        Return bReturn
    End Function

    ''' <summary>
    ''' CreateSubKey opens the key if it already exists and otherwise creates it along with any
    ''' missing intermediate keys, so calling this on an existing path also returns True.
    ''' </summary>
    Public Function CreateKey(lngrootkey As ERegistryPossibleRoots, strKey As String) As Boolean
        On Error GoTo [Error]

        Dim bReturn As Boolean

        Dim rkBase As RegistryKey = GetRegKey(lngrootkey)

        ' rkBase is reassigned from the base key to the subkey, so the Close below acts on the
        ' subkey.
        rkBase = rkBase.CreateSubKey(strKey)
        If rkBase Is Nothing Then
            bReturn = False
        Else
            bReturn = True
        End If

        rkBase.Close()
        rkBase = Nothing
        Return bReturn
[Error]:
        Dim lng_error As Integer = Err.Number
        Dim strSource As String = Err.Source
        Dim strDescription As String = Err.Description
        On Error Resume Next
        rkBase.Close()
        rkBase = Nothing
        Err.Clear()
        Err.Raise(lng_error, strSource, strDescription)
        Return bReturn
    End Function

    Public Function DeleteKey(lngrootkey As ERegistryPossibleRoots, strKey As String, Optional bRecursive As Boolean = False) As Boolean
        On Error GoTo [Error]

        ' bReturn starts True and is never set False; success is signalled by finishing normally,
        ' and any failure, such as a missing key, goes to the error handler instead.
        Dim bReturn As Boolean = True

        Dim rkBase As RegistryKey = GetRegKey(lngrootkey)
        ' DeleteSubKey refuses a key that still has child keys, while DeleteSubKeyTree removes the
        ' key together with every key below it.
        If bRecursive Then
            rkBase.DeleteSubKeyTree(strKey)
        Else
            rkBase.DeleteSubKey(strKey)
        End If

        rkBase.Close()
        rkBase = Nothing
        Return bReturn
[Error]:
        Dim lng_error As Integer = Err.Number
        Dim strSource As String = Err.Source
        Dim strDescription As String = Err.Description
        On Error Resume Next
        rkBase.Close()
        rkBase = Nothing
        Err.Clear()
        Err.Raise(lng_error, strSource, strDescription)
        Return bReturn
    End Function

    ''' <summary>
    ''' Reads a string value and falls back to objDefault when the key or the value name is missing.
    ''' Assigning objDefault to QueryValue first leaves it as the result of any path that does not
    ''' overwrite it.
    ''' </summary>
    Public Function QueryValue(lngrootkey As ERegistryPossibleRoots, strKey As String, strValName As String, objDefault As String) As String
        Dim lngError As Integer
        Dim strSource As String
        Dim strDescription As String
        Dim rkBase As RegistryKey
        QueryValue = objDefault

        On Error GoTo [Error]

        If DoesKeyExist(lngrootkey, strKey) = False Then
            QueryValue = objDefault
        Else
            ' DoesKeyExist already opened and closed the key, so it is reopened here read-only for
            ' the actual read.
            rkBase = GetRegKey(lngrootkey)
            rkBase = rkBase.OpenSubKey(strKey)

            ' GetValue supplies objDefault when strValName is absent, and CType then converts
            ' whatever is stored, so a DWORD of 5 comes back as the string "5".
            QueryValue = CType(rkBase.GetValue(strValName, objDefault), String)
            rkBase.Close()
        End If

        rkBase = Nothing

        Exit Function
[Error]:
        lngError = Err.Number
        strSource = Err.Source
        strDescription = Err.Description
        On Error Resume Next
        ' rkBase stays Nothing when the key was missing or the failure came before it was
        ' assigned, hence the check before closing.
        If rkBase IsNot Nothing Then
            rkBase.Close()
            rkBase = Nothing

        End If
        Err.Clear()
        Err.Raise(lngError, strSource, strDescription)
    End Function
    Public Function QueryValue(lngrootkey As ERegistryPossibleRoots, strKey As String, strValName As String, objDefault As Byte()) As Byte()
        Dim lngError As Integer
        Dim strSource As String
        Dim strDescription As String
        Dim rkBase As RegistryKey
        QueryValue = objDefault

        On Error GoTo [Error]

        If DoesKeyExist(lngrootkey, strKey) = False Then
            QueryValue = objDefault
        Else
            rkBase = GetRegKey(lngrootkey)
            rkBase = rkBase.OpenSubKey(strKey)

            ' The cast to Byte() only succeeds for binary data or the default itself; a string
            ' value makes it fail and control goes to the handler.
            QueryValue = CType(rkBase.GetValue(strValName, objDefault), Byte())
            rkBase.Close()
        End If

        rkBase = Nothing

        Exit Function
[Error]:
        lngError = Err.Number
        strSource = Err.Source
        strDescription = Err.Description
        On Error Resume Next
        If rkBase IsNot Nothing Then
            rkBase.Close()
            rkBase = Nothing
        End If
        Err.Clear()
        Err.Raise(lngError, strSource, strDescription)
    End Function
    Public Function QueryValue(lngrootkey As ERegistryPossibleRoots, strKey As String, strValName As String, objDefault As Integer) As Integer
        Dim lngError As Integer
        Dim strSource As String
        Dim strDescription As String
        Dim rkBase As RegistryKey
        QueryValue = objDefault

        On Error GoTo [Error]

        If DoesKeyExist(lngrootkey, strKey) = False Then
            QueryValue = objDefault
        Else
            rkBase = GetRegKey(lngrootkey)
            rkBase = rkBase.OpenSubKey(strKey)


            ' CType accepts numeric and numeric-string data: a DWORD 7 or the string "7" both give
            ' 7, and a QWORD written by the Long CreateValue converts when it fits, while a QWORD
            ' of 3000000000 overflows into the handler.
            QueryValue = CType(rkBase.GetValue(strValName, objDefault), Integer)
            rkBase.Close()
        End If

        rkBase = Nothing

        Exit Function
[Error]:
        lngError = Err.Number
        strSource = Err.Source
        strDescription = Err.Description
        On Error Resume Next
        If rkBase IsNot Nothing Then
            rkBase.Close()
            rkBase = Nothing
        End If
        Err.Clear()
        Err.Raise(lngError, strSource, strDescription)
    End Function

    ''' <summary>
    ''' Writes a string, stored as REG_SZ, creating the key path first when it is missing. If
    ''' CreateKey returns False, the method returns False without writing anything.
    ''' </summary>
    Public Function CreateValue(lngrootkey As ERegistryPossibleRoots, strKey As String, strValName As String, objVal As String) As Boolean
        On Error GoTo [Error]

        Dim bReturn As Boolean = False

        If DoesKeyExist(lngrootkey, strKey) = False Then
            If CreateKey(lngrootkey, strKey) = False Then


                Return bReturn
            End If
        End If

        Dim rkBase As RegistryKey = GetRegKey(lngrootkey)
        ' The True argument asks for a writable handle, since SetValue cannot write through the
        ' read-only handle OpenSubKey returns by default.
        rkBase = rkBase.OpenSubKey(strKey, True)


        If rkBase IsNot Nothing Then
            rkBase.SetValue(strValName, objVal)
            ' Flush pushes the change to the registry store now instead of leaving it to the
            ' system, before the handle is closed.
            rkBase.Flush()
            bReturn = True

            rkBase.Close()
            rkBase = Nothing

        Else
            bReturn = False

        End If
        Return bReturn
[Error]:
        Dim lng_error As Integer = Err.Number
        Dim strSource As String = Err.Source
        Dim strDescription As String = Err.Description
        On Error Resume Next
        ' rkBase is declared further down, so when the failure came from DoesKeyExist or CreateKey
        ' it is still Nothing here and Resume Next skips the failing Close.
        rkBase.Close()
        rkBase = Nothing
        Err.Clear()
        Err.Raise(lng_error, strSource, strDescription)
        Return bReturn
    End Function
    Public Function CreateValue(lngrootkey As ERegistryPossibleRoots, strKey As String, strValName As String, objVal As Byte()) As Boolean
        On Error GoTo [Error]

        Dim bReturn As Boolean = False

        If DoesKeyExist(lngrootkey, strKey) = False Then
            If CreateKey(lngrootkey, strKey) = False Then


                Return bReturn
            End If
        End If

        Dim rkBase As RegistryKey = GetRegKey(lngrootkey)
        rkBase = rkBase.OpenSubKey(strKey, True)


        If rkBase IsNot Nothing Then
            ' A Byte() is stored as REG_BINARY; the key handling matches the string overload.
            rkBase.SetValue(strValName, objVal)
            rkBase.Flush()
            bReturn = True

            rkBase.Close()
            rkBase = Nothing

        Else
            bReturn = False

        End If
        Return bReturn
[Error]:
        Dim lng_error As Integer = Err.Number
        Dim strSource As String = Err.Source
        Dim strDescription As String = Err.Description
        On Error Resume Next
        rkBase.Close()
        rkBase = Nothing
        Err.Clear()
        Err.Raise(lng_error, strSource, strDescription)
        Return bReturn
    End Function

    Public Function CreateValue(lngrootkey As ERegistryPossibleRoots, strKey As String, strValName As String, objVal As Integer) As Boolean
        On Error GoTo [Error]

        Dim bReturn As Boolean = False

        If DoesKeyExist(lngrootkey, strKey) = False Then
            If CreateKey(lngrootkey, strKey) = False Then


                Return bReturn
            End If
        End If

        Dim rkBase As RegistryKey = GetRegKey(lngrootkey)
        rkBase = rkBase.OpenSubKey(strKey, True)


        If rkBase IsNot Nothing Then
            ' SetValue infers REG_DWORD from the Integer argument.
            rkBase.SetValue(strValName, objVal)
            rkBase.Flush()
            bReturn = True

            rkBase.Close()
            rkBase = Nothing

        Else
            bReturn = False

        End If
        Return bReturn
[Error]:
        Dim lng_error As Integer = Err.Number
        Dim strSource As String = Err.Source
        Dim strDescription As String = Err.Description
        On Error Resume Next
        rkBase.Close()
        rkBase = Nothing
        Err.Clear()
        Err.Raise(lng_error, strSource, strDescription)
        Return bReturn
    End Function

    Public Function CreateValue(lngrootkey As ERegistryPossibleRoots, strKey As String, strValName As String, objVal As Long) As Boolean
        On Error GoTo [Error]

        Dim bReturn As Boolean = False

        If DoesKeyExist(lngrootkey, strKey) = False Then
            If CreateKey(lngrootkey, strKey) = False Then


                Return bReturn
            End If
        End If

        Dim rkBase As RegistryKey = GetRegKey(lngrootkey)
        rkBase = rkBase.OpenSubKey(strKey, True)


        If rkBase IsNot Nothing Then
            ' The QWord kind is passed explicitly because SetValue without a kind stores a Long as
            ' a string. With it the number is kept as REG_QWORD, which the Integer QueryValue can
            ' read back only when it fits in 32 bits.
            rkBase.SetValue(strValName, objVal, Microsoft.Win32.RegistryValueKind.QWord)
            rkBase.Flush()
            bReturn = True

            rkBase.Close()
            rkBase = Nothing

        Else
            bReturn = False

        End If
        Return bReturn
[Error]:
        Dim lng_error As Integer = Err.Number
        Dim strSource As String = Err.Source
        Dim strDescription As String = Err.Description
        On Error Resume Next
        rkBase.Close()
        rkBase = Nothing
        Err.Clear()
        Err.Raise(lng_error, strSource, strDescription)
        Return bReturn
    End Function

    ''' <summary>
    ''' Opens the key for writing and returns False when that gives Nothing, which covers a missing
    ''' key.
    ''' </summary>
    Public Function DeleteValue(lngrootkey As ERegistryPossibleRoots, strKey As String, strValName As String) As Boolean
        On Error GoTo [Error]

        Dim bReturn As Boolean = False


        Dim rkBase As RegistryKey = GetRegKey(lngrootkey)
        rkBase = rkBase.OpenSubKey(strKey, True)


        If rkBase IsNot Nothing Then
            ' DeleteValue given only a name fails when the value does not exist, so a missing
            ' value reaches the error handler instead of returning False.
            rkBase.DeleteValue(strValName)
            rkBase.Flush()
            bReturn = True

            rkBase.Close()
            rkBase = Nothing

        Else
            bReturn = False

        End If
        Return bReturn
[Error]:
        Dim lng_error As Integer = Err.Number
        Dim strSource As String = Err.Source
        Dim strDescription As String = Err.Description
        On Error Resume Next
        rkBase.Close()
        rkBase = Nothing
        Err.Clear()
        Err.Raise(lng_error, strSource, strDescription)
        Return bReturn
    End Function
    ''' <summary>
    ''' Fills two parallel lists: entry i of nStrings is a value name and entry i of nValues is that
    ''' value's data as text, so after a normal return both lists have the same length.
    ''' </summary>
    Public Function QueryAllValues(lngrootkey As ERegistryPossibleRoots, strKey As String, ByRef nStrings As List(Of String), ByRef nValues As List(Of String)) As Boolean
        Dim lng_error As Integer
        Dim strSource As String
        Dim strDescription As String
        Dim rkBase As RegistryKey
        Dim bReturn As Boolean = False
        ' The lists are cleared before the error handler is armed, so a Nothing list fails
        ' straight to the caller; a missing key returns False with both lists empty.
        nStrings.Clear()
        nValues.Clear()
        On Error GoTo [Error]

        If DoesKeyExist(lngrootkey, strKey) = False Then
            bReturn = False
        Else
            rkBase = GetRegKey(lngrootkey)
            rkBase = rkBase.OpenSubKey(strKey)
            Dim key As String

            For Each key In rkBase.GetValueNames()

                nStrings.Add(key)
                ' ToString gives readable text for strings and numbers, so a DWORD 5 becomes "5",
                ' but a binary value becomes "System.Byte[]" and a multi-string value
                ' "System.String[]" instead of their contents.
                nValues.Add(rkBase.GetValue(key).ToString)
            Next
            rkBase.Close()
            bReturn = True
        End If

        rkBase = Nothing
        Return bReturn
[Error]:

        lng_error = Err.Number
        strSource = Err.Source
        strDescription = Err.Description
        On Error Resume Next
        If rkBase IsNot Nothing Then
            rkBase.Close()
            rkBase = Nothing
        End If
        Err.Clear()
        Err.Raise(lng_error, strSource, strDescription)
        Return bReturn
    End Function

    ' Liste mit allen Schlüsseln die direkt unterhalb angegebenen Schlüssel liegen
    Public Function GetAllChildSubKeys(lngrootkey As ERegistryPossibleRoots, strKey As String) As List(Of String)
        Dim list As New List(Of String)
        Dim objRootKey As RegistryKey
        ' Unlike the other methods, any exception is caught and dropped here, so a failure returns
        ' the names gathered so far, possibly none, and the caller cannot tell an error from a key
        ' without children.
        Try
            objRootKey = GetRegKey(lngrootkey)
            Dim SubKey As RegistryKey = objRootKey.OpenSubKey(strKey)
            ' A missing key makes OpenSubKey return Nothing, which leaves the list empty.
            If Not (SubKey Is Nothing) Then


                ' GetSubKeyNames lists only the direct children, so deeper keys need a further
                ' call for each child.
                Dim arrayChildKeyNames As String() = SubKey.GetSubKeyNames()
                For Each childKeyName As String In arrayChildKeyNames


                    list.Add(childKeyName)

                Next
                SubKey.Close()
            End If
        Catch ex As Exception

        End Try

        Return list
    End Function
End Class
