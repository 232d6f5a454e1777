Option Compare Text

''' <summary>
''' Shared helpers for dialogs, resource text, password confirmation and file associations. Dialog
''' settings go into the shared structures below before Helper.RaiseMyEvent is raised.
''' </summary>
Public Class SoftFunctions
    ''' <summary>
    ''' Call counter for EventDo, set back to 0 each time it pumps messages.
    ''' </summary>
    Private Shared licz As Integer
    ''' <summary>
    ''' Filled by SetInputDialog just before the dialog event is raised, so a handler of that event
    ''' finds the title, prompt, suggested answer and limits here.
    ''' </summary>
    Public Shared InputDialogSet As InputDialogStruct
    ''' <summary>
    ''' Filled by MyMes. Response starts as NotAnswered and is set by SetResponseType from the
    ''' clicked button number.
    ''' </summary>
    Public Shared MyMessSetup As MyMessSetupStruc
    ''' <summary>
    ''' An empty Title falls back to the software name. Accepted is reset so that an earlier
    ''' dialog's acceptance does not carry over, and UserAnswer starts as the suggested answer.
    ''' Every field is set before the event is raised with the "myinput" tag and OwnerForm.
    ''' </summary>
    Public Shared Sub SetInputDialog(ByVal Title As String, ByVal Prompt As String, ByVal TipAnswer As String, _
                              ByVal PassChars As Boolean, Optional ByVal MinChars As Short = 0, Optional ByVal OwnerForm As Short = 0)
        On Error Resume Next

        If Title = "" Then
            Title = Helper.SoftName
        End If
        InputDialogSet.MinChars = MinChars
        InputDialogSet.Accepted = False 'reset
        InputDialogSet.Title = Title
        InputDialogSet.Prompt = Prompt
        InputDialogSet.UserAnswer = TipAnswer
        InputDialogSet.PassChars = PassChars
        Helper.RaiseMyEvent(Helper.Messkeys.Dialog, Helper.ConnectionTypes.DoDialog, 0, 0, 0, "", "", "", "myinput", OwnerForm, 0)
    End Sub
    ''' <summary>
    ''' Each of Kom, Kom2, Kom3 and Tytul is either text used as given or a number. The number 0
    ''' means empty, or the software name for the title; any other number is a key in the
    ''' Resources.dat section named after HlpId. A string such as "12" also passes IsNumeric, so it
    ''' is looked up as a key.
    ''' </summary>
    Public Shared Sub MyMes(ByVal HlpId As Helper.Messkeys, ByVal Kom As Object, ByVal Kom2 As Object, ByVal Kom3 As Object, _
                           ByVal DefButton As Byte, Optional ByVal TypeIcon As MyMsgIcons = MyMsgIcons.icon_Question, Optional ByVal TypNapisow As MyMessageButtonsType = MyMessageButtonsType.Yes_YesToAll_No_NoToAll_Cancel, Optional ByVal Tytul As Object = 0, _
                           Optional ByVal ShowDoNotAsk As Boolean = False)
        On Error Resume Next
        Dim HlpCapt As String = HlpId.ToString

        Dim DlgWidth As Integer

        ' The file is selected again on each call because GetSpecErrorMessage sets the same common
        ' store to Errors.dat.
        Ini.InitCommon("Resources.dat")
        If IsNumeric(Kom) Then
            If CInt(Kom) = 0 Then
                MyMessSetup.Kom1 = ""
            Else
                MyMessSetup.Kom1 = Ini.GetStrValue(HlpCapt, CStr(Kom))
            End If
        Else
            MyMessSetup.Kom1 = CStr(Kom)
        End If

        If IsNumeric(Kom2) Then
            If CInt(Kom2) = 0 Then
                MyMessSetup.Kom2 = ""
            Else
                MyMessSetup.Kom2 = Ini.GetStrValue(HlpCapt, CStr(Kom2))
            End If
        Else
            MyMessSetup.Kom2 = CStr(Kom2)
        End If

        If IsNumeric(Kom3) Then
            If CInt(Kom3) = 0 Then
                MyMessSetup.Kom3 = ""
            Else
                MyMessSetup.Kom3 = Ini.GetStrValue(HlpCapt, CStr(Kom3))
            End If
        Else
            MyMessSetup.Kom3 = CStr(Kom3)
        End If
        If IsNumeric(Tytul) Then
            If CInt(Tytul) = 0 Then
                MyMessSetup.Title = Helper.SoftName
            Else
                MyMessSetup.Title = Ini.GetStrValue(HlpCapt, CStr(Tytul))
            End If
        Else
            MyMessSetup.Title = CStr(Tytul)
        End If
        ' oblicz szerokosc dialogu
        Dim MsgSize, MsgSize2, MsgSize3 As System.Drawing.SizeF
        ' A temporary label in the software font gives a Graphics object to measure each line. The
        ' dialog width is the widest line plus 145, e.g. widths 120, 300 and 0 give 445.
        Dim LabelVision As New Windows.Forms.Label
        Dim LabelGraphic As System.Drawing.Graphics
        LabelVision.Font = Options.SoftFont
        LabelGraphic = LabelVision.CreateGraphics
        MsgSize = LabelGraphic.MeasureString(MyMessSetup.Kom1, LabelVision.Font)
        MsgSize2 = LabelGraphic.MeasureString(MyMessSetup.Kom2, LabelVision.Font)
        MsgSize3 = LabelGraphic.MeasureString(MyMessSetup.Kom3, LabelVision.Font)
        DlgWidth = CInt(Math.Max(MsgSize.Width, MsgSize2.Width))
        DlgWidth = CInt(Math.Max(DlgWidth, MsgSize3.Width))
        MyMessSetup.DialogWidth = DlgWidth + 145

        MyMessSetup.TypeIcon = TypeIcon
        MyMessSetup.TypNapisow = TypNapisow
        MyMessSetup.DefaultButton = DefButton
        MyMessSetup.DoNotAskVisible = ShowDoNotAsk
        MyMessSetup.DoNotShowChecked = False

        LabelVision.Dispose()
        ' Reset before the event is raised, so a button number that SetResponseType does not map
        ' leaves NotAnswered.
        MyMessSetup.Response = MessageResponsesEnum.NotAnswered
        Helper.RaiseMyEvent(Helper.Messkeys.Dialog, Helper.ConnectionTypes.DoDialog, 0, 0, 0, "", "", "", "mymess", 0, 0)
    End Sub

    ''' <summary>
    ''' Turns a button number, starting at 1, into a response for the layout chosen in MyMes.
    ''' Numbers follow the order in the layout's name, e.g. button 3 is No in Yes_YesToAll_No_Cancel
    ''' but Cancel in Yes_YesToAll_Cancel. A number outside the layout leaves Response unchanged,
    ''' while DoNotShowChecked is always stored.
    ''' </summary>
    Public Shared Sub SetResponseType(ByVal ButtonClikced As Byte, Optional ByVal DoNotShowChecked As Boolean = False)
        On Error Resume Next
        MyMessSetup.DoNotShowChecked = DoNotShowChecked
        Select Case MyMessSetup.TypNapisow
            Case MyMessageButtonsType.Abort_UseExists_Ignore
                Select Case ButtonClikced
                    Case 1 : MyMessSetup.Response = MessageResponsesEnum.Abort
                    Case 2 : MyMessSetup.Response = MessageResponsesEnum.UseExists
                    Case 3 : MyMessSetup.Response = MessageResponsesEnum.Ignore
                End Select
            Case MyMessageButtonsType.Yes_No
                Select Case ButtonClikced
                    Case 1 : MyMessSetup.Response = MessageResponsesEnum.Yes
                    Case 2 : MyMessSetup.Response = MessageResponsesEnum.No
                End Select
            Case MyMessageButtonsType.Yes_YesToAll_Cancel
                Select Case ButtonClikced
                    Case 1 : MyMessSetup.Response = MessageResponsesEnum.Yes
                    Case 2 : MyMessSetup.Response = MessageResponsesEnum.YesToAll
                    Case 3 : MyMessSetup.Response = MessageResponsesEnum.Cancel
                End Select
            Case MyMessageButtonsType.Yes_YesToAll_No_Cancel
                Select Case ButtonClikced
                    Case 1 : MyMessSetup.Response = MessageResponsesEnum.Yes
                    Case 2 : MyMessSetup.Response = MessageResponsesEnum.YesToAll
                    Case 3 : MyMessSetup.Response = MessageResponsesEnum.No
                    Case 4 : MyMessSetup.Response = MessageResponsesEnum.Cancel
                End Select
            Case MyMessageButtonsType.Yes_YesToAll_No_NoToAll_Cancel
                Select Case ButtonClikced
                    Case 1 : MyMessSetup.Response = MessageResponsesEnum.Yes
                    Case 2 : MyMessSetup.Response = MessageResponsesEnum.YesToAll
                    Case 3 : MyMessSetup.Response = MessageResponsesEnum.No
                    Case 4 : MyMessSetup.Response = MessageResponsesEnum.NoToAll
                    Case 5 : MyMessSetup.Response = MessageResponsesEnum.Cancel
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Sets the common store to Errors.dat, so the next resource lookup must select Resources.dat
    ''' again, as MyMes, Message and SI do. The text is kept in Declarations.Tempstring as well as
    ''' returned.
    ''' </summary>
    Public Shared Function GetSpecErrorMessage(ByRef Keyo As String, ByVal ErrorIndex As Short) As String
        On Error Resume Next
        Ini.InitCommon("Errors.dat")
        Declarations.Tempstring = Ini.GetStrValue(Keyo, CStr(ErrorIndex))
        Return Declarations.Tempstring
    End Function

    ''' <summary>
    ''' Shows a standard message box made of three parts, resolved as in MyMes and joined with
    ''' carriage returns, so empty parts still leave blank lines.
    ''' </summary>
    Public Shared Function Message(ByVal HlpId As Helper.Messkeys, ByVal Kom As Object, _
                                  ByVal Kom2 As Object, ByVal Kom3 As Object, ByVal Przyciski As MsgBoxStyle, _
                                  Optional ByVal Tytul As Object = 0) As MsgBoxResult
        On Error Resume Next
        Dim HlpCapt As String = HlpId.ToString
        Dim MessResul As MsgBoxResult
        Dim MessText As String

        ' For Help, the help button is added and the parts are not looked up, so a number such as
        ' 0 is shown as its digits.
        If HlpId = Helper.Messkeys.Help Then
            ' jeżeli chcemy uruchomic okienko z pomocą
            Przyciski = Przyciski Or MsgBoxStyle.MsgBoxHelp
        Else
            Ini.InitCommon("Resources.dat")

            If IsNumeric(Kom) Then
                If CInt(Kom) = 0 Then
                    Kom = ""
                Else
                    Kom = Ini.GetStrValue(HlpCapt, CStr(Kom))
                End If
            End If

            If IsNumeric(Kom2) Then
                If CInt(Kom2) = 0 Then
                    Kom2 = ""
                Else
                    Kom2 = Ini.GetStrValue(HlpCapt, CStr(Kom2))
                End If
            End If
            If IsNumeric(Kom3) Then
                If CInt(Kom3) = 0 Then
                    Kom3 = ""
                Else
                    Kom3 = Ini.GetStrValue(HlpCapt, CStr(Kom3))
                End If
            End If
        End If
        MessText = CStr(Kom) & vbCr & CStr(Kom2) & vbCr & CStr(Kom3)
        ' OptMsgDlg is raised with 1 before the modal box opens and with 0 after it closes.
        Helper.RaiseMyEvent(Helper.Messkeys.Dialog, Helper.ConnectionTypes.OptMsgDlg, 0, 0, 0, "", "", "", "", 1, 0)
        ' A title that is not a string means the software name when it is 0 and a resource key for
        ' any other number. A string title is used as given, even "0".
        If Not TypeName(Tytul) = "String" Then
            Select Case CStr(Tytul)
                Case "0" : MessResul = MsgBox(MessText, Przyciski Or MsgBoxStyle.OkOnly, Helper.SoftName)
                Case Else
                    Tytul = Ini.GetStrValue(HlpCapt, CStr(Tytul))
                    MessResul = MsgBox(MessText, Przyciski Or MsgBoxStyle.OkOnly, Tytul)

            End Select
        Else
            MessResul = MsgBox(MessText, Przyciski Or MsgBoxStyle.OkOnly, Tytul)
        End If
        Helper.RaiseMyEvent(Helper.Messkeys.Dialog, Helper.ConnectionTypes.OptMsgDlg, 0, 0, 0, "", "", "", "", 0, 0)
        Return MessResul
    End Function
    ''' <summary>
    ''' Pumps messages only on every sixth call: calls 1 to 5 just count, and call 6 runs DoEvents
    ''' and resets the count.
    ''' </summary>
    Public Shared Sub EventDo()
        On Error Resume Next
        licz = licz + 1
        If licz > 5 Then
            Windows.Forms.Application.DoEvents()
            licz = 0
        End If
    End Sub
    ''' <summary>
    ''' Reads resource text number NrResource from the Resources.dat section named after KeySi.
    ''' </summary>
    Public Shared Function SI(ByVal KeySi As Helper.Messkeys, ByRef NrResource As Short) As String
        On Error Resume Next
        Ini.InitCommon("Resources.dat")
        Dim HlpCapt As String = KeySi.ToString
        Return Ini.GetStrValue(HlpCapt, CStr(NrResource))
    End Function
    ''' <summary>
    ''' SI for the General key, as DB's messages use it.
    ''' </summary>
    Public Shared Function SI(ByRef NrResource As Short) As String
        Return SI(Helper.Messkeys.General, NrResource)
    End Function
    ''' <summary>
    ''' Trim is used only for the emptiness checks. The comparison itself is case-sensitive under
    ''' the software culture and sees the untrimmed text, so "abc " and "abc" do not match. Each
    ''' failure shows its own message and returns False.
    ''' </summary>
    Public Shared Function PasswordCompare(ByVal vPass As String, ByVal vPassToConfirm As String) As Boolean
        On Error Resume Next
        Dim ResComp As Integer
        ResComp = 0
        If Trim(vPass) = "" Then
            Message(Helper.Messkeys.General, 88, 0, 0, MsgBoxStyle.Exclamation, Helper.SoftName)
            Return False
        End If
        If Trim(vPassToConfirm) = "" Then
            Message(Helper.Messkeys.General, 89, 0, 0, MsgBoxStyle.Exclamation, Helper.SoftName)
            Return False
        End If
        Dim sc As StringComparer = StringComparer.Create(WorldLocalization.GetSoftwareCulture(), False)
        ResComp = sc.Compare(vPass, vPassToConfirm)
        If ResComp = 0 Then ' ok
            Return True
        End If
        ' A mismatch shows FileManager texts 81 and 80 as the first two lines.
        Message(Helper.Messkeys.FileManager, 81, 80, 0, MsgBoxStyle.Information, Helper.SoftName) ' błąd
        Return False
    End Function

    ''' <summary>
    ''' Returns False when any listed extension is not associated with this program. The user is
    ''' asked only once: No stops the loop, while Yes re-associates that extension and each later
    ''' mismatched one without asking again.
    ''' </summary>
    Public Shared Function RecheckAssociations() As Boolean
        On Error Resume Next
        Dim ass As String
        Dim Confirmed As Byte
        Dim I As Integer
        Dim Supported() As String

        ' The stored list is separated by dots, e.g. ".mp3 .avi" becomes "", "mp3" and "avi" once
        ' spaces are removed and the text is split. Empty entries are skipped below.
        ass = CStr(Reg.GetValue(True, "General", "Associated", Nothing))
        ass = ass.Replace(Space(1), "")
        Supported = Split(LCase(ass), ".")
        RecheckAssociations = True
        If Supported.Length = 0 Then
            Exit Function
        End If
        Confirmed = 0
        ' Lookups read each extension's default value under HKEY_CLASSES_ROOT. The root is set to
        ' HKEY_CURRENT_USER at the end, also after Exit For, whatever it was before the call.
        Reg.RootKey = Reg.ERegRoot.eRegRoot_HKeyClassesRoot
        For I = 0 To Supported.Length - 1
            If Supported(I) > "" Then
                Supported(I) = "." & Supported(I)
                ass = CStr(Reg.GetValueOtherKeys(Supported(I), "", Nothing))
                ' A match needs only the assembly name somewhere in the value, compared without
                ' regard to case.
                If InStr(ass, My.Application.Info.AssemblyName, CompareMethod.Text) = 0 Then
                    RecheckAssociations = False
                    If Confirmed = 0 Then
                        If Message(Helper.Messkeys.General, 82, 83, 0, MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, 0) = MsgBoxResult.No Then
                            Exit For
                        End If
                        Confirmed = 1
                    End If
                    If Confirmed = 1 Then
                        SetAssociateFileType(Supported(I), "")
                    End If
                End If
            End If
        Next
        Reg.RootKey = Reg.ERegRoot.eRegRoot_HKeyCurrentUser

    End Function
    ''' <summary>
    ''' Builds a description from the extension, upper-cased and without its dot, plus the media
    ''' category. The checks run audio, video, playlist, then picture, so a later match overwrites
    ''' an earlier one; e.g. ".mp3" supported as audio gives a description that starts with "MP3"
    ''' and ends with "Audio". With no match the description stays empty.
    ''' </summary>
    Public Shared Function SetAssociateFileType(ByVal Extension As String, ByVal Iconpath As String) As String
        On Error Resume Next
        Dim TypeDesc As String
        TypeDesc = ""
        If Options.MediaFileTypSupported(Helper.MediaTyps.audio, Extension) = Helper.MediaTyps.audio Then
            TypeDesc = UCase(Extension.Replace(".", "")) & " Ixvonix Audio"
        End If
        If Options.MediaFileTypSupported(Helper.MediaTyps.video, Extension) = Helper.MediaTyps.video Then
            TypeDesc = UCase(Extension.Replace(".", "")) & " Ixvonix Video"
        End If
        If Options.MediaFileTypSupported(Helper.MediaTyps.playlist, Extension) = Helper.MediaTyps.playlist Then
            TypeDesc = UCase(Extension.Replace(".", "")) & " Ixvonix Playlist"
        End If
        If Options.MediaFileTypSupported(Helper.MediaTyps.picture, Extension) = Helper.MediaTyps.picture Then
            TypeDesc = UCase(Extension.Replace(".", "")) & " Ixvonix Picture"
        End If

        Reg.AssociateFile(Extension, TypeDesc, Iconpath)

    End Function

    ''' <summary>
    ''' Settings of the input dialog; SetInputDialog sets every field.
    ''' </summary>
    Public Structure InputDialogStruct
        Dim Title As String
        Dim Prompt As String
        Dim UserAnswer As String ' Text that user typed
        Dim Accepted As Boolean
        Dim PassChars As Boolean
        Dim MinChars As Short ' if there is a limitation
    End Structure
    ''' <summary>
    ''' NotAnswered is 0, the default of a new Response; NoResponse is another name for it.
    ''' </summary>
    Public Enum MessageResponsesEnum
        NotAnswered
        [Yes]
        YesToAll
        [No]
        NoToAll
        Cancel
        Abort
        Ignore
        UseExists
        NoResponse = NotAnswered
    End Enum

    ''' <summary>
    ''' Settings of the custom message dialog, filled by MyMes. Response and DoNotShowChecked are
    ''' also written by SetResponseType.
    ''' </summary>
    Public Structure MyMessSetupStruc
        Dim Kom1 As String ' komunikat 1
        Dim Kom2 As String ' komunikat 2
        Dim Kom3 As String ' komunikat 3
        Dim Title As String
        ''' <summary>
        ''' The widest measured line plus 145, as computed in MyMes.
        ''' </summary>
        Dim DialogWidth As Single
        Dim DoNotAskVisible As Boolean ' jeśli tak widoczna opcja "nie pytaj więcej"
        Dim DefaultButton As Byte ' domyślny przycisk
        Dim TypNapisow As MyMessageButtonsType
        Dim TypeIcon As MyMsgIcons ' typ ikony, z jaką wyświetlony ma być dialog
        Dim Response As MessageResponsesEnum
        Dim DoNotShowChecked As Boolean ' jeśli tak włączyć opcję "nie pytaj więcej"
    End Structure
    ''' <summary>
    ''' The order of the buttons in each name is the numbering that SetResponseType expects. The
    ''' first value, 0, is MyMes's default.
    ''' </summary>
    Public Enum MyMessageButtonsType
        Yes_YesToAll_No_NoToAll_Cancel
        Yes_YesToAll_Cancel
        Yes_YesToAll_No_Cancel
        Abort_UseExists_Ignore
        Yes_No
    End Enum
    Public Enum MyMsgIcons
        icon_Exclamation
        icon_Warning
        icon_Question
        icon_Error
        icon_Info
    End Enum
End Class
