' Wraps the Windows registry for the application: it reads, writes, creates and deletes keys and
' values, lists subkeys and value names, and registers a file type. Most shared methods choose
' their hive from the shared field m_RootKey. A caller sets it through RootKey, and every new
' instance resets it to HKEY_CLASSES_ROOT, so the root must be set before the calls that depend on
' it. GetValue and SetValue ignore that root and always work in HKEY_CURRENT_USER, while KeyExists
' takes its hive as an argument. With UsePreset, key names are nested under a fixed vendor path
' below SOFTWARE and then Helper.SoftName. Listing subkeys and value names calls the ANSI advapi32
' functions directly, the rest goes through Microsoft.Win32.Registry, and most methods swallow
' errors with On Error Resume Next.
Option Compare Text
Imports System.IO
Imports Microsoft.Win32

Public Class Reg
#Region "Private const"
    Private Const E_ERR_BASE As Integer = &H80044650
    Private Const S_ERR_InvalidKeyName As String = "Invalid KeyName value"
    Private Const S_ERR_InvalidValueName As String = "Invalid value name"
    Private Const S_ERR_ComponentFailure As String = "CRegistry component failure"
    Private Const READ_CONTROL As Integer = &H20000
    Private Const STANDARD_RIGHTS_READ As Integer = (READ_CONTROL)
    Private Const SYNCHRONIZE As Integer = &H100000
    Private Const KEY_QUERY_VALUE As Short = &H1S
    Private Const KEY_SET_VALUE As Short = &H2S
    Private Const KEY_CREATE_SUB_KEY As Short = &H4S
    ''' <summary>
    ''' This right is the only one requested when GetAllSubKeys opens a key, so enumeration works on
    ''' keys the user can only read.
    ''' </summary>
    Private Const KEY_ENUMERATE_SUB_KEYS As Short = &H8S
    Private Const KEY_NOTIFY As Short = &H10S
    Private Const KEY_CREATE_LINK As Short = &H20S
    Private Const KEY_ALL_ACCESS As Short = &H3FS
    Private Const REG_OPTION_NON_VOLATILE As Short = 0
    Private Const REG_OPTION_VOLATILE As Short = 1
    Private Const REG_CREATED_NEW_KEY As Short = &H1S 'New registry key created
    Private Const REG_OPENED_EXISTING_KEY As Short = &H2S 'Existing key opened
    Private Const STANDARD_RIGHTS_ALL As Integer = &H1F0000
    Private Const SPECIFIC_RIGHTS_ALL As Short = &HFFFFS
    ''' <summary>
    ''' Every native call in this class reports success as zero, and each loop below keeps going
    ''' only while this code comes back.
    ''' </summary>
    Private Const ERROR_SUCCESS As Short = 0
    Private Const ERROR_ACCESS_DENIED As Short = 5
    Private Const ERROR_INVALID_DATA As Short = 13
    Private Const ERROR_MORE_DATA As Short = 234
    Private Const ERROR_NO_MORE_ITEMS As Short = 259
    ''' <summary>
    ''' This is the character length of the buffer GetAllSubKeys gives RegEnumKey for one subkey
    ''' name, so longer names cannot be returned whole.
    ''' </summary>
    Private Const MAX_Path As Short = (256)
    Private Const HKEY_CLASSES_ROOT As Integer = -2147483648
    Private Const REG_SZ As Short = 1 'Unicode nul terminated string
#End Region

    Private vCommonString2 As String

#Region "Declaration"
    ''' <summary>
    ''' These are the ANSI entry points, so strings are marshalled as single-byte text. The hKey
    ''' arguments are plain Integers, which lets a predefined root value from ERegRoot be passed
    ''' directly.
    ''' </summary>
    Private Declare Function RegOpenKeyEx Lib "advapi32" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    ''' <summary>
    ''' RegSetValueExA is declared three times so the data can go out as a String, as a ByRef
    ''' Integer, or as the first element of a Byte array; the marshalling follows the declared
    ''' parameter type.
    ''' </summary>
    Private Declare Function RegSetValueExStr Lib "advapi32" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal szData As String, ByVal cbData As Integer) As Integer
    Private Declare Function RegSetValueExLong Lib "advapi32" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef szData As Integer, ByVal cbData As Integer) As Integer
    Private Declare Function RegSetValueExByte Lib "advapi32" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef szData As Byte, ByVal cbData As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32" (ByVal hKey As Integer) As Integer

    ''' <summary>
    ''' This variant passes lpData by value as an Integer, so a zero can be given to ask only for
    ''' the value's type and size.
    ''' </summary>
    Private Declare Function RegQueryValueExNULL Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegQueryValueExStr Lib "advapi32" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal szData As String, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegQueryValueExLong Lib "advapi32" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef szData As Integer, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegQueryValueExByte Lib "advapi32" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef szData As Byte, ByRef lpcbData As Integer) As Integer

    Private Declare Function RegEnumKey Lib "advapi32.dll" Alias "RegEnumKeyA" (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpName As String, ByVal cbName As Integer) As Integer
    Private Declare Function RegEnumValue Lib "advapi32.dll" Alias "RegEnumValueA" (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpValueName As String, ByRef lpcbValueName As Integer, ByVal lpReserved As Integer, ByVal lpType As Integer, ByVal lpData As Integer, ByVal lpcbData As Integer) As Integer
    Private Declare Function RegQueryInfoKey Lib "advapi32.dll" Alias "RegQueryInfoKeyA" (ByVal hKey As Integer, ByVal lpClass As String, ByRef lpcbClass As Integer, ByVal lpReserved As Integer, ByRef lpcSubKeys As Integer, ByRef lpcbMaxSubKeyLen As Integer, ByRef lpcbMaxClassLen As Integer, ByRef lpcValues As Integer, ByRef lpcbMaxValueNameLen As Integer, ByRef lpcbMaxValueLen As Integer, ByRef lpcbSecurityDescriptor As Integer, ByRef lpftLastWriteTime As Long) As Integer
    Private Declare Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
    Private Declare Function RegDeleteValue Lib "advapi32.dll" Alias "RegDeleteValueA" (ByVal hKey As Integer, ByVal lpValueName As String) As Integer

    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef lpvDest As Long, ByRef lpvSource As Long, ByVal cbCopy As Integer)

    Private Declare Function ExpandEnvironmentStrings Lib "kernel32" Alias "ExpandEnvironmentStringsA" (ByVal lpSrc As String, ByVal lpDst As String, ByVal nSize As Integer) As Integer


#End Region

#Region "Property and Enum"
    ''' <summary>
    ''' Only the first and fifth members have explicit values; the others count up by one. That
    ''' gives CurrentUser &amp;H80000001, LocalMachine &amp;H80000002, Users &amp;H80000003 and
    ''' DynData &amp;H80000006, which are the native predefined root handles. This is why
    ''' GetAllSubKeys can pass the enum straight to RegOpenKeyEx.
    ''' </summary>
    Public Enum ERegRoot
        eRegRoot_HKeyClassesRoot = &H80000000 '&H80000000
        eRegRoot_HKeyCurrentUser '= &H80000001
        eRegRoot_HKeyLocalMachine '= &H80000002
        eRegRoot_HKeyUsers '= &H80000003
        eRegRoot_HKeyCurrentConfig = &H80000005
        eRegRoot_HKeyDynData '= &H80000006
    End Enum

    ''' <summary>
    ''' DWordLittleEndian repeats the value 4, so DWordBigEndian continues at 5, then Link at 6, up
    ''' to ResourceRequirementsList at 10. These match the native registry value type numbers.
    ''' </summary>
    Public Enum ERegValue
        eRegValue_None '= 0
        eRegValue_Sz '= 1
        eRegValue_ExpandSz '= 2
        eRegValue_Binary '= 3
        eRegValue_DWord '= 4
        eRegValue_DWordLittleEndian = 4
        eRegValue_DWordBigEndian '= 5
        eRegValue_Link '= 6
        eRegValue_MultiSz '= 7
        eRegValue_ResourceList '= 8
        eRegValue_FullResourceDescriptor '= 9
        eRegValue_ResourceRequirementsList '= 10
    End Enum

    Private Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Boolean
    End Structure

    ''' <summary>
    ''' The field is shared, so one root serves every caller in the process. Until RootKey is set or
    ''' an instance is created it holds 0, which equals no ERegRoot member, and so every Select Case
    ''' on it matches no branch.
    ''' </summary>
    Private Shared m_RootKey As ERegRoot
    Public Shared Property RootKey() As ERegRoot
        Get
            Return m_RootKey
        End Get
        Set(ByVal value As ERegRoot)
            m_RootKey = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Constructing any instance resets the shared root to HKEY_CLASSES_ROOT, which also overwrites
    ''' a root that another caller chose earlier.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

#Region "Methode"
    ''' <summary>
    ''' Creates or opens the subkey under the current root; CreateSubKey opens an existing key, so
    ''' an existing key also yields True. The result is True once the returned key has a name.
    ''' </summary>
    Public Shared Function CreateKey(ByRef UsePreset As Boolean, ByRef KeyName As String) As Boolean
        On Error Resume Next
        Dim rk As Microsoft.Win32.RegistryKey = Nothing
        ' With UsePreset, "Options" becomes SOFTWARE\<vendor folder>\<Helper.SoftName>\Options.
        ' KeyName is ByRef, so the caller's own variable is rewritten with this full path.
        If UsePreset Then KeyName = "SOFTWARE\Ixvonix Software\" & Helper.SoftName & "\" & KeyName

        ' If m_RootKey matches no Case, rk stays Nothing and the function falls through to its
        ' default of False.
        Select Case m_RootKey
            Case ERegRoot.eRegRoot_HKeyClassesRoot
                rk = Registry.ClassesRoot.CreateSubKey(KeyName)
            Case ERegRoot.eRegRoot_HKeyCurrentConfig
                rk = Registry.CurrentConfig.CreateSubKey(KeyName)
            Case ERegRoot.eRegRoot_HKeyCurrentUser
                rk = Registry.CurrentUser.CreateSubKey(KeyName)
            Case ERegRoot.eRegRoot_HKeyDynData
                rk = Registry.PerformanceData.CreateSubKey(KeyName)
            Case ERegRoot.eRegRoot_HKeyLocalMachine
                rk = Registry.LocalMachine.CreateSubKey(KeyName)
            Case ERegRoot.eRegRoot_HKeyUsers
                rk = Registry.Users.CreateSubKey(KeyName)
        End Select

        If rk.Name IsNot Nothing Then CreateKey = True
    End Function

    ''' <summary>
    ''' Deletes a key without reporting the result: DeleteSubKey raises for a missing key or one
    ''' that still has subkeys, and On Error Resume Next swallows that error.
    ''' </summary>
    Public Shared Sub DeleteKey(ByRef UsePreset As Boolean, ByRef KeyName As String)
        On Error Resume Next
        Dim ActKey As String = ""
        If UsePreset Then
            ActKey = "SOFTWARE\Ixvonix Software\" & Helper.SoftName & "\" & KeyName
        Else
            ActKey = KeyName
        End If
        Select Case m_RootKey
            Case ERegRoot.eRegRoot_HKeyClassesRoot
                Registry.ClassesRoot.DeleteSubKey(ActKey)
            Case ERegRoot.eRegRoot_HKeyCurrentConfig
                Registry.CurrentConfig.DeleteSubKey(ActKey)
            Case ERegRoot.eRegRoot_HKeyCurrentUser
                Registry.CurrentUser.DeleteSubKey(ActKey)
            Case ERegRoot.eRegRoot_HKeyDynData
                Registry.PerformanceData.DeleteSubKey(ActKey)
            Case ERegRoot.eRegRoot_HKeyLocalMachine
                Registry.LocalMachine.DeleteSubKey(ActKey)
            Case ERegRoot.eRegRoot_HKeyUsers
                Registry.Users.DeleteSubKey(ActKey)
        End Select
    End Sub

    ''' <summary>
    ''' When ThrowError is set, a failure is shown to the user through SoftFunctions.Message with
    ''' the key path and value name; nothing is rethrown, and the caller only sees the Boolean
    ''' result.
    ''' </summary>
    Public Shared Function DeleteValue(ByRef UsePreset As Boolean, ByVal KeyName As String, ByVal ValueName As String, ByVal ThrowError As Boolean) As Boolean
        Dim Failed As Boolean = False
        Dim ActKey As String = ""
        Try
            If UsePreset Then
                ActKey = "SOFTWARE\Ixvonix Software\" & Helper.SoftName & "\" & KeyName
            Else
                ActKey = KeyName
            End If

            Select Case m_RootKey
                ' The key is opened with write rights and the value removed from it.
                Case ERegRoot.eRegRoot_HKeyClassesRoot
                    Registry.ClassesRoot.OpenSubKey(ActKey, True).DeleteValue(ValueName)
                Case ERegRoot.eRegRoot_HKeyCurrentConfig
                    Registry.CurrentConfig.OpenSubKey(ActKey, True).DeleteValue(ValueName)
                Case ERegRoot.eRegRoot_HKeyCurrentUser
                    ' HKEY_CURRENT_USER and HKEY_LOCAL_MACHINE open the key with explicit SetValue
                    ' rights and close it afterwards. A missing key makes OpenSubKey return
                    ' Nothing, so the next line raises and the Catch below returns False.
                    Dim ActReg = Registry.CurrentUser.OpenSubKey(ActKey, RegistryKeyPermissionCheck.ReadWriteSubTree, Security.AccessControl.RegistryRights.SetValue)
                    ActReg.DeleteValue(ValueName)
                    ActReg.Close()
                Case ERegRoot.eRegRoot_HKeyDynData
                    Registry.PerformanceData.OpenSubKey(ActKey, True).DeleteValue(ValueName)
                Case ERegRoot.eRegRoot_HKeyLocalMachine
                    Dim ActReg = Registry.LocalMachine.OpenSubKey(ActKey, RegistryKeyPermissionCheck.ReadWriteSubTree, Security.AccessControl.RegistryRights.SetValue)
                    ActReg.DeleteValue(ValueName)
                    ActReg.Close()
                Case ERegRoot.eRegRoot_HKeyUsers
                    Registry.Users.OpenSubKey(ActKey, True).DeleteValue(ValueName)
            End Select
        Catch ex As Exception
            If ThrowError Then SoftFunctions.Message(Helper.Messkeys.FileManager, 146, ex.Message, ActKey & "\" & ValueName, MsgBoxStyle.Critical, Helper.SoftName)
            ' Failed is set only here, so the function returns True on success and False after any
            ' exception.
            Failed = True
        End Try
        Return Not Failed
    End Function

    '---------------------------GetAllSubKeys()---------------------------
    'Return number of subkeys of this key. Passes back in SubKeys() array
    Public Shared Function GetAllSubKeys(ByVal KeyName As String, ByRef SubKeys() As String) As Integer
        On Error Resume Next

        Dim lRetVal As Integer 'result of the API functions
        Dim hKey As Integer 'handle of open key
        Dim lValueType As Integer 'Type of data held in the value
        Dim sName As String 'for storage of a subkey's name
        Dim iLen As Integer 'length of subkey name string
        Dim i As Integer 'loop counter
        Dim iCharPos As Integer 'position of NULL in subkey string
        '--- NOTE: we only retrieve a single level of subkeys--not the entire tree
        SubKeys = Nothing
        GetAllSubKeys = 0

        ' m_RootKey is passed as the native root handle. Because hKey stays 0 when the open fails,
        ' the close at the end is skipped.
        lRetVal = RegOpenKeyEx(m_RootKey, KeyName, 0, KEY_ENUMERATE_SUB_KEYS, hKey)

        'Any subkeys?
        Do While lRetVal = ERROR_SUCCESS
            ' The buffer is rebuilt on each pass so that no characters from the previous subkey
            ' name remain in it.
            sName = New String(vbNullChar, MAX_Path)
            iLen = Len(sName)

            ' The index i counts up until RegEnumKey stops returning success, as it does once the
            ' index passes the last subkey, and that ends the loop.
            lRetVal = RegEnumKey(hKey, i, sName, iLen)
            If lRetVal = ERROR_SUCCESS Then
                GetAllSubKeys = GetAllSubKeys + 1
                ' The array grows by one slot per name; with three subkeys it ends with upper
                ' bound 3, and slots 1 to 3 hold the names.
                ReDim Preserve SubKeys(GetAllSubKeys)

                'Get this subkey's name
                iCharPos = InStr(sName, Chr(0), vbTextCompare)
                ' The name ends at the first NUL in the buffer; a buffer with no NUL is cut to its
                ' full length instead.
                If iCharPos > 0 Then
                    SubKeys(GetAllSubKeys) = Left$(sName, (iCharPos - 1))
                Else
                    SubKeys(GetAllSubKeys) = Left$(sName, iLen)
                End If
            End If
            i = i + 1
            'get the next subkeyname
        Loop

        'Close up.
        If hKey <> 0 Then Call RegCloseKey(hKey)
    End Function
    '---------------------------end of GetAllSubKeys()---------------------------


    '------------------------------------GetAllValueNames----------------------------------------
    Public Shared Function GetAllValueNames(ByVal KeyName As String) As ArrayList
        On Error Resume Next

        Dim lRetVal As Integer 'result of the API functions
        Dim hKey As Integer 'handle of opened key
        Dim ValueDataType As Integer
        Dim ValueLen As Integer
        Dim ValueName As String
        Dim i As Integer
        Dim lBufferSize As Long
        Dim NumVals As Integer
        Dim MaxValueLen As Integer
        GetAllValueNames = New ArrayList
        i = 0

        lRetVal = RegOpenKeyEx(m_RootKey, KeyName, 0, KEY_QUERY_VALUE, hKey)
        If lRetVal = ERROR_SUCCESS Then
            'Find out how many values we have for this key
            Dim lngReserved As Integer 'not used, must be 0
            Dim sClass As String 'not used by Win95/98, 0 length string for NT
            Dim lngClassLen As Integer 'ByVal. for Win95/98 returns 0, for NT returns 4
            Dim lngTotalSubKeys As Integer 'number of subkeys that the current key has
            Dim lngMaxSubKeyLen As Integer 'length of longest subkey name
            Dim lngMaxClassLen As Integer 'length of longest class name
            Dim lngMaxValueNameLen As Integer 'length of longest value
            Dim lngSecDescriptor As Integer 'not used. for Win95/98, 0. for NT, 4
            Dim dt As Decimal 'last write time FILETIME struct
            Dim ClassName As String 'class name for the key
            ClassName = "" 'We probably don't need the class name
            ' RegQueryInfoKey supplies the length of the longest value name, and the loop below
            ' sizes each name buffer from that length.
            lRetVal = RegQueryInfoKey(hKey, ClassName, lngClassLen, lngReserved, lngTotalSubKeys, lngMaxSubKeyLen, lngMaxClassLen, NumVals, lngMaxValueNameLen, MaxValueLen, lngSecDescriptor, dt)
            Do While lRetVal = ERROR_SUCCESS
                'Prepare the buffer to hold the value.
                ValueLen = lngMaxValueNameLen + 1
                ValueName = New String(vbNullChar, ValueLen)

                If ValueLen = 0 Then ValueLen = 1
                lRetVal = RegEnumValue(hKey, i, ValueName, ValueLen, 0, ValueDataType, 0, 0)
                'if an error - abort
                If lRetVal = ERROR_SUCCESS Then
                    ' After a successful call ValueLen holds the copied name's length without the
                    ' NUL. For a name "Path" in a 9-character buffer it is 4, so Left keeps
                    ' "Path".
                    ValueName = Left(ValueName, ValueLen)
                    GetAllValueNames.Add(ValueName)
                End If
                ' The index advances on every pass, and the loop ends at the first call that does
                ' not return success.
                i = i + 1
            Loop 'retrieve the next value
        End If
        'Close up if we opened the key
        If hKey <> Nothing Then Call RegCloseKey(hKey)
    End Function
    '------------------------------------End GetAllValueNames
    Public Shared Function GetValue(ByRef UsePreset As Boolean, ByVal KeyName As String, ByVal ValueName As String, Optional ByVal DefaultValue As Object = Nothing) As Object
        On Error Resume Next
        If UsePreset Then
            KeyName = "SOFTWARE\Ixvonix Software\" & Helper.SoftName & "\" & KeyName
        End If
        GetValue = Registry.GetValue("HKEY_CURRENT_USER\" & KeyName, ValueName, DefaultValue)
        If GetValue Is Nothing Then GetValue = DefaultValue
    End Function
    '--------------
    Public Shared Function GetValueOtherKeys(ByVal KeyName As String, ByVal ValueName As String, Optional ByVal DefaultValue As Object = Nothing) As Object
        Dim RetVal As Object = Nothing

        Try
            Dim Key As Microsoft.Win32.RegistryKey = Nothing
            Select Case m_RootKey
                Case ERegRoot.eRegRoot_HKeyClassesRoot
                    Key = Registry.ClassesRoot.OpenSubKey(KeyName)
                Case ERegRoot.eRegRoot_HKeyCurrentConfig
                    Key = Registry.CurrentConfig.OpenSubKey(KeyName)
                Case ERegRoot.eRegRoot_HKeyCurrentUser
                    Key = Registry.CurrentUser.OpenSubKey(KeyName)
                Case ERegRoot.eRegRoot_HKeyDynData
                    Key = Registry.PerformanceData.OpenSubKey(KeyName)
                Case ERegRoot.eRegRoot_HKeyLocalMachine
                    Key = Registry.LocalMachine.OpenSubKey(KeyName)
                Case ERegRoot.eRegRoot_HKeyUsers
                    Key = Registry.Users.OpenSubKey(KeyName)
            End Select
            RetVal = Key.GetValue(ValueName)
        Catch ex As Exception
            Dim retstr As String = ex.Message
        End Try

        If RetVal Is Nothing Then RetVal = DefaultValue
        Return RetVal
    End Function

    ''' <summary>
    ''' Opens an existing key under the shared root for writing and stores the value, with its
    ''' registry type inferred from the object. The key is not created: if it is missing, Key is
    ''' Nothing and the write error is skipped silently.
    ''' </summary>
    Public Shared Sub SetValueOtherKeys(ByVal UsePreset As Boolean, ByVal KeyName As String, ByVal ValueName As String, ByVal Value As Object)
        On Error Resume Next
        If UsePreset Then
            KeyName = "SOFTWARE\Ixvonix Software\" & Helper.SoftName & "\" & KeyName
        End If
        Dim Key As Microsoft.Win32.RegistryKey = Nothing
        Select Case m_RootKey
            Case ERegRoot.eRegRoot_HKeyClassesRoot
                Key = Registry.ClassesRoot.OpenSubKey(KeyName, True)
            Case ERegRoot.eRegRoot_HKeyCurrentConfig
                Key = Registry.CurrentConfig.OpenSubKey(KeyName, True)
            Case ERegRoot.eRegRoot_HKeyCurrentUser
                Key = Registry.CurrentUser.OpenSubKey(KeyName, True)
            Case ERegRoot.eRegRoot_HKeyDynData
                Key = Registry.PerformanceData.OpenSubKey(KeyName, True)
            Case ERegRoot.eRegRoot_HKeyLocalMachine
                Key = Registry.LocalMachine.OpenSubKey(KeyName, True)
            Case ERegRoot.eRegRoot_HKeyUsers
                Key = Registry.Users.OpenSubKey(KeyName, True)
        End Select
        Key.SetValue(ValueName, Value)
    End Sub
    '-----------------------
    'Returns true if the key exists
    Public Shared Function KeyExists(ByVal UsePreset As Boolean, ByVal KeyName As String, ByVal KeyType As ERegRoot) As Boolean
        On Error Resume Next
        If UsePreset Then
            KeyName = "SOFTWARE\Ixvonix Software\" & Helper.SoftName & "\" & KeyName
        End If
        ' The key is opened for reading only, so a key the user may only read is found too.
        ' Roots other than these three always give False.
        If KeyType = ERegRoot.eRegRoot_HKeyCurrentUser Then
            Dim currUserKey As Microsoft.Win32.RegistryKey
            currUserKey = Registry.CurrentUser.OpenSubKey(KeyName) 'Gets the path, read only
            If currUserKey IsNot Nothing Then KeyExists = True Else KeyExists = False
        ElseIf KeyType = ERegRoot.eRegRoot_HKeyLocalMachine Then
            Dim currUserKey As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey(KeyName)
            If currUserKey IsNot Nothing Then KeyExists = True Else KeyExists = False
        ElseIf KeyType = ERegRoot.eRegRoot_HKeyClassesRoot Then
            Dim currUserKey As Microsoft.Win32.RegistryKey = Registry.ClassesRoot.OpenSubKey(KeyName)
            If currUserKey IsNot Nothing Then KeyExists = True Else KeyExists = False
        End If
    End Function
    '-----------------
    'Sets a value and creates the key if necessary.
    Public Shared Sub SetValue(ByRef UsePreset As Boolean, ByVal KeyName As String, ByVal ValueName As String, ByVal Value As Object, Optional ByVal ValueType As RegistryValueKind = RegistryValueKind.String)
        On Error Resume Next
        If UsePreset Then
            KeyName = "SOFTWARE\Ixvonix Software\" & Helper.SoftName & "\" & KeyName
        End If
        Registry.SetValue("HKEY_CURRENT_USER\" & KeyName, ValueName, Value, ValueType)
    End Sub
    '-----------------
#End Region

#Region "Private"
    ''' <summary>
    ''' Expands environment-variable references in sData with two calls to the ANSI API: the first
    ''' call, given a size of 0, returns the required length, and the second fills a buffer of that
    ''' size.
    ''' </summary>
    Private Function ExpandEnvStr(ByRef sData As String) As String
        On Error Resume Next

        Dim lRetVal As Integer
        Dim sTemp As String = ""

        'First call to see how big the buffer needs to be
        lRetVal = ExpandEnvironmentStrings(sData, sTemp, lRetVal)

        'Make a buffer of the exact size needed and call again
        'NOTE: the extra [-1] in there removes the Chr$(0) that
        'gets appended because API strings are null-terminated.
        sTemp = New String(vbNullChar, lRetVal - 1)

        'Again call the API, passing the buffer that the string
        'is copied into. Note that since Chr$(0) is used to null-
        'terminate the string, it counts as a character so we need
        'the extra [-1] above or it'll have this annoying Chr$(0)
        'tacked onto the end of the value.
        lRetVal = ExpandEnvironmentStrings(sData, sTemp, lRetVal)

        'Return the value to the caller
        ExpandEnvStr = sTemp
    End Function
    ''' <summary>
    ''' Runs from the constructor; because m_RootKey is shared, the reset affects every caller, not
    ''' just this instance.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        On Error Resume Next
        'If no key is set externally, default to HKEY_CLASSES_ROOT
        m_RootKey = ERegRoot.eRegRoot_HKeyClassesRoot
    End Sub
#End Region

#Region "Extend"
    ' Register a file extension to be opened by this application
    Public Shared Function AssociateFile(ByVal Extension As String, ByRef Description As String, ByRef Icon As String) As Boolean
        On Error Resume Next
        Dim AssoBase As String = My.Application.Info.AssemblyName & Extension
        'Create registry key
        Dim ActKey As Microsoft.Win32.RegistryKey
        Dim File As String = Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".exe")
        'Extension
        ActKey = Registry.ClassesRoot.CreateSubKey(Extension, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        ActKey.SetValue("", AssoBase) 'Typ: PRIBENIXSim.DSSE
        ActKey.SetValue("ContentType", "application/" & Description)
        ActKey.Close()
        'Descripion
        ActKey = Registry.ClassesRoot.CreateSubKey(AssoBase, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        ActKey.SetValue("", Description)
        ActKey.Close()
        'Icon
        ActKey = Registry.ClassesRoot.CreateSubKey(AssoBase & "\DefaultIcon", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        ' Under Option Compare Text this test is True for any non-empty string; otherwise Main.ico
        ' from the application folder is used as the icon.
        If Icon > "" Then
            ActKey.SetValue("", Icon) 'PRIBENIXSim.DSSE
        Else
            ActKey.SetValue("", Path.Combine(My.Application.Info.DirectoryPath, "Main.ico"))
        End If

        ActKey.Close()
        'Caller
        ActKey = Registry.ClassesRoot.CreateSubKey(AssoBase & "\shell\open\command", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        ' The executable path and %1 are each quoted, so paths with spaces reach the program as
        ' single arguments; with the program at C:\Apps\App.exe the command reads
        ' "C:\Apps\App.exe" "%1".
        Dim ActVal As String = """" & File & """ ""%1"""
        ActKey.SetValue("", ActVal)
        ActKey.Close()
        ' Under On Error Resume Next a failed step leaves Err set, so only a full success is True.
        AssociateFile = (Err.Number = 0)
    End Function

    ''' <summary>
    ''' Returns the .NET root key's name for the given root; for example CurrentUser gives
    ''' HKEY_CURRENT_USER and DynData gives HKEY_PERFORMANCE_DATA. A value that matches no Case
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetRegistryPath(ByVal rot As ERegRoot) As String
        On Error Resume Next
        Select Case rot
            Case ERegRoot.eRegRoot_HKeyClassesRoot
                GetRegistryPath = Registry.ClassesRoot.Name
            Case ERegRoot.eRegRoot_HKeyCurrentConfig
                GetRegistryPath = Registry.CurrentConfig.Name
            Case ERegRoot.eRegRoot_HKeyCurrentUser
                GetRegistryPath = Registry.CurrentUser.Name
            Case ERegRoot.eRegRoot_HKeyDynData
                GetRegistryPath = Registry.PerformanceData.Name
            Case ERegRoot.eRegRoot_HKeyLocalMachine
                GetRegistryPath = Registry.LocalMachine.Name
            Case ERegRoot.eRegRoot_HKeyUsers
                GetRegistryPath = Registry.Users.Name
        End Select
    End Function
#End Region

End Class
