Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports Xunit
Imports ZeusServer

' The library keeps one log for the whole program, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-in Zeus server from stubs/, started on a free loopback port on a data file written
''' here, and clients signed in to it as a program using the library would sign in.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public Const Account As String = "tester"
    Public Const Password As String = "s3cret"
    ''' <summary>
    ''' Base64 text that the server decodes into the account's AES key; it must equal the key in
    ''' Data below, because the server encrypts with the key from the data file and the client with
    ''' this one.
    ''' </summary>
    Public Const Key As String = "MDEyMzQ1Njc4OWFiY2RlZjAxMjM0NTY3ODlhYmNkZWY="
    Public ReadOnly Server As Server
    Private ReadOnly tls As Boolean

    Public Sub New(Optional tls As Boolean = False)
        ' The server reads the whole file in its constructor, so the file can be deleted right
        ' after and each StandIn starts from its own fresh copy of the data.
        Dim dataFile As String = Path.GetTempFileName()
        File.WriteAllText(dataFile, Data)
        Dim certificate As X509Certificate2 = Nothing
        ' The certificate is found by going four folders up from the test binaries and then into
        ' stubs/ZeusServer, so a different build layout breaks only the TLS test.
        If tls Then certificate = New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "ZeusServer", "localhost.pfx"), "zeus")
        Server = New Server(dataFile, certificate)
        File.Delete(dataFile)
        ' Port 0 lets the system pick a free loopback port, which Server.Port then holds, so tests
        ' need no fixed port.
        Server.Start(0)
        Me.tls = tls
    End Sub

    Public Function Client(Optional host As String = "127.0.0.1", Optional password As String = Password) As ZeusAPI.Client
        ' Each call signs in a new client, which replaces the account's token on the server and so
        ' invalidates the tokens that earlier clients hold.
        Return New ZeusAPI.Client(host, Server.Port, tls, Account, password, Key)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes AcceptTcpClient throw SocketException, which ends the
        ' accepting thread; requests already handed to the thread pool still run to the end.
        Server.Stop()
    End Sub

    ''' <summary>
    ''' A loopback port where nothing listens.
    ''' </summary>
    Public Shared Function ClosedPort() As Integer
        ' The system picks a free port, and stopping the listener leaves that port closed, so a
        ' connection to it is refused.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ClosedPort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' A1 has every part, B2 only online false, so its properties and extended properties come back
    ''' empty, and C3 a subset; lastConnectionTime uses the server's body date format, with
    ''' milliseconds.
    ''' </summary>
    Private Const Data As String = "
{ ""accounts"": [ { ""name"": ""tester"", ""password"": ""s3cret"", ""key"": ""MDEyMzQ1Njc4OWFiY2RlZjAxMjM0NTY3ODlhYmNkZWY="" } ],
  ""stations"": {
    ""A1"": { ""online"": true,
      ""properties"": { ""Model"": ""ZX-4"", ""Serial"": ""41"", ""Latitude"": ""40.1"", ""Longitude"": ""-3.7"", ""Group"": ""North"",
        ""Reference1"": ""Inlet"", ""Reference2"": """", ""ChannelsNames"": [""Level"", ""Flow""], ""ChannelsUnits"": [""m"", ""l/s""],
        ""ChannelsViews"": { ""Hydraulic"": [""Level"", ""Flow""] } },
      ""extendedproperties"": { ""Firmware"": ""2.7.1"", ""Sensors"": 2 },
      ""lastknownvalues"": { ""lastConnectionTime"": ""14-12-2026;08:15:00.125"", ""RSSI"": -71, ""PowerSupply"": ""Mains"",
        ""values"": { ""Level"": 2.5, ""Flow"": 14.25 } },
      ""relays"": { ""1"": [ { ""Weekdays"": [""LMXJV""], ""ActivationTime"": ""07:30"", ""Duration"": 15 },
                         { ""Weekdays"": [""S"", ""D""], ""ActivationTime"": ""09:00"", ""Duration"": 30 } ] } },
    ""B2"": { ""online"": false },
    ""C3"": { ""online"": true,
      ""properties"": { ""Model"": ""ZX-2"", ""ChannelsNames"": [""Pressure""] },
      ""extendedproperties"": { ""Firmware"": ""1.0.0"" },
      ""lastknownvalues"": { ""lastConnectionTime"": ""02-12-2026;23:59:59.999"", ""RSSI"": -97, ""PowerSupply"": ""Solar"",
        ""values"": { ""Pressure"": 3.5 } } }
  } }"
End Class
