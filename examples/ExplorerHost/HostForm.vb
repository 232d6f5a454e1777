' A short calling program for GaltaRel's Explorer control: it shows the folder named on its
' command line, runs the control's commands, answers the library's input and message dialogs
' (Helper.Connection) and shows what the control and the library report in its status line.

Public Class HostForm
    Inherits Form

    Private WithEvents Browser As New Explorer With {.Dock = DockStyle.Fill}
    Private ReadOnly PathBox As New TextBox With {.Dock = DockStyle.Fill}
    Private ReadOnly Views As New ComboBox With {.Dock = DockStyle.Right, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly Status As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly DriveLine As New ToolStripStatusLabel

    ' The commands that change the folder; the view is listed again after them.
    Private Shared ReadOnly Changing As BrowserActions() = {BrowserActions.Rename, BrowserActions.NewFolder, BrowserActions.Shortcut}

    <STAThread>
    Shared Sub Main(args As String())
        ' The library's dialog and status texts come from Lang/English/Resources.dat beside the program.
        ValraBex.WorldLocalization.SetSoftwareCulture("English")
        Application.Run(New HostForm(If(args.Length > 0, args(0), Environment.CurrentDirectory)))
    End Sub

    Sub New(folder As String)
        Text = "Explorer host"
        Size = New Size(960, 640)
        Dim menu As New MenuStrip
        For Each group In {("Go", {BrowserActions.Dir, BrowserActions.GoUp, BrowserActions.Refresh, BrowserActions.Redraw, BrowserActions.Run}),
                           ("Edit", {BrowserActions.CutSelected, BrowserActions.CopySelected, BrowserActions.PasteSelected, BrowserActions.SelectAll, BrowserActions.Deselect}),
                           ("File", {BrowserActions.NewFolder, BrowserActions.Rename, BrowserActions.Shortcut, BrowserActions.Delete, BrowserActions.Recycle,
                                     BrowserActions.CopyTo, BrowserActions.MoveTo, BrowserActions.EraseFolder, BrowserActions.FilInfoDialog})}
            Dim item As New ToolStripMenuItem(group.Item1)
            For Each act In group.Item2
                item.DropDownItems.Add(act.ToString, Nothing, Sub() Command(act))
            Next
            menu.Items.Add(item)
        Next
        Views.Items.AddRange([Enum].GetNames(GetType(ListViewStyle)))
        AddHandler Views.SelectedIndexChanged, Sub() Browser.SetViewStyle([Enum].Parse(GetType(ListViewStyle), Views.Text))
        Dim go As New Button With {.Text = "Go", .Dock = DockStyle.Right}, up As New Button With {.Text = "Up", .Dock = DockStyle.Right}
        AddHandler go.Click, Sub() Command(BrowserActions.Dir)
        AddHandler up.Click, Sub() Command(BrowserActions.GoUp)
        Dim bar As New Panel With {.Dock = DockStyle.Top, .Height = 26}
        bar.Controls.AddRange({PathBox, go, up, Views})
        Dim strip As New StatusStrip
        strip.Items.AddRange({Status, DriveLine})
        Controls.AddRange({Browser, bar, menu, strip})
        MainMenuStrip = menu
        AddHandler Helper.Connection, AddressOf Answer
        AddHandler Helper.StatusInfo, Sub(kind, one, two) Status.Text = kind.ToString & ": " & one & " " & two
        Browser.ShowDriveStat = True
        Browser.Init(True)
        Views.SelectedIndex = 0
        Browser.LoadingFilesContents(folder)
    End Sub

    ' Dir goes to the path box; copy and move ask for the target folder.
    Private Sub Command(act As BrowserActions)
        Dim target As String = ""
        If act = BrowserActions.Dir Then target = PathBox.Text
        If act = BrowserActions.CopyTo OrElse act = BrowserActions.MoveTo Then
            target = InputBox("Target folder", act.ToString, PathBox.Text)
            If target = "" Then Return
        End If
        Browser.SpecialActions(act, target)
        If Changing.Contains(act) Then Browser.SpecialActions(BrowserActions.Refresh)
    End Sub

    ' The library's requests: its input and message dialogs are answered here; a finished copy,
    ' move or delete lists the folder again; errors and warnings go to the status line, the rest
    ' to ParseConnection (status line or message box).
    Private Sub Answer(key As Helper.Messkeys, id As Helper.ConnectionTypes, d1 As Object, d2 As Object, d3 As Object,
                       p1 As String, p2 As String, p3 As String, plain As String, ByRef addData As Object, ByRef addData2 As Object)
        If id = Helper.ConnectionTypes.DoDialog AndAlso plain = "myinput" Then
            Dim typed = InputBox(InputDialogSet.Prompt, InputDialogSet.Title, InputDialogSet.UserAnswer)
            If typed <> "" Then InputDialogSet.UserAnswer = typed : InputDialogSet.Accepted = True
        ElseIf id = Helper.ConnectionTypes.DoDialog AndAlso plain = "mymess" Then
            Dim m = MyMessSetup
            Dim buttons = If(m.TypNapisow = MyMessageButtonsType.Yes_No, MsgBoxStyle.YesNo,
                          If(m.TypNapisow = MyMessageButtonsType.Abort_UseExists_Ignore, MsgBoxStyle.AbortRetryIgnore, MsgBoxStyle.YesNoCancel))
            Select Case MsgBox(m.Kom1 & vbCr & m.Kom2 & vbCr & m.Kom3, buttons Or MsgBoxStyle.Question, m.Title)
                Case MsgBoxResult.Yes : MyMessSetup.Response = MessageResponsesEnum.Yes
                Case MsgBoxResult.No : MyMessSetup.Response = MessageResponsesEnum.No
                Case MsgBoxResult.Cancel : MyMessSetup.Response = MessageResponsesEnum.Cancel
                Case MsgBoxResult.Abort : MyMessSetup.Response = MessageResponsesEnum.Abort
                Case MsgBoxResult.Retry : MyMessSetup.Response = MessageResponsesEnum.UseExists
                Case MsgBoxResult.Ignore : MyMessSetup.Response = MessageResponsesEnum.Ignore
            End Select
        ElseIf id = Helper.ConnectionTypes.RefreshGui OrElse (id = Helper.ConnectionTypes.Action AndAlso (plain = "FileCopy" OrElse plain = "FileDelete")) Then
            BeginInvoke(Sub() Browser.SpecialActions(BrowserActions.Refresh))
        ElseIf id = Helper.ConnectionTypes.Errors OrElse id = Helper.ConnectionTypes.Warning Then
            Status.Text = id.ToString & ": " & CStr(d1) & " " & CStr(d2)
        Else
            Helper.ParseConnection(key, id, d1, d2, d3, p1, p2, p3, plain, addData, addData2)
        End If
    End Sub

    Private Sub Browser_Connection(id As Explorer.Connections, data1 As String, data2 As Integer) Handles Browser.Connection
        Select Case id
            Case Explorer.Connections.AfterFolderChanged : PathBox.Text = data1
            Case Explorer.Connections.DriveInfo : DriveLine.Text = data1
            Case Explorer.Connections.CheckMojeStart : Status.Text = "Open: " & data1
            Case Explorer.Connections.ActionLogExists : Status.Text = GaltaRel.Files.Action.ActionLogTable.Rows.Count & " item(s) refused"
        End Select
    End Sub

    Private Sub Browser_Informacja(kind As Helper.BarInfoTypes, two As Object, three As Object) Handles Browser.Informacja
        Status.Text = kind.ToString & ": " & CStr(two) & " " & CStr(three)
    End Sub

End Class
