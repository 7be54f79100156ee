Imports Microsoft.Win32
''' <summary>
''' Values 0 to 6 pick a hive in the process's own registry view. Values 20 to 26 pick the same hive
''' in the opposite view: a 64-bit process gets the 32-bit view and a 32-bit process gets the 64-bit
''' view. Each pair is exactly 20 apart, for example HKEY_LOCAL_MACHINE = 4 and OTHERVIEW_LOCAL_MACHINE =
''' 24.
''' </summary>
Public Class INIRegistry
    Sub New()
    End Sub
    Public Enum ERegistryPossibleRoots As Integer
        HKEY_CLASSES_ROOT = 0
        HKEY_CURRENT_CONFIG = 1
        HKEY_CURRENT_USER = 2
        HKEY_DYNDATA = 3
        HKEY_LOCAL_MACHINE = 4
        HKEY_PERFORMANCE_DATA = 5
        HKEY_USERS = 6
        OTHERVIEW_CLASSES_ROOT = 20
        OTHERVIEW_CURRENT_CONFIG = 21
        OTHERVIEW_CURRENT_USER = 22
        OTHERVIEW_DYNDATA = 23
        OTHERVIEW_LOCAL_MACHINE = 24
        OTHERVIEW_PERFORMANCE_DATA = 25
        OTHERVIEW_USERS = 26
    End Enum
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the given registry root.
    ''' </summary>
    ''' <param name="lngRoot">Root key.</param>
    ''' <returns>RegistryKey object.</returns>
    ''' ----------------------------------------------------------------------------------
    Private Function GetRegKey(ByVal lngRoot As INIRegistry.ERegistryPossibleRoots) As RegistryKey
        On Error GoTo errorhandler
        GetRegKey = Nothing
        ' There is no Case Else, so a value outside the enum returns Nothing. Every caller then
        ' fails on its first member call, and that error is raised to the caller.
        Select Case lngRoot
            Case INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT
                GetRegKey = Registry.ClassesRoot
            Case INIRegistry.ERegistryPossibleRoots.HKEY_CURRENT_CONFIG
                GetRegKey = Registry.CurrentConfig
            Case INIRegistry.ERegistryPossibleRoots.HKEY_CURRENT_USER
                GetRegKey = Registry.CurrentUser
            Case INIRegistry.ERegistryPossibleRoots.HKEY_DYNDATA
                GetRegKey = Registry.PerformanceData
            Case INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE
                GetRegKey = Registry.LocalMachine
            Case INIRegistry.ERegistryPossibleRoots.HKEY_PERFORMANCE_DATA
                GetRegKey = Registry.PerformanceData
            Case INIRegistry.ERegistryPossibleRoots.HKEY_USERS
                GetRegKey = Registry.Users
            Case INIRegistry.ERegistryPossibleRoots.OTHERVIEW_CLASSES_ROOT
                ' The view is chosen against the process bitness, so the same enum value resolves
                ' to different physical keys in 32-bit and 64-bit builds of the wizard.
                If Environment.Is64BitProcess Then
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.ClassesRoot, Microsoft.Win32.RegistryView.Registry32)
                Else
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.ClassesRoot, Microsoft.Win32.RegistryView.Registry64)
                End If
            Case INIRegistry.ERegistryPossibleRoots.OTHERVIEW_CURRENT_CONFIG
                If Environment.Is64BitProcess Then
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentConfig, Microsoft.Win32.RegistryView.Registry32)
                Else
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentConfig, Microsoft.Win32.RegistryView.Registry64)
                End If
            Case INIRegistry.ERegistryPossibleRoots.OTHERVIEW_CURRENT_USER
                If Environment.Is64BitProcess Then
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryView.Registry32)
                Else
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryView.Registry64)
                End If
            Case INIRegistry.ERegistryPossibleRoots.OTHERVIEW_DYNDATA
                If Environment.Is64BitProcess Then
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.DynData, Microsoft.Win32.RegistryView.Registry32)
                Else
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.DynData, Microsoft.Win32.RegistryView.Registry64)
                End If
            Case INIRegistry.ERegistryPossibleRoots.OTHERVIEW_LOCAL_MACHINE
                If Environment.Is64BitProcess Then
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32)
                Else
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                End If
            Case INIRegistry.ERegistryPossibleRoots.OTHERVIEW_PERFORMANCE_DATA
                If Environment.Is64BitProcess Then
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.PerformanceData, Microsoft.Win32.RegistryView.Registry32)
                Else
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.PerformanceData, Microsoft.Win32.RegistryView.Registry64)
                End If
            Case INIRegistry.ERegistryPossibleRoots.OTHERVIEW_USERS
                If Environment.Is64BitProcess Then
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.Users, Microsoft.Win32.RegistryView.Registry32)
                Else
                    GetRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.Users, Microsoft.Win32.RegistryView.Registry64)
                End If
        End Select
        Exit Function
errorhandler:
        ' Err is copied to locals before On Error Resume Next, because any On Error statement
        ' resets the Err object. The rethrow must use those copies. The same pattern repeats in
        ' every handler below.
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        ' Resume Next lets the cleanup run even when the failure happened before a key was
        ' assigned. The original error is then raised again, so callers never see a return value
        ' on this path.
        On Error Resume Next
        GetRegKey = Nothing
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Checks to see if a key exists.
    ''' </summary>
    ''' <param name="lngRootKey">Possible HKEY root.</param>
    ''' <param name="strKey">Sub key in HKEY to check
    ''' existence of.</param>
    ''' <returns>True if that key exists.</returns>
    ''' ----------------------------------------------------------------------------------
    Public Function DoesKeyExist(ByVal lngRootKey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String) As Boolean
        On Error GoTo errorhandler
        Dim RegKey As Microsoft.Win32.RegistryKey
        Dim bRtn As Boolean
        RegKey = GetRegKey(lngRootKey)
        ' The key is opened read-only. A missing key gives Nothing, which is reported as False.
        ' Access-denied and similar failures throw instead, so they are raised rather than
        ' returned as False.
        RegKey = RegKey.OpenSubKey(strKey, False)
        If RegKey Is Nothing Then
            bRtn = False
        Else
            bRtn = True
        End If
        If Not RegKey Is Nothing Then
            'Close if it was opened successfully
            RegKey.Close()
            RegKey = Nothing
        End If
        DoesKeyExist = bRtn
        Exit Function
errorhandler:
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        On Error Resume Next
        'Close the key just in case it was opened Or at least tried to be opened
        RegKey.Close()
        RegKey = Nothing
        DoesKeyExist = bRtn
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Creates a key.
    ''' </summary>
    ''' <param name="lngrootkey">Root key.</param>
    ''' <param name="strKey">Sub key.</param>
    ''' <returns>True if created.</returns>
    ''' ----------------------------------------------------------------------------------
    Public Function CreateKey(ByVal lngrootkey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String) As Boolean
        On Error GoTo errorhandler
        Dim RegKey As RegistryKey = Nothing
        Dim bRtn As Boolean
        RegKey = GetRegKey(lngrootkey)
        ' CreateSubKey also opens an existing key and creates any missing intermediate keys. True
        ' therefore also means the key already existed.
        RegKey = RegKey.CreateSubKey(strKey)
        If RegKey Is Nothing Then
            bRtn = False
        Else
            bRtn = True
        End If
        RegKey.Close()
        RegKey = Nothing
        CreateKey = bRtn
        Exit Function
errorhandler:
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        On Error Resume Next
        'Close the key just in case it was opened Or at least tried to be opened
        RegKey.Close()
        RegKey = Nothing
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes a key.
    ''' </summary>
    ''' <param name="lngrootkey">Root key.</param>
    ''' <param name="strKey">Sub key.</param>
    ''' <returns>True if successfully deleted.</returns>
    ''' ----------------------------------------------------------------------------------
    Public Function DeleteKey(ByVal lngrootkey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String, Optional ByVal bRecursive As Boolean = False) As Boolean
        On Error GoTo errorhandler
        Dim RegKey As RegistryKey
        ' This starts as True because every failure leaves through the error handler. When the
        ' function returns at all, the result is always True.
        Dim bRtn As Boolean = True
        RegKey = GetRegKey(lngrootkey)
        ' Without recursion, DeleteSubKey throws if the key still has children. Both calls throw
        ' when the key is missing. Either error is raised to the caller.
        If bRecursive Then
            'delete all subkeys
            RegKey.DeleteSubKeyTree(strKey)
        Else
            'Only delete this key
            RegKey.DeleteSubKey(strKey)
        End If
        RegKey.Close()
        RegKey = Nothing
        DeleteKey = bRtn
        Exit Function
errorhandler:
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        On Error Resume Next
        'Close the key just in case it was opened Or at least tried to be opened
        RegKey.Close()
        RegKey = Nothing
        DeleteKey = bRtn
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a key value.
    ''' </summary>
    ''' <param name="lngrootkey">Root key.</param>
    ''' <param name="strKey">Subkey in root key.</param>
    ''' <param name="strValName">Value to get from subkey.</param>
    ''' <param name="objDefault">String to set the reference to the value.</param>
    ''' <returns>Value read from key.</returns>
    ''' ----------------------------------------------------------------------------------
    Public Function QueryValue(ByVal lngrootkey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String, ByVal strValName As String, ByVal objDefault As String) As String
        QueryValue = objDefault
        On Error GoTo errorhandler
        Dim RegKey As RegistryKey
        Dim objValue As String
        ' The default is returned both when the key is missing and when the value name is missing,
        ' because it is also passed to GetValue.
        If Not DoesKeyExist(lngrootkey, strKey) Then
            QueryValue = objDefault
        Else
            RegKey = GetRegKey(lngrootkey)
            ' The key is opened a second time after the existence check. If it disappears in
            ' between, this returns Nothing and the next line's null error is raised.
            RegKey = RegKey.OpenSubKey(strKey)
            ' The Object result is converted implicitly to String, so a REG_DWORD comes back as
            ' its decimal text. A REG_EXPAND_SZ comes back with environment variables already
            ' expanded by GetValue.
            objValue = RegKey.GetValue(strValName, objDefault)
            QueryValue = objValue
            objValue = ""
            RegKey.Close()
        End If
        RegKey = Nothing
        Exit Function
errorhandler:
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        On Error Resume Next
        'Close the key just in case it was opened Or at least tried to be opened
        objValue = Nothing
        If Not RegKey Is Nothing Then
            RegKey.Close()
            RegKey = Nothing
        End If
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a key value.
    ''' </summary>
    ''' <param name="lngrootkey">Root key.</param>
    ''' <param name="strKey">Subkey in root key.</param>
    ''' <param name="strValName">Value to get from subkey.</param>
    ''' <param name="objDefault">Binary data to set the reference to the value.</param>
    ''' <returns>Value read from key.</returns>
    ''' ----------------------------------------------------------------------------------
    Public Function QueryValue(ByVal lngrootkey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String, ByVal strValName As String, ByVal objDefault As Byte()) As Byte()
        QueryValue = objDefault
        On Error GoTo errorhandler
        Dim RegKey As RegistryKey
        Dim objValue As Byte()
        If Not DoesKeyExist(lngrootkey, strKey) Then
            QueryValue = objDefault
        Else
            RegKey = GetRegKey(lngrootkey)
            RegKey = RegKey.OpenSubKey(strKey)
            ' A stored value that is not REG_BINARY cannot be converted to Byte(), and the
            ' resulting cast error is raised.
            objValue = RegKey.GetValue(strValName, objDefault)
            QueryValue = objValue
            objValue = Nothing
            RegKey.Close()
        End If
        RegKey = Nothing
        Exit Function
errorhandler:
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        On Error Resume Next
        'Close the key just in case it was opened Or at least tried to be opened
        objValue = Nothing
        RegKey.Close()
        RegKey = Nothing
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a value stored in the registry as an
    ''' integer.
    ''' </summary>
    ''' <param name="lngrootkey">Root key.</param>
    ''' <param name="strKey">Sub key.</param>
    ''' <param name="strValName">Value name.</param>
    ''' <param name="objDefault">Default value.</param>
    ''' ----------------------------------------------------------------------------------
    Public Function QueryValue(ByVal lngrootkey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String, ByVal strValName As String, ByVal objDefault As Integer) As Integer
        QueryValue = objDefault
        On Error GoTo errorhandler
        Dim RegKey As RegistryKey
        Dim objValue As Integer
        If Not DoesKeyExist(lngrootkey, strKey) Then
            QueryValue = objDefault
        Else
            RegKey = GetRegKey(lngrootkey)
            RegKey = RegKey.OpenSubKey(strKey)
            ' The conversion is implicit, so REG_SZ "12" yields 12. Non-numeric text raises a cast
            ' error, and a REG_QWORD too large for Integer raises an overflow error.
            objValue = RegKey.GetValue(strValName, objDefault)
            QueryValue = objValue
            RegKey.Close()
        End If
        RegKey = Nothing
        Exit Function
errorhandler:
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        On Error Resume Next
        'Close the key just in case it was opened Or at least tried to be opened
        objValue = 0
        RegKey.Close()
        RegKey = Nothing
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Creates a key of the type string.
    ''' </summary>
    ''' <param name="lngrootkey">Root key.</param>
    ''' <param name="strKey">Subkey.</param>
    ''' <param name="strValName">Key name.</param>
    ''' <param name="objVal">Value to set the key to.</param>
    ''' <returns>True if set.</returns>
    ''' ----------------------------------------------------------------------------------
    Public Function CreateValue(ByVal lngrootkey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String, ByVal strValName As String, ByVal objVal As String) As Boolean
        On Error GoTo errorhandler
        Dim RegKey As RegistryKey
        Dim bRtn As Boolean = False
        ' The key is created first when absent, because OpenSubKey(…, True) would return Nothing
        ' for a missing key.
        If Not DoesKeyExist(lngrootkey, strKey) Then
            ' False is returned without touching the value if the key cannot be created.
            If Not CreateKey(lngrootkey, strKey) Then Return bRtn
        End If
        RegKey = GetRegKey(lngrootkey)
        ' Writable access is required for SetValue. A Nothing here, for a key removed after
        ' creation, yields False.
        RegKey = RegKey.OpenSubKey(strKey, True)
        If Not RegKey Is Nothing Then
            ' A String is stored as REG_SZ.
            RegKey.SetValue(strValName, objVal)
            ' Flush commits the change to storage before reporting success.
            RegKey.Flush()
            bRtn = True
            RegKey.Close()
            RegKey = Nothing
        Else
            bRtn = False
        End If
        CreateValue = bRtn
        Exit Function
errorhandler:
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        On Error Resume Next
        'Close the key just in case it was opened Or at least tried to be opened
        RegKey.Close()
        RegKey = Nothing
        CreateValue = bRtn
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Sets the key as binary.
    ''' </summary>
    ''' <param name="lngrootkey">Root key.</param>
    ''' <param name="strKey">Subkey.</param>
    ''' <param name="strValName">Key name.</param>
    ''' <param name="objVal">Value to set the key to.</param>
    ''' <returns>True if set.</returns>
    ''' ----------------------------------------------------------------------------------
    Public Function CreateValue(ByVal lngrootkey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String, ByVal strValName As String, ByVal objVal As Byte()) As Boolean
        On Error GoTo errorhandler
        Dim RegKey As RegistryKey
        Dim bRtn As Boolean = False
        If Not DoesKeyExist(lngrootkey, strKey) Then
            If Not CreateKey(lngrootkey, strKey) Then Return bRtn
        End If
        RegKey = GetRegKey(lngrootkey)
        RegKey = RegKey.OpenSubKey(strKey, True)
        If Not RegKey Is Nothing Then
            ' SetValue infers the kind here: a Byte() is stored as REG_BINARY.
            RegKey.SetValue(strValName, objVal)
            RegKey.Flush()
            bRtn = True
            RegKey.Close()
            RegKey = Nothing
        Else
            bRtn = False
        End If
        CreateValue = bRtn
        Exit Function
errorhandler:
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        On Error Resume Next
        'Close the key just in case it was opened Or at least tried to be opened
        RegKey.Close()
        RegKey = Nothing
        CreateValue = bRtn
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Creates a value in the registry
    ''' </summary>
    ''' <param name="lngrootkey">Root key.</param>
    ''' <param name="strKey">Subkey.</param>
    ''' <param name="strValName">Key name.</param>
    ''' <param name="objVal">Integer value to set key to.</param>
    ''' <returns>True if set.</returns>
    ''' ----------------------------------------------------------------------------------
    Public Function CreateValue(ByVal lngrootkey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String, ByVal strValName As String, ByVal objVal As Integer) As Boolean
        On Error GoTo errorhandler
        Dim RegKey As RegistryKey
        Dim bRtn As Boolean = False
        If Not DoesKeyExist(lngrootkey, strKey) Then
            If Not CreateKey(lngrootkey, strKey) Then Return bRtn
        End If
        RegKey = GetRegKey(lngrootkey)
        RegKey = RegKey.OpenSubKey(strKey, True)
        If Not RegKey Is Nothing Then
            ' SetValue infers the kind here: an Integer is stored as REG_DWORD.
            RegKey.SetValue(strValName, objVal)
            RegKey.Flush()
            bRtn = True
            RegKey.Close()
            RegKey = Nothing
        Else
            bRtn = False
        End If
        CreateValue = bRtn
        Exit Function
errorhandler:
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        On Error Resume Next
        'Close the key just in case it was opened Or at least tried to be opened
        RegKey.Close()
        RegKey = Nothing
        CreateValue = bRtn
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Creates a value in the registry
    ''' </summary>
    ''' <param name="lngrootkey">Root key.</param>
    ''' <param name="strKey">Sub key.</param>
    ''' <param name="strValName">Value name.</param>
    ''' <param name="objVal">Value.</param>
    ''' <returns>True if created/returned.</returns>
    ''' ----------------------------------------------------------------------------------
    Public Function CreateValue(ByVal lngrootkey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String, ByVal strValName As String, ByVal objVal As Long) As Boolean
        On Error GoTo errorhandler
        Dim RegKey As RegistryKey
        Dim bRtn As Boolean = False
        If Not DoesKeyExist(lngrootkey, strKey) Then
            If Not CreateKey(lngrootkey, strKey) Then Return bRtn
        End If
        RegKey = GetRegKey(lngrootkey)
        RegKey = RegKey.OpenSubKey(strKey, True)
        If Not RegKey Is Nothing Then
            ' The kind is given explicitly because SetValue without a kind stores a Long as REG_SZ
            ' text. Only Integer and Byte() are inferred as REG_DWORD and REG_BINARY.
            RegKey.SetValue(strValName, objVal, RegistryValueKind.QWord)
            RegKey.Flush()
            bRtn = True
            RegKey.Close()
            RegKey = Nothing
        Else
            bRtn = False
        End If
        CreateValue = bRtn
        Exit Function
errorhandler:
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        On Error Resume Next
        'Close the key just in case it was opened Or at least tried to be opened
        RegKey.Close()
        RegKey = Nothing
        CreateValue = bRtn
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes a given value in the registry.
    ''' </summary>
    ''' <param name="lngrootkey">Root key.</param>
    ''' <param name="strKey">Sub key.</param>
    ''' <returns>True if successfully deleted, False if it failed, or was not found.</returns>
    ''' ----------------------------------------------------------------------------------
    Public Function DeleteValue(ByVal lngrootkey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String, ByVal strValName As String) As Boolean
        On Error GoTo errorhandler
        Dim RegKey As RegistryKey
        Dim bRtn As Boolean = False
        RegKey = GetRegKey(lngrootkey)
        ' The key is opened writable because deleting a value needs write access.
        RegKey = RegKey.OpenSubKey(strKey, True)
        If Not RegKey Is Nothing Then
            ' RegistryKey.DeleteValue(name) throws when the value is absent, and that error is
            ' raised to the caller. False is returned only when the key itself is missing.
            RegKey.DeleteValue(strValName)
            RegKey.Flush()
            bRtn = True
            RegKey.Close()
            RegKey = Nothing
        Else
            bRtn = False
        End If
        DeleteValue = bRtn
        Exit Function
errorhandler:
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        On Error Resume Next
        'Close the key just in case it was opened Or at least tried to be opened
        RegKey.Close()
        RegKey = Nothing
        DeleteValue = bRtn
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Queries a value in the registry
    ''' </summary>
    ''' <param name="lngrootkey">Root key.</param>
    ''' <param name="strKey">Sub key.</param>
    ''' <param name="nStrings">String array of values.</param>
    ''' <param name="nValues">Value array.</param>
    ''' <returns>True if successfully read.</returns>
    ''' ----------------------------------------------------------------------------------
    Public Function QueryAllValues(ByVal lngrootkey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String, ByRef nStrings As List(Of String), ByRef nValues As List(Of String)) As Boolean
        QueryAllValues = False
        ' Both lists must be non-Nothing. They are cleared before the error handler is installed,
        ' so a Nothing list throws straight to the caller. On a missing key the caller still gets
        ' empty lists with False.
        nStrings.Clear()
        nValues.Clear()
        On Error GoTo errorhandler
        Dim RegKey As RegistryKey
        If Not DoesKeyExist(lngrootkey, strKey) Then
            QueryAllValues = False
        Else
            RegKey = GetRegKey(lngrootkey)
            RegKey = RegKey.OpenSubKey(strKey)
            ' The two lists stay index-paired: nStrings(i) names nValues(i). The unnamed default
            ' value appears with an empty name.
            For Each sValue As String In RegKey.GetValueNames()
                nStrings.Add(sValue)
                ' ToString yields the text for REG_SZ and numbers, but only the type name
                ' ("System.Byte[]", "System.String[]") for binary and multi-string values.
                nValues.Add(RegKey.GetValue(sValue).ToString)
            Next
            RegKey.Close()
            QueryAllValues = True
        End If
        RegKey = Nothing
        Exit Function
errorhandler:
        Dim intErr As Integer = Err.Number
        Dim strErrSource As String = Err.Source
        Dim strErrDescrip As String = Err.Description
        On Error Resume Next
        'Close the key just in case it was opened Or at least tried to be opened
        If Not RegKey Is Nothing Then
            RegKey.Close()
            RegKey = Nothing
        End If
        Err.Clear()
        Err.Raise((intErr), (strErrSource), (strErrDescrip))
    End Function
    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets all child subkeys for a given key.
    ''' </summary>
    ''' <param name="lngrootkey">Root key.</param>
    ''' <param name="strKey">Sub key.</param>
    ''' <returns>List of string keys.</returns>
    ''' ----------------------------------------------------------------------------------
    Public Function GetAllChildSubKeys(ByVal lngrootkey As INIRegistry.ERegistryPossibleRoots, ByVal strKey As String) As List(Of String)
        Dim RegKey As RegistryKey
        Dim mKeys() As String
        Dim ReturnCollection As New List(Of String)
        ' Try is used here rather than On Error, since VB does not allow both in one method. Any
        ' failure, like a missing key, yields an empty list, so the two cases cannot be told
        ' apart.
        Try
            Dim MainRegKey As RegistryKey
            MainRegKey = GetRegKey(lngrootkey)
            RegKey = MainRegKey.OpenSubKey(strKey)
            ' A missing key makes OpenSubKey return Nothing, which leaves the list empty.
            If Not RegKey Is Nothing Then
                'Read all subkeys 
                mKeys = RegKey.GetSubKeyNames()
                For Each SK As String In mKeys
                    ReturnCollection.Add(SK)
                Next
            End If
        Catch ex As Exception
            'Just suppress all exceptions Return empty collection
        Finally
            If Not RegKey Is Nothing Then RegKey.Close()
        End Try
        'Return results
        GetAllChildSubKeys = ReturnCollection
        Return GetAllChildSubKeys
    End Function
End Class
