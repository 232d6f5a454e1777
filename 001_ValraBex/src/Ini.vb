Option Compare Text
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
' <summary>
' Class for handling INI files
' </summary>

Public Class Ini

#Region "Private Declare Functions"
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function GetPrivateProfileSection(ByVal lpAppName As String, <[In](), Out()>
                                                     ByVal lpReturnedString As Char(), ByVal nSize As UInteger, ByVal lpFileName As String) As UInteger

    End Function
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function WritePrivateProfileSection(ByVal lpAppName As String, <[In](), Out()>
                                                       ByVal lpString As String, ByVal lpFileName As String) As UInteger

    End Function
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Declare Ansi Function GetPrivateProfileInt Lib "kernel32" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer

#End Region
#Region "Private members"
    ''' <summary>
    ''' One path shared by all calls. The last InitCustom or InitCommon call decides which file
    ''' every read and write uses.
    ''' </summary>
    Private Shared m_sFile As String
    ''' <summary>
    ''' Set by each Get call, so it only describes the most recent read.
    ''' </summary>
    Private Shared bReadSuccess As Boolean
    Private Shared sData As String

#End Region
#Region "Properties"
    Public Property ReadSuccess() As Boolean
        Get
            On Error Resume Next
            Return bReadSuccess

        End Get

        Set(ByVal Value As Boolean)
            On Error Resume Next
            bReadSuccess = Value

        End Set


    End Property
#End Region
#Region "Methods"
    Private Sub New()
        Class_Initialization()
    End Sub

    ' Init to reading ini file from the application folder
    Public Shared Sub InitCustom(ByRef FileName As String)
        On Error Resume Next
        m_sFile = FileName
    End Sub
    'Init to reading ini file from the Lang folder
    Public Shared Sub InitCommon(ByRef FileName As String)
        On Error Resume Next
        m_sFile = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Lang\" & Helper.MyLang & "\" & FileName)
    End Sub
    'Get the number value from an inifile
    Public Shared Function GetNumVal(ByRef Section As String, ByRef Key As String) As Object
        On Error Resume Next

        GetNumVal = GetPrivateProfileInt(Section, Key, -1, m_sFile)

        ' A stored value of -1 cannot be told apart from a missing key. Both return 0 with
        ' ReadSuccess set to False.
        If CStr(GetNumVal) = "-1" Then
            'Read not successful
            bReadSuccess = False
            GetNumVal = 0

        Else
            'Read successful
            bReadSuccess = True
        End If
    End Function

    'Get string values from an INI file
    Public Shared Function GetStrValue(ByRef Section As String, ByRef Key As String) As String
        On Error Resume Next
        Const RESULT_NOT_FOUND As Integer = 0
        Dim strBuffer As String = Space(1024)
        Dim intStringSize As Integer = GetPrivateProfileString(Section, Key, "", strBuffer, strBuffer.Length, m_sFile)
        ' An empty value and a missing key both give 0, so both count as a failed read. Values
        ' longer than the 1024-character buffer are cut short.
        If intStringSize > RESULT_NOT_FOUND Then
            GetStrValue = strBuffer.Substring(0, intStringSize)
            bReadSuccess = True
            Return GetStrValue
        Else
            GetStrValue = ""
            bReadSuccess = False
        End If
    End Function
    'Save a number value to the Section/Key in INI file
    Public Shared Sub SaveNumVal(ByRef Section As String, ByRef Key As String, ByVal iData As Object)
        On Error Resume Next
        sData = iData
        WritePrivateProfileString(Section, Key, sData, m_sFile)

        'Flush
        ' Passing Nothing for section, key and value makes Windows flush its cached copy of the
        ' file to disk, so the value just written is stored before the call returns.
        WritePrivateProfileString(Nothing, Nothing, Nothing, m_sFile)
    End Sub

    'Save a string value to the Section/Key in INI file
    Public Shared Sub SaveStrVal(ByRef Section As String, ByRef Key As String, ByVal sText As String)
        On Error Resume Next

        WritePrivateProfileString(Section, Key, sText, m_sFile)

        'Flush
        ' Passing Nothing for section, key and value makes Windows flush its cached copy of the
        ' file to disk.
        WritePrivateProfileString(Nothing, Nothing, Nothing, m_sFile)
    End Sub

    Private Sub Class_Initialization()
        On Error Resume Next
        bReadSuccess = True
    End Sub
#End Region

#Region "GetINISection"
    Public Shared Function GetINISection(ByVal section As String) As [String]()
        On Error Resume Next
        Dim [return] As UInteger
        Dim buffer As UInteger = 327670

        Dim returnedString As Char() = New Char(buffer - 1) {}

        [return] = GetPrivateProfileSection(section, returnedString, buffer, m_sFile)

        ' The API returns buffer size minus 2 when the section does not fit, and 0 when it is
        ' missing or empty. Both cases give Nothing.
        If [return] = (buffer - 2) OrElse [return] = 0 Then
            Return Nothing
        End If

        Dim result As [String] = ""

        ' Entries come back null-separated, as in "a=1\0b=2\0", and are split on those nulls, so a
        ' "#" or the section's name in a value is kept. The final null is skipped so that no empty
        ' element is added at the end.
        For i As Integer = 0 To [return] - 1
            If returnedString(i) <> Chr(0) Then
                result += returnedString(i)
            Else
                If i <> ([return] - 1) Then
                    result += Chr(0)
                End If
            End If
        Next
        Dim iNISectionAry() As String
        iNISectionAry = Split(result, Chr(0))


        For i As Integer = 0 To iNISectionAry.Length - 1
            result = iNISectionAry(i)
            ' Mid is 1-based and IndexOf is 0-based, so adding 2 starts just after "=". For "a=1",
            ' IndexOf gives 1 and Mid starts at 3, giving "1". An entry without "=" is kept whole.
            result = Mid(result, result.IndexOf("=") + 2)
            iNISectionAry(i) = result
        Next
        Return iNISectionAry
    End Function

    Public Shared Function GetINISectionCustom(ByVal section As String) As [String]()
        On Error Resume Next
        Dim [return] As UInteger
        Dim buffer As UInteger = 327670

        Dim returnedString As Char() = New Char(buffer - 1) {}

        [return] = GetPrivateProfileSection(section, returnedString, buffer, m_sFile)

        If [return] = (buffer - 2) OrElse [return] = 0 Then
            Return Nothing
        End If

        Dim result As [String] = ""

        For i As Integer = 0 To [return] - 1
            If returnedString(i) <> Chr(0) Then
                result += returnedString(i)
            Else
                If i <> ([return] - 1) Then
                    result += Chr(0)
                End If
            End If
        Next
        Dim iNISectionAry() As String
        iNISectionAry = Split(result, Chr(0))

        ' Unlike GetINISection, this keeps whole "key=value" entries.
        Return iNISectionAry
    End Function
#End Region

#Region "WriteINISection"

    Public Shared Sub WriteINISectionCustom(ByVal section As String, ByVal StringAry As String())
        On Error Resume Next
        Dim [return] As UInteger

        Dim iString As String = ""
        For i As Integer = 0 To StringAry.Length - 1
            iString = iString & StringAry(i) & vbNewLine
        Next
        ' All existing keys of the section are replaced by these entries.
        [return] = WritePrivateProfileSection(section, iString, m_sFile)
        ' Eine Sektion in Profil neu schreiben.
        ' This can only set ONE section at a time.
    End Sub
#End Region
End Class
