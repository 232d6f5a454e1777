' Declares small enumerations used across the program: user roles and algorithm modes, file
' comparison states, explorer commands and view styles, audio mute states and device kinds, and
' calendar, appointment and task states. Most are nested inside holder classes, so callers write
' them as Class.Enum. The calendar ones sit in the global WorkCalendar namespace.
Imports GaltaRel
Imports ValraBex

Public Class Usertype
    ''' <summary>
    ''' Backed by Byte, so any new value must fit 0 to 255. The numbering starts at 1, so 0 matches
    ''' no member.
    ''' </summary>
    Public Enum Usertyp As Byte
        Opiekun = 1
        Student = 2
        Administrator = 3
    End Enum
    Public Enum SpecAlgorythms As Byte
        Wspólny = 1
        Indywidualny = 2
    End Enum
End Class
Public Class MovingFiles
    Public Enum FileStat As Byte
        OK = 1
        Different_Date = 2
        Different_Size = 3
        Not_Exists = 4
    End Enum
End Class

''' <summary>
''' Commands of Explorer.SpecialActions. Numbering starts at 1, as above.
''' </summary>
Public Enum BrowserActions
    ''' <summary>
    ''' Only the first member gets an explicit value, and each later member is one higher. Inserting
    ''' a member therefore renumbers every member after it.
    ''' </summary>
    CopySelected = 1
    CopyTo
    CutSelected
    Delete
    Deselect
    DeselectChecked
    Dir
    EraseFolder
    FilInfoDialog
    FiltrBy
    GoUp
    MoveTo
    NewFolder
    PasteSelected
    Recycle
    Redraw
    Refresh
    Rename
    RenameDisk
    Run
    SelectAll
    SelectAllChecked
    SelectArchives
    SelectExtensions
    SelectFile
    SelectFiles
    SelectFolders
    SelectWord
    Shortcut
    ToggleView
End Enum
''' <summary>
''' View modes of Explorer.SetViewStyle.
''' </summary>
Public Enum ListViewStyle
    ''' <summary>
    ''' Numbering runs 1 to 6 in declaration order, so reordering the members changes their values.
    ''' </summary>
    Details = 1
    LargeIcon
    List
    SmallIcon
    Thumbnail
    Tile
End Enum

Public Class AudioControl
    Public Enum MuteState As Integer
        Muted = 1
        Unmuted = 2
        Unknown = 3
    End Enum
    Public Enum DeviceType As Integer
        CaptureDevice = 1
        PlaybackDevice = 2
    End Enum
End Class

Namespace Global.WorkCalendar
Public Class CalTypes
    Public Enum CalendarTypes
        WorkCalendar = 1
        PlanCalendar = 2
    End Enum
    Public Enum QuikSelectKind As Integer
        Day = 1
        Month = 2
        Year = 3 '30
    End Enum
    Public Enum AppointmentTypes As Byte
        Task = 1
        Project = 2
        Student = 3
        DayJournal = 4
    End Enum
    Public Enum TaskCompleated As Byte
        No = 1
        Yes = 2
        [Stop] = 3
        Let_It = 4
        Permanently = 5
    End Enum
End Class
End Namespace
