Option Compare Text

Public Class SpecialFeatures

    Public Shared SpecialPassword As String
    Public Shared Function PassExist(Optional ByVal UserPass As String = "") As Boolean
        On Error Resume Next
        Dim TepPass As String
        ' The host answers with its passwords, separated by ";". A password counts only as a whole
        ' entry in its own case; a host that does not answer, or an error, denies access.
        Helper.ActionState.ReturnString = Nothing
        Helper.RaiseMyEvent(Helper.Messkeys.Passes, Helper.ConnectionTypes.DoCheckSpecPass, 0, 0, 0, "", "", "", "", 0, 0)
        TepPass = SpecialPassword
        If UserPass = "" Then UserPass = TepPass
        If UserPass = "" Then Return False
        If Array.IndexOf(Split(Helper.ActionState.ReturnString, ";"), UserPass) < 0 Then
            Return False
        End If
        Return True
    End Function
    Public Shared Function IsSpecialExecuted() As Boolean
        On Error Resume Next
        If SpecialPassword > "" And PassExist("") Then
            Return True
        End If
        Return False
    End Function


    Public Shared Function IsSpecialPermit() As Boolean
        On Error Resume Next
        SpecialPassword = ""
        SpecialPassword = Trim(CStr(Reg.GetValue(True, "User", "SpecialUser", "")))
        Helper.ActionState.ReturnString = Nothing
        Helper.RaiseMyEvent(Helper.Messkeys.Passes, Helper.ConnectionTypes.DoCheckSpecPermit, 0, 0, 0, "", "", "", "", 0, 0)
        If SpecialPassword = "" Then Return False
        If Array.IndexOf(Split(Helper.ActionState.ReturnString, ";"), SpecialPassword) < 0 Then
            Return False
        End If
        Return True
    End Function
End Class
