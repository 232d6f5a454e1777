' Holds the archive settings shared by every archiver class. LoadArchOpt fills the shared OPT
' structure from stored settings under the Archiver key, and GetArchType maps a file name's
' extension to an archive type. Derived classes such as Compressions read OPT and write their byte
' counts into CMP. OPT carries only zero defaults until LoadArchOpt runs, so it must be called
' before any option is relied on.
Option Compare Text

Imports System.IO
Imports Microsoft.WindowsAPICodePack.Shell
Imports ValraBex

Namespace Archive
''' <summary>
''' Being MustInherit, it is used only through derived classes, though its shared members are also
''' reachable through the class name.
''' </summary>
Public MustInherit Class ArchHelper
    ''' <summary>
    ''' Per-instance result holder: Compressions sets its InitCount to the input length and its
    ''' OutCount to the compressed length.
    ''' </summary>
    Public CMP As Helper.ActionResults
    ''' <summary>
    ''' GetArchType never returns DefaultArch; a name with an unrecognised extension yields ZIP, the
    ''' value 0.
    ''' </summary>
    Public Enum ArchType
        ZIP = 0
        TAR = 1
        BZIP2 = 2
        GZIP = 3
        RAR = 4
        DefaultArch = 5
    End Enum
    ''' <summary>
    ''' Options come in groups: a Use flag with its Data value and, where present, a Type.
    ''' LoadArchOpt reads them from settings whose names end in 0, 1 and 2 respectively.
    ''' </summary>
    Public Structure ArchOptions
        'generel compresion options
        Public ArchiveType As ArchType
        Public CompressSameDir As Boolean

        'generel decompression options
        Public DeCompressSameDir As Boolean

        'Exclude Options


        Public ExcludeFilesUseCM As Boolean
        Public ExcludeFilesDataCM As String
        Public ExcludeAttrUseCM As Boolean 'Compresion
        Public ExcludeAttrDataCM As String 'Compresion
        Public IncludeHiddenCM As Boolean
        Public BeforeDateUseCM As Boolean
        Public BeforeDateDataCM As Date
        Public BeforeDateTypeCM As String 'modif/created/accessed
        Public AfterDateUseCM As Boolean
        Public AfterDateDataCM As Date
        Public AfterDateTypeCM As String 'modif/created/accessed
        Public SizeLargerUseCM As Boolean
        Public SizeLargerDataCM As Long
        Public SizeLargerTypeCM As String 'B/KB/MB/GB
        Public SizeSmallerUseCM As Boolean
        Public SizeSmallerDataCM As Long
        Public SizeSmallerTypeCM As String 'B/KB/MB/GB

        'Decompression
        Public UsePreffDirDE As Boolean
        Public PreffDirDE As String 'Destination Directory
        Public SkipIfOlderDE As Boolean
        Public OverwiteDE As Boolean
        Public ExcludeFilesUseDE As Boolean
        Public ExcludeFilesDataDE As String
        Public ExcludeAttrUseDE As Boolean 'Decompression
        Public ExcludeAttrDataDE As String 'Decompression
        Public BeforeDateUseDE As Boolean
        Public BeforeDateDataDE As Date
        Public AfterDateUseDE As Boolean
        Public AfterDateDataDE As Date
        Public SizeLargerUseDE As Boolean
        Public SizeLargerDataDE As Long
        Public SizeLargerTypeDE As String 'B/KB/MB/GB
        Public SizeSmallerUseDE As Boolean
        Public SizeSmallerDataDE As Long
        Public SizeSmallerTypeDE As String 'B/KB/MB/GB

        Public BZIP2Level As Byte 'Bzip2 compression level
        Public ZIPLevel As Byte

        Public BufferSize As Integer

        Public CreateArchiveDir As Boolean
    End Structure
    ''' <summary>
    ''' Shared, so one set of options serves every instance and subclass. Until LoadArchOpt runs,
    ''' the Booleans are False, numbers are 0, strings are Nothing and ArchiveType is ZIP.
    ''' </summary>
    Public Shared OPT As ArchOptions

    ''' <summary>
    ''' Reads every option from the settings store, passing a key path, a value name and a fallback
    ''' for each. Under On Error Resume Next, a read or conversion that throws leaves that field
    ''' unchanged and moves on to the next line, so one bad stored value does not stop the rest from
    ''' loading.
    ''' </summary>
    Public Shared Sub LoadArchOpt()
        On Error Resume Next
        ' The stored type name is turned into a file name so GetArchType can reuse its extension
        ' match. For example, "ZIP" becomes "file.ZIP" with extension ".ZIP", which matches
        ' case-insensitively and gives ArchType.ZIP. An unknown name gives ZIP too.
        OPT.ArchiveType = GetArchType("file." & Reg.GetValue(True, "Archiver\ArchiveGeneral", "ArchType", "ZIP"))
        OPT.BufferSize = Reg.GetValue(True, "Archiver\ArchiveGeneral", "BufferSize", 10240)

        OPT.CompressSameDir = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression", "CompressSameDir", False)
        OPT.ExcludeAttrUseCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression", "ExcludeAttributesCompress0", False)
        ' The compression exclusion lists and date types are lower-cased as they are loaded; the
        ' decompression lists below are kept as stored.
        OPT.ExcludeAttrDataCM = LCase(Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression", "ExcludeAttributesCompress1", ""))
        OPT.ExcludeFilesUseCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression", "ExcludeFilesCompress0", False)
        OPT.ExcludeFilesDataCM = LCase(Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression", "ExcludeFilesCompress1", ""))
        OPT.IncludeHiddenCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression", "IncludehiddenCompress", False)
        OPT.BeforeDateUseCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression\ExcludeDateCompress", "BeforeDateCompress0", False)
        OPT.BeforeDateDataCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression\ExcludeDateCompress", "BeforeDateCompress1", Today)
        OPT.BeforeDateTypeCM = LCase(Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression\ExcludeDateCompress", "BeforeDateCompress2", "Created"))
        OPT.AfterDateUseCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression\ExcludeDateCompress", "AfterDateCompress0", False)
        OPT.AfterDateDataCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression\ExcludeDateCompress", "AfterDateCompress1", Today)
        OPT.AfterDateTypeCM = LCase(Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression\ExcludeDateCompress", "AfterDateCompress2", "Created"))
        OPT.SizeLargerUseCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression\ExcludeSizeCompress", "SizeLargerCompress0", False)
        ' Each size limit is a count in the unit of its matching Type field; the fallbacks are 0
        ' and "MB".
        OPT.SizeLargerDataCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression\ExcludeSizeCompress", "SizeLargerCompress1", 0)
        OPT.SizeLargerTypeCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression\ExcludeSizeCompress", "SizeLargerCompress2", "MB")
        OPT.SizeSmallerUseCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression\ExcludeSizeCompress", "SizeSmallerCompress0", False)
        OPT.SizeSmallerDataCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression\ExcludeSizeCompress", "SizeSmallerCompress1", 0)
        OPT.SizeSmallerTypeCM = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenCompression\ExcludeSizeCompress", "SizeSmallerCompress2", "MB")


        OPT.DeCompressSameDir = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression", "DecompressSameDir", False)
        OPT.OverwiteDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression", "Overwrite", False)
        OPT.UsePreffDirDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression", "PrefferedDir0", False)
        OPT.PreffDirDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression", "PrefferedDir1", "")
        OPT.SkipIfOlderDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression", "SkipIfOlder", False)
        ' CreateArchiveDir is the only Boolean option whose fallback is True.
        OPT.CreateArchiveDir = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression", "CreateArchiveDir", True)
        OPT.ExcludeAttrUseDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression", "ExcludeAttributesDecompress0", False)
        OPT.ExcludeAttrDataDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression", "ExcludeAttributesDecompress1", "")
        OPT.ExcludeFilesUseDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression", "ExcludeFilesDecompress0", False)
        OPT.ExcludeFilesDataDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression", "ExcludeFilesDecompress1", "")
        OPT.BeforeDateUseDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression\ExcludeDateDecompress", "BeforeDateDecompress0", False)
        OPT.BeforeDateDataDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression\ExcludeDateDecompress", "BeforeDateDecompress1", Today)
        OPT.AfterDateUseDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression\ExcludeDateDecompress", "AfterDateDecompress0", False)
        OPT.AfterDateDataDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression\ExcludeDateDecompress", "AfterDateDecompress1", Today)
        OPT.SizeLargerUseDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression\ExcludeSizeDecompress", "SizeLargerDecompress0", False)
        OPT.SizeLargerDataDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression\ExcludeSizeDecompress", "SizeLargerDecompress1", 0)
        OPT.SizeLargerTypeDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression\ExcludeSizeDecompress", "SizeLargerDecompress2", "MB")
        OPT.SizeSmallerUseDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression\ExcludeSizeDecompress", "SizeSmallerDecompress0", False)
        OPT.SizeSmallerDataDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression\ExcludeSizeDecompress", "SizeSmallerDecompress1", 0)
        OPT.SizeSmallerTypeDE = Reg.GetValue(True, "Archiver\ArchiveGeneral\GenDecompression\ExcludeSizeDecompress", "SizeSmallerDecompress2", "MB")

        ' Both levels are Byte fields, so a stored value outside 0 to 255 fails conversion and,
        ' under On Error Resume Next, leaves the previous level in place. The fallbacks are 5 for
        ' BZIP2 and 6 for ZIP.
        OPT.BZIP2Level = Reg.GetValue(True, "Archiver\BZIP2", "BZIP2Level", 5)
        OPT.ZIPLevel = Reg.GetValue(True, "Archiver\ZIP\ZIPCompress", "ZIPLevel", 6)
    End Sub
    ''' <summary>
    ''' Matches only the last extension, so "a.tar.gz" gives GZIP, and the comparison is
    ''' case-insensitive through LCase and Option Compare Text. Case Else returns nothing, so the
    ''' function ends with the enum's default 0, which is ZIP. An extensionless name therefore also
    ''' yields ZIP.
    ''' </summary>
    Public Shared Function GetArchType(ArchiveName As String) As ArchType
        On Error Resume Next
        Select Case LCase(Path.GetExtension(ArchiveName))
            Case ".zip" : Return ArchType.ZIP
            Case ".tar" : Return ArchType.TAR
            Case ".rar" : Return ArchType.RAR
            Case ".bzip2", ".bzip", ".bz", ".bz2" : Return ArchType.BZIP2
            Case ".gzip", ".gz" : Return ArchType.GZIP
            Case Else
        End Select
    End Function
End Class
End Namespace
