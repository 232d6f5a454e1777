' Holds program-wide shared state and code tables, and routes messages between parts of the
' program through two shared events. A caller passes a Messkeys key and a ConnectionTypes code to
' RaiseMyEvent, which raises Connection with the payload unchanged. ParseConnection takes the same
' arguments and turns each numeric payload into text through SoftFunctions.SI. It then either
' shows a box through SoftFunctions.Message or raises StatusInfo with a BarInfoTypes value.
' ConnectionTypes reuses the BarInfoTypes numbers for its first five members, so a status code
' maps to its bar type one to one. The path, language and handle fields are public shared values
' that nothing in this class assigns.
Option Compare Text
Option Explicit On
Option Strict On
Public Class Helper

    ''' <summary>
    ''' Members declared with Dim in a Structure are public. One shared copy lives in ActionState;
    ''' because this is a value type, assigning it to a variable copies it, and changing that copy
    ''' leaves ActionState untouched.
    ''' </summary>
    Public Structure ActionResults
        Dim InitCount As Integer 'iloœæ wejœciowa do przerobienia
        Dim OutCount As Integer ' iloœæ wyjœciowa przerobiona
        Dim Succes As Boolean
        Dim Proceed As Boolean  'czy wykonaæ operacje (mo¿na blokowaæ jak zbyt wiele zaznaczonych)
        Dim ReturnString As String
        Dim ReturnString2 As String
    End Structure

    ''' <summary>
    ''' Stored as a Byte and counted from all = 0 up to files = 10 in declaration order.
    ''' </summary>
    Public Enum MediaTyps As Byte
        all
        unknown
        audio
        video
        playlist
        picture
        convert
        tag
        text
        zip
        files
    End Enum

#Region " ·dostêpne numery milestones "


    ''' <summary>
    ''' The values are not in declaration order; Ready is 1 and Confirmation 6. The aliases below
    ''' carry no number of their own, so Information cannot be told apart from Info in a comparison.
    ''' </summary>
    Public Enum BarInfoTypes
        Info = 4
        ErrorStop = 3 '(opcja)
        ErrorExc = 5 '(opcja)
        Status = 2
        Ready = 1
        Confirmation = 6
        ' Names the Explorer control uses for members above.
        Information = Info
        [Error] = ErrorStop
        Warning = ErrorExc
        Progress = Status
    End Enum

#End Region

#Region " Typy rozmów "

    ''' <summary>
    ''' The key is passed with each numeric code to SoftFunctions.SI.
    ''' </summary>
    Public Enum Messkeys As Short
        Help = 0 '(Processor Gotowy)
        Writer = 1 '(Processor Gotowy)
        General = 2
        Renamer = 3   '(Processor Gotowy)
        Recorder = 4
        Playback = 5
        Playlist = 6
        CDGrabber = 7
        Print = 8
        Cddb = 9
        Licensing = 10
        PictureViewer = 11
        FileManager = 12
        ''' <summary>
        ''' The number 13 is skipped here: FileManager is 12 and AudioEdit is 14.
        ''' </summary>
        AudioEdit = 14
        SiteChecker = 15
        Media = 16
        MediaEdit = 17
        LottoFilters = 18
        WebTools = 19
        Games = 20
        Drawings = 21
        Lottery = 22
        Schedulers = 23
        FileManagerEditors = 24
        Analysis = 25
        Lyrics = 26
        ''' <summary>
        ''' Dialog has no explicit value, so it takes 27, one past Lyrics, and each later member
        ''' counts up from there, ending with x__Confirm at 54.
        ''' </summary>
        Dialog
        Passes
        ActionError
        AskInput
        Error_1
        ErrorsMSG
        EventMessage
        FileTools
        Folders
        Info
        InformationSet
        Libraries
        LogError
        LogInfo
        Main
        MsgBox
        NewFolder
        OPEN_close_progressbar
        Operations
        Processing
        Progress
        Question
        QuestionMessage
        Results
        SoftBlocked
        SpecificInfo
        YesNoQ
        x__Confirm
    End Enum

    ''' <summary>
    ''' The first five members equal BarInfoTypes 1 to 5. MessageOK starts at 8, so the members
    ''' after it count up from 9 and never meet them; 6 and 7 are unused.
    ''' </summary>
    Public Enum ConnectionTypes '--Typy po³¹czeñ formy-Processora,-nowa budowa

        ''' <summary>
        ''' These five take their numbers from BarInfoTypes, so Ready is 1 through ErrorExc at 5,
        ''' and ParseConnection passes each on as the matching bar type.
        ''' </summary>
        Ready = BarInfoTypes.Ready
        Status = BarInfoTypes.Status '(opcja)
        ErrorStop = BarInfoTypes.ErrorStop '(opcja)
        Info = BarInfoTypes.Info '(opcja)
        ErrorExc = BarInfoTypes.ErrorExc '(opcja)

        MessageOK = 8
        MessageExc
        MessageInfo
        MessageErr
        Done
        ''' <summary>
        ''' Cancel is 13. ParseConnection treats it the same as Status and raises StatusInfo with
        ''' BarInfoTypes.Status.
        ''' </summary>
        Cancel
        Data
        Progres
        EventDo
        UnModal
        DoDialog
        OptMsgDlg
        DoCheckSpecPass
        DoCheckSpecPermit
        Action
        ActionResults
        ActiveX
        ArchiveCanceled
        ArchivePrepare
        ArchiveReady
        AskInputBox
        Bin
        Common
        Current
        Errors
        EventTools
        Exception
        Failed
        Failure
        Files
        HiProgress
        IncorrectEncryptionFile
        InfoBar
        InfoBarBottom
        Listing
        LogAction
        LogStatus
        MyEvents
        None
        Operation
        PasswordEncryptionFile
        ProgressBar
        ProgressWindow
        RefreshGui
        Shell
        SinglePass
        Success
        TaskStatus
        Texts
        UseMessageBox
        Validation
        Warning
        Web
        ' Names GaltaRel uses for members above; they share the value, so they are the same.
        ErrorMessage = MessageErr
        Finished = Done
        Information = Info
        Progress = Progres
    End Enum

#End Region


#Region " My Forms "

    ''' <summary>
    ''' Stored as a Byte. The five special members sit at 246 to 250, while the counted list runs
    ''' from MainPictureView = 0 to PathEditors = 113, so the two groups do not overlap. Any counted
    ''' member must stay below 246 to keep it that way.
    ''' </summary>
    Public Enum MyFormsFocuses As Byte

        NONE = 250
        Processor = 249
        ProcessorMetro = 248
        Welcome = 247
        GettingStartWizard = 246

        MainPictureView = 0
        Cryptography
        LinkEditor
        LinkValidator
        PlaylistBrowser
        FileViewerBrowser
        CDGrabber
        MainActiveBrowser
        FileViewTree
        MainTreeView
        AudioPlayerGrid
        VideoPlayerGrid
        PlaylistGrid
        Library_Album
        Library_Artist
        Library_Songs
        PlaylistDatabase
        DailyScheduler
        FilesScheduler
        Bookmarks
        MediaPlayer
        MediaScanner
        SmallPlayer_Browser
        SmallPlayer_Playlist
        Cddb
        CDCatalog_Tracks
        CDCatalog_CDs
        FullScreen
        PhotoAlbums
        Library_Browser
        PhotosBrowser
        RadioStation
        WeeklyScheduler
        PlaylisterWizard
        EasyPlaylistEditor
        DirectCreator
        PlaylistConventer
        PicturesConventer
        DrivesInfo
        FolderInformation
        MacrosEditor
        StartManager
        Synchronizer
        FTPClient
        FTPSites
        GeneralOptions
        TextEditor
        FileSearcher
        ArchiverOptions
        Renamer
        CopyMoveTo
        DictionariesManager
        LyricsEditor
        StatisticsPlayback
        SmallPlayer
        FileViewer
        CDDVDWriter
        WindowsExplorer
        WindowsManager
        PlaylistManager
        PlaybackScheduler
        VideoPlayer
        AudioEditor
        Recorder
        VisualEditor
        Tagger
        CDCataloger
        MediaLibrary
        VisualAnalyser
        ReplaceSearch
        MathAnalyser
        BuyTicketsOnline
        DrawManager
        CheckGameHits
        GamesDatabases
        StatisticsFinancial
        LottoNotepad
        NumbersReports
        MathSystemsEditor
        CreateTickets
        ManageMyTickets
        MathematicalSystems
        SystemPerformance
        GetDrawingsOnline
        HistorySearch ' -- i do obliczeñ i do drukowania.
        Evaluacja
        AddGameWizard
        WorldGames
        AdvancedTickets
        DrawingsWizard
        Predictions
        SlipPrintingEditor
        LicenseStatus
        PlaylistConverterWizard '|€ Do tego s³u¿y³ Wizzard...
        PlaylistDatabaseWizard
        NotepadSelector
        GamesDatabasesMetro
        PrizesEditor
        GameSelector
        DrawingsManual
        EditDrawingsTime
        SlipPrintingWizard
        GameDrawingTime
        DirectCreatorWizard
        BackstagePlayer
        BackstagePlaylist
        BackstageBrowser
        BackstageDaily
        BackstageWeekly
        BackstageBookmark
        BackstageScheduler
        BackstageEditor
        CookiesManager
        PathEditors
    End Enum

#End Region

    ''' <summary>
    ''' Shared fields give one copy per process. This class declares them but never assigns them,
    ''' apart from ARGS, which starts as an empty list.
    ''' </summary>
    Public Shared MyLang As String
    Public Shared SoftName As String
    Public Shared SoftPath As String
    Public Shared DataPath As String
    Public Shared ProcessorHwnd As IntPtr
    Public Shared ARGS As New List(Of String)
    '--------- FILES ---------------
    Public Const SUPP_VIDEO As String = ".mpg .mpeg .asf .avi .wmv .swf .mov .vob .mp4 .ifo .flv .f4v .3gp .qt .mkv .rm .ram .ogm .mxf .mj2 .mts .mt2s .ts"
    ''' <summary>
    ''' Each list holds lower-case extensions with a leading dot, separated by single spaces. Some
    ''' extensions appear in several lists; for example, .mp3 is in the audio, convert and tag
    ''' lists.
    ''' </summary>
    Public Const SUPP_PLAYLIST As String = ".m3u .m3u8 .smp .asx .pls .b4s .wax .wvx .wpl .wmx .ppl .xspf .zpl .pla"
    Public Const SUPP_AUDIO As String = ".mp3 .mp1 .mp2 .wav .ogg .aiff .aifc .au .wma .m4a .flac .aac .ac3 .wv .it .xm .s3m .mod .mtm .umx .mo3 .cda .mid .raw .mpa .g729 .g726 .g723 .g721 .gsm .vox .mpc .mp+ .mpga .amr .ra"
    Public Const SUPP_CVT As String = ".mp3 .wav .ogg .wma .mpc .mp+ .mp2 .mpa .g729 .g726 .g723 .g721 .raw .vox .au .aif .aiff .aifc"
    Public Const SUPP_TAG As String = ".mpa .mp3 .mpc .mp+ .ogg .wma .wav"
    Public Const SUPP_FILES As String = ".pdf .mht .htm .html .mhtml .odt"
    Public Const SUPP_TEXT As String = ".txt .asc .doc .docx .ini .dat .rtf .diz .xml .csv"
    Public Const SUPP_ARCHIVES As String = ".zip .gzip .bz .tar .bzip2"
    Public Const SUPP_PICTURES As String = ".jpg .jpeg .exif .gif .bmp .png .tif .tiff .emf .ico .wmf"

    ''' <summary>
    ''' The single shared ActionResults value; as a structure it starts with zero, False and Nothing
    ''' fields.
    ''' </summary>
    Public Shared ActionState As New ActionResults

    ''' <summary>
    ''' AddData and AddData2 are ByRef, so a handler that assigns them hands the new value back
    ''' through RaiseMyEvent to the caller's variables.
    ''' </summary>
    Public Shared Event Connection(ByVal HpId As Messkeys, ByVal ID As ConnectionTypes, ByVal SIData1 As Object, ByVal SIData2 As Object,
                                   ByVal SIData3 As Object, ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String,
                                   ByRef AddData As Object, ByRef AddData2 As Object)

    ''' <summary>
    ''' Raised only by ParseConnection. It carries the bar type and the first two composed texts;
    ''' the third text is not passed.
    ''' </summary>
    Public Shared Event StatusInfo(ByVal Raz As BarInfoTypes, ByVal Dwa As String, ByVal Trzy As String)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' RaiseMyEvent forwards every argument to Connection unchanged; any text conversion is left to
    ''' ParseConnection. With no handler attached, the call does nothing.
    ''' </summary>
    Public Shared Sub RaiseMyEvent(ByVal HpId As Messkeys, ByVal ID As ConnectionTypes, Optional ByVal SIData1 As Object = Nothing, Optional ByVal SIData2 As Object = Nothing,
                                   Optional ByVal SIData3 As Object = Nothing, Optional ByVal SIData1Plus As String = "", Optional ByVal SIData2Plus As String = "", Optional ByVal SIData3Plus As String = "", Optional ByVal PlainText As String = "",
                                   Optional ByRef AddData As Object = Nothing, Optional ByRef AddData2 As Object = Nothing)
        ' An exception thrown inside a handler is swallowed here, so RaiseMyEvent returns normally
        ' to its caller.
        On Error Resume Next

        RaiseEvent Connection(HpId, ID, SIData1, SIData2, SIData3, SIData1Plus, SIData2Plus, SIData3Plus, PlainText, AddData, AddData2)

    End Sub

    ''' <summary>
    ''' Each of the three payloads is resolved the same way. A numeric value is treated as a code
    ''' and looked up through SI with HpId, then its Plus suffix is appended after a space. Any
    ''' other value is used as text. ID then picks how the composed texts are delivered.
    ''' </summary>
    Public Shared Sub ParseConnection(ByVal HpId As Messkeys, ByVal ID As ConnectionTypes, ByVal SIData1 As Object, ByVal SIData2 As Object, ByVal SIData3 As Object,
                                      ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)

        On Error Resume Next
        Dim Data1 As String = ""
        Dim Data2 As String
        Dim Data3 As String
        Dim TempOut As Short

        ' IsNumeric accepts numeric strings as well as numbers, so "5" counts as a code. Nothing
        ' is not numeric, and CStr turns it into an empty string, so Data1 stays "".
        If IsNumeric(SIData1) Then
            ' A number outside the Short range makes CShort fail. Under Resume Next, SI is then
            ' called with the value TempOut already held.
            TempOut = CShort(SIData1)
            Data1 = SoftFunctions.SI(HpId, TempOut)
            If SIData1Plus > "" Then Data1 &= Space(1) & SIData1Plus
        Else
            ' Under Option Compare Text, > "" is true for any non-empty string. For text payloads
            ' in slot 1 the suffix is still appended.
            If CStr(SIData1) > "" Then Data1 = CStr(SIData1)
            If SIData1Plus > "" Then Data1 &= Space(1) & SIData1Plus
        End If  'SI data 1

        Data2 = ""

        If IsNumeric(SIData2) Then
            TempOut = CShort(SIData2)
            Data2 = SoftFunctions.SI(HpId, TempOut)
            If SIData2Plus > "" Then Data2 &= Space(1) & SIData2Plus

        Else ' czyli to tekst normalny (nie numer kodu
            ' Unlike payload 1, a text payload here does not get SIData2Plus appended.
            If CStr(SIData2) > "" Then Data2 = CStr(SIData2)
        End If  'SI data 2

        ' Code 0 with an empty suffix means use PlainText instead. For example, SIData2 = 0 with
        ' SIData2Plus = "" gives Data2 = PlainText, while SIData2 = 0 with SIData2Plus = "x" keeps
        ' SI's text plus " x". Payload 1 has no such fallback.
        If IsNumeric(SIData2) AndAlso (CShort(SIData2) = 0 And SIData2Plus = "") Then
            Data2 = PlainText
        End If


        Data3 = ""
        If IsNumeric(SIData3) Then
            TempOut = CShort(SIData3)
            Data3 = SoftFunctions.SI(HpId, TempOut)
            If SIData3Plus > "" Then Data3 &= Space(1) & SIData3Plus
        Else
            If CStr(SIData3) > "" Then Data3 = CStr(SIData3)
        End If  'SI data 3

        ' Same PlainText rule as for payload 2: code 0 with no suffix replaces the looked-up text.
        If IsNumeric(SIData3) AndAlso (CShort(SIData3) = 0 And SIData3Plus = "") Then
            Data3 = PlainText
        End If


        ' The four Message codes show a box with all three texts. The five bar codes plus Cancel
        ' raise StatusInfo. Every other code, including Done and Progress, does nothing.
        Select Case ID

            Case ConnectionTypes.MessageErr
                ' Only the MsgBoxStyle differs between the four message cases: it picks the icon,
                ' and OkOnly gives a plain box.
                SoftFunctions.Message(HpId, Data1, Data2, Data3, MsgBoxStyle.Critical, 0)

            Case ConnectionTypes.MessageExc
                SoftFunctions.Message(HpId, Data1, Data2, Data3, MsgBoxStyle.Exclamation, 0)

            Case ConnectionTypes.MessageInfo
                SoftFunctions.Message(HpId, Data1, Data2, Data3, MsgBoxStyle.Information, 0)

            Case ConnectionTypes.MessageOK
                SoftFunctions.Message(HpId, Data1, Data2, Data3, MsgBoxStyle.OkOnly, 0)

                ' Milestone jako Informations.
            Case ConnectionTypes.Status, Helper.ConnectionTypes.Cancel

                ' Example: ID = Status, SIData1 = 5 with suffix "x", SIData2 = "done" raises
                ' StatusInfo(Status, SI(HpId, 5) & " x", "done").
                RaiseEvent StatusInfo(BarInfoTypes.Status, Data1, Data2)

            Case ConnectionTypes.ErrorExc
                RaiseEvent StatusInfo(BarInfoTypes.ErrorExc, Data1, Data2)

            Case ConnectionTypes.ErrorStop
                RaiseEvent StatusInfo(BarInfoTypes.ErrorStop, Data1, Data2)

            Case ConnectionTypes.Info
                RaiseEvent StatusInfo(BarInfoTypes.Info, Data1, Data2)

            Case ConnectionTypes.Ready
                RaiseEvent StatusInfo(BarInfoTypes.Ready, Data1, Data2)

            Case Else

        End Select

    End Sub

End Class
