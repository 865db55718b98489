' A stand-in for the Zeus station server, which can't be had here; it is not the real server. It
' answers what ZeusAPI.Client sends, from a JSON data file loaded into memory at start, so that
' every call of the library runs on this machine. It listens on 127.0.0.1 only, plain or, given a
' PFX certificate, over TLS. POSTs change the in-memory store, never the file. Messages are not
' delivered to any station: they wait in the pending list.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Script.Serialization

Module Program
    ''' <summary>
    ''' mono ZeusServer.exe PORT DATA.json [CERT.pfx PASSWORD]
    ''' </summary>
    Sub Main(args As String())
        If args.Length <> 2 AndAlso args.Length <> 4 Then
            Console.Error.WriteLine("Usage: mono ZeusServer.exe PORT DATA.json [CERT.pfx PASSWORD]")
            Environment.Exit(2)
        End If
        Dim certificate As X509Certificate2 = Nothing
        If args.Length = 4 Then certificate = New X509Certificate2(args(2), args(3))
        Dim server As New Server(args(1), certificate)
        server.Start(Integer.Parse(args(0)))
        Console.WriteLine("Zeus stand-in listening on 127.0.0.1:" & server.Port & If(certificate Is Nothing, "", " (TLS)"))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

''' <summary>
''' An error reply: its status code and a short plain-text message for the body.
''' </summary>
Public Class Failure
    Inherits Exception
    Public ReadOnly Code As Integer

    Public Sub New(code As Integer, message As String)
        MyBase.New(message)
        Me.Code = code
    End Sub
End Class

Public Class Server
    ' Dates in bodies carry milliseconds; dates in query strings don't.
    Private Const BodyDateFormat As String = "dd-MM-yyyy;HH:mm:ss.fff"
    Private Const QueryDateFormat As String = "dd-MM-yyyy;HH:mm:ss"
    Private ReadOnly json As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
    Private ReadOnly accounts As New Dictionary(Of String, Dictionary(Of String, Object))
    ' Each account's current token; a new sign-in replaces it.
    Private ReadOnly tokens As New Dictionary(Of String, String)
    Private ReadOnly stations As Dictionary(Of String, Object)
    Private ReadOnly alarms As List(Of Object)
    Private ReadOnly messages As New List(Of Object)
    Private ReadOnly certificate As X509Certificate2
    Private listener As TcpListener
    Public Port As Integer

    Public Sub New(dataFile As String, Optional certificate As X509Certificate2 = Nothing)
        Dim data As Dictionary(Of String, Object) = json.DeserializeObject(File.ReadAllText(dataFile))
        For Each account As Dictionary(Of String, Object) In data("accounts")
            accounts(account("name")) = account
        Next
        stations = data("stations")
        For Each station As Dictionary(Of String, Object) In stations.Values
            station("historical") = Items(If(station.ContainsKey("historical"), station("historical"), Nothing))
        Next
        alarms = Items(If(data.ContainsKey("alarms"), data("alarms"), Nothing))
        Me.certificate = certificate
    End Sub

    ''' <summary>
    ''' Port 0 takes a free port; Port then holds the one taken.
    ''' </summary>
    Public Sub Start(port As Integer)
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Me.Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim accepting As New Thread(AddressOf Accept) With {.IsBackground = True}
        accepting.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Private Sub Accept()
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As SocketException
                Return
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Serve(client))
        Loop
    End Sub

    ''' <summary>
    ''' One request a connection: the answer is written, then the connection is closed, which is
    ''' how the client knows the answer is whole.
    ''' </summary>
    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                If certificate IsNot Nothing Then
                    Dim tls As New SslStream(stream)
                    tls.AuthenticateAsServer(certificate)
                    stream = tls
                End If
                stream.ReadTimeout = 2000
                Dim reply As Byte() = Encoding.UTF8.GetBytes(Answer(stream))
                stream.Write(reply, 0, reply.Length)
                stream.Close()
            End Using
        Catch ex As Exception
            ' A client that refuses the certificate or leaves mid-request gets no answer.
        End Try
    End Sub

    Private Function Answer(stream As Stream) As String
        Dim received As New StringBuilder
        Dim headEnd As Integer
        Do
            If ReadMore(stream, received) = 0 Then Return Reply(400, "Incomplete request.")
            headEnd = received.ToString.IndexOf(vbCrLf & vbCrLf)
        Loop While headEnd < 0
        Dim lines As String() = received.ToString(0, headEnd).Split(New String() {vbCrLf}, StringSplitOptions.None)
        received.Remove(0, headEnd + 4)
        Try
            Dim requestLine As String() = lines(0).Split(" "c)
            Dim method As String = requestLine(0)
            Dim target As String() = requestLine(1).Split(New Char() {"?"c}, 2)
            Dim query As NameValueCollection = HttpUtility.ParseQueryString(If(target.Length = 2, target(1), ""))
            If Not target(0).StartsWith("/api/v1/") Then Throw New Failure(404, "Unknown resource.")
            Dim path As String() = target(0).Substring(8).Split("/"c).Select(Function(p) HttpUtility.UrlDecode(p)).ToArray()

            If path(0) = "accounts" AndAlso path.Length = 2 Then
                Allow(method, "GET")
                Return Reply(200, SignIn(path(1), query("authentication")))
            End If

            Dim authorization As String = lines.FirstOrDefault(Function(l) l.StartsWith("Authorization: Bearer "))
            Dim account As String = Nothing
            SyncLock Me
                If authorization IsNot Nothing Then account = tokens.FirstOrDefault(Function(t) t.Value = authorization.Substring(22)).Key
            End SyncLock
            If account Is Nothing Then Throw New Failure(401, "Sign in first.")
            Dim key As String = accounts(account)("key")

            Dim body As Object = Nothing
            If method = "POST" Then body = ReadBody(stream, received, key)
            Dim result As Object
            SyncLock Me
                result = Route(method, path, query, body)
            End SyncLock
            Return Reply(200, If(result Is Nothing, "", Encrypt(Compress(json.Serialize(result)), key)))
        Catch ex As Failure
            Return Reply(ex.Code, ex.Message)
        Catch ex As Exception
            Return Reply(500, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The body has no length before it, so it is whole once it decrypts, un-gzips and parses.
    ''' </summary>
    Private Function ReadBody(stream As Stream, received As StringBuilder, key As String) As Object
        Do
            Try
                Return json.DeserializeObject(Decompress(Decrypt(received.ToString, key)))
            Catch ex As Exception
                ' Not all of it has come yet, or it is not an encrypted, compressed JSON text.
            End Try
            If ReadMore(stream, received) = 0 Then Throw New Failure(400, "The body could not be decrypted and parsed.")
        Loop
    End Function

    ''' <summary>
    ''' This returns 0 when the client has closed the connection or sent nothing in time.
    ''' </summary>
    Private Function ReadMore(stream As Stream, received As StringBuilder) As Integer
        Dim buffer(8191) As Byte
        Dim count As Integer
        Try
            count = stream.Read(buffer, 0, buffer.Length)
        Catch ex As IOException
            Return 0
        End Try
        received.Append(Encoding.UTF8.GetString(buffer, 0, count))
        Return count
    End Function

    Private Function SignIn(name As String, authentication As String) As String
        Dim password As String = Nothing
        Try
            password = Decrypt(authentication, accounts(name)("key"))
        Catch ex As Exception
            ' An unknown account, or a text that the account's key does not decrypt.
        End Try
        If password Is Nothing OrElse password <> accounts(name)("password") Then Throw New Failure(401, "Wrong account or password.")
        Dim token As String = Guid.NewGuid().ToString("N")
        SyncLock Me
            tokens(name) = token
        End SyncLock
        Return token
    End Function

    ''' <summary>
    ''' This returns what goes in the reply's JSON body, or Nothing for a 200 with no body.
    ''' </summary>
    Private Function Route(method As String, path As String(), query As NameValueCollection, body As Object) As Object
        ' A station's id in the path is replaced by "*" to find the route.
        Dim id As String = Nothing
        Dim pattern As String = String.Join("/", path)
        If path(0) = "stations" AndAlso path.Length = 3 Then
            id = path(1)
            pattern = "stations/*/" & path(2)
        ElseIf path(0) = "historical" AndAlso path.Length = 2 Then
            id = path(1)
            pattern = "historical/*"
        End If

        Select Case pattern
            Case "stations"
                Allow(method, "GET")
                Select Case query("status")
                    Case "all"
                        Return stations.Keys.ToList()
                    Case "online"
                        Return stations.Where(Function(s) s.Value("online")).Select(Function(s) s.Key).ToList()
                End Select
                Throw New Failure(400, "Unknown status.")
            Case "stations/properties", "stations/extendedproperties", "stations/lastknownvalues"
                Allow(method, "GET")
                Return stations.ToDictionary(Function(s) s.Key, Function(s) Part(s.Value, path(1)))
            Case "stations/pending-messages"
                Allow(method, "GET")
                Return messages
            Case "stations/*/properties", "stations/*/extendedproperties"
                Allow(method, "GET")
                Return Part(Station(id), path(2))
            Case "stations/*/lastknownvalues"
                If method = "POST" Then
                    Station(id)(path(2)) = body
                    Return Nothing
                End If
                Allow(method, "GET")
                Return Part(Station(id), path(2))
            Case "stations/*/configurationRelay"
                Allow(method, "GET")
                Dim outputs As Dictionary(Of String, Object) = Part(Station(id), "relays")
                Dim output As String = If(query("output"), "")
                Return If(outputs.ContainsKey(output), outputs(output), New List(Of Object))
            Case "historical/*"
                Dim records As List(Of Object) = Station(id)("historical")
                If method = "POST" Then
                    records.AddRange(Items(body))
                    Return Nothing
                End If
                Allow(method, "GET")
                Dim dates As Date() = Range(query)
                Dim channels As String() = If(query("channels"), "").Split(","c)
                Return records.Where(Function(r) channels.Contains(r("ChannelID").ToString) AndAlso Within(r, dates)).ToList()
            Case "alarms"
                If method = "POST" Then
                    alarms.AddRange(Items(body))
                    Return Nothing
                End If
                Allow(method, "GET")
                If query("rawAlarm") IsNot Nothing Then
                    Dim index As Integer = alarms.FindIndex(Function(a) a("RawValue") = query("rawAlarm"))
                    If index < 0 Then Throw New Failure(404, "Unknown raw alarm: " & query("rawAlarm"))
                    Return alarms.Skip(index + 1).ToList()
                End If
                Dim dates As Date() = Range(query)
                Return alarms.Where(Function(a) Within(a, dates)).ToList()
            Case "messages/message"
                Allow(method, "POST")
                Station(body("Key"))
                messages.Add(body)
                Return Nothing
        End Select
        Throw New Failure(404, "Unknown resource.")
    End Function

    Private Function Station(id As String) As Dictionary(Of String, Object)
        If id Is Nothing OrElse Not stations.ContainsKey(id) Then Throw New Failure(404, "Unknown station: " & id)
        Return stations(id)
    End Function

    Private Shared Sub Allow(method As String, allowed As String)
        If method <> allowed Then Throw New Failure(405, "This resource takes " & allowed & " only.")
    End Sub

    ''' <summary>
    ''' A named part of a stored object, or an empty object when it has none.
    ''' </summary>
    Private Shared Function Part(whole As Dictionary(Of String, Object), name As String) As Object
        Return If(whole.ContainsKey(name), whole(name), New Dictionary(Of String, Object))
    End Function

    Private Shared Function Items(list As Object) As List(Of Object)
        If list Is Nothing Then Return New List(Of Object)
        Return CType(list, IEnumerable).Cast(Of Object)().ToList()
    End Function

    ''' <summary>
    ''' The query's startDate and endDate, both taken in.
    ''' </summary>
    Private Shared Function Range(query As NameValueCollection) As Date()
        Try
            Return {Date.ParseExact(query("startDate"), QueryDateFormat, CultureInfo.InvariantCulture),
                    Date.ParseExact(query("endDate"), QueryDateFormat, CultureInfo.InvariantCulture)}
        Catch ex As Exception
            Throw New Failure(400, "startDate and endDate must be dd-MM-yyyy;HH:mm:ss.")
        End Try
    End Function

    Private Shared Function Within(record As Object, dates As Date()) As Boolean
        Dim moment As Date = Date.ParseExact(record("DateOfRecord"), BodyDateFormat, CultureInfo.InvariantCulture)
        Return moment >= dates(0) AndAlso moment <= dates(1)
    End Function

    Private Shared Function Reply(code As Integer, body As String) As String
        Dim reasons As New Dictionary(Of Integer, String) From {
            {200, "OK"}, {400, "Bad Request"}, {401, "Unauthorized"}, {404, "Not Found"},
            {405, "Method Not Allowed"}, {500, "Internal Server Error"}}
        Return "HTTP/1.1 " & code & " " & reasons(code) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & body
    End Function

    ''' <summary>
    ''' AES with the account's Base64 key, CBC and PKCS7, a fresh IV: Base64(IV) then
    ''' Base64(ciphertext), with nothing between them.
    ''' </summary>
    Private Shared Function Encrypt(text As String, key As String) As String
        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = Convert.FromBase64String(key)
            Dim plain As Byte() = Encoding.UTF8.GetBytes(text)
            Dim cipher As Byte() = aesAlg.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
            Return Convert.ToBase64String(aesAlg.IV) & Convert.ToBase64String(cipher)
        End Using
    End Function

    Private Shared Function Decrypt(text As String, key As String) As String
        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = Convert.FromBase64String(key)
            ' Base64 of the 16-byte IV is 24 characters.
            aesAlg.IV = Convert.FromBase64String(text.Substring(0, 24))
            Dim cipher As Byte() = Convert.FromBase64String(text.Substring(24))
            Return Encoding.UTF8.GetString(aesAlg.CreateDecryptor().TransformFinalBlock(cipher, 0, cipher.Length))
        End Using
    End Function

    ''' <summary>
    ''' Base64 of the gzip of the text's UTF-8 bytes.
    ''' </summary>
    Private Shared Function Compress(text As String) As String
        Using buffer As New MemoryStream
            Using zip As New GZipStream(buffer, CompressionMode.Compress)
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
                zip.Write(bytes, 0, bytes.Length)
            End Using
            Return Convert.ToBase64String(buffer.ToArray())
        End Using
    End Function

    Private Shared Function Decompress(text As String) As String
        Using reader As New StreamReader(New GZipStream(New MemoryStream(Convert.FromBase64String(text)), CompressionMode.Decompress))
            Return reader.ReadToEnd()
        End Using
    End Function
End Class
