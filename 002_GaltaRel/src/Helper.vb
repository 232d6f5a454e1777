''' <summary>
''' GaltaRel's shared state: the item and folder collections the file, archive and search
''' actions work on. It inherits ValraBex.Helper, so its events, enums and shared fields are
''' reachable through GaltaRel.Helper too.
''' </summary>
Public Class Helper : Inherits ValraBex.Helper

    ''' <summary>
    ''' One listed item: a file, folder, disk or archive entry. A Structure, so a copy put into a
    ''' Tag or a collection does not change with the variable it came from.
    ''' </summary>
    Public Structure ShellFileInfo
        Dim Path As String
        Dim DisplayName As String
        Dim Pidl As IntPtr
        Dim Attribute As IO.FileAttributes
        Dim IsFolder As Boolean
        Dim IsDisk As Boolean
        Dim IsZip As Boolean
        Dim IsArchiveFile As Boolean
        Dim IsHidden As Boolean
        Dim SystemFile As Boolean
        Dim Data1 As Object
        Dim Data2 As Object
        Dim Data3 As String
        Dim Thumb As Bitmap
    End Structure

    Public Enum ScanFilesResponse
        Accepted
        Aborted
    End Enum

    ''' <summary>
    ''' Text numbers of the cryptography messages, looked up under the Info key.
    ''' </summary>
    Public Enum LNG As Short
        CrtHash = 1
        Error30
        HasHeaderButNo
        NoHeaderButHas
        NoSupCRC
    End Enum

    ''' <summary>
    ''' 1-based. Holds paths or ShellFileInfo items, depending on which routine filled it last.
    ''' </summary>
    Public Shared cFilesCol As New Collection
    Public Shared cFoldersCol As New Collection
    ''' <summary>
    ''' Set to Aborted by the host to stop a running scan, copy or archive loop.
    ''' </summary>
    Public Shared ScanResponse As ScanFilesResponse
    ''' <summary>
    ''' The part files JoinFiles puts together, in row order.
    ''' </summary>
    Public Shared JustFilesTable As New HelperTables.JustFilesDataTable

End Class
