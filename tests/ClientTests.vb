Imports Xunit

Public Class ClientTests
    <Theory>
    <InlineData("", 5480UI, "tester", "key")>
    <InlineData("127.0.0.1", 0UI, "tester", "key")>
    <InlineData("127.0.0.1", 5480UI, " ", "key")>
    <InlineData("127.0.0.1", 5480UI, "tester", "")>
    Public Sub BlankInputsThrow(ip As String, port As UInteger, account As String, key As String)
        ' Each row leaves one of IP, port, account and key empty, zero or a single space, with the
        ' other three valid; the single-space account row shows that whitespace counts as blank,
        ' and the expected message differs from the one a failed connection gives.
        Dim ex = Assert.Throws(Of ApplicationException)(Function() New ZeusAPI.Client(ip, port, False, account, "pw", key))
        Assert.Equal("The input parameters are incorrect.", ex.Message)
    End Sub

    <Fact>
    Public Sub NoServerThrows()
        ' ClosedPort returns a port that nothing listens on, so the connection fails; the test
        ' expects the same message as a wrong password, not a separate network error.
        Dim ex = Assert.Throws(Of ApplicationException)(Function() New ZeusAPI.Client("127.0.0.1", StandIn.ClosedPort(), False, StandIn.Account, StandIn.Password, StandIn.Key))
        Assert.Equal("Request Authentication incorrect.", ex.Message)
    End Sub

    <Fact>
    Public Sub SignsIn()
        Using standIn As New StandIn()
            ' The log is shared by the whole program and tests run one at a time, so clearing it
            ' here leaves only this test's sign-in and request in it.
            Mirelor.myLOG.Clear()
            Dim client = standIn.Client()
            Assert.True(client.IsCreated())
            Assert.Equal("", client.GetZeusApiLastError())
            ' The stand-in's tokens are 32 hex digits; neither the sign-in reply nor a request's
            ' Authorization header may put one in the log.
            client.Stations()
            ' Server tokens come from Guid.NewGuid formatted with "N", 32 lowercase hex digits,
            ' which is exactly what this pattern would find.
            Assert.DoesNotMatch("[0-9a-f]{32}", Mirelor.myLOG.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordThrows()
        Using standIn As New StandIn()
            ' The server decrypts the authentication query with the account key and compares the
            ' result with the stored password; a mismatch gives 401, which the test expects to
            ' surface as this exception.
            Dim ex = Assert.Throws(Of ApplicationException)(Function() standIn.Client(password:="wrong"))
            Assert.Equal("Request Authentication incorrect.", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ListsStations()
        Using standIn As New StandIn()
            Dim client = standIn.Client()
            Assert.Equal({"A1", "B2", "C3"}, client.Stations())
            ' B2 has online false in StandIn's data, so the online query drops it; both expected
            ' lists keep the order of the stations in that data.
            Assert.Equal({"A1", "C3"}, client.OnlineStation())
        End Using
    End Sub

    <Fact>
    Public Sub SignsInAgainWhenAnotherClientTookTheToken()
        Using standIn As New StandIn()
            Dim first = standIn.Client()
            ' A second sign-in replaces the account's single token on the server, so first's token
            ' now gets 401; the asserts expect first to recover, get all three stations and leave
            ' no error.
            standIn.Client()
            Assert.Equal(3, first.Stations().Count)
            Assert.Equal("", first.GetZeusApiLastError())
        End Using
    End Sub

    <Fact>
    Public Sub SignsInOverTlsOnlyByTheCertificateName()
        Using standIn As New StandIn(tls:=True)
            ' Only localhost is expected to pass the TLS handshake with this certificate, and a
            ' refused handshake surfaces as the same authentication message as a wrong password.
            Assert.Equal(3, standIn.Client("localhost").Stations().Count)
            Dim ex = Assert.Throws(Of ApplicationException)(Function() standIn.Client("127.0.0.1"))
            Assert.Equal("Request Authentication incorrect.", ex.Message)
        End Using
    End Sub
End Class
