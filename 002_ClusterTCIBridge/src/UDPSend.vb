' Sends text over UDP. A module-wide client, connected once by connect, carries sendTxt messages
' and updates Form1's UDP state. SendPSTRedirect and SendAzimuth each open a short-lived client
' for one datagram to an endpoint read from Form1.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Module UDPSend
    Private bytCommand() As Byte = {}
    ''' <summary>
    ''' One client is created with the module and shared by connect and sendTxt for the module's
    ''' lifetime.
    ''' </summary>
    Private udpClient As New UdpClient
    Private bytesSent As Integer
    Public sendcount As Long

    Public Sub connect(ipaddress, port)
        If Form1.udpoutactivated Then
            Try
                ' Sets the default remote endpoint used by sendTxt. Nothing happens at all when
                ' udpoutactivated is False.
                udpClient.Connect(ipaddress, port)
                Form1.setUDPState(True)
            Catch ex As Exception
                Form1.setUDPState(False)
                Form1.setUDPState(False)
                Form1.myUDPOut.UDPComm = False
            End Try
        End If
    End Sub


    Public Sub sendTxt(txt)
        Try
            bytCommand = Encoding.ASCII.GetBytes(txt)
            ' Send without an endpoint uses the one set by connect. If connect never succeeded,
            ' this throws, and the Catch marks the UDP state False.
            bytesSent = udpClient.Send(bytCommand, bytCommand.Length)
            Form1.setUDPState(True)
            ' On a successful send, UDPComm follows the TCI connection state instead of simply
            ' being set True.
            If Form1.commStateTCI = True Then
                Form1.myUDPOut.UDPComm = True
            Else
                Form1.myUDPOut.UDPComm = False
            End If
            ' Counts only sends that did not throw.
            sendcount += 1
        Catch ex As Exception
            If Form1.debugLog Then
                Logger.WriteDebug("UDPSend: sendTxt - Exception! txt=" & txt, LogLevel.DebugLevel)
                Logger.WriteDebug("UDPSend: sendTxt - Exception! ex=" & ex.Message, LogLevel.DebugLevel)
            End If
            Form1.setUDPState(False)
            Form1.myUDPOut.UDPComm = False
        End Try
    End Sub

    ''' <summary>
    ''' Has no Catch, so a bad IP or send error reaches the caller, here ParseReceivedUDP.
    ''' </summary>
    Public Sub SendPSTRedirect(txt As String)
        Dim udpClient As New UdpClient()
        Try
            Dim ip = Net.IPAddress.Parse(Form1.PassThruUDPIP)
            Dim remoteEP As New IPEndPoint(ip, Form1.PassThruUDPPort)
            Dim buffer As Byte() = Encoding.ASCII.GetBytes(txt)
            udpClient.Send(buffer, buffer.Length, remoteEP)
        Finally
            udpClient.Close()
            udpClient.Dispose()
        End Try
    End Sub

    Public Sub SendAzimuth(azimuth As Integer)
        Dim udpClient As New UdpClient()

        Try
            Dim ip = Net.IPAddress.Parse(Form1.PSTIP)
            Dim remoteEP As New IPEndPoint(ip, CInt(Form1.PSTPort))

            ' Create the XML message
            Dim message As String = $"<PST><AZIMUTH>{azimuth:000}</AZIMUTH><TRACK>1</TRACK></PST>"

            Dim buffer As Byte() = Encoding.ASCII.GetBytes(message)
            udpClient.Send(buffer, buffer.Length, remoteEP)
        Finally
            udpClient.Close()
            udpClient.Dispose()
        End Try
    End Sub
End Module
