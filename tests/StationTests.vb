Imports Xunit

Public Class StationTests
    <Fact>
    Public Sub ReadsStationProperties()
        Using standIn As New StandIn()
            ' GetStationProperties maps the station's properties object onto typed fields,
            ' including lists and a dictionary of views.
            Dim properties = standIn.Client().GetStationProperties("A1")
            Assert.Equal("ZX-4", properties.Model)
            Assert.Equal("Inlet", properties.Reference1)
            Assert.Equal({"m", "l/s"}, properties.ChannelsUnits)
            ' ChannelsViews maps a view name to its channel names.
            Assert.Equal({"Level", "Flow"}, properties.ChannelsViews("Hydraulic"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsAllStationProperties()
        Using standIn As New StandIn()
            Dim all = standIn.Client().GetAllStationProperties()
            Assert.Equal("ZX-4", all("A1").Model)
            Assert.Equal({"Pressure"}, all("C3").ChannelsNames)
            ' B2 has no properties, so the server sends an empty object and every field stays
            ' Nothing.
            Assert.Null(all("B2").Model)
        End Using
    End Sub

    <Fact>
    Public Sub ReadsExtendedProperties()
        Using standIn As New StandIn()
            Dim extended = standIn.Client().GetStationExtendedProperties("A1")
            Assert.Equal("2.7.1", extended("Firmware"))
            ' Extended properties stay untyped: Sensors is a JSON number, and the test expects it
            ' to compare equal to the Integer 2.
            Assert.Equal(2, extended("Sensors"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsAllExtendedProperties()
        Using standIn As New StandIn()
            Dim all = standIn.Client().GetAllStationExtendedProperties()
            Assert.Equal("2.7.1", all("A1")("Firmware"))
            Assert.Equal("1.0.0", all("C3")("Firmware"))
            ' A station without extended properties gets an empty object from the server's Part
            ' rather than an error.
            Assert.Empty(all("B2"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsLastKnownValues()
        Using standIn As New StandIn()
            Dim last = standIn.Client().GetLastKnownValues("A1")
            ' The 125 milliseconds must come through, which holds only if the body date format
            ' with milliseconds is parsed in full.
            Assert.Equal(New Date(2026, 12, 14, 8, 15, 0, 125), last.lastConnectionTime)
            Assert.Equal(-71, last.RSSI)
            Assert.Equal("Mains", last.PowerSupply)
            ' Values are Single; 2.5 and 14.25 are exact in binary, so plain equality holds.
            Assert.Equal(2.5F, last.values("Level"))
            Assert.Equal(14.25F, last.values("Flow"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsAllLastKnownValues()
        Using standIn As New StandIn()
            Dim all = standIn.Client().GetAllStationLastKnownValues()
            Assert.Equal(14.25F, all("A1").values("Flow"))
            Assert.Equal("Solar", all("C3").PowerSupply)
            Assert.Equal(3.5F, all("C3").values("Pressure"))
        End Using
    End Sub

    <Fact>
    Public Sub WrittenLastKnownValuesReadBack()
        Using standIn As New StandIn()
            Dim client = standIn.Client()
            Dim values As New Dictionary(Of String, Single) From {{"Level", 1.75F}, {"Flow", 0.1F}, {"Temperature", -4.2F}}
            Dim written As New ZeusAPI.LastKnownValues(New Date(2026, 12, 15, 10, 30, 5, 250), -65, "Battery", values)
            ' B2 starts with no last known values, so reading them back shows that the POST stored
            ' the whole object, since the server replaces that part of the station with the body.
            Assert.True(client.SetLastKnownValues("B2", written))
            Dim read = client.GetLastKnownValues("B2")
            Assert.Equal(written.lastConnectionTime, read.lastConnectionTime)
            Assert.Equal(-65, read.RSSI)
            Assert.Equal("Battery", read.PowerSupply)
            ' 0.1 and -4.2 are not exact in binary, and the assertion needs them to come back as
            ' the same Single values that were written.
            Assert.Equal(values, read.values)
        End Using
    End Sub

    <Fact>
    Public Sub BadStationGivesNothingAndTheReason()
        Using standIn As New StandIn()
            Dim client = standIn.Client()
            Assert.Null(client.GetLastKnownValues("ZZ9"))
            ' The client's error joins its own reason for a 404 with the server's message, which
            ' names the station.
            Assert.Contains("The requested resource was not found.", client.GetZeusApiLastError())
            Assert.Contains("Unknown station: ZZ9", client.GetZeusApiLastError())
            ' A blank id is refused before any request: the stopped server is never asked.
            standIn.Dispose()
            Assert.Null(client.GetStationProperties(" "))
            Assert.Equal("Incorrect input values: stationID.", client.GetZeusApiLastError())
        End Using
    End Sub
End Class
