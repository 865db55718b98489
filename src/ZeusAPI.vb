' Client for a remote station-data service reached over a raw TCP socket, optionally wrapped in
' TLS, with every HTTP/1.1 request written and parsed by hand. The Client constructor signs in by
' sending the password AES-encrypted under the Base64 key AuthPass and keeps the returned bearer
' token; it must succeed before any other call works. Each public method checks Created and its
' inputs, then calls CreateSendReceive. That builds the text with CreateRequest (gzip, then AES,
' for bodies), sends it, and parses the reply with ProccessRespond (AES decrypt, then gunzip).
' JSON goes through JavaScriptSerializer and the nested converters; failures return Nothing or
' False and leave a message in ZeusAPILastError.
Imports System.Text
Imports System.IO
Imports System.IO.Compression
Imports System.Web
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography


''' <summary>
''' Acts only as a container: the data types, their converters and Client are all nested inside it,
''' so outside code names them as ZeusAPI.Client, ZeusAPI.Historical and so on.
''' </summary>
Public Class ZeusAPI
    ''' <summary>
    ''' Parsed reply filled by ProccessRespond. It holds the status line pieces, headers keyed by
    ''' the text before the first colon, and the payload. For 200 replies the payload is already
    ''' decrypted and decompressed; for any other status it is left as received.
    ''' </summary>
    Private Class HTTPResponse
        Public httpVersion As String
        Public statusCode As String
        Public reason As String
        Public headers As New Dictionary(Of String, String)
        Public payload As String
    End Class

    ''' <summary>
    ''' Snapshot of a station's latest readings, with values mapping string keys, as sent by the
    ''' server, to Single readings. The date travels as text through LastKnownValuesConverter, so a
    ''' serializer without that converter registered would not read or write this shape.
    ''' </summary>
    Public Class LastKnownValues
        Public lastConnectionTime As Date
        Public RSSI As Integer
        Public PowerSupply As String
        Public values As New Dictionary(Of String, Single)

        ''' <summary>
        ''' Gives the defaults a deserialized object keeps when a JSON key is missing:
        ''' lastConnectionTime becomes Date's minimum value, because Nothing assigned to a Date is
        ''' its default value.
        ''' </summary>
        Public Sub New()
            lastConnectionTime = Nothing
            RSSI = 0
            PowerSupply = ""
        End Sub

        ''' <summary>
        ''' values is stored as the same dictionary instance the caller passed, not a copy, so later
        ''' changes the caller makes to it show up in this object too.
        ''' </summary>
        Public Sub New(lastConnectionTime As Date, RSSI As Integer, PowerSupply As String, ByRef values As Dictionary(Of String, Single))
            Me.lastConnectionTime = lastConnectionTime
            Me.RSSI = RSSI
            Me.PowerSupply = PowerSupply
            Me.values = values
        End Sub
    End Class

    ''' <summary>
    ''' Converts between LastKnownValues and the string-keyed dictionaries JavaScriptSerializer
    ''' works with. It only takes effect when registered with RegisterConverters, as
    ''' GetLastKnownValues, GetAllStationLastKnownValues and SetLastKnownValues do.
    ''' </summary>
    Class LastKnownValuesConverter
        Inherits JavaScriptConverter

        ''' <summary>
        ''' Both parse and print use this form: two-digit day and month, four-digit year, a
        ''' semicolon, then 24-hour time with milliseconds, in the invariant culture's calendar and
        ''' separators, both when writing and when reading.
        ''' </summary>
        Const _dateFormat As String = "dd-MM-yyyy;HH:mm:ss.fff"

        ''' <summary>
        ''' Tells the serializer to use this converter for LastKnownValues wherever it appears,
        ''' including as the values of the dictionary read by GetAllStationLastKnownValues.
        ''' </summary>
        Public Overrides ReadOnly Property SupportedTypes() As IEnumerable(Of Type)
            Get
                Return New Type() {GetType(LastKnownValues)}
            End Get
        End Property

        ''' <summary>
        ''' Walks whatever keys arrived, in any order: unknown keys are ignored and missing ones
        ''' keep the defaults from the parameterless constructor, so a partial JSON object still
        ''' yields an object.
        ''' </summary>
        Public Overrides Function Deserialize(ByVal dictionary As IDictionary(Of String, Object), ByVal type As Type, ByVal serializer As JavaScriptSerializer) As Object

            Dim v As New LastKnownValues()
            For Each key As String In dictionary.Keys
                Select Case key
                    Case "lastConnectionTime"
                        ' TryCast gives Nothing for a non-string value, and ParseExact then
                        ' throws, as it does for any layout other than _dateFormat. The exception
                        ' aborts the whole deserialization, and the calling method reports it as
                        ' "Incorrect data received."
                        v.lastConnectionTime = Date.ParseExact(TryCast(dictionary(key), String), _dateFormat, CultureInfo.InvariantCulture)
                    Case "RSSI"
                        ' The serializer delivers a JSON number as Integer or Decimal;
                        ' Convert.ToInt32 accepts both, and a fractional Decimal is rounded to the
                        ' nearest integer.
                        v.RSSI = Convert.ToInt32(dictionary(key))
                    Case "PowerSupply"
                        ' Assigned straight from Object without a cast, so this relies on
                        ' late-bound conversion of whatever JSON value arrived.
                        v.PowerSupply = dictionary(key)
                    Case "values"
                        v.values = New Dictionary(Of String, Single)
                        ' The JSON object under values arrives as a string-keyed dictionary of
                        ' objects; each entry is copied into a fresh dictionary with its number
                        ' narrowed to Single, so precision beyond Single is lost.
                        For Each element In dictionary(key)
                            v.values.Add(element.Key, Convert.ToSingle(element.Value))
                        Next
                End Select
            Next
            Return v
        End Function

        ''' <summary>
        ''' Writes the same four keys Deserialize reads, so an object written here reads back with
        ''' equal fields, apart from time precision below one millisecond.
        ''' </summary>
        Public Overrides Function Serialize(ByVal obj As Object, ByVal serializer As JavaScriptSerializer) As IDictionary(Of String, Object)

            Dim v As LastKnownValues = CType(obj, LastKnownValues)

            Dim result As IDictionary(Of String, Object) = New Dictionary(Of String, Object)()
            ' Date has no null, so an unset lastConnectionTime is written as Date's minimum value
            ' in _dateFormat.
            result("lastConnectionTime") = v.lastConnectionTime.ToString(_dateFormat, CultureInfo.InvariantCulture)
            result("RSSI") = v.RSSI
            result("PowerSupply") = v.PowerSupply
            ' The dictionary is handed to the serializer as it is and comes out as a JSON object
            ' of numbers.
            result("values") = v.values

            Return result

        End Function
    End Class

    ''' <summary>
    ''' Filled by JavaScriptSerializer without a converter, matching JSON keys to these public field
    ''' names; keys with no matching field are dropped. ChannelsViews keeps whatever string lists
    ''' the server sends under each key.
    ''' </summary>
    Public Class StationProperties
        Public Model As String
        Public Serial As String
        Public Latitude As String
        Public Longitude As String
        Public Group As String
        Public Reference1 As String
        Public Reference2 As String
        Public ChannelsNames As New List(Of String)
        Public ChannelsUnits As New List(Of String)
        Public ChannelsViews As New Dictionary(Of String, List(Of String))
    End Class

    ''' <summary>
    ''' One recorded value for a channel at a moment. It is read by GetHistorical and written by
    ''' SetHistorical, always through HistoricalConverter, because DateOfRecord travels as text.
    ''' </summary>
    Public Class Historical
        Public DateOfRecord As Date
        Public Reason As String
        Public Value As Single
        Public ChannelID As Integer

        Public Sub New()
            DateOfRecord = Nothing
            ChannelID = 0
            Reason = ""
            Value = 0.0
        End Sub

        Public Sub New(DateOfRecord As Date, ChannelID As Integer, Reason As String, Value As Single)
            Me.DateOfRecord = DateOfRecord
            Me.ChannelID = ChannelID
            Me.Reason = Reason
            Me.Value = Value
        End Sub
    End Class
    ''' <summary>
    ''' Uses the same day-first layout with milliseconds as the other converters; replies must match
    ''' it exactly, and SetHistorical sends dates in it.
    ''' </summary>
    Class HistoricalConverter
        Inherits JavaScriptConverter

        Const _dateFormat As String = "dd-MM-yyyy;HH:mm:ss.fff"

        Public Overrides ReadOnly Property SupportedTypes() As IEnumerable(Of Type)
            Get
                Return New Type() {GetType(Historical)}
            End Get
        End Property

        ''' <summary>
        ''' Keys are handled one by one in any order: a missing key leaves the default from the
        ''' parameterless Historical constructor, and an unknown one is ignored.
        ''' </summary>
        Public Overrides Function Deserialize(ByVal dictionary As IDictionary(Of String, Object), ByVal type As Type, ByVal serializer As JavaScriptSerializer) As Object

            Dim v As New Historical()
            For Each key As String In dictionary.Keys
                Select Case key
                    Case "DateOfRecord"
                        ' A non-string or wrongly laid-out date throws here, which fails the
                        ' entire list being deserialized, not just this record.
                        v.DateOfRecord = Date.ParseExact(TryCast(dictionary(key), String), _dateFormat, CultureInfo.InvariantCulture)
                    Case "Value"
                        ' A JSON number arrives as Integer or Decimal and is narrowed to Single
                        ' here.
                        v.Value = Convert.ToSingle(dictionary(key))
                    Case "Reason"
                        v.Reason = dictionary(key)
                    Case "ChannelID"
                        v.ChannelID = Convert.ToInt32(dictionary(key))
                End Select
            Next

            Return v

        End Function

        ''' <summary>
        ''' All four fields are written every time, so an unset DateOfRecord still goes out, as
        ''' Date's minimum value.
        ''' </summary>
        Public Overrides Function Serialize(ByVal obj As Object, ByVal serializer As JavaScriptSerializer) As IDictionary(Of String, Object)

            Dim v As Historical = CType(obj, Historical)
            Dim result As IDictionary(Of String, Object) = New Dictionary(Of String, Object)()
            result("DateOfRecord") = v.DateOfRecord.ToString(_dateFormat, CultureInfo.InvariantCulture)
            result("Value") = v.Value
            result("Reason") = v.Reason
            result("ChannelID") = v.ChannelID
            Return result

        End Function
    End Class

    ''' <summary>
    ''' Alarm record. RawValue is what GetAlarm can take back as sinceThisRawValue, which switches
    ''' that query from dates to the rawAlarm parameter.
    ''' </summary>
    Public Class Alarms
        Public StationID As String
        Public DateOfRecord As Date
        Public Reason As Integer
        Public ChannelID As Integer
        Public AlarmText As String
        Public RawValue As String = ""

        Public Sub New()
            StationID = ""
            DateOfRecord = Nothing
            Reason = 0
            ChannelID = 0
            AlarmText = ""
            RawValue = ""
        End Sub

        Public Sub New(StationID As String, DateOfRecord As Date, reason As Integer, channelID As Integer, AlarmText As String, RawValue As String)
            Me.StationID = StationID
            Me.DateOfRecord = DateOfRecord
            Me.Reason = reason
            Me.ChannelID = channelID
            Me.AlarmText = AlarmText
            Me.RawValue = RawValue
        End Sub
    End Class
    ''' <summary>
    ''' Used by GetAlarm to read and by SetAlarms to write. Every Serialize writes all six fields,
    ''' while reading tolerates missing or extra keys.
    ''' </summary>
    Class AlarmConverter
        Inherits JavaScriptConverter

        Const _dateFormat As String = "dd-MM-yyyy;HH:mm:ss.fff"

        Public Overrides ReadOnly Property SupportedTypes() As IEnumerable(Of Type)
            Get
                Return New Type() {GetType(Alarms)}
            End Get
        End Property

        Public Overrides Function Deserialize(ByVal dictionary As IDictionary(Of String, Object), ByVal type As Type, ByVal serializer As JavaScriptSerializer) As Object

            Dim v As New Alarms()
            For Each key As String In dictionary.Keys
                Select Case key
                    Case "StationID"
                        v.StationID = dictionary(key)
                    Case "DateOfRecord"
                        ' TryCast yields Nothing for a non-string value and ParseExact then
                        ' throws, so one bad date fails the whole alarm list.
                        v.DateOfRecord = Date.ParseExact(TryCast(dictionary(key), String), _dateFormat, CultureInfo.InvariantCulture)
                    Case "Reason"
                        v.Reason = Convert.ToInt32(dictionary(key))
                    Case "ChannelID"
                        v.ChannelID = Convert.ToInt32(dictionary(key))
                    Case "AlarmText"
                        v.AlarmText = dictionary(key)
                    Case "RawValue"
                        v.RawValue = dictionary(key)
                End Select
            Next

            Return v

        End Function

        Public Overrides Function Serialize(ByVal obj As Object, ByVal serializer As JavaScriptSerializer) As IDictionary(Of String, Object)

            Dim v As Alarms = CType(obj, Alarms)
            Dim result As IDictionary(Of String, Object) = New Dictionary(Of String, Object)()
            result("StationID") = v.StationID
            ' Dates go out in the same day-first layout with milliseconds that Deserialize
            ' expects, so written alarms can be read back.
            result("DateOfRecord") = v.DateOfRecord.ToString(_dateFormat, CultureInfo.InvariantCulture)
            result("Reason") = v.Reason
            result("ChannelID") = v.ChannelID
            result("AlarmText") = v.AlarmText
            result("RawValue") = v.RawValue
            Return result

        End Function
    End Class

    ''' <summary>
    ''' Simple pair that the serializer writes as a JSON object with Key and Value fields. Outgoing
    ''' messages put the destination in Key and the text in Value, and PendingMessages reads a list
    ''' of these pairs.
    ''' </summary>
    Class KeyValue
        Public Key As String = ""
        Public Value As String = ""

        Public Sub New()
            Key = ""
            Value = ""
        End Sub

        Public Sub New(Key As String, Value As String)
            Me.Key = Key
            Me.Value = Value
        End Sub
    End Class

    ''' <summary>
    ''' One switching window for a relay output: groups of weekday letters, a start time as HH:mm
    ''' text and a duration. SetConfigurationRelay turns up to four of these into one command
    ''' string.
    ''' </summary>
    Public Class ProgrammableRelayPeriod
        Public Weekdays As New List(Of String)
        Public ActivationTime As String = ""
        Public Duration As UInteger = 0

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Only the hour and minute of ActivationTime are kept, formatted with the invariant
        ''' culture, so seconds are dropped. Weekdays is stored as the caller's list instance, not a
        ''' copy.
        ''' </summary>
        Public Sub New(ByRef Weekdays As List(Of String), ActivationTime As Date, Duration As UInteger)
            Me.Weekdays = Weekdays
            Me.ActivationTime = ActivationTime.ToString("HH:mm", CultureInfo.InvariantCulture)
            Me.Duration = Duration
        End Sub
    End Class

    ''' <summary>
    ''' Holds the connection settings and the bearer token that every request shares. AuthToken is
    ''' replaced whenever RequestAuthenticationToken runs, and ZeusAPILastError is cleared at the
    ''' start of each CreateSendReceive, then set again by whichever step fails.
    ''' </summary>
    Public Class Client
        Public IP As String = ""
        Public Port As UInteger = 0
        Public AuthAccount As String = ""
        Public Password As String = ""
        ''' <summary>
        ''' Base64 text of the AES key. It encrypts the sign-in password and every request body and
        ''' decrypts every 200 reply, so its decoded length must be a valid AES key size of 16, 24
        ''' or 32 bytes.
        ''' </summary>
        Public AuthPass As String = ""
        ''' <summary>
        ''' Empty until sign-in succeeds; CreateRequest adds the Bearer header only while this is
        ''' not blank.
        ''' </summary>
        Private AuthToken As String = ""
        ''' <summary>
        ''' Becomes True only at the very end of a successful constructor, and every public request
        ''' method refuses to run while it is False.
        ''' </summary>
        Private Created As Boolean = False
        Private SSL As Boolean = False
        Private ZeusAPILastError As String = ""
        ''' <summary>
        ''' Inserted into every request path as /api/v1/ by CreateRequest.
        ''' </summary>
        Private Const APIVersion As String = "v1"

        ''' <summary>
        ''' Validates the arguments, stores them, then signs in immediately. Any failure throws
        ''' ApplicationException, so the caller either gets a signed-in Client or an exception. A
        ''' blank Password is replaced by a fixed default before sign-in.
        ''' </summary>
        Public Sub New(IP As String, Port As UInteger, SSL As Boolean, AuthAccount As String, Password As String, AuthPass As String)

            If String.IsNullOrWhiteSpace(IP) Or Port = 0 Or IsNothing(SSL) Or String.IsNullOrWhiteSpace(AuthAccount) Or String.IsNullOrWhiteSpace(AuthPass) Then
                Throw New ApplicationException("The input parameters are incorrect.")
            Else
                Me.IP = IP
                Me.Port = Port
                Me.AuthAccount = AuthAccount
                Me.AuthPass = AuthPass
                Me.SSL = SSL
                If (String.IsNullOrWhiteSpace(Password)) Then
                    Me.Password = "YOUR_DEFAULT_PASSWORD"
                Else
                    Me.Password = Password
                End If
            End If

            'Request Authentication - Token
            If (RequestAuthenticationToken() = False) Then
                ' Clears the stored address, credentials and token before throwing, so none of the
                ' failed attempt's values remain in the fields.
                Me.IP = ""
                Me.Port = 0
                Me.AuthAccount = ""
                Me.Password = ""
                Me.AuthPass = ""
                AuthToken = ""
                Me.SSL = False
                Created = False
                Throw New ApplicationException("Request Authentication incorrect.")
            End If

            'Creado
            Created = True
        End Sub

        ''' <summary>
        ''' Reports whether the constructor completed its sign-in; the request methods check the
        ''' same flag themselves.
        ''' </summary>
        Public Function IsCreated() As Boolean
            Return Created
        End Function

        ''' <summary>
        ''' Text of the last failure, or empty after a request that succeeded. For 400, 403, 404,
        ''' 405 and 500 replies it includes the server's message when the body had one.
        ''' </summary>
        Public Function GetZeusApiLastError() As String
            Return ZeusAPILastError
        End Function

        ''' <summary>
        ''' Asks for every station regardless of status and returns the JSON list of strings. Like
        ''' the other getters, it returns Nothing when the client is not created, the request fails,
        ''' or the body is blank or not valid JSON. Unlike most of them, it also writes progress
        ''' lines to Mirelor.myLOG.
        ''' </summary>
        Public Function Stations() As List(Of String)
            Mirelor.myLOG.AppendLine("Entrando en funcion: Stations")

            'Comprobamos si esta creado el objeto
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Mirelor.myLOG.AppendLine("ERROR funcion Stations: " & ZeusAPILastError)
                Return Nothing
            End If

            Dim myResponse As HTTPResponse
            Dim myDeserializedClass As List(Of String)

            myDeserializedClass = Nothing

            ' The flags ask ProccessRespond to gunzip and decrypt the reply and send no body.
            ' Accept-Encoding=gzip travels in the query string, because CreateRequest writes no
            ' such header.
            myResponse = CreateSendReceive("GET", "stations?status=all&Accept-Encoding=gzip", Nothing, True, False, True)
            Mirelor.myLOG.AppendLine("proccessResponse Stations: Fin")

            If IsNothing(myResponse) Then
                Mirelor.myLOG.AppendLine("ERROR proccessResponse Stations: NULL")
                Return Nothing
            End If

            ' CreateSendReceive returns a response only when its status is 200, so this test holds
            ' whenever myResponse is not Nothing; it stays as a guard.
            If myResponse.statusCode = "200" Then
                Mirelor.myLOG.AppendLine("proccessResponse.statusCode Stations: 200")
                If String.IsNullOrWhiteSpace(myResponse.payload) Then
                    ZeusAPILastError = "Incorrect data received."
                    Mirelor.myLOG.AppendLine("proccessResponse.payload Stations: NULL " & ZeusAPILastError)
                    myDeserializedClass = Nothing
                Else
                    Try
                        Dim myDeserializer As New System.Web.Script.Serialization.JavaScriptSerializer
                        ' Deserialization errors are caught below and turned into Nothing plus
                        ' "Incorrect data received." rather than being thrown to the caller.
                        myDeserializedClass = myDeserializer.Deserialize(Of List(Of String))(myResponse.payload)
                        ZeusAPILastError = ""
                        Mirelor.myLOG.AppendLine("Deserialize Stations: OK")
                    Catch ex As Exception
                        ZeusAPILastError = "Incorrect data received."
                        Mirelor.myLOG.AppendLine("ERROR Deserialize Stations: " & ZeusAPILastError)
                        myDeserializedClass = Nothing
                    End Try
                End If
            End If

            Mirelor.myLOG.AppendLine("Fin Stations")

            Return myDeserializedClass
        End Function

        ''' <summary>
        ''' Same flow as Stations but with status=online in the query and without writing to the
        ''' log.
        ''' </summary>
        Public Function OnlineStation() As List(Of String)
            Dim myResponse As HTTPResponse
            Dim myDeserializedClass As List(Of String)

            myDeserializedClass = Nothing

            'Comprobamos si esta creado el objeto
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return Nothing
            End If

            myResponse = CreateSendReceive("GET", "stations?status=online&Accept-Encoding=gzip", Nothing, True, False, True)
            If IsNothing(myResponse) Then
                Return Nothing
            End If

            If myResponse.statusCode = "200" Then
                If String.IsNullOrWhiteSpace(myResponse.payload) Then
                    ZeusAPILastError = "Incorrect data received."
                    myDeserializedClass = Nothing
                Else
                    Try
                        Dim myDeserializer As New JavaScriptSerializer
                        myDeserializedClass = myDeserializer.Deserialize(Of List(Of String))(myResponse.payload)
                        ZeusAPILastError = ""
                    Catch ex As Exception
                        ZeusAPILastError = "Incorrect data received."
                        myDeserializedClass = Nothing
                    End Try
                End If
            End If

            Return myDeserializedClass
        End Function

        ''' <summary>
        ''' Reads pending messages as a list of key and value pairs; the serializer fills each
        ''' KeyValue through its public parameterless constructor and public fields.
        ''' </summary>
        Public Function PendingMessages() As List(Of KeyValue)
            Dim myResponse As HTTPResponse
            Dim myDeserializedClass As List(Of KeyValue)

            myDeserializedClass = Nothing

            'Comprobamos si esta creado el objeto
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return Nothing
            End If

            myResponse = CreateSendReceive("GET", "stations/pending-messages?Accept-Encoding=gzip", Nothing, True, False, True)
            If IsNothing(myResponse) Then
                Return Nothing
            End If

            If myResponse.statusCode = "200" Then
                If String.IsNullOrWhiteSpace(myResponse.payload) Then
                    ZeusAPILastError = "Incorrect data received."
                    myDeserializedClass = Nothing
                Else
                    Try
                        Dim myDeserializer As New JavaScriptSerializer
                        myDeserializedClass = myDeserializer.Deserialize(Of List(Of KeyValue))(myResponse.payload)
                        ZeusAPILastError = ""
                    Catch ex As Exception
                        ZeusAPILastError = "Incorrect data received."
                        myDeserializedClass = Nothing
                    End Try
                End If
            End If

            Return myDeserializedClass
        End Function

        ''' <summary>
        ''' Returns one station's properties mapped onto StationProperties by field name, or Nothing
        ''' on any failure. A blank stationID is refused before any network traffic.
        ''' </summary>
        Public Function GetStationProperties(stationID As String) As StationProperties
            'Function being used!!!!!!!!!!!!

            Dim myResponse As HTTPResponse
            Dim myDeserializedClass As StationProperties

            myDeserializedClass = Nothing

            'Comprobamos si esta creado el objeto
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return Nothing
            End If

            'Parametros de entrada
            If String.IsNullOrWhiteSpace(stationID) Then
                ZeusAPILastError = "Incorrect input values: stationID."
                Return Nothing
            End If

            ' stationID is URL-encoded as UTF-8, so characters such as / or ? in it cannot split
            ' the path or start the query early.
            myResponse = CreateSendReceive("GET", "stations/" & HttpUtility.UrlEncode(stationID, Encoding.UTF8) & "/properties?Accept-Encoding=gzip", Nothing, True, False, True)
            If IsNothing(myResponse) Then
                Return Nothing
            End If

            If myResponse.statusCode = "200" Then
                If String.IsNullOrWhiteSpace(myResponse.payload) Then
                    ZeusAPILastError = "Incorrect data received."
                    myDeserializedClass = Nothing
                Else
                    Try
                        Dim myDeserializer As New JavaScriptSerializer
                        myDeserializedClass = myDeserializer.Deserialize(Of StationProperties)(myResponse.payload)
                        ZeusAPILastError = ""
                    Catch ex As Exception
                        ZeusAPILastError = "Incorrect data received."
                        myDeserializedClass = Nothing
                    End Try
                End If
            End If

            Return myDeserializedClass
        End Function

        ''' <summary>
        ''' Returns a dictionary keyed by the top-level JSON property names, with each value mapped
        ''' onto StationProperties by field name.
        ''' </summary>
        Public Function GetAllStationProperties() As Dictionary(Of String, StationProperties)
            Dim myResponse As HTTPResponse
            Dim myDeserializedClass As Dictionary(Of String, StationProperties)

            myDeserializedClass = Nothing

            'Comprobamos si esta creado el objeto
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return Nothing
            End If

            myResponse = CreateSendReceive("GET", "stations/properties?Accept-Encoding=gzip", Nothing, True, False, True)
            If IsNothing(myResponse) Then
                Return Nothing
            End If

            If myResponse.statusCode = "200" Then
                If String.IsNullOrWhiteSpace(myResponse.payload) Then
                    ZeusAPILastError = "Incorrect data received."
                    myDeserializedClass = Nothing
                Else
                    Try
                        Dim myDeserializer As New JavaScriptSerializer
                        myDeserializedClass = myDeserializer.Deserialize(Of Dictionary(Of String, StationProperties))(myResponse.payload)
                        ZeusAPILastError = ""
                    Catch ex As Exception
                        ZeusAPILastError = "Incorrect data received."
                        myDeserializedClass = Nothing
                    End Try
                End If
            End If

            Return myDeserializedClass
        End Function

        ''' <summary>
        ''' Returns the properties as an untyped dictionary, so nested JSON objects come back as
        ''' string-keyed dictionaries that callers must cast themselves.
        ''' </summary>
        Public Function GetStationExtendedProperties(stationID As String) As Dictionary(Of String, Object)
            Dim myResponse As HTTPResponse
            Dim myDeserializedClass As Dictionary(Of String, Object)

            myDeserializedClass = Nothing

            'Comprobamos si esta creado el objeto
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return Nothing
            End If

            'Parametros de entrada
            If String.IsNullOrWhiteSpace(stationID) Then
                ZeusAPILastError = "Incorrect input values: stationID."
                Return Nothing
            End If

            myResponse = CreateSendReceive("GET", "stations/" & HttpUtility.UrlEncode(stationID, Encoding.UTF8) & "/extendedproperties?Accept-Encoding=gzip", Nothing, True, False, True)
            If IsNothing(myResponse) Then
                Return Nothing
            End If

            If myResponse.statusCode = "200" Then
                If String.IsNullOrWhiteSpace(myResponse.payload) Then
                    ZeusAPILastError = "Incorrect data received."
                    myDeserializedClass = Nothing
                Else
                    Try
                        Dim myDeserializer As New JavaScriptSerializer
                        ' Raises the serializer's length limit for this reply; with the default
                        ' limit a large body would throw and be reported as "Incorrect data
                        ' received."
                        myDeserializer.MaxJsonLength = Int32.MaxValue
                        myDeserializedClass = myDeserializer.Deserialize(Of Dictionary(Of String, Object))(myResponse.payload)
                        ZeusAPILastError = ""
                    Catch ex As Exception
                        ZeusAPILastError = "Incorrect data received."
                        myDeserializedClass = Nothing
                    End Try
                End If
            End If

            Return myDeserializedClass
        End Function

        ''' <summary>
        ''' Outer keys come from the top-level JSON object, each holding one untyped property
        ''' dictionary. This call keeps the serializer's default length limit.
        ''' </summary>
        Public Function GetAllStationExtendedProperties() As Dictionary(Of String, Dictionary(Of String, Object))
            Dim myResponse As HTTPResponse
            Dim myDeserializedClass As Dictionary(Of String, Dictionary(Of String, Object))

            myDeserializedClass = Nothing

            'Comprobamos si esta creado el objeto
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return Nothing
            End If

            myResponse = CreateSendReceive("GET", "stations/extendedproperties?Accept-Encoding=gzip", Nothing, True, False, True)
            If IsNothing(myResponse) Then
                Return Nothing
            End If

            If myResponse.statusCode = "200" Then
                If String.IsNullOrWhiteSpace(myResponse.payload) Then
                    ZeusAPILastError = "Incorrect data received."
                    myDeserializedClass = Nothing
                Else
                    Try
                        Dim myDeserializer As New JavaScriptSerializer
                        myDeserializedClass = myDeserializer.Deserialize(Of Dictionary(Of String, Dictionary(Of String, Object)))(myResponse.payload)
                        ZeusAPILastError = ""
                    Catch ex As Exception
                        ZeusAPILastError = "Incorrect data received."
                        myDeserializedClass = Nothing
                    End Try
                End If
            End If

            Return myDeserializedClass
        End Function

        ''' <summary>
        ''' Queries one station between two moments for a list of channel numbers and reads the
        ''' records through HistoricalConverter. channels is only read here, despite being passed
        ''' ByRef.
        ''' </summary>
        Public Function GetHistorical(stationID As String, startDate As Date, endDate As Date, ByRef channels As List(Of Integer)) As List(Of Historical)
            'Comprobamos si esta creado el objeto
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return Nothing
            End If

            'Parametros de entrada
            If String.IsNullOrWhiteSpace(stationID) Then
                ZeusAPILastError = "Incorrect input values: stationID."
                Return Nothing
            End If

            'Parametros de entrada
            If IsNothing(channels) OrElse channels.Count = 0 Then
                ZeusAPILastError = "Incorrect input values: Unspecified channels."
                Return Nothing
            End If

            Dim channelView As String = "CUSTOM"
            Dim uriCorrect As Boolean

            'channels
            Dim strChannels As String = ""
            ' Joins the channel numbers with commas; for example, channels 1, 5 and 12 give
            ' "1,5,12" once the trailing comma is trimmed.
            For Each channelID As Integer In channels
                strChannels &= channelID.ToString & ","
            Next
            strChannels = strChannels.TrimEnd(",")

            uriCorrect = False

            Dim myDeserializedClass As List(Of Historical)

            myDeserializedClass = Nothing

            Dim uri As String = ""
            Try
                ' Dates go day-first with seconds but without milliseconds, in the invariant
                ' culture and without URL-encoding, so the semicolon and colons appear literally
                ' in the query. The string ends with channelView= so the view name can be appended
                ' next.
                uri = "historical/" & HttpUtility.UrlEncode(stationID, Encoding.UTF8) & "?Accept-Encoding=gzip&startDate=" & startDate.ToString("dd-MM-yyyy;HH:mm:ss", CultureInfo.InvariantCulture) & "&endDate=" & endDate.ToString("dd-MM-yyyy;HH:mm:ss", CultureInfo.InvariantCulture) & "&channelView="
            Catch ex As Exception
                ZeusAPILastError = "Incorrect input values: Date."
                Return Nothing
            End Try

            ' Selection of the channels view
            If channelView <> "" Then
                Select Case channelView
                    Case "CUSTOM"
                        If strChannels <> "" Then
                            ' With the example channels above, the query ends with
                            ' &channelView=CUSTOM&channels=1,5,12.
                            uri &= "CUSTOM" & "&channels=" & strChannels
                            uriCorrect = True
                        Else
                            uriCorrect = False
                        End If
                    Case Else
                        uri &= channelView
                        uriCorrect = True
                End Select
            Else
                uriCorrect = False
            End If

            If uriCorrect Then
                Dim myResponse As HTTPResponse
                myResponse = CreateSendReceive("GET", uri, Nothing, True, False, True)
                ' Comprobar que myResponse no esta vacio
                If IsNothing(myResponse) Then
                    Return Nothing
                End If

                If myResponse.statusCode = "200" Then
                    If String.IsNullOrWhiteSpace(myResponse.payload) Then
                        ZeusAPILastError = "Incorrect data received."
                        myDeserializedClass = Nothing
                    Else
                        Try
                            Dim myDeserializer As New System.Web.Script.Serialization.JavaScriptSerializer
                            ' The converter is needed because DateOfRecord arrives as day-first
                            ' text that the serializer would not parse into a Date on its own.
                            Dim converters() As JavaScriptConverter = {New HistoricalConverter}
                            myDeserializer.RegisterConverters(converters)
                            myDeserializedClass = myDeserializer.Deserialize(Of List(Of Historical))(myResponse.payload)
                            ZeusAPILastError = ""
                        Catch ex As Exception
                            ZeusAPILastError = "Incorrect data received."
                            myDeserializedClass = Nothing
                        End Try
                    End If
                End If
            Else
                ' Reached only when no usable view and channel list could be put together, and it
                ' returns before any request is sent.
                ZeusAPILastError = "Incorrect URI data."
                Return Nothing
            End If

            Return myDeserializedClass
        End Function

        ''' <summary>
        ''' Queries alarms in one of two ways. When sinceThisRawValue is not blank, the dates are
        ''' ignored and only rawAlarm is sent; otherwise startDate and endDate are sent in the
        ''' layout GetHistorical uses. The URI always starts with the gzip flag followed by an
        ''' ampersand.
        ''' </summary>
        Public Function GetAlarm(startDate As Date, endDate As Date, Optional sinceThisRawValue As String = Nothing) As List(Of Alarms)
            'Comprobamos si esta creado el objeto
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return Nothing
            End If

            Dim myResponse As HTTPResponse
            Dim myDeserializedClass As List(Of Alarms)

            myDeserializedClass = Nothing
            Dim uriCorrect As Boolean
            uriCorrect = False

            'Url
            Dim uri As String = "alarms?Accept-Encoding=gzip&"

            'Missing optional parameter : rawAlarm
            If String.IsNullOrWhiteSpace(sinceThisRawValue) Then
                If Not IsNothing(startDate) And Not IsNothing(endDate) Then
                    Try
                        uri &= "startDate=" & startDate.ToString("dd-MM-yyyy;HH:mm:ss", CultureInfo.InvariantCulture) & "&endDate=" & endDate.ToString("dd-MM-yyyy;HH:mm:ss", CultureInfo.InvariantCulture)
                        uriCorrect = True
                    Catch
                        uriCorrect = False
                    End Try
                Else
                    uriCorrect = False
                End If
            Else
                ' The raw value is URL-encoded as UTF-8, so reserved characters in it cannot break
                ' up the query string.
                uri &= "rawAlarm=" & HttpUtility.UrlEncode(sinceThisRawValue, Encoding.UTF8)
                uriCorrect = True
            End If


            If uriCorrect Then
                myResponse = CreateSendReceive("GET", uri, Nothing, True, False, True)

                If IsNothing(myResponse) Then
                    Return Nothing
                End If

                If myResponse.statusCode = "200" Then

                    If String.IsNullOrWhiteSpace(myResponse.payload) Then
                        ZeusAPILastError = "Incorrect data received."
                        myDeserializedClass = Nothing
                    Else
                        Try
                            Dim myDeserializer As New System.Web.Script.Serialization.JavaScriptSerializer
                            ' AlarmConverter parses DateOfRecord from text and maps all six fields
                            ' of each alarm.
                            Dim converters() As JavaScriptConverter = {New AlarmConverter}
                            myDeserializer.RegisterConverters(converters)
                            myDeserializedClass = myDeserializer.Deserialize(Of List(Of Alarms))(myResponse.payload)
                            ZeusAPILastError = ""
                        Catch ex As Exception
                            ZeusAPILastError = "Incorrect data received."
                            myDeserializedClass = Nothing
                        End Try
                    End If
                End If

            Else
                ZeusAPILastError = "Incorrect URI data."
                Return Nothing
            End If


            Return myDeserializedClass
        End Function

        ''' <summary>
        ''' Returns one station's snapshot; the body is a single JSON object read through
        ''' LastKnownValuesConverter.
        ''' </summary>
        Public Function GetLastKnownValues(stationID As String) As LastKnownValues
            Dim myResponse As HTTPResponse
            Dim myDeserializedClass As LastKnownValues

            myDeserializedClass = Nothing

            'Comprobamos si esta creado el objeto
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return Nothing
            End If

            'Parametros de entrada
            If String.IsNullOrWhiteSpace(stationID) Then
                ZeusAPILastError = "Incorrect input values: stationID."
                Return Nothing
            End If

            myResponse = CreateSendReceive("GET", "stations/" & HttpUtility.UrlEncode(stationID, Encoding.UTF8) & "/lastknownvalues?Accept-Encoding=gzip", Nothing, True, False, True)
            If IsNothing(myResponse) Then
                Return Nothing
            End If

            If myResponse.statusCode = "200" Then

                If String.IsNullOrWhiteSpace(myResponse.payload) Then
                    ZeusAPILastError = "Incorrect data received."
                    myDeserializedClass = Nothing
                Else
                    Try
                        Dim myDeserializer As New System.Web.Script.Serialization.JavaScriptSerializer
                        Dim converters() As JavaScriptConverter = {New LastKnownValuesConverter}
                        myDeserializer.RegisterConverters(converters)
                        myDeserializedClass = myDeserializer.Deserialize(Of LastKnownValues)(myResponse.payload)
                        ZeusAPILastError = ""
                    Catch ex As Exception
                        ZeusAPILastError = "Incorrect data received."
                        myDeserializedClass = Nothing
                    End Try
                End If
            End If

            Return myDeserializedClass
        End Function

        ''' <summary>
        ''' Top-level JSON keys become the dictionary's keys, and each value goes through
        ''' LastKnownValuesConverter. The length limit is raised, as for the single-station extended
        ''' properties call.
        ''' </summary>
        Public Function GetAllStationLastKnownValues() As Dictionary(Of String, LastKnownValues)
            Dim myResponse As HTTPResponse
            Dim myDeserializedClass As Dictionary(Of String, LastKnownValues)

            myDeserializedClass = Nothing

            'Comprobamos si esta creado el objeto
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return Nothing
            End If

            myResponse = CreateSendReceive("GET", "stations/lastknownvalues?Accept-Encoding=gzip", Nothing, True, False, True)
            If IsNothing(myResponse) Then
                Return Nothing
            End If

            If myResponse.statusCode = "200" Then

                If String.IsNullOrWhiteSpace(myResponse.payload) Then
                    ZeusAPILastError = "Incorrect data received."
                    myDeserializedClass = Nothing
                Else
                    Try
                        Dim myDeserializer As New System.Web.Script.Serialization.JavaScriptSerializer
                        myDeserializer.MaxJsonLength = Int32.MaxValue
                        Dim converters() As JavaScriptConverter = {New LastKnownValuesConverter}
                        myDeserializer.RegisterConverters(converters)
                        myDeserializedClass = myDeserializer.Deserialize(Of Dictionary(Of String, LastKnownValues))(myResponse.payload)
                        ZeusAPILastError = ""
                    Catch ex As Exception
                        ZeusAPILastError = "Incorrect data received."
                        myDeserializedClass = Nothing
                    End Try
                End If
            End If

            Return myDeserializedClass
        End Function

        ''' <summary>
        ''' Reads the programmed periods of one relay output. output goes into the query as a plain
        ''' decimal number, and ActivationTime comes back as the server's text without reformatting.
        ''' </summary>
        Public Function GetConfigurationRelay(stationID As String, output As UInteger) As List(Of ProgrammableRelayPeriod)
            Dim myResponse As HTTPResponse
            Dim myDeserializedClass As List(Of ProgrammableRelayPeriod)

            myDeserializedClass = Nothing

            'Comprobamos si esta creado el objeto
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return Nothing
            End If

            'Parametros de entrada
            If String.IsNullOrWhiteSpace(stationID) Then
                ZeusAPILastError = "Incorrect input values: stationID."
                Return Nothing
            End If

            myResponse = CreateSendReceive("GET", "stations/" & HttpUtility.UrlEncode(stationID, Encoding.UTF8) & "/configurationRelay?Accept-Encoding=gzip&output=" & output.ToString, Nothing, True, False, True)
            If IsNothing(myResponse) Then
                Return Nothing
            End If

            If myResponse.statusCode = "200" Then
                If String.IsNullOrWhiteSpace(myResponse.payload) Then
                    ZeusAPILastError = "Incorrect data received."
                    myDeserializedClass = Nothing
                Else
                    Try
                        Dim myDeserializer As New JavaScriptSerializer
                        myDeserializedClass = myDeserializer.Deserialize(Of List(Of ProgrammableRelayPeriod))(myResponse.payload)
                        ZeusAPILastError = ""
                    Catch ex As Exception
                        ZeusAPILastError = "Incorrect data received."
                        myDeserializedClass = Nothing
                    End Try
                End If
            End If

            Return myDeserializedClass
        End Function

        ''' <summary>
        ''' Encodes up to four periods into a single command string and sends it as a message to
        ''' destination without waiting for the station's answer. The command always carries exactly
        ''' four slots; any not supplied are filled with empty ones.
        ''' </summary>
        Public Function SetConfigurationRelay(destination As String, output As UInteger, ByRef myFrameTime As List(Of ProgrammableRelayPeriod)) As Boolean
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return False
            End If

            If String.IsNullOrWhiteSpace(destination) Or IsNothing(myFrameTime) Then
                ZeusAPILastError = "Incorrect input: destination|myFrameTime empty."
                Return False
            End If

            ' More than four periods cannot be encoded, so the call stops before anything is sent.
            ' Zero periods are accepted and produce four empty slots.
            If myFrameTime.Count > 4 Then
                ZeusAPILastError = "Incorrect input values: myFrameTime elements."
                Return False
            End If

            Dim payload As String
            ' The command starts with PR and the output number; for example, output 2 gives
            ' "PR2=".
            Dim uri As String = "PR" & output.ToString & "="

            For Each period In myFrameTime
                ' Each slot is start time, a dash, the duration and @, followed by the day
                ' letters; for example, 08:30 with 15 gives "08:30-15@".
                uri &= period.ActivationTime & "-" & period.Duration.ToString & "@"
                For Each weekdayLetters As String In period.Weekdays
                    ' Each weekday entry must be one or more of the upper-case letters L, M, X, J,
                    ' V, S and D. Entries are joined with nothing between them, so {"LM","X"} and
                    ' {"LMX"} give the same text; a bad entry aborts before sending.
                    If Regex.IsMatch(weekdayLetters, "^[LMXJVSD]+$") Then
                        uri &= weekdayLetters
                    Else
                        ZeusAPILastError = "Incorrect input values: myFrameTime.Weekdays format."
                        Return False
                    End If
                Next
                uri &= " "
            Next

            ' Pads to four slots. With one period, k runs from 1 to 3 and adds three empty slots;
            ' with four periods the loop does not run. Output 2 with 08:30/15 on LMX gives
            ' "PR2=08:30-15@LMX 00:00-0@ 00:00-0@ 00:00-0@".
            For k As Integer = myFrameTime.Count To 3
                uri &= "00:00-0@ "
            Next

            ' Removes the space left after the last slot.
            uri = uri.TrimEnd()

            payload = ""
            Dim mySerializer As New JavaScriptSerializer

            Try
                ' The body is a JSON object with Key set to destination and Value set to the
                ' command string.
                payload = mySerializer.Serialize(New KeyValue(destination, uri))
            Catch ex As Exception
                ZeusAPILastError = "Incorrect input values: destination | messageText."
                Return False
            End Try

            Dim myResponse As HTTPResponse
            Dim myRes As Boolean = False

            ' uri is reused for the endpoint. bySMS=FALSE and dontWaitForResponse=TRUE are fixed
            ' for relay commands, unlike in SendMessage.
            uri = "messages/message?Content-Encoding=gzip&bySMS=FALSE&dontWaitForResponse=TRUE"
            ' ContentEncoding True makes CreateRequest gzip the body before AES-encrypting it; the
            ' reply is decrypted and decompressed like a GET reply.
            myResponse = CreateSendReceive("POST", uri, payload, True, True, True)

            If IsNothing(myResponse) Then
                Return False
            End If


            If myResponse.statusCode = "200" Then
                ZeusAPILastError = ""
                myRes = True
            Else
                myRes = False
            End If

            Return myRes
        End Function

        ''' <summary>
        ''' Sends free text to destination and, unlike SetConfigurationRelay, sets
        ''' dontWaitForResponse=FALSE. sendBySMS becomes TRUE or FALSE in the query, because
        ''' Boolean.ToString gives True or False and ToUpper capitalizes it.
        ''' </summary>
        Public Function SendMessage(destination As String, messageText As String, Optional sendBySMS As Boolean = False) As Boolean
            '1 al 150 caracteres

            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return False
            End If

            If String.IsNullOrWhiteSpace(destination) Or String.IsNullOrWhiteSpace(messageText) Then
                ZeusAPILastError = "Incorrect input values: String."
                Return False
            End If

            Dim payload As String
            payload = ""
            Dim mySerializer As New JavaScriptSerializer

            Try
                ' The destination and text are wrapped in a KeyValue, so the body has the same
                ' shape as the relay command's body.
                payload = mySerializer.Serialize(New KeyValue(destination, messageText))
            Catch ex As Exception
                ZeusAPILastError = "Incorrect input values: destination | messageText."
                Return False
            End Try

            Dim myResponse As HTTPResponse
            Dim myRes As Boolean = False

            Dim uri As String = "messages/message?Content-Encoding=gzip&bySMS=" & sendBySMS.ToString.ToUpper & "&dontWaitForResponse=FALSE"
            myResponse = CreateSendReceive("POST", uri, payload, True, True, True)

            If IsNothing(myResponse) Then
                Return False
            End If


            If myResponse.statusCode = "200" Then
                ZeusAPILastError = ""
                myRes = True
            Else
                myRes = False
            End If

            Return myRes
        End Function

        ''' <summary>
        ''' Posts one station's records as a JSON array written through HistoricalConverter. A blank
        ''' station or an empty or missing list is refused before any request is made.
        ''' </summary>
        Public Function SetHistorical(stationID As String, historicalValues As List(Of Historical)) As Boolean
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return False
            End If

            ' Or and OrElse have equal precedence and group left to right, so when
            ' historicalValues is Nothing the OrElse short-circuits and Count is never read.
            If String.IsNullOrWhiteSpace(stationID) Or IsNothing(historicalValues) OrElse historicalValues.Count = 0 Then
                ZeusAPILastError = "Incorrect input values."
                Return False
            End If

            Dim payload As String
            payload = ""
            Dim mySerializer As New JavaScriptSerializer
            Dim converters() As JavaScriptConverter = {New HistoricalConverter}
            mySerializer.RegisterConverters(converters)

            Try
                payload = mySerializer.Serialize(historicalValues)
            Catch ex As Exception
                ZeusAPILastError = "Incorrect input values: historicalValues."
                Return False
            End Try

            Dim myResponse As HTTPResponse
            Dim myRes As Boolean = False

            ' The station goes URL-encoded into the path, and the body is gzipped and then
            ' encrypted because ContentEncoding is True.
            myResponse = CreateSendReceive("POST", "historical/" & HttpUtility.UrlEncode(stationID, Encoding.UTF8) & "?Content-Encoding=gzip", payload, True, True, True)

            If IsNothing(myResponse) Then
                Return False
            End If

            If myResponse.statusCode = "200" Then
                ZeusAPILastError = ""
                myRes = True
            Else
                myRes = False
            End If


            Return myRes
        End Function

        ''' <summary>
        ''' Posts the alarms as a JSON array written by AlarmConverter, with rawAlarm=FALSE in the
        ''' query. The list is only read here, despite being passed ByRef.
        ''' </summary>
        Public Function SetAlarms(ByRef alarmValues As List(Of Alarms)) As Boolean
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return False
            End If

            If IsNothing(alarmValues) OrElse alarmValues.Count = 0 Then
                ZeusAPILastError = "Incorrect input values: alarmValues."
                Return False
            End If

            Dim payload As String
            payload = ""
            Dim mySerializer As New JavaScriptSerializer
            Dim converters() As JavaScriptConverter = {New AlarmConverter}
            mySerializer.RegisterConverters(converters)

            Try
                payload = mySerializer.Serialize(alarmValues)
            Catch ex As Exception
                ZeusAPILastError = "Incorrect input values: alarmValues."
                Return False
            End Try

            Dim myResponse As HTTPResponse
            Dim myRes As Boolean = False


            myResponse = CreateSendReceive("POST", "alarms?Content-Encoding=gzip&rawAlarm=FALSE", payload, True, True, True)

            If IsNothing(myResponse) Then
                Return False
            End If


            If myResponse.statusCode = "200" Then
                ZeusAPILastError = ""
                myRes = True
            Else
                myRes = False
            End If

            Return myRes
        End Function

        ''' <summary>
        ''' Posts one snapshot for stationID, written by LastKnownValuesConverter, so
        ''' lastConnectionTime goes out in the day-first layout with milliseconds.
        ''' </summary>
        Public Function SetLastKnownValues(stationID As String, ByRef values As LastKnownValues) As Boolean
            If Created = False Then
                ZeusAPILastError = "Object Client not created."
                Return False
            End If

            If String.IsNullOrWhiteSpace(stationID) Or IsNothing(values) Then
                ZeusAPILastError = "Incorrect input values."
                Return False
            End If

            Dim payload As String
            payload = ""
            Dim mySerializer As New JavaScriptSerializer
            Dim converters() As JavaScriptConverter = {New LastKnownValuesConverter}
            mySerializer.RegisterConverters(converters)

            Try
                payload = mySerializer.Serialize(values)
            Catch ex As Exception
                ZeusAPILastError = "Incorrect input values: values."
                Return False
            End Try

            Dim myResponse As HTTPResponse
            Dim myRes As Boolean = False


            myResponse = CreateSendReceive("POST", "stations/" & HttpUtility.UrlEncode(stationID, Encoding.UTF8) & "/lastknownvalues?Content-Encoding=gzip", payload, True, True, True)

            If IsNothing(myResponse) Then
                Return False
            End If


            If myResponse.statusCode = "200" Then
                ZeusAPILastError = ""
                myRes = True
            Else
                myRes = False
            End If


            Return myRes
        End Function

        ''' <summary>
        ''' Signs in: encrypts Password under AuthPass, sends it as the authentication value for the
        ''' account, and stores the reply body as AuthToken. It runs from the constructor and again
        ''' from CreateSendReceive after a 401, and returns True only for a 200 reply with a
        ''' non-blank body.
        ''' </summary>
        Private Function RequestAuthenticationToken() As Boolean
            Dim myResponse As HTTPResponse
            Dim myRes As Boolean = False

            Dim encryption As String = ""

            Try
                ' EncryptString_Aes throws when Password or AuthPass is empty or AuthPass is not
                ' Base64 of a valid AES key; here that becomes a False return.
                encryption = EncryptString_Aes(Password, AuthPass)
            Catch ex As Exception
                ZeusAPILastError = "The data could not be encrypted."
                AuthToken = ""
                Mirelor.myLOG.AppendLine("ERROR: The data could not be encrypted.")
                Return False
            End Try

            ' The encrypted text is URL-encoded because Base64 contains +, / and =. The flags mean
            ' no body, no decompression and no decryption of the reply, one attempt, and
            ' AuthRequest True, so a 401 ends at once rather than calling this method again.
            myResponse = CreateSendReceive("GET", "accounts/" & HttpUtility.UrlEncode(AuthAccount, Encoding.UTF8) & "?authentication=" & HttpUtility.UrlEncode(encryption, Encoding.UTF8), Nothing, False, False, False, 1, True)

            If Not IsNothing(myResponse) Then
                If myResponse.statusCode = "200" Then
                    If Not String.IsNullOrWhiteSpace(myResponse.payload) Then
                        ' Any non-blank body is taken as the token exactly as received.
                        AuthToken = myResponse.payload
                        myRes = True
                    Else
                        AuthToken = ""
                        myRes = False
                    End If
                Else
                    AuthToken = ""
                    myRes = False
                End If
            Else
                AuthToken = ""
                myRes = False
            End If

            Return myRes
        End Function

        ''' <summary>
        ''' Writes the HTTP/1.1 request text: the request line under /api/v1/, User-Agent and Date
        ''' headers, an Authorization header when a token exists, a blank line, then the body.
        ''' Returns an empty string when either argument is blank, the method is not GET, POST,
        ''' DELETE or PUT, or encoding the body fails. AcceptEncoding is only logged here.
        ''' </summary>
        Private Function CreateRequest(httpMethod As String, URIResource As String, payload As String, AcceptEncoding As Boolean, ContentEncoding As Boolean) As String
            Mirelor.myLOG.AppendLine("Entrando en funcion: CreateRequest")
            Mirelor.myLOG.AppendLine("httpMethod: " & httpMethod)
            Mirelor.myLOG.AppendLine("URIResource: " & URIResource)
            Mirelor.myLOG.AppendLine("payload: " & payload)
            Mirelor.myLOG.AppendLine("AcceptEncoding: " & AcceptEncoding.ToString)
            Mirelor.myLOG.AppendLine("ContentEncoding: " & ContentEncoding.ToString)

            Dim request As String = ""

            'necesitas una url y metodo 
            If Not String.IsNullOrWhiteSpace(httpMethod) And Not String.IsNullOrWhiteSpace(URIResource) Then
                If httpMethod = "GET" Or httpMethod = "POST" Or httpMethod = "DELETE" Or httpMethod = "PUT" Then
                    Dim requestLine As String = ""
                    Dim headers As String = ""
                    ' For example, GET with "stations?status=all&Accept-Encoding=gzip" gives "GET
                    ' /api/v1/stations?status=all&Accept-Encoding=gzip HTTP/1.1".
                    requestLine = httpMethod & " /api/" & APIVersion & "/" & URIResource & " HTTP/1.1"
                    headers = "User-Agent: ZeusClient APIRest" & vbCrLf
                    ' The "r" format gives the standard HTTP date form ending in GMT, and the
                    ' value is converted to UTC first so the label is correct.
                    headers &= "Date: " & System.DateTime.Now.ToUniversalTime.ToString("r") & vbCrLf
                    If Not String.IsNullOrWhiteSpace(AuthToken) Then
                        headers &= "Authorization: Bearer " & AuthToken & vbCrLf
                    End If

                    ' The two line breaks after the headers form the blank line that ends them;
                    ' ProccessRespond splits replies on the same sequence.
                    request = requestLine & vbCrLf & headers & vbCrLf

                    If Not String.IsNullOrWhiteSpace(payload) Then
                        Try
                            Dim myPayload As String = ""
                            Dim myEncryptedPayload As String = ""
                            ' Order matters: the body is compressed to Base64 text first, and that
                            ' text is then encrypted, giving Base64 of the IV followed by Base64
                            ' of the ciphertext.
                            If ContentEncoding = True Then
                                myPayload = CompressString(payload)
                            Else
                                myPayload = payload
                            End If
                            myEncryptedPayload = EncryptString_Aes(myPayload, AuthPass)
                            request &= myEncryptedPayload
                        Catch ex As Exception
                            ' Any failure empties the whole request, not just the body, so
                            ' CreateSendReceive stops with "Creating request failure." instead of
                            ' sending a partial request.
                            request = ""
                        End Try

                    End If
                End If
            End If
            ' The logged request has the current token replaced by "***".
            Mirelor.myLOG.AppendLine("request en funcion: " & MaskToken(request))

            Return request
        End Function

        ''' <summary>
        ''' The text with the current token written as "***", for the log.
        ''' </summary>
        Private Function MaskToken(text As String) As String
            ' An empty token is skipped because String.Replace throws when the search string is
            ' empty.
            Return If(String.IsNullOrEmpty(AuthToken), text, text.Replace(AuthToken, "***"))
        End Function

        ''' <summary>
        ''' Gzips the text and returns the bytes as Base64. WriteLine appends a line break, so the
        ''' compressed data ends with one after the text.
        ''' </summary>
        Private Function CompressString(text As String) As String
            Dim stm As MemoryStream = New MemoryStream

            ' compress 
            Dim zipStream As GZipStream = New GZipStream(stm, CompressionMode.Compress)
            Dim sw As StreamWriter = New StreamWriter(zipStream)
            sw.WriteLine(text)
            ' Closing the writer also closes the gzip stream, which writes the gzip trailer.
            ' ToArray still works on the closed MemoryStream, while reading before the close would
            ' give incomplete data.
            sw.Close()

            Return Convert.ToBase64String(stm.ToArray())
        End Function

        ''' <summary>
        ''' Reverses CompressString: Base64 to bytes, gunzip, then read as text. Malformed Base64 or
        ''' gzip data throws, and ProccessRespond turns that into Nothing.
        ''' </summary>
        Private Function DecompressString(compressedText As String) As String

            Dim gZipBuffer As Byte() = Convert.FromBase64String(compressedText)

            Dim ms As New MemoryStream(gZipBuffer)
            Dim zipStream As New GZipStream(ms, CompressionMode.Decompress)

            Dim sr As StreamReader = New StreamReader(zipStream)

            Return sr.ReadToEnd
        End Function

        ''' <summary>
        ''' Parses the raw reply text into an HTTPResponse. For a 200 reply, the body is
        ''' AES-decrypted when decrypt is set and then gunzipped when decompress is set; other
        ''' statuses keep the body as received. Returns Nothing for blank input, a status line with
        ''' fewer than three words, or a decrypt or decompress failure.
        ''' </summary>
        Private Function ProccessRespond(httpRespond As String, decrypt As Boolean, Optional decompress As Boolean = False) As HTTPResponse
            Mirelor.myLOG.AppendLine("Entrando en ProccessRespond")

            ' Reply text is logged only when decrypt is set; the sign-in call passes False, so its
            ' token never reaches the log.
            Mirelor.myLOG.AppendLine("httpRespond ProccessRespond: " & If(decrypt, httpRespond, "(sign-in reply, not logged)"))
            Mirelor.myLOG.AppendLine("decrypt ProccessRespond: " & decrypt.ToString)
            Mirelor.myLOG.AppendLine("decompress ProccessRespond: " & decompress.ToString)

            Dim myResponse As New HTTPResponse

            'Comprobar que HTTPRespond no es vacio.
            If String.IsNullOrWhiteSpace(httpRespond) Then
                Mirelor.myLOG.AppendLine("ERROR ProccessRespond: httpRespond NULL")
                Return Nothing
            End If

            'separation between payload and headers
            Dim responseParts() As String = httpRespond.Split(New String() {vbCrLf & vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Mirelor.myLOG.AppendLine("Lineas respond ProccessRespond: " & responseParts.Count.ToString)

            'headers lines separation
            Dim headersLines() As String = responseParts(0).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Mirelor.myLOG.AppendLine("headersLines respond ProccessRespond: " & headersLines.Count.ToString)

            'header lines recorrer de 1 hasta el final
            For i As Integer = 1 To headersLines.Length - 1
                ' Starts at 1 to skip the status line. The name is the text before the first colon
                ' and the value is everything after it, leading space included, so "Content-Type:
                ' text/plain" gives the value " text/plain"; a repeated header keeps its last
                ' value.
                If headersLines(i).Contains(":") Then myResponse.headers(headersLines(i).Substring(0, headersLines(i).IndexOf(":"))) = headersLines(i).Substring(headersLines(i).IndexOf(":") + 1)
            Next

            'payload
            Dim encryptedPayload As String = ""
            ' Only an exact two-part split yields a body.
            If responseParts.Length = 2 Then
                encryptedPayload = responseParts(1)
            End If

            'responses
            Dim responseSplitLines() As String = httpRespond.Split(New String() {vbCrLf}, StringSplitOptions.None)
            Mirelor.myLOG.AppendLine("responseSplitLines respond ProccessRespond: " & responseSplitLines.Count.ToString)
            If responseSplitLines.Length < 1 Then
                Mirelor.myLOG.AppendLine("ERROR responseSplitLines.Length < 1 ProccessRespond")
                Return Nothing
            End If

            'Fill in all the information except the http Headers and the Payload.
            Dim statusLineSplit() As String = responseSplitLines(0).Split(" ")
            Mirelor.myLOG.AppendLine("statusLineSplit respond ProccessRespond: " & statusLineSplit.Count.ToString)
            If statusLineSplit.Length < 3 Then    'El minimo para que sea correcto la siguiente estructura : HTTP/1.1 200 OK
                Mirelor.myLOG.AppendLine("ERROR statusLineSplit.Length < 3 ProccessRespond")
                Return Nothing
            End If

            'From the first header line we obtain the:  http-version, the status-code, the (optional)reason-phrase
            myResponse.httpVersion = statusLineSplit(0)
            ' The status code stays a string, and the other methods compare it with "200" as text.
            myResponse.statusCode = statusLineSplit(1)
            myResponse.reason = ""
            ' Rejoins the remaining words with single spaces; for example, "HTTP/1.1 404 Not
            ' Found" gives the reason "Not Found". The Substring then drops the trailing space,
            ' which always exists because at least three words were required.
            For i As Integer = 2 To statusLineSplit.Count - 1
                myResponse.reason &= statusLineSplit(i) & " "
            Next
            myResponse.reason = myResponse.reason.Substring(0, myResponse.reason.Length - 1)

            Mirelor.myLOG.AppendLine("myResponse.statusCode ProccessRespond: " & myResponse.statusCode)

            If myResponse.statusCode = "200" Then    ' They only encrypt good responses

                If Not String.IsNullOrWhiteSpace(encryptedPayload) Then
                    Dim decryptPayload As String = ""
                    If decrypt Then
                        Try
                            ' Expects a 24-character Base64 IV followed by the Base64 ciphertext,
                            ' and always decrypts with AuthPass.
                            decryptPayload = DecryptString_Aes(encryptedPayload)
                            Mirelor.myLOG.AppendLine("decryptPayload ProccessRespond: OK")
                        Catch ex As Exception
                            Mirelor.myLOG.AppendLine("ERROR decryptPayload ProccessRespond")
                            Return Nothing
                        End Try
                    Else
                        decryptPayload = encryptedPayload
                    End If

                    ' decompress carries the caller's AcceptEncoding flag, and at this point the
                    ' decrypted text is the Base64 of gzip data.
                    If decompress Then
                        Try
                            myResponse.payload = DecompressString(decryptPayload)
                            Mirelor.myLOG.AppendLine("DecompressString ProccessRespond: OK")
                        Catch ex As Exception
                            Mirelor.myLOG.AppendLine("ERROR: DecompressString ProccessRespond")
                            Return Nothing
                        End Try
                    Else
                        myResponse.payload = decryptPayload
                    End If
                End If
            Else
                ' Error bodies are kept as received; CreateSendReceive appends them to the error
                ' message.
                myResponse.payload = encryptedPayload
            End If
            Mirelor.myLOG.AppendLine("myResponse ProccessRespond: OK")
            Return myResponse
        End Function

        ''' <summary>
        ''' Sends one request and returns its parsed reply only when the status is 200; every other
        ''' outcome gives Nothing with ZeusAPILastError set. Each attempt opens a new TCP
        ''' connection, writes the whole request and reads until the server closes the connection.
        ''' Only a 401 on a normal call is retried, after requesting a new token, up to Attempts
        ''' tries in all.
        ''' </summary>
        Private Function CreateSendReceive(method As String, resource As String, ByVal payload As String, ByVal AcceptEncoding As Boolean, ByVal ContentEncoding As Boolean, ByVal OptionDecrypt As Boolean, Optional Attempts As UInteger = 3, Optional ByVal AuthRequest As Boolean = False) As HTTPResponse
            Mirelor.myLOG.AppendLine("Entrando en funcion: CreateSendReceive")
            Mirelor.myLOG.AppendLine("Method CreateSendReceive: " & method)
            Mirelor.myLOG.AppendLine("Resource CreateSendReceive: " & resource)
            Mirelor.myLOG.AppendLine("AcceptEncoding CreateSendReceive: " & AcceptEncoding.ToString)
            Mirelor.myLOG.AppendLine("ContentEncoding CreateSendReceive: " & ContentEncoding.ToString)
            Mirelor.myLOG.AppendLine("OptionDecrypt CreateSendReceive: " & OptionDecrypt.ToString)
            Mirelor.myLOG.AppendLine("Attempts CreateSendReceive: " & Attempts.ToString)
            Mirelor.myLOG.AppendLine("AuthRequest CreateSendReceive: " & AuthRequest.ToString)
            ' Clears the previous call's message; the 400 to 500 branches below append to whatever
            ' this call has set by then.
            ZeusAPILastError = ""

            'Creamos valor de retorno
            Dim myResponse As New HTTPResponse

            'Bucle para admitir peticiones sin respuesta o que devuelva error de autentificacion ( 401 ).
            Dim triesCounter As Integer = 0
            ' The body runs at least once even when Attempts is 0. Every branch except the retried
            ' 401 sets triesCounter to Attempts, which ends the loop.
            Do
                Mirelor.myLOG.AppendLine("Intentos CreateSendReceive: " & triesCounter.ToString)

                'Creamos la petición a enviar y enviamos.
                Dim request As String = CreateRequest(method, resource, payload, AcceptEncoding, ContentEncoding)

                Mirelor.myLOG.AppendLine("Request en CreateSendReceive: " & MaskToken(request))

                'Create the request or error
                If String.IsNullOrWhiteSpace(request) Then
                    ZeusAPILastError = "Creating request failure."
                    Mirelor.myLOG.AppendLine("ERROR en CreateSendReceive: " & ZeusAPILastError)
                    Return Nothing
                End If

                'Variables para enviar y recibir.
                Dim serverResponse As New StringBuilder("")
                Dim networkStream As System.IO.Stream
                Dim bufferedStream As System.IO.BufferedStream
                Dim bytesRead As Integer = 0
                Dim readCount As Integer = 0

                'Conection to the server.
                Dim socket As System.Net.Sockets.TcpClient = Nothing
                Dim socketStream As NetworkStream = Nothing
                Dim SSLnetworkStream As SslStream = Nothing

                Try
                    socket = New TcpClient
                    ' Connection failures are not retried; the method returns Nothing straight
                    ' away.
                    socket.Connect(Me.IP, Me.Port)
                    Mirelor.myLOG.AppendLine("Conexion con socket CreateSendReceive: OK")
                Catch ex As Exception
                    ZeusAPILastError = "Unable to connect with ZeusServer."
                    Mirelor.myLOG.AppendLine("ERROR en Socket CreateSendReceive: " & ZeusAPILastError)
                    If socket IsNot Nothing Then socket.Close()
                    Return Nothing
                End Try

                socketStream = socket.GetStream()

                If SSL = False Then
                    networkStream = socketStream
                Else
                    ' The certificate is judged by ValidateServerCertificate, and the name checked
                    ' during the handshake is the same IP string used to connect.
                    SSLnetworkStream = New SslStream(socketStream, False, AddressOf ValidateServerCertificate, Nothing)
                    Try
                        SSLnetworkStream.AuthenticateAsClient(Me.IP)
                        Mirelor.myLOG.AppendLine("SSLnetworkStream CreateSendReceive: OK")
                    Catch ex As Exception
                        ZeusAPILastError = "Unable to connect with ZeusServer."
                        Mirelor.myLOG.AppendLine("ERROR en SSLnetworkStream CreateSendReceive: " & ZeusAPILastError)
                        socket.Close()
                        Return Nothing
                    End Try


                    networkStream = SSLnetworkStream
                End If

                ' BufferedStream flushes its pending written bytes before a read, so the request
                ' reaches the server before the reply is awaited.
                bufferedStream = New BufferedStream(networkStream)

                ' Send request
                Try
                    ' The request text is sent as UTF-8 bytes.
                    Dim sendBytes As Byte() = Encoding.UTF8.GetBytes(request)
                    bufferedStream.Write(sendBytes, 0, sendBytes.Count)
                    Mirelor.myLOG.AppendLine("Bytes enviados en networkStream.Write en CreateSendReceive: " & sendBytes.Count.ToString)
                Catch ex As Exception
                    socket.Close()
                    ZeusAPILastError = "Socket writting failure."
                    Mirelor.myLOG.AppendLine("ERROR en networkStream.Write CreateSendReceive: " & ZeusAPILastError)
                    Return Nothing
                End Try

                ' Get response by the server
                Do
                    Mirelor.myLOG.AppendLine("Recibiendo respond de ZeusServer iteracion CreateSendReceive: " & readCount.ToString)
                    Try
                        Dim bytes(2048) As Byte
                        ' Reads in chunks until Read returns 0, which means the server closed the
                        ' connection; the reply's end is found only that way, not from any length
                        ' header.
                        bytesRead = bufferedStream.Read(bytes, 0, 2048) ' bytes recibidos
                        Mirelor.myLOG.AppendLine("Bytes recibidos CreateSendReceive: " & bytesRead.ToString)
                        If bytesRead > 0 Then
                            serverResponse.Append(Encoding.UTF8.GetString(bytes, 0, bytesRead))
                        End If
                    Catch ex As Exception
                        socket.Close()
                        ZeusAPILastError = "Socket reading failure."
                        Mirelor.myLOG.AppendLine("ERROR en networkStream.Read CreateSendReceive: " & ZeusAPILastError)
                        Return Nothing
                    End Try

                    If bytesRead = 0 Then
                        Exit Do
                    End If

                    readCount += 1

                Loop While bytesRead > 0


                socket.Close()
                Mirelor.myLOG.AppendLine("Socket cerrado CreateSendReceive")

                'Process the response or error
                myResponse = ProccessRespond(serverResponse.ToString, OptionDecrypt, AcceptEncoding)
                If IsNothing(myResponse) Then
                    ' A reply that cannot be parsed ends the loop without retrying.
                    triesCounter = Attempts
                    ZeusAPILastError = "Proccess ZeusServer Respond failure."
                    myResponse = Nothing
                    Mirelor.myLOG.AppendLine("ERROR myResponse CreateSendReceive: NULL")

                Else
                    Select Case myResponse.statusCode
                        Case "200"    ' OK
                            triesCounter = Attempts
                            ZeusAPILastError = ""
                            Mirelor.myLOG.AppendLine("myResponse.statusCode CreateSendReceive: 200")

                        Case "401"    ' please authenticate again
                            ZeusAPILastError = "Request Authentication failure."
                            Mirelor.myLOG.AppendLine("myResponse.statusCode CreateSendReceive: 401")

                            If AuthRequest = False Then        ' el bucle repite por si la autentificación
                                ' With the default of 3 attempts, three 401 replies in a row raise
                                ' triesCounter to 1, 2 and then 3. That calls
                                ' RequestAuthenticationToken three times and ends the loop with
                                ' Nothing.
                                triesCounter += 1
                                myResponse = Nothing
                                Mirelor.myLOG.AppendLine("AuthRequest CreateSendReceive: False")
                                Mirelor.myLOG.AppendLine("intentos CreateSendReceive: " & triesCounter.ToString)
                                Mirelor.myLOG.AppendLine("Pidiendo Autentificacion de nuevo")
                                ' The result is ignored. The sign-in request still carries the old
                                ' token in its header, because AuthToken is replaced only after
                                ' the reply; if sign-in fails, AuthToken is emptied and the next
                                ' pass goes out without an Authorization header.
                                RequestAuthenticationToken()
                            Else
                                ' A 401 on the sign-in request ends at once, which stops
                                ' RequestAuthenticationToken from calling itself through this
                                ' method.
                                myResponse = Nothing
                                triesCounter = Attempts
                                Mirelor.myLOG.AppendLine("ERROR 401 CreateSendReceive: Fin de intentos")
                            End If

                        Case "400"    ' Bad request or resource
                            ' This uses &=, so the reason is added to whatever this call's earlier
                            ' attempts left in ZeusAPILastError, such as "Request Authentication
                            ' failure." from a failed re-sign-in.
                            ZeusAPILastError &= "Reason: Bad Request." & If(String.IsNullOrWhiteSpace(myResponse.payload), "", " -- Server message: " & myResponse.payload)
                            triesCounter = Attempts
                            Mirelor.myLOG.AppendLine("ERROR 400 CreateSendReceive: Fin de intentos " & ZeusAPILastError)
                            myResponse = Nothing

                        Case "403"    ' Forbidden request 
                            ' Follows the same pattern as 400: append the reason and any server
                            ' text, stop looping, and return Nothing.
                            ZeusAPILastError &= "Reason: Forbidden." & If(String.IsNullOrWhiteSpace(myResponse.payload), "", " -- Server message: " & myResponse.payload)
                            triesCounter = Attempts
                            Mirelor.myLOG.AppendLine("ERROR 403 CreateSendReceive: Fin de intentos " & ZeusAPILastError)
                            myResponse = Nothing

                        Case "404"    ' Not Found
                            ZeusAPILastError &= "Reason: The requested resource was not found." & If(String.IsNullOrWhiteSpace(myResponse.payload), "", " -- Server message: " & myResponse.payload)
                            triesCounter = Attempts
                            Mirelor.myLOG.AppendLine("ERROR 404 CreateSendReceive: Fin de intentos " & ZeusAPILastError)
                            myResponse = Nothing

                        Case "405"    ' method not allowed
                            ZeusAPILastError &= "Reason: The method is not allowed." & If(String.IsNullOrWhiteSpace(myResponse.payload), "", " -- Server message: " & myResponse.payload)
                            triesCounter = Attempts
                            Mirelor.myLOG.AppendLine("ERROR 405 CreateSendReceive: Fin de intentos " & ZeusAPILastError)
                            myResponse = Nothing

                        Case "500"    ' server error
                            ZeusAPILastError &= "Reason: An internal error occurred on the server." & If(String.IsNullOrWhiteSpace(myResponse.payload), "", " -- Server message: " & myResponse.payload)
                            triesCounter = Attempts
                            Mirelor.myLOG.AppendLine("ERROR 500 CreateSendReceive: Fin de intentos " & ZeusAPILastError)
                            myResponse = Nothing

                        Case Else
                            ' Unlike the listed codes, this replaces the message instead of
                            ' appending to it.
                            ZeusAPILastError = "Reason: Unknown error." & If(String.IsNullOrWhiteSpace(myResponse.payload), "", " -- Server message: " & myResponse.payload)
                            triesCounter = Attempts
                            Mirelor.myLOG.AppendLine("ERROR Unknown CreateSendReceive: Fin de intentos " & ZeusAPILastError)
                            myResponse = Nothing
                    End Select
                End If

            Loop While triesCounter < Attempts

            Mirelor.myLOG.AppendLine("Fin CreateSendReceive")
            ' Holds a response only when the last pass ended with a 200 reply.
            Return myResponse
        End Function

        ''' <summary>
        ''' Accepts the server certificate only when the platform reported no policy errors, so a
        ''' name mismatch, an untrusted chain or a missing certificate fails the handshake.
        ''' </summary>
        Public Function ValidateServerCertificate(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
            Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
        End Function

#Region "Cryptography"

        ''' <summary>
        ''' Converts UTF-8 text to Base64; its partner below reverses the conversion.
        ''' </summary>
        Private Function Base64Encode(plainText As String) As String
            Dim plainTextBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)
            Return System.Convert.ToBase64String(plainTextBytes)
        End Function

        Private Function Base64Decode(base64EncodedData As String) As String
            Dim base64EncodedBytes As Byte() = System.Convert.FromBase64String(base64EncodedData)
            Return System.Text.Encoding.UTF8.GetString(base64EncodedBytes)
        End Function

        ''' <summary>
        ''' Encrypts with AES, using the key decoded from the Base64 Key and a fresh random IV, in
        ''' the default CBC mode with PKCS7 padding. Returns Base64 of the IV followed directly by
        ''' Base64 of the ciphertext. A 16-byte IV encodes to 24 characters, which is the fixed
        ''' prefix DecryptString_Aes cuts off.
        ''' </summary>
        Private Function EncryptString_Aes(plainText As String, Key As String) As String
            If plainText Is Nothing OrElse plainText.Length <= 0 Then
                Throw New ArgumentNullException("plainText")
            End If
            If Key Is Nothing OrElse Key.Length <= 0 Then
                Throw New ArgumentNullException("Key")
            End If

            Dim cipherArray As Byte()
            Dim aesAlg = Aes.Create()

            ' The decoded key must be 16, 24 or 32 bytes long, or setting Key throws; for example,
            ' 44 Base64 characters decode to 32 bytes.
            aesAlg.Key = System.Convert.FromBase64String(Key)
            ' The IV was generated when Aes.Create made the object, so each call encrypts with a
            ' different IV.
            Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

            Using msEncrypt As New MemoryStream()
                Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                    Using swEncrypt As New StreamWriter(csEncrypt)
                        swEncrypt.Write(plainText)
                    End Using
                    ' Read only after the writer's Using block has closed the CryptoStream, which
                    ' writes the final padded block into msEncrypt; reading earlier would miss
                    ' that block.
                    cipherArray = msEncrypt.ToArray()
                End Using
            End Using

            ' The two Base64 strings are simply joined; for example, a 16-byte IV (24 characters)
            ' and a 32-byte ciphertext (44 characters) give 68 characters.
            Return System.Convert.ToBase64String(aesAlg.IV) + System.Convert.ToBase64String(cipherArray)
        End Function

        ''' <summary>
        ''' Reverses EncryptString_Aes with AuthPass as the key, taking the first 24 characters as
        ''' the Base64 IV and the rest as the Base64 ciphertext. Throws for blank input, fewer than
        ''' 25 characters, bad Base64, or a wrong key or padding; ProccessRespond treats any of
        ''' these as a failed reply.
        ''' </summary>
        Private Function DecryptString_Aes(encryptedString As String) As String
            Dim _Key As Byte() = System.Convert.FromBase64String(AuthPass)

            ' Check arguments.
            If encryptedString Is Nothing OrElse encryptedString.Length <= 0 Then
                Throw New ArgumentNullException("cipherText")
            End If

            Dim IVString As String = ""
            Dim CipherString As String = ""
            ' 24 characters of IV plus at least one character of ciphertext makes 25 the minimum
            ' length.
            If encryptedString.Count < 25 Then
                Throw New ArgumentNullException("IV.")
            Else
                IVString = encryptedString.Substring(0, 24)
                CipherString = encryptedString.Substring(24)
            End If

            'Comprobamos CipherString
            If String.IsNullOrWhiteSpace(CipherString) Then
                Throw New ArgumentNullException("Size.")
            End If

            Dim payload As Byte()
            payload = System.Convert.FromBase64String(CipherString)

            If _Key Is Nothing OrElse _Key.Length <= 0 Then
                Throw New ArgumentNullException("Key")
            End If

            ' Declare the string used to hold the decrypted text.
            Dim plaintext As String = Nothing

            Using aesAlg As Aes = Aes.Create()
                aesAlg.Key = _Key
                ' The decoded IV must be 16 bytes long, or this setter throws.
                aesAlg.IV = System.Convert.FromBase64String(IVString)
                Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

                ' Create the streams used for decryption.
                Using msDecrypt As New MemoryStream(payload)
                    Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                        ' StreamReader reads UTF-8 by default, matching the default UTF-8 encoding
                        ' of the StreamWriter used when encrypting.
                        Using srDecrypt As New StreamReader(csDecrypt)

                            ' Read the decrypted bytes from the decrypting stream
                            ' and place them in a string.
                            plaintext = srDecrypt.ReadToEnd()

                        End Using
                    End Using
                End Using

            End Using

            Return plaintext
        End Function
#End Region

    End Class

End Class
