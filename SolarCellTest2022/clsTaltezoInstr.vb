Imports System.Windows
Imports System.Windows.Threading
Imports MvvmHelpers

Public Class clsTaltezoInstr
    Inherits BaseViewModel

    Public serPort As New IO.Ports.SerialPort
    Dim serPortname As String
    Public flConnected As Boolean = False
    Public retMsg As Byte()
    Public msgBytes(5) As Byte
    Public flBusy As Boolean = False
    Public Inbuffer(9) As Byte
    Public commandByte As Byte
    Public flMoveFinished As Boolean = True
    Dim sw As New Stopwatch()
    ' The timer runs on the application's dispatcher, so it also ticks for an instrument made on a
    ' worker thread, as the startup search does.
    Dim timeoutTimer As New DispatcherTimer(DispatcherPriority.Normal, Application.Current.Dispatcher) With {.Interval = New TimeSpan(0, 0, 0, 0, 50)}
    Public feMsgReceived As Boolean = True
    Public flWorking As Boolean = True
    Public pIndex As Integer
    Public IDN As Long


    ''' <summary>
    ''' Opens the port at 9600 baud, 8 data bits, no parity, one stop bit. Any failure returns False
    ''' and the exception is discarded. A port opened before is closed first, so it raises no more
    ''' events and its name can be opened again.
    ''' </summary>
    Public Function connectTo(portName As String) As Boolean

        Try
            serPort.Close()
            serPort = New IO.Ports.SerialPort
            With serPort
                .Close()
                .BaudRate = 9600
                .DataBits = 8
                .Parity = IO.Ports.Parity.None
                .StopBits = IO.Ports.StopBits.One
                .ReadTimeout = 1000
                .WriteTimeout = 200
                .PortName = portName
                serPortname = portName
                .Open()
            End With

            AddHandler serPort.DataReceived, AddressOf receiveMsg
            AddHandler timeoutTimer.Tick, AddressOf timeoutTimer_tick
            flConnected = True
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A frame is six bytes. msg must hold at least six and is changed in place, with byte 4
    ''' becoming the checksum.
    ''' </summary>
    Public Sub sendMsg(msg As Byte())
        Try
            ' The checksum is the low byte of 65536 minus the byte sum, and that sum counts byte 4
            ' as passed. For GetIDN, 0x66+0x10+0x34 = 170 and 65536-170 = 0xFF56, so byte 4 =
            ' 0x56.
            Dim cksum = 0
            For i = 0 To msg.Count - 1
                cksum = cksum + msg(i)
            Next
            cksum = 2 ^ 16 - cksum
            Dim tempBuf As Byte() = BitConverter.GetBytes(cksum)
            msg(4) = tempBuf(0)
            commandByte = msg(1)
            If serPort.IsOpen = False Then serPort.Open()
            serPort.Write(msg, 0, 6)
            sw.Restart()
            timeoutTimer.Start()
            flBusy = True 'there is no point sending another message until this one has been processed
            System.Threading.Thread.Sleep(5)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    Sub receiveMsg()

        Dim buffer(9) As Byte
        Dim count As Integer = 0
        count = serPort.Read(buffer, 0, 10)

        ' Inbuffer keeps the last ten bytes received. Example: 4 new bytes move old bytes 4-9 down
        ' to 0-5 and land in 6-9.
        For i = 0 To 9 - count 'shift down the cycled buffer by the number of bytes in the incoming message
            Inbuffer(i) = Inbuffer(i + count)
        Next
        For i = 0 To count - 1
            Inbuffer(10 - count + i) = buffer(i)
        Next

        If Hex(Inbuffer(0)) = "66" And Hex(Inbuffer(9)) = "34" Then
            ' This is the same array, not a copy, so later bytes overwrite retMsg.
            retMsg = Inbuffer

            If Inbuffer(1) = 1 Then
                sw.Stop()
                flBusy = False 'the move is complete, it doesn't matter whether it succeeded for failed, we can send the next command

                timeoutTimer.Stop()

                If commandByte = &H10 Then 'the validation byte of a GetIDN message is "10"
                    ' Each byte becomes decimal text, zero-padded below 10, and the joined text
                    ' converts to Long: bytes 1,0,0,9 give 1000009. Bytes above 99 add three
                    ' digits, so four bytes of 255 give 255255255255.
                    IDN = singleByteTostring(Inbuffer(3)) & singleByteTostring(Inbuffer(4)) & singleByteTostring(Inbuffer(5)) & singleByteTostring(Inbuffer(6))
                End If

            Else
                'message refused
            End If


        End If
    End Sub

    Private Sub timeoutTimer_tick()
        ' Runs every 50 ms. With no accepted reply after ReadTimeout (1000 ms), the busy flag
        ' clears so the next command can be sent.
        If sw.ElapsedMilliseconds > serPort.ReadTimeout Then
            sw.Stop()
            Debug.Print("timeout on command " & Hex(commandByte))
            flBusy = False
            timeoutTimer.Stop()
        End If

    End Sub

    Public Function ByteArrayToString(ba As Byte()) As String
        If ba IsNot Nothing Then
            Dim hex As New System.Text.StringBuilder(ba.Length * 2)
            For Each b As Byte In ba
                hex.AppendFormat("{0:x2} ", b)
            Next
            Return hex.ToString()
        Else
            Return ""
        End If

    End Function

    Public Sub GetIDN()

        ' A port that does not answer keeps 0, not the number of a port probed before.
        IDN = 0
        msgBytes = {&H66, &H10, 0, 0, 0, &H34}
        sendMsg(msgBytes)

    End Sub

    Public Function singleByteTostring(b As Byte) As String
        If b < 10 Then
            Return "0" & b
        Else
            Return b
        End If
    End Function

End Class
