' Holds the program's user options in shared fields and properties, loads most of them from the
' registry through Reg, and classifies file names by extension. LoadOptions must run before the
' options are relied on: it fills the alpha levels, the shared font, the timeline flags, the
' thumbnail list and the media extension lists, and it sorts the audio and video arrays that
' MediaFileTypUser searches with a binary search. MediaFileTypSupported uses only built-in lists
' and does not depend on loading. PagesPic, GetFont and GetColor read stored values on demand, and
' SaveFont writes the two-value font format that GetFont parses. Every Sub and Function runs under
' On Error Resume Next, so a failing statement is skipped instead of raised, and Option Compare
' Text makes the = string comparisons here case-insensitive.
Option Compare Text
Imports Microsoft.Win32
Imports System.Globalization
Imports System.Drawing

Public Class Options
    ''' <summary>
    ''' Space-separated picture extensions from the registry, searched by substring in the picture
    ''' check of MediaFileTypUser.
    ''' </summary>
    Public Shared UserPictures As String
    ''' <summary>
    ''' Space-separated playlist extensions from the registry, searched by substring in the playlist
    ''' check of MediaFileTypUser.
    ''' </summary>
    Public Shared UserPlaylist As String
    ''' <summary>
    ''' Fixed list assigned by LoadOptions rather than read from the registry; MediaFileTypUser
    ''' searches it for the tag category.
    ''' </summary>
    Public Shared UserTag As String
    ''' <summary>
    ''' Fixed space-separated list assigned by LoadOptions, not read from the registry.
    ''' </summary>
    Public Shared UserCvt As String
    ''' <summary>
    ''' Registry text extensions followed by a space and the CustomText value, searched by substring
    ''' in MediaFileTypUser.
    ''' </summary>
    Public Shared UserText As String
    ''' <summary>
    ''' Registry value MyFiles with a built-in default, assigned by LoadOptions.
    ''' </summary>
    Public Shared UserFiles As String
    ''' <summary>
    ''' Audio extensions split on single spaces and sorted by LoadOptions. The sort is required
    ''' because MediaFileTypUser looks entries up with Array.BinarySearch, which finds only exact,
    ''' whole elements and only in a sorted array.
    ''' </summary>
    Public Shared UserAudios() As String
    ''' <summary>
    ''' Video extensions, split and sorted the same way as UserAudios for the binary search in
    ''' MediaFileTypUser.
    ''' </summary>
    Public Shared UserVideos() As String
    Private Shared bBrowser_AudioTips As Boolean
    Private Shared bStatusSuperTips As Boolean
    Private Shared BolListArchivesAsFiles As Boolean
    ''' <summary>
    ''' Alpha levels for grid rows, each kept within 0..255 by LoadOptions. Because this is a field
    ''' of a structure type, LoadOptions can assign its members in place; a property returning the
    ''' structure would hand back a copy, and VB rejects assigning to its members.
    ''' </summary>
    Public Shared Alpha As GridAlphaSstyles
    ''' <summary>
    ''' Replaced whenever GetFont is called with AsMySoftFont True, as LoadOptions does for the
    ''' general grid font.
    ''' </summary>
    Public Shared SoftFont As Font
    Public Shared SoftCulture As CultureInfo
    ''' <summary>
    ''' Session slideshow interval. LoadOptions seeds it from the stored default, and setting
    ''' SlideshowInterval changes only this value, not the registry.
    ''' </summary>
    Private Shared SlidIntreval As Int16
    Private Shared bOpenEncrypted As Boolean
    ''' <summary>
    ''' Combination of TimelineTypes flags built by LoadOptions from four stored Boolean settings.
    ''' </summary>
    Private Shared vLyricsTypes As TimelineTypes
    ''' <summary>
    ''' Concatenated extensions, with no separator, of the video types whose shell extension key
    ''' exists when LoadOptions runs, e.g. ".flv.mov" when only those two have it.
    ''' </summary>
    Private Shared sRenderedThumbnails As String

    Public Shared Property TimelineUse() As TimelineTypes
        Get
            Return vLyricsTypes
        End Get
        Set(ByVal value As TimelineTypes)
            vLyricsTypes = value
        End Set
    End Property
    Public Shared Property OpenEncrypted() As Boolean
        Get
            Return bOpenEncrypted
        End Get
        Set(ByVal value As Boolean)
            bOpenEncrypted = value
        End Set
    End Property
    Public Shared Property RenderedThumbnails() As String
        Get
            Return sRenderedThumbnails
        End Get
        Set(ByVal value As String)
            sRenderedThumbnails = value
        End Set
    End Property

    Public Shared Property ListArchivesAsFiles() As Boolean
        Get
            Return BolListArchivesAsFiles
        End Get
        Set(ByVal value As Boolean)
            BolListArchivesAsFiles = value
        End Set
    End Property


    Public Shared Property StatusSuperTips() As Boolean
        Get
            On Error Resume Next
            Return bStatusSuperTips
        End Get
        Set(value As Boolean)
            On Error Resume Next
            bStatusSuperTips = value
        End Set
    End Property
    Public Shared Property BrowserAudioTips() As Boolean
        Get
            On Error Resume Next
            Return bBrowser_AudioTips
        End Get
        Set(value As Boolean)
            On Error Resume Next
            bBrowser_AudioTips = value
        End Set
    End Property
    ''' <summary>
    ''' Persisted interval, read from and written to the registry on every access, with 1500 passed
    ''' as the default. The stored DWord is converted to Int16; a value above 32767 fails that
    ''' conversion, the error is skipped and ret keeps its initial 0, so 0 is returned.
    ''' </summary>
    Public Shared Property SlideshowIntervalDefault() As Int16
        Get
            On Error Resume Next
            Dim ret As Int16
            ret = Reg.GetValue(True, "Options\PictureViewer", "SlideshowInterval", 1500)
            Return ret
        End Get
        Set(value As Int16)
            On Error Resume Next
            Reg.SetValue(True, "Options\PictureViewer", "SlideshowInterval", value, RegistryValueKind.DWord)
        End Set
    End Property
    ''' <summary>
    ''' In-memory interval for the current session; setting it leaves the stored default untouched.
    ''' </summary>
    Public Shared Property SlideshowInterval() As Int16
        Get
            On Error Resume Next
            Return SlidIntreval
        End Get
        Set(value As Int16)
            On Error Resume Next
            SlidIntreval = value
        End Set
    End Property

    ''' <summary>
    ''' Return The Correct Background-Image.
    ''' </summary>
    ''' <param name="Pages1">Pages: 0 = GridView, 1 = OtherPages, 2 = Metro</param>
    ''' <param name="CurrSkinName">pass in the current skin name</param>
    ''' <returns>Return the Image for a OtherPage</returns>
    ''' <remarks>Pages: 0 = GridView, 1 = OtherPages, 2 = Metro</remarks>
    Public Shared Function PagesPic(ByVal Pages1 As Byte, ByVal CurrSkinName As String) As Image
        On Error Resume Next
        Dim vUseOwn As Boolean
        ' Any page number other than 0, 1 or 2 returns Nothing, and so do pages 0 and 1 when the
        ' user's own picture is switched off, because control then falls through to the final
        ' Return Nothing.
        Select Case Pages1
            Case 0
                '#########################################
                '### user's own background for Gridview###
                '### Options first
                '#########################################
                vUseOwn = Reg.GetValue(True, "Options\GridView", "UseGridPic", 0)
                ' The stored 0/1 value converts to Boolean, so any nonzero number switches the own
                ' picture on.
                If vUseOwn = True Then 'load with first
                    ' Spaces become underscores to form the per-skin key name, e.g. the skin "Dark
                    ' Blue" is looked up under Options\Backgrounds\Dark_Blue.
                    CurrSkinName = CurrSkinName.Replace(" ", "_")
                    Dim retu As Image
                    'we need the skin specific path
                    retu = GetIMG("Options\Backgrounds\" & CurrSkinName, "GridPicPath")
                    ' Falls back to the general grid picture only when the skin-specific lookup
                    ' yields no image, so a per-skin setting takes precedence over the shared one.
                    If retu Is Nothing Then retu = GetIMG("Options\GridView", "GridPicPath")
                    Return retu
                End If
            Case 1
                '#########################################
                '### user's own background for all OtherPages
                '#########################################
                vUseOwn = Reg.GetValue(True, "Options\OtherStyles", "UsePagesPic", 0)
                If vUseOwn = True Then 'load with first
                    ' Unlike pages 0 and 2, this path is loaded exactly as stored, with no
                    ' placeholder expansion or existence check. If loading throws, Resume Next
                    ' continues after the Return, the Select ends and the function returns
                    ' Nothing.
                    Return Image.FromFile(Reg.GetValue(True, "Options\OtherStyles", "PagesPicPath", ""))
                End If
            Case 2
                '#########################################
                '### Metro background
                '#########################################
                Return GetIMG("Options\Backgrounds\MetroBackground", "GridPicPath")
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads a stored image path and loads it. A path containing one of the three placeholders
    ''' keeps only its file name and is rebuilt under a known folder; "[Software Path]" maps to the
    ''' Textures folder under Helper.SoftPath, e.g. "[Software Path]\Textures\wood.jpg" becomes
    ''' SoftPath\Textures\wood.jpg. Backslashes are turned into forward slashes before the file name
    ''' is taken. Returns Nothing when the resulting file does not exist. An Image from
    ''' Image.FromFile keeps its file open until it is disposed, so the caller owns the returned
    ''' image.
    ''' </summary>
    Private Shared Function GetIMG(ByVal RegKey As String, ByVal RegValue As String) As Image
        On Error Resume Next
        Dim vPath As String
        vPath = Reg.GetValue(True, RegKey, RegValue, Nothing)
        If InStr(vPath, "[Software Path]", CompareMethod.Text) > 0 Then
            vPath = IO.Path.Combine(Helper.SoftPath, "Textures", IO.Path.GetFileName(Replace(vPath, "\", "/")))
        End If
        If InStr(vPath, "[My Documents]", CompareMethod.Text) > 0 Then
            vPath = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, IO.Path.GetFileName(Replace(vPath, "\", "/")))
        End If
        If InStr(vPath, "[My Pictures]", CompareMethod.Text) > 0 Then
            vPath = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyPictures, IO.Path.GetFileName(Replace(vPath, "\", "/")))
        End If
        If My.Computer.FileSystem.FileExists(vPath) Then
            Return Image.FromFile(vPath)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Fills the shared options from the registry in one pass and must run before MediaFileTypUser
    ''' or the option fields are relied on. When a read or conversion fails, Resume Next skips that
    ''' assignment, leaving the field's previous value, and loading continues with the next line.
    ''' </summary>
    Public Shared Sub LoadOptions(Optional ByVal LoadSection As String = "")
        On Error Resume Next
        '##define...
        '#########################################
        SlidIntreval = SlideshowIntervalDefault
        '##now get options settings...
        '#########################################
        Dim MyS As String
        ' False is passed as the default for these Boolean settings.
        bStatusSuperTips = Reg.GetValue(True, "Options\Program", "ShowSuperTips", False)
        bBrowser_AudioTips = Reg.GetValue(True, "Options\Media", "ShowAudioTips", False)
        'Alphas
        Alpha.Empty = Reg.GetValue(True, "Options\GridView\Alpha", "AlphaEmpty", 255)
        ' Any alpha outside 0..255 is reset to 255 rather than clamped to the nearer bound, e.g.
        ' 300 and -5 both become 255.
        If Alpha.Empty < 0 Or Alpha.Empty > 255 Then Alpha.Empty = 255
        Alpha.Row = Reg.GetValue(True, "Options\GridView\Alpha", "AlphaRow", 255)
        If Alpha.Row < 0 Or Alpha.Row > 255 Then Alpha.Row = 255
        Alpha.GroupRow = Reg.GetValue(True, "Options\GridView\Alpha", "AlphaGroupRow", 255)
        If Alpha.GroupRow < 0 Or Alpha.GroupRow > 255 Then Alpha.GroupRow = 255
        Alpha.OddRow = Reg.GetValue(True, "Options\GridView\Alpha", "AlphaOddRow", 255)
        If Alpha.OddRow < 0 Or Alpha.OddRow > 255 Then Alpha.OddRow = 255
        Alpha.EvenRow = Reg.GetValue(True, "Options\GridView\Alpha", "AlphaEvenRow", 255)
        If Alpha.EvenRow < 0 Or Alpha.EvenRow > 255 Then Alpha.EvenRow = 255
        'Font
        GetFont("Options\GeneralFont", "GridFont", True)
        '##
        OpenEncrypted = Reg.GetValue(True, "Options\Cryptography", "OpenEncrypted", False)
        '##
        '##LyricsTypes
        TimelineUse = TimelineTypes.None
        ' TimelineUse was reset to None just before, and None is the bit 2 rather than zero, so it
        ' stays set after the Or steps. With only the default Auto setting on, the result is 2 Or
        ' 4 = 6; Main plus Auto gives 14. Callers must test single flags with And, not compare for
        ' equality.
        If Reg.GetValue(True, "Options\Playback", "TimelineMain", False) Then TimelineUse = TimelineUse Or TimelineTypes.Main
        If Reg.GetValue(True, "Options\Playback", "TimelineFull", False) Then TimelineUse = TimelineUse Or TimelineTypes.FullScreen
        If Reg.GetValue(True, "Options\Playback", "TimelineMini", False) Then TimelineUse = TimelineUse Or TimelineTypes.Small
        If Reg.GetValue(True, "Options\Playback", "TimelineAuto", True) Then TimelineUse = TimelineUse Or TimelineTypes.Auto
        '##Thumbnail-Types
        sRenderedThumbnails = ""
        ' Each video type is added when its HKEY_CLASSES_ROOT extension key has this ShellEx
        ' subkey; the list is rebuilt from an empty string on every load.
        If Reg.KeyExists(False, ".flv\ShellEx\{BB2E617C-0920-11d1-9A0B-00C04FC2D6C1}", Reg.ERegRoot.eRegRoot_HKeyClassesRoot) Then
            sRenderedThumbnails &= ".flv"
        End If
        If Reg.KeyExists(False, ".mp4\ShellEx\{BB2E617C-0920-11d1-9A0B-00C04FC2D6C1}", Reg.ERegRoot.eRegRoot_HKeyClassesRoot) Then
            sRenderedThumbnails &= ".mp4"
        End If
        If Reg.KeyExists(False, ".mov\ShellEx\{BB2E617C-0920-11d1-9A0B-00C04FC2D6C1}", Reg.ERegRoot.eRegRoot_HKeyClassesRoot) Then
            sRenderedThumbnails &= ".mov"
        End If

        'my media-types
        MyS = Reg.GetValue(True, "Options\Media", "MyAudio", ".mp3 .mp1 .mp2 .wav .ogg .aiff .aifc .au .wma .m4a .flac .aac .ac3 .wv .it .xm .s3m .mod .mtm .umx .mo3 .cda .mid .raw .mpa .g729 .g726 .g723 .g721 .gsm .vox .mpc .mp+ .mpga .amr .ra")
        ' An empty stored list falls back to the same built-in default, so the array is never
        ' built from an empty string.
        If MyS = "" Then MyS = ".mp3 .mp1 .mp2 .wav .ogg .aiff .aifc .au .wma .m4a .flac .aac .ac3 .wv .it .xm .s3m .mod .mtm .umx .mo3 .cda .mid .raw .mpa .g729 .g726 .g723 .g721 .gsm .vox .mpc .mp+ .mpga .amr .ra"
        ' Splitting on one space means a doubled space yields an empty element. The sort keeps the
        ' array usable by BinarySearch in MediaFileTypUser.
        UserAudios = Split(MyS, Space(1), -1, CompareMethod.Text)
        Array.Sort(UserAudios)

        MyS = Reg.GetValue(True, "Options\Media", "MyVideo", ".mpg .mpeg .asf .avi .wmv .swf .mov .vob .mp4 .ifo .flv .f4v .3gp .qt .mkv .rm .ram .ogm .mxf .mj2 .mts .mt2s .ts")
        If MyS = "" Then MyS = ".mpg .mpeg .asf .avi .wmv .swf .mov .vob .mp4 .ifo .flv .f4v .3gp .qt .mkv .rm .ram .ogm .mxf .mj2 .mts .mt2s .ts"
        ' Built and sorted the same way as UserAudios, for the video lookup in MediaFileTypUser.
        UserVideos = Split(MyS, Space(1), -1, CompareMethod.Text)
        Array.Sort(UserVideos)

        UserPictures = Reg.GetValue(True, "Options\Media", "MyImages", ".jpg .jpeg .exif .gif .bmp .png .tif .tiff .emf .ico .wmf")
        If UserPictures = "" Then UserPictures = ".jpg .jpeg .exif .gif .bmp .png .tif .tiff .emf .ico .wmf"
        UserPlaylist = Reg.GetValue(True, "Options\Media", "MyPlaylist", ".m3u .m3u8 .smp .asx .pls .b4s .wax .wvx .wpl .wmx .ppl .xspf .zpl .pla")
        If UserPlaylist = "" Then UserPlaylist = ".m3u .m3u8 .smp .asx .pls .b4s .wax .wvx .wpl .wmx .ppl .xspf .zpl .pla"
        UserText = Reg.GetValue(True, "Options\Media", "MyText", ".txt .asc .doc .docx .ini .dat .rtf .diz .xml .csv")
        ' CustomText is appended after a space; when it is missing the result only gains a
        ' trailing space, which does not change lookups of dotted extensions.
        UserText &= " " & Reg.GetValue(True, "Options\Media", "CustomText", Nothing)
        UserFiles = Reg.GetValue(True, "Options\Media", "MyFiles", ".pdf .mht .htm .html .mhtml .odt .zip .gzip .bz .tar .bzip2")
        ' The tag and convert lists are fixed and not read from the registry.
        UserTag = ".mpa .mp3 .mpc .mp+ .ogg .wma .wav"
        UserCvt = ".mp3 .wav .ogg .wma .mpc .mp+ .mp2 .mpa .g729 .g726 .g723 .g721 .raw .vox .au .aif .aiff .aifc"
        BolListArchivesAsFiles = Reg.GetValue(True, "Options\FileBrowser", "ListArchivesAsFiles", False)

        ' The stored value is trimmed of leading and trailing spaces before being handed to
        ' SpecialFeatures.
        SpecialFeatures.SpecialPassword = Trim(Reg.GetValue(True, "User", "SpecialUser", ""))
    End Sub


    ''' <summary>
    ''' Stores a font as two string values: the font name under ValuePath and
    ''' "Style,Strikeout,Underline,Size" under ValuePath &amp; "Prop", the format GetFont parses.
    ''' E.g. a 9 point bold italic underlined font is saved as "Bold-Italic,No
    ''' Strikeout,Underline,9".
    ''' </summary>
    Public Shared Sub SaveFont(ByVal MyFont As Font, ByVal KeyPath As String, ByVal ValuePath As String)
        On Error Resume Next
        Dim vText As String
        vText = "Regular"
        ' Bold and then Italic each overwrite the style word, and the both-set case is checked
        ' last so it wins.
        If MyFont.Bold = True Then vText = "Bold"
        If MyFont.Italic = True Then vText = "Italic"
        If MyFont.Bold = True And MyFont.Italic = True Then vText = "Bold-Italic"
        If MyFont.Strikeout = True Then
            vText &= ",Strikeout"
        Else
            vText &= ",No Strikeout"
        End If
        If MyFont.Underline = True Then
            vText &= ",Underline"
        Else
            vText &= ",No Underline"
        End If
        ' The size is appended using the current culture's number formatting.
        vText &= "," & MyFont.Size
        Reg.SetValue(True, KeyPath, ValuePath, MyFont.Name, RegistryValueKind.String)
        Reg.SetValue(True, KeyPath, ValuePath & "Prop", vText, RegistryValueKind.String)
    End Sub
    ''' <summary>
    ''' Rebuilds a font written by SaveFont. With no stored name it returns 8 point regular Tahoma.
    ''' Otherwise the style comes from the first field of the Prop value and the size from the
    ''' fourth; only those two fields are used.
    ''' </summary>
    Public Shared Function GetFont(ByVal KeyPath As String, ByVal ValuePath As String, Optional ByVal AsMySoftFont As Boolean = True) As Font
        On Error Resume Next
        Dim vText As String
        Dim vStyle As FontStyle
        Dim vSize As Single
        Dim MyS() As String
        vText = Reg.GetValue(True, KeyPath, ValuePath, Nothing)
        If vText Is Nothing Then
            vStyle = FontStyle.Regular
            vText = "Tahoma"
            vSize = 8
        Else
            'got name. seems is saved. So get the properties.
            MyS = Split(Reg.GetValue(True, KeyPath, ValuePath & "Prop", Nothing), ",", -1, CompareMethod.Text)
            ' Under Option Compare Text these matches are case-insensitive; an unrecognised style
            ' word leaves vStyle at its zero value, Regular.
            If MyS(0) = "Regular" Then vStyle = FontStyle.Regular
            If MyS(0) = "Bold" Then vStyle = FontStyle.Bold
            If MyS(0) = "Italic" Then vStyle = FontStyle.Italic
            If MyS(0) = "Bold-Italic" Then vStyle = FontStyle.Bold Or FontStyle.Italic
            ' Val parses the leading number, e.g. "9" gives 9, while a non-numeric field gives 0.
            vSize = Val(MyS(3))
            ' Sizes outside 7..20 reset to 8 only for the shared font or a key path containing
            ' FileBrowser; otherwise an out-of-range size is kept, e.g. 24 stays 24 with
            ' AsMySoftFont False under another key.
            If vSize > 20 Or vSize < 7 Then
                If AsMySoftFont = True Then vSize = 8
                If InStr(KeyPath, "FileBrowser", CompareMethod.Text) > 0 Then vSize = 8
            End If
        End If
        ' With AsMySoftFont the new font also replaces SoftFont, so later readers of SoftFont see
        ' it.
        If AsMySoftFont = True Then
            SoftFont = New Font(vText, vSize, vStyle)
            Return SoftFont
        Else
            Return New Font(vText, vSize, vStyle)
        End If
    End Function

    ''' <summary>
    ''' A color object is stored in registry as INTEGER
    ''' Use this to load it and get Back a color object
    ''' </summary>
    Public Shared Function GetColor(ByVal KeyPath As String, ByVal ValuePath As String, ByVal DefColor As Color) As Color
        On Error Resume Next
        Dim objColor As Object = Reg.GetValue(True, KeyPath, ValuePath, Nothing)
        If objColor IsNot Nothing Then
            Return Color.FromArgb(CInt(objColor))
        Else
            Return DefColor
        End If
    End Function

    ''' <summary>
    ''' Classifies a file name by its lowercased extension against the lists set by LoadOptions.
    ''' Categories are checked in a fixed order: audio, video, playlist, picture, tag, convert,
    ''' text, zip, files; the first one that LookFor allows and whose list contains the extension is
    ''' returned. With LookFor all, ".mp3" therefore returns audio, never tag or convert, while
    ''' asking for tag returns tag. Namee is only read. No extension, or no match, returns unknown.
    ''' </summary>
    Public Shared Function MediaFileTypUser(ByVal LookFor As Helper.MediaTyps, ByRef Namee As String) As Helper.MediaTyps
        On Error Resume Next
        Dim vName As String
        Dim li As Integer
        ' GetExtension keeps the dot, e.g. "Song.MP3" gives ".mp3" after LCase, which matches the
        ' list format.
        vName = LCase(IO.Path.GetExtension(Namee))
        MediaFileTypUser = Helper.MediaTyps.unknown
        If vName = "" Then Exit Function
        '##########################################################################################################
        '##audios
        '##########################################################################################################

        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.audio Then

            ' BinarySearch returns a non-negative index only for an exact element match, so ".mp3"
            ' matches while ".mp" does not; a miss returns a negative number, which fails the > -1
            ' test.
            li = Array.BinarySearch(UserAudios, vName)
            If li > -1 Then

                MediaFileTypUser = Helper.MediaTyps.audio
                Return MediaFileTypUser
            End If
        End If
        '##########################################################################################################
        '##videos
        '##########################################################################################################

        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.video Then
            li = Array.BinarySearch(UserVideos, vName)
            If li > -1 Then
                MediaFileTypUser = Helper.MediaTyps.video
                Return MediaFileTypUser
            End If
        End If
        '##########################################################################################################
        '##playlist
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.playlist Then
            ' The remaining categories use InStr, a case-insensitive substring search in the
            ' space-separated list, e.g. ".wav" is found in ".mp3 .wav" at position 6.
            If InStr(UserPlaylist, vName, CompareMethod.Text) > 0 Then
                MediaFileTypUser = Helper.MediaTyps.playlist
                Return MediaFileTypUser
            End If
        End If
        '##########################################################################################################
        '##image-files
        '##########################################################################################################

        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.picture Then
            If InStr(UserPictures, vName, CompareMethod.Text) > 0 Then
                MediaFileTypUser = Helper.MediaTyps.picture
                Return MediaFileTypUser
            End If

        End If
        '##########################################################################################################
        '##tag-files
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.tag Then
            If InStr(UserTag, vName, CompareMethod.Text) > 0 Then
                MediaFileTypUser = Helper.MediaTyps.tag
                Return MediaFileTypUser
            End If
        End If
        '##########################################################################################################
        '##convert-files
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.convert Then
            ' The convert, zip and files categories test fixed literal lists here rather than the
            ' user fields.
            If InStr(".mp3 .wav .ogg .wma .mpc .mp+ .mp2 .mpa .g729 .g726 .g723 .g721 .raw .vox .au .aif .aiff .aifc", vName, CompareMethod.Text) > 0 Then
                MediaFileTypUser = Helper.MediaTyps.convert
                Return MediaFileTypUser
            End If
        End If
        '##########################################################################################################
        '##text-files
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.text Then

            If InStr(UserText, vName, CompareMethod.Text) > 0 Then
                MediaFileTypUser = Helper.MediaTyps.text
                Return MediaFileTypUser
            End If
        End If
        '##########################################################################################################
        '##zip-files
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.zip Then
            If InStr(".zip .gzip .bz .tar .bzip2", vName, CompareMethod.Text) > 0 Then
                MediaFileTypUser = Helper.MediaTyps.zip
                Return MediaFileTypUser
            End If
        End If
        '##########################################################################################################
        '##files-files
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.files Then
            If InStr(".pdf .mht .htm .html .mhtml .odt", vName, CompareMethod.Text) > 0 Then
                MediaFileTypUser = Helper.MediaTyps.files
                Return MediaFileTypUser
            End If
        End If
    End Function
    ''' <summary>
    ''' Follows the same category order and first-match rule as MediaFileTypUser, but every category
    ''' is a substring search in a built-in list, so the result does not depend on LoadOptions or on
    ''' any registry value.
    ''' </summary>
    Public Shared Function MediaFileTypSupported(ByVal LookFor As Helper.MediaTyps, ByRef Namee As String) As Helper.MediaTyps
        On Error Resume Next
        Dim vName As String
        vName = LCase(IO.Path.GetExtension(Namee))
        MediaFileTypSupported = Helper.MediaTyps.unknown
        If vName = "" Then Exit Function
        '##########################################################################################################
        '##audios
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.audio Then
            If InStr(".mp3 .mp1 .mp2 .wav .ogg .aiff .aifc .au .wma .m4a .flac .aac .ac3 .wv .it .xm .s3m .mod .mtm .umx .mo3 .cda .mid .raw .mpa .g729 .g726 .g723 .g721 .gsm .vox .mpc .mp+ .mpga .amr .ra", vName, CompareMethod.Text) > 0 Then
                MediaFileTypSupported = Helper.MediaTyps.audio
                Return MediaFileTypSupported
            End If
        End If
        '##########################################################################################################
        '##videos
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.video Then
            If InStr(".mpg .mpeg .asf .avi .wmv .swf .mov .vob .mp4 .ifo .flv .f4v .3gp .qt .mkv .rm .ram .ogm .mxf .mj2 .mts .mt2s .ts", vName, CompareMethod.Text) > 0 Then
                MediaFileTypSupported = Helper.MediaTyps.video
                Return MediaFileTypSupported
            End If
        End If
        '##########################################################################################################
        '##playlist
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.playlist Then
            If InStr(".m3u .m3u8 .smp .asx .pls .b4s .wax .wvx .wpl .wmx .ppl .xspf .zpl .pla", vName, CompareMethod.Text) > 0 Then
                MediaFileTypSupported = Helper.MediaTyps.playlist
                Return MediaFileTypSupported
            End If
        End If
        '##########################################################################################################
        '##image-files
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.picture Then
            If InStr(".jpg .jpeg .exif .gif .bmp .png .tif .tiff .emf .ico .wmf", vName, CompareMethod.Text) > 0 Then
                MediaFileTypSupported = Helper.MediaTyps.picture
                Return MediaFileTypSupported
            End If
        End If
        '##########################################################################################################
        '##tag-files
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.tag Then
            If InStr(".mpa .mp3 .mpc .mp+ .ogg .wma .wav", vName, CompareMethod.Text) > 0 Then
                MediaFileTypSupported = Helper.MediaTyps.tag
                Return MediaFileTypSupported
            End If
        End If
        '##########################################################################################################
        '##convert-files
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.convert Then
            If InStr(".mp3 .wav .ogg .wma .mpc .mp+ .mp2 .mpa .g729 .g726 .g723 .g721 .raw .vox .au .aif .aiff .aifc", vName, CompareMethod.Text) > 0 Then
                MediaFileTypSupported = Helper.MediaTyps.convert
                Return MediaFileTypSupported
            End If
        End If
        '##########################################################################################################
        '##text-files
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.text Then
            If InStr(".txt .asc .doc .docx .ini .dat .rtf .diz .xml .csv", vName, CompareMethod.Text) > 0 Then
                MediaFileTypSupported = Helper.MediaTyps.text
                Return MediaFileTypSupported
            End If
        End If
        '##########################################################################################################
        '##zip-files
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.zip Then
            If InStr(".zip .gzip .bz .tar .bzip2", vName, CompareMethod.Text) > 0 Then
                MediaFileTypSupported = Helper.MediaTyps.zip
                Return MediaFileTypSupported
            End If
        End If
        '##########################################################################################################
        '##files-files
        '##########################################################################################################
        If LookFor = Helper.MediaTyps.all Or LookFor = Helper.MediaTyps.files Then
            If InStr(".pdf .mht .htm .html .mhtml .odt", vName, CompareMethod.Text) > 0 Then
                MediaFileTypSupported = Helper.MediaTyps.files
                Return MediaFileTypSupported
            End If
        End If

    End Function
#Region "Structures"
    ''' <summary>
    ''' Alpha levels for each kind of grid row, filled and range-checked by LoadOptions.
    ''' </summary>
    Public Structure GridAlphaSstyles
        Public Empty As Integer
        Public Row As Integer
        Public GroupRow As Integer
        Public OddRow As Integer
        Public EvenRow As Integer
    End Structure
#End Region
#Region "Enums"
    ''' <summary>
    ''' Bit flags combined with Or. None is 2, not 0, so it is a set bit that coexists with the
    ''' others: Auto 4, Main 8, Small 16, FullScreen 32.
    ''' </summary>
    Public Enum TimelineTypes As Integer
        None = 1 << 1
        Auto = 1 << 2
        Main = 1 << 3
        Small = 1 << 4
        FullScreen = 1 << 5
    End Enum
#End Region
End Class
