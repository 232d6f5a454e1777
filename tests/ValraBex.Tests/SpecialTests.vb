Imports CT = ValraBex.Helper.ConnectionTypes

Public Class SpecialTests

    Public Sub New()
        TestHost.Sandbox()
        Helper.ActionState.ReturnString = Nothing
    End Sub

    ' The host answers both checks with the special passwords it knows.
    Private Shared Function Host(known As String) As TestHost
        Dim h As New TestHost
        h.OnRequest = Sub(key, id, plain)
                          If id = CT.DoCheckSpecPermit OrElse id = CT.DoCheckSpecPass Then Helper.ActionState.ReturnString = known
                      End Sub
        Return h
    End Function

    <Fact>
    Public Sub V18_StoredSpecialPasswordKnownToTheHostOpensTheGate()
        Helper.SoftName = "V18"
        Reg.SetValue(True, "User", "SpecialUser", " Key-123 ")
        Using h = Host("Other-9;Key-123")
            Assert.True(SpecialFeatures.IsSpecialPermit())
            Assert.Equal("Key-123", SpecialFeatures.SpecialPassword)
            Assert.True(SpecialFeatures.IsSpecialExecuted())
            Assert.True(SpecialFeatures.PassExist("Other-9"))
            Assert.Equal({(Helper.Messkeys.Passes, CT.DoCheckSpecPermit), (Helper.Messkeys.Passes, CT.DoCheckSpecPass), (Helper.Messkeys.Passes, CT.DoCheckSpecPass)},
                         h.Requests.Select(Function(r) (r.Key, r.Type)))
        End Using
    End Sub

    <Fact>
    Public Sub SpecialGate_RefusesWrongUnknownOrAbsentPasswords()
        Helper.SoftName = "V18-refused"
        Using h = Host("Key-123")
            Assert.False(SpecialFeatures.IsSpecialPermit())
            Assert.False(SpecialFeatures.IsSpecialExecuted())
            Assert.False(SpecialFeatures.PassExist(""))
            Assert.False(SpecialFeatures.PassExist("Wrong-1"))
            Reg.SetValue(True, "User", "SpecialUser", "Nope-7")
            Assert.False(SpecialFeatures.IsSpecialPermit())
            Assert.False(SpecialFeatures.IsSpecialExecuted())
            ' Only a whole entry of the host's list counts, in its own case.
            Assert.False(SpecialFeatures.PassExist("Key"))
            Assert.False(SpecialFeatures.PassExist("key-123"))
            Reg.SetValue(True, "User", "SpecialUser", "123")
            Assert.False(SpecialFeatures.IsSpecialPermit())
            Reg.SetValue(True, "User", "SpecialUser", "KEY-123")
            Assert.False(SpecialFeatures.IsSpecialPermit())
        End Using
    End Sub

    <Fact>
    Public Sub SpecialGate_AnswerOrStoredPasswordThatCannotBeHadDeniesAccess()
        Helper.SoftName = "V18-failed"
        Reg.SetValue(True, "User", "SpecialUser", "Key-123")
        Using h = Host("Key-123")
            Assert.True(SpecialFeatures.IsSpecialPermit())
            Assert.True(SpecialFeatures.PassExist("Key-123"))
            ' The stored value is no longer a text: the password read before must not be used.
            Reg.SetValue(True, "User", "SpecialUser", New Byte() {1, 2}, Microsoft.Win32.RegistryValueKind.Binary)
            Assert.False(SpecialFeatures.IsSpecialPermit())
        End Using
        ' No host answers now: the answer given to the checks before must not be used.
        Reg.SetValue(True, "User", "SpecialUser", "Key-123")
        Assert.False(SpecialFeatures.IsSpecialPermit())
        Assert.False(SpecialFeatures.PassExist("Key-123"))
        Using h As New TestHost With {.OnRequest = Sub(key, id, plain) Throw New InvalidOperationException("host failed")}
            Assert.False(SpecialFeatures.IsSpecialPermit())
            Assert.False(SpecialFeatures.PassExist("Key-123"))
        End Using
    End Sub

End Class
