Imports Xunit

Public Class RecordTests
    <Fact>
    Public Sub WrittenHistoricalReadsBackByDateAndChannel()
        Using standIn As New StandIn()
            Dim client = standIn.Client()
            ' The second record sits half a second past the hour on channel 4; the third is on
            ' channel 2 and the fourth two days after the first, so the query below leaves out
            ' both.
            Dim records As New List(Of ZeusAPI.Historical) From {
                New ZeusAPI.Historical(New Date(2026, 12, 1, 8, 0, 0), 1, "Periodic", 2.5F),
                New ZeusAPI.Historical(New Date(2026, 12, 1, 9, 0, 0, 500), 4, "Alarm", 7.25F),
                New ZeusAPI.Historical(New Date(2026, 12, 1, 9, 0, 0), 2, "Periodic", 1.0F),
                New ZeusAPI.Historical(New Date(2026, 12, 3, 8, 0, 0), 1, "Periodic", 3.0F)}
            Assert.True(client.SetHistorical("A1", records))
            ' The server parses startDate and endDate without milliseconds and keeps records whose
            ' DateOfRecord lies between them, both ends included, and whose ChannelID is in the
            ' comma-joined list; only the first two records pass.
            Dim read = client.GetHistorical("A1", New Date(2026, 12, 1), New Date(2026, 12, 2), New List(Of Integer) From {1, 4})
            ' The expected text keeps the .500 because body dates carry milliseconds, and the
            ' order is that of writing, since the server filters its list without sorting.
            Assert.Equal({"01-12-2026 08:00:00.000 1 Periodic 2.5", "01-12-2026 09:00:00.500 4 Alarm 7.25"},
                         read.Select(Function(r) r.DateOfRecord.ToString("dd-MM-yyyy HH:mm:ss.fff") & " " & r.ChannelID & " " & r.Reason & " " & r.Value))
        End Using
    End Sub

    <Fact>
    Public Sub WrittenAlarmsReadBackByDateAndByRawValue()
        Using standIn As New StandIn()
            Dim client = standIn.Client()
            ' The first raw value holds a space and an ampersand, which must survive the query
            ' string when it is asked for by raw value below.
            Dim alarms As New List(Of ZeusAPI.Alarms) From {
                New ZeusAPI.Alarms("A1", New Date(2026, 12, 1, 8, 0, 0), 1, 1, "Level high", "R-1 a&b"),
                New ZeusAPI.Alarms("C3", New Date(2026, 12, 2, 8, 0, 0), 2, 1, "Pressure low", "R-2"),
                New ZeusAPI.Alarms("A1", New Date(2026, 12, 5, 8, 0, 0), 1, 2, "Flow high", "R-3")}
            Assert.True(client.SetAlarms(alarms))
            ' Both bounds are midnights and are included: the first two alarms fall inside, while
            ' the third is later than the end bound.
            Dim inRange = client.GetAlarm(New Date(2026, 12, 1), New Date(2026, 12, 3))
            Assert.Equal({"R-1 a&b", "R-2"}, inRange.Select(Function(a) a.RawValue))
            Assert.Equal("Pressure low", inRange(1).AlarmText)
            Assert.Equal(New Date(2026, 12, 2, 8, 0, 0), inRange(1).DateOfRecord)
            ' With rawAlarm the server ignores the dates, finds the first alarm with that raw
            ' value and returns every alarm stored after it, so the match itself is left out.
            Assert.Equal({"R-2", "R-3"}, client.GetAlarm(Nothing, Nothing, "R-1 a&b").Select(Function(a) a.RawValue))
        End Using
    End Sub

    <Fact>
    Public Sub SentMessagesWaitInPendingMessages()
        Using standIn As New StandIn()
            Dim client = standIn.Client()
            ' Each message is appended to the server's pending list in arrival order and is
            ' delivered nowhere.
            Assert.True(client.SendMessage("A1", "Reset counter"))
            ' The third argument leaves the text seen in the pending list unchanged, as the
            ' assertion below shows.
            Assert.True(client.SendMessage("C3", "Report now", True))
            Assert.Equal({"A1: Reset counter", "C3: Report now"}, client.PendingMessages().Select(Function(m) m.Key & ": " & m.Value))
        End Using
    End Sub

    <Fact>
    Public Sub RelaySettingGoesOutAsAMessage()
        Using standIn As New StandIn()
            Dim client = standIn.Client()
            Dim periods As New List(Of ZeusAPI.ProgrammableRelayPeriod) From {
                New ZeusAPI.ProgrammableRelayPeriod(New List(Of String) From {"LMX"}, New Date(2026, 1, 1, 7, 30, 0), 15)}
            ' Relay settings are written by sending a message, so they appear as the only pending
            ' message, keyed by the station.
            Assert.True(client.SetConfigurationRelay("A1", 2, periods))
            Dim message = Assert.Single(client.PendingMessages())
            Assert.Equal("A1", message.Key)
            ' The single period becomes 07:30-15@LMX after PR2=, with only the time of its Date
            ' used; the expected text always holds four slots, and the unused ones read 00:00-0@.
            Assert.Equal("PR2=07:30-15@LMX 00:00-0@ 00:00-0@ 00:00-0@", message.Value)
        End Using
    End Sub

    <Fact>
    Public Sub ReadsRelaySettings()
        Using standIn As New StandIn()
            Dim periods = standIn.Client().GetConfigurationRelay("A1", 1)
            ' Output 1 in the data has two periods, the second listing its weekdays as separate S
            ' and D entries joined here into SD, so Weekdays may hold one string or several.
            Assert.Equal({"LMXJV 07:30 15", "SD 09:00 30"}, periods.Select(Function(p) String.Join("", p.Weekdays) & " " & p.ActivationTime & " " & p.Duration))
        End Using
    End Sub

    <Fact>
    Public Sub BadInputsGiveTheirReasons()
        Using standIn As New StandIn()
            Dim client = standIn.Client()
            ' An empty channel list is refused by the client, which returns Nothing and records
            ' the reason.
            Assert.Null(client.GetHistorical("A1", Date.Today, Date.Today, New List(Of Integer)))
            Assert.Equal("Incorrect input values: Unspecified channels.", client.GetZeusApiLastError())

            Dim period As New ZeusAPI.ProgrammableRelayPeriod(New List(Of String) From {"L"}, Date.Today, 5)
            ' Five periods for one output are refused, and so is a weekday letter outside the
            ' accepted set, such as Q; the messages quote the field name as the library has it.
            Assert.False(client.SetConfigurationRelay("A1", 1, Enumerable.Repeat(period, 5).ToList()))
            Assert.Equal("Incorrect input values: myFrameTime elements.", client.GetZeusApiLastError())
            Dim badDay As New ZeusAPI.ProgrammableRelayPeriod(New List(Of String) From {"LMQ"}, Date.Today, 5)
            Assert.False(client.SetConfigurationRelay("A1", 1, New List(Of ZeusAPI.ProgrammableRelayPeriod) From {badDay}))
            Assert.Equal("Incorrect input values: myFrameTime.Weekdays format.", client.GetZeusApiLastError())

            Assert.False(client.SendMessage("A1", ""))
            Assert.Equal("Incorrect input values: String.", client.GetZeusApiLastError())
            ' An unknown station passes the client's checks and reaches the server, whose 404 text
            ' is quoted after "Server message" in the client's error.
            Assert.False(client.SendMessage("ZZ9", "Hello"))
            Assert.Contains("Reason: The requested resource was not found. -- Server message: Unknown station: ZZ9", client.GetZeusApiLastError())
            ' Neither refused message reached the pending list.
            Assert.Empty(client.PendingMessages())
        End Using
    End Sub
End Class
