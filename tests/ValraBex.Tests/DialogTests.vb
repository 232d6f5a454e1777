Imports MRE = ValraBex.SoftFunctions.MessageResponsesEnum
Imports MBT = ValraBex.SoftFunctions.MyMessageButtonsType

Public Class DialogTests

    Public Sub New()
        TestHost.Sandbox()
        Helper.SoftName = "Dialogs"
    End Sub

    <Fact>
    Public Sub V4_HostAnswersInputAndMyMesRequests_MessageReturnsTheButton_EventDoPumps()
        Dim asked As SoftFunctions.InputDialogStruct
        Dim shown As SoftFunctions.MyMessSetupStruc
        Using host As New TestHost With {.BoxAnswer = DialogResult.No}
            host.OnRequest =
                Sub(key, id, plain)
                    If plain = "myinput" Then
                        asked = SoftFunctions.InputDialogSet
                        SoftFunctions.InputDialogSet.UserAnswer = "typed"
                        SoftFunctions.InputDialogSet.Accepted = True
                    ElseIf plain = "mymess" Then
                        shown = SoftFunctions.MyMessSetup
                        SoftFunctions.SetResponseType(2, True)
                    End If
                End Sub

            SoftFunctions.SetInputDialog("", "Name?", "tip", True, 3)
            Assert.Equal(("Dialogs", "Name?", "tip", False, True, 3S), (asked.Title, asked.Prompt, asked.UserAnswer, asked.Accepted, asked.PassChars, asked.MinChars))
            Assert.Equal(("typed", True), (SoftFunctions.InputDialogSet.UserAnswer, SoftFunctions.InputDialogSet.Accepted))
            SoftFunctions.SetInputDialog("Own title", "Name?", "tip", True, 5)
            Assert.Equal(("Own title", 5S), (asked.Title, asked.MinChars))

            SoftFunctions.MyMes(Helper.Messkeys.General, "First line", 0, "Third", 1, SoftFunctions.MyMsgIcons.icon_Question, MBT.Yes_No, 0, True)
            Assert.Equal(("First line", "", "Third", "Dialogs", MBT.Yes_No, True, MRE.NotAnswered), (shown.Kom1, shown.Kom2, shown.Kom3, shown.Title, shown.TypNapisow, shown.DoNotAskVisible, shown.Response))
            Assert.True(shown.DialogWidth > 145)
            Assert.Equal((MRE.No, True), (SoftFunctions.MyMessSetup.Response, SoftFunctions.MyMessSetup.DoNotShowChecked))

            Assert.Equal(MsgBoxResult.No, SoftFunctions.Message(Helper.Messkeys.General, "Delete?", 0, 0, MsgBoxStyle.YesNo, "Title"))
            Assert.Equal({"Title|Delete?" & vbCr & vbCr}, host.Boxes)
            Assert.True(SoftFunctions.PasswordCompare("Abc-1", "Abc-1"))
            Assert.Single(host.Boxes)
        End Using

        Dim ran As Boolean = False
        Using c As New Control
            c.CreateControl()
            c.BeginInvoke(Sub() ran = True)
            For i As Integer = 1 To 6
                SoftFunctions.EventDo()
            Next
        End Using
        Assert.True(ran)
    End Sub

    <Fact>
    Public Sub Message_ZeroTextIsEmpty_ZeroTitleIsSoftName_HostToldBeforeAndAfterTheBox()
        Using host As New TestHost
            SoftFunctions.Message(Helper.Messkeys.General, "a", 0, "c", MsgBoxStyle.OkOnly, 0)
            Assert.Equal({"Dialogs|a" & vbCr & vbCr & "c"}, host.Boxes)
            Assert.Equal({(Helper.Messkeys.Dialog, Helper.ConnectionTypes.OptMsgDlg, CObj(1)), (Helper.Messkeys.Dialog, Helper.ConnectionTypes.OptMsgDlg, CObj(0))},
                         host.Requests.Select(Function(r) (r.Key, r.Type, r.AddData)))
        End Using
    End Sub

    <Fact>
    Public Sub SetResponseType_MapsTheButtonByDialogType()
        For Each c In {(MBT.Abort_UseExists_Ignore, 2, MRE.UseExists), (MBT.Yes_No, 2, MRE.No), (MBT.Yes_YesToAll_Cancel, 3, MRE.Cancel),
                       (MBT.Yes_YesToAll_No_Cancel, 3, MRE.No), (MBT.Yes_YesToAll_No_Cancel, 4, MRE.Cancel),
                       (MBT.Yes_YesToAll_No_NoToAll_Cancel, 4, MRE.NoToAll), (MBT.Yes_YesToAll_No_NoToAll_Cancel, 5, MRE.Cancel),
                       (MBT.Yes_No, 3, MRE.NotAnswered)}
            SoftFunctions.MyMessSetup.TypNapisow = c.Item1
            SoftFunctions.MyMessSetup.Response = MRE.NotAnswered
            SoftFunctions.SetResponseType(CByte(c.Item2))
            Assert.Equal(c.Item3, SoftFunctions.MyMessSetup.Response)
        Next
    End Sub

    <Fact>
    Public Sub PasswordCompare_RefusesEmptyAndOtherCase_EachRefusalTellsTheUser()
        Using host As New TestHost
            Assert.False(SoftFunctions.PasswordCompare("", ""))
            Assert.False(SoftFunctions.PasswordCompare("Abc-1", " "))
            Assert.False(SoftFunctions.PasswordCompare("Abc-1", "abc-1"))
            Assert.Equal(3, host.Boxes.Count)
        End Using
    End Sub

End Class
