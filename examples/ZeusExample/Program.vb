' The library's example: signs in to a Zeus server and prints each station with its last known
' values.
Module Program
    ''' <summary>
    ''' mono ZeusExample.exe SERVER PORT ACCOUNT PASSWORD KEY
    ''' </summary>
    Function Main(args As String()) As Integer
        ' Exit code 2 marks a wrong argument count and 1 a failed sign-in or station listing; 0 is
        ' returned once every station has been tried.
        If args.Length <> 5 Then
            Console.Error.WriteLine("Usage: mono ZeusExample.exe SERVER PORT ACCOUNT PASSWORD KEY")
            Return 2
        End If
        Dim client As ZeusAPI.Client
        Try
            ' The constructor reports a refused sign-in by throwing ApplicationException, caught
            ' here; False is the flag StandIn passes as its TLS choice, so this connects without
            ' TLS, and a port that UInteger.Parse rejects throws an exception this Catch does not
            ' take.
            client = New ZeusAPI.Client(args(0), UInteger.Parse(args(1)), False, args(2), args(3), args(4))
        Catch ex As ApplicationException
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try

        Dim stations As List(Of String) = client.Stations()
        ' Stations and GetLastKnownValues give Nothing on failure, and the reason is then read
        ' from GetZeusApiLastError.
        If stations Is Nothing Then
            Console.Error.WriteLine(client.GetZeusApiLastError())
            Return 1
        End If
        For Each station As String In stations
            Dim last As ZeusAPI.LastKnownValues = client.GetLastKnownValues(station)
            If last Is Nothing Then
                Console.WriteLine(station & ": " & client.GetZeusApiLastError())
                ' One station that fails is printed with its reason and does not stop the others.
                Continue For
            End If
            Console.WriteLine(station & ": last connection " & last.lastConnectionTime.ToString("yyyy-MM-dd HH:mm:ss") & ", RSSI " & last.RSSI & ", power " & last.PowerSupply)
            For Each value In last.values
                Console.WriteLine("  " & value.Key & " = " & value.Value)
            Next
        Next
        Return 0
    End Function
End Module
