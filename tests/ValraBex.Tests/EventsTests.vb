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

End Class
