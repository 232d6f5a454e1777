Public Class EventsTests

    <Fact>
    Public Sub V1_RaiseMyEvent_ReachesConnectionAndParseConnectionRaisesStatusInfo()
        Dim seen As String = Nothing
        Dim status As String = Nothing
        Dim onConnection As Helper.ConnectionEventHandler =
            Sub(HpId, ID, D1, D2, D3, P1, P2, P3, Plain, ByRef AddData, ByRef AddData2)
                seen = HpId.ToString & "/" & ID.ToString & "/" & CStr(D1)
                AddData = "answer"
            End Sub
        Dim onStatus As Helper.StatusInfoEventHandler = Sub(Raz, Dwa, Trzy) status = Raz.ToString & ":" & Dwa & ":" & Trzy
        AddHandler Helper.Connection, onConnection
        AddHandler Helper.StatusInfo, onStatus
        Try
            Dim back As Object = Nothing
            Helper.RaiseMyEvent(Helper.Messkeys.General, Helper.ConnectionTypes.Status, "text", "", "", "", "", "", "", back, Nothing)
            Assert.Equal("General/Status/text", seen)
            Assert.Equal("answer", back)
            Helper.ParseConnection(Helper.Messkeys.General, Helper.ConnectionTypes.Info, "one", "two", Nothing, "plus", "", "", "", Nothing, Nothing)
            Assert.Equal("Info:one plus:two", status)
        Finally
            RemoveHandler Helper.Connection, onConnection
            RemoveHandler Helper.StatusInfo, onStatus
        End Try
    End Sub

    <Fact>
    Public Sub ParseConnection_NumberedSlotKeepsItsPlus_ZeroSlotShowsPlainText_CancelReportsAsStatus()
        ' Code 5 is looked up in Lang\<language>\Resources.dat beside ValraBex; General has no text 5
        ' there, so its text is empty and only the Plus text follows the space.
        Dim status As String = Nothing
        Dim onStatus As Helper.StatusInfoEventHandler = Sub(Raz, Dwa, Trzy) status = Raz.ToString & ":" & Dwa & ":" & Trzy
        AddHandler Helper.StatusInfo, onStatus
        Try
            Helper.ParseConnection(Helper.Messkeys.General, Helper.ConnectionTypes.Cancel, 5, 0, Nothing, "plus", "", "", "plain", Nothing, Nothing)
            Assert.Equal("Status: plus:plain", status)
        Finally
            RemoveHandler Helper.StatusInfo, onStatus
        End Try
    End Sub

    <Fact>
    Public Sub ParseConnection_MessageTypesShowOneBoxWithAllThreeTexts_OtherTypesNoStatus()
        Dim statuses As Integer = 0
        Dim onStatus As Helper.StatusInfoEventHandler = Sub(Raz, Dwa, Trzy) statuses += 1
        AddHandler Helper.StatusInfo, onStatus
        Helper.SoftName = "Events"
        Try
            Using host As New TestHost
                Helper.ParseConnection(Helper.Messkeys.General, Helper.ConnectionTypes.MessageErr, "one", "two", "three", "", "", "", "", Nothing, Nothing)
                Helper.ParseConnection(Helper.Messkeys.General, Helper.ConnectionTypes.Done, "four", "", "", "", "", "", "", Nothing, Nothing)
                Assert.Equal({"Events|one" & vbCr & "two" & vbCr & "three"}, host.Boxes)
            End Using
            Assert.Equal(0, statuses)
        Finally
            RemoveHandler Helper.StatusInfo, onStatus
        End Try
    End Sub

End Class
