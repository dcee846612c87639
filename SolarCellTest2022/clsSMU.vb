' Drives a multi-unit source-measure instrument over the inherited serial link. Each request is a
' six-byte frame passed to sendMsg; the code then spins on flBusy or IsBusy and reads the reply
' from retMsg. ActivateUnit addresses a unit before other commands. setupForMeasurement sets that
' unit's voltage and current gains, and GetCalibrationValues fills the channel's calibration. The
' voltage methods use those figures and mainVM.selectedChannel's range indices to convert between
' physical values and 12- or 16-bit words. Unit 8 takes the temperature, screen, channel-mask,
' colour and result commands, and demo mode skips the hardware.
Imports System.Windows

Public Class clsSMU
    Inherits clsTaltezoInstr

    ''' <summary>
    ''' Each entry halves the span of the one before it, matching the gain 2^index that setVPGA and
    ''' the readback conversion apply for the same range index.
    ''' </summary>
    Public voltRanges_str As String() = {"-4 to 4 V", "-2 to 2 V", "-1 to 1 V", "-0.5 to 0.5 V"}
    ''' <summary>
    ''' Labels for current range indices 0 to 3; the range index becomes gain 2^index in setCPGA and
    ''' in the current conversion.
    ''' </summary>
    Public currentRanges_str As String() = {"-1 to 40 mA", "-1 to 20 mA", "-1 to 10 mA", "-1 to 5 mA"}
    Public activeLoadList As New List(Of Integer)
    ''' <summary>
    ''' These four arrays hold eight entries each (indices 0 to 7), one per unit index.
    ''' </summary>
    Public PCE(7) As Double
    Public Isc(7) As Double
    Public Voc(7) As Double
    Public FF(7) As Double

    Public channelIndices As New List(Of Integer)

    Private _is8CHsmu As Boolean
    Public Property is8CHsmu As Boolean
        Get
            Return _is8CHsmu
        End Get
        Set(value As Boolean)
            _is8CHsmu = value
        End Set
    End Property

    Private _canMeasureTempHum As Boolean = False
    Public Property canMeasureTempHum As Boolean
        Get
            Return _canMeasureTempHum
        End Get
        Set(value As Boolean)
            _canMeasureTempHum = value
            ' The flag is mirrored into mainVM on every assignment, so the view model follows this
            ' property without a separate update.
            mainVM.canMeasureTempHum = value
        End Set
    End Property

    Private _tempChannel As Integer = 1
    Public Property tempChannel As Integer
        Get
            Return _tempChannel
        End Get
        Set(value As Integer)
            _tempChannel = value
        End Set
    End Property
    Private _humChannel As Integer = 2
    Public Property humChannel As Integer
        Get
            Return _humChannel
        End Get
        Set(value As Integer)
            _humChannel = value
        End Set
    End Property

    Private _info As New clsInstrumentInfo
    Public Property info As clsInstrumentInfo
        Get
            Return _info
        End Get
        Set(value As clsInstrumentInfo)
            ' Assigned through SetProperty rather than directly, unlike the plain setters above.
            SetProperty(_info, value)
        End Set
    End Property
    Private _UIDN As Integer
    Public Property UIDN As Integer
        Get
            Return _UIDN
        End Get
        Set(value As Integer)
            _UIDN = value
        End Set
    End Property
    Public Sub getUIDN()
        Dim msg() As Byte = {102, 47, 0, 0, 0, 52}
        sendMsg(msg)
        ' Spins until flBusy drops; nothing in this loop bounds the wait, so a reply that never
        ' arrives blocks the caller.
        Do While flBusy
        Loop
        ' The two reply bytes are turned to text, placed side by side and parsed by CInt, so the
        ' number is built textually rather than as a high and a low byte.
        UIDN = CInt(singleByteTostring(Inbuffer(5)) & singleByteTostring(Inbuffer(6)))
    End Sub
    Public Function getVoltageCurrent(v As Double) As Point
        setVoltage(v)
        If isDemo Then
            ' Synthetic curve for demo mode: about 20 units of current with small noise, bending
            ' down quadratically above 0.3 V; at v = 0.8, 60 * 0.5^2 = 15, leaving roughly 5.
            Dim cur As Double = 20 + Rnd() * 0.2
            If v >= 0.3 Then cur -= 60 * (v - 0.3) ^ 2
            Return New Point(v, cur)
        End If
        ' setVoltage has already moved the output, so the readback reflects the requested point.
        Return getVoltageCurrent()
    End Function
    Public Function getVoltageCurrent() As Point
        'For USB
        Try
            ' In demo mode nothing is assigned, so the implicit return value is the default Point
            ' (0, 0).
            If isDemo Then
            Else
                Dim msg() As Byte = {102, 44, 0, 0, 0, 52}
                sendMsg(msg)
                Do While flBusy
                Loop
                If retMsg.Count > 0 Then

                    ' Range index 0 to 3 gives gain 1, 2, 4 or 8, matching the gain byte setVPGA
                    ' sends.
                    Dim vgain As Integer = Math.Pow(2, mainVM.selectedChannel.voltRangeIndex)
                    Dim cgain As Integer = Math.Pow(2, mainVM.selectedChannel.currentRangeIndex)

                    Dim bytes() As Byte = {retMsg(3), retMsg(4), retMsg(5), retMsg(6)}
                    ' retMsg(3) is the high byte and retMsg(4) the low byte; they are swapped into
                    ' a little-endian Int32 to yield an unsigned 16-bit word.
                    Dim byts() As Byte = {bytes(1), bytes(0), 0, 0}
                    Dim i As Integer = BitConverter.ToInt32(byts, 0)
                    Dim V As Single
                    ' Two's-complement decode of the 16-bit word at 62.5 µV per count; both
                    ' branches use the same scale. For example, i = 16000 at gain 1 gives 1.0, and
                    ' i = 65535 gives -0.0000625.
                    If i < 2 ^ 15 Then
                        V = 0.0000625 * i / vgain
                    Else
                        V = -(2 ^ 16 - i) * 62.5 / 1000 ^ 2 / vgain
                    End If
                    ' The raw value is corrected with the slope and intercept that
                    ' GetCalibrationValues stored for the current voltage range index.
                    getVoltageCurrent.X = V * mainVM.selectedChannel.Vslope(mainVM.selectedChannel.voltRangeIndex) + mainVM.selectedChannel.Vinter(mainVM.selectedChannel.voltRangeIndex)

                    Dim byte2() As Byte = {bytes(3), bytes(2), 0, 0}
                    Dim j As Integer = BitConverter.ToInt32(byte2, 0)
                    Dim C As Single
                    If j < 2 ^ 15 Then
                        C = 0.0000625 * j / cgain
                    Else
                        C = -(2 ^ 16 - j) * 62.5 / 1000 ^ 2 / cgain
                    End If
                    ' Current uses the second word, retMsg(5) high and retMsg(6) low, with the
                    ' same decode and the calibration for the current range index.
                    getVoltageCurrent.Y = C * mainVM.selectedChannel.Cslope(mainVM.selectedChannel.currentRangeIndex) + mainVM.selectedChannel.Cinter(mainVM.selectedChannel.currentRangeIndex)
                    Return getVoltageCurrent
                Else
                    Return New Point(0, 0)
                End If
            End If
        Catch ex As Exception
            ' After an exception the message is shown, and the function returns whatever X and Y
            ' had already been assigned.
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Function
    Public Function getVoltageCurrentLampPow(ch As clsChannelVM) As Point
        'For USB
        Try
            If isDemo Then
            Else
                Dim msg() As Byte = {102, 44, 0, 0, 0, 52}
                sendMsg(msg)
                Do While flBusy
                Loop
                If retMsg.Count > 0 Then

                    ' Gains are fixed at 1, and calibration index 0 of the given channel is used,
                    ' instead of the selected channel's range indices.
                    Dim vgain As Integer = 1
                    Dim cgain As Integer = 1

                    Dim bytes() As Byte = {retMsg(3), retMsg(4), retMsg(5), retMsg(6)}
                    Dim byts() As Byte = {bytes(1), bytes(0), 0, 0}
                    Dim i As Integer = BitConverter.ToInt32(byts, 0)
                    Dim V As Single
                    If i < 2 ^ 15 Then
                        V = 0.0000625 * i / vgain
                    Else
                        V = -(2 ^ 16 - i) * 62.5 / 1000 ^ 2 / vgain
                    End If
                    getVoltageCurrentLampPow.X = V * ch.Vslope(0) + ch.Vinter(0)

                    Dim byte2() As Byte = {bytes(3), bytes(2), 0, 0}
                    Dim j As Integer = BitConverter.ToInt32(byte2, 0)
                    Dim C As Single
                    If j < 2 ^ 15 Then
                        C = 0.0000625 * j / cgain
                    Else
                        C = -(2 ^ 16 - j) * 62.5 / 1000 ^ 2 / cgain
                    End If
                    getVoltageCurrentLampPow.Y = C * ch.Cslope(0) + ch.Cinter(0)
                    Return getVoltageCurrentLampPow
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try
        ' Reached in demo mode, on an empty reply and after an exception.
        Return New Point(0, 0)
    End Function
    Public Function getVoltageCurrentMPP() As Point
        'For USB
        If isDemo Then
        Else

            ' Uses the same decode as getVoltageCurrent with a different request, and has no
            ' exception handler, so a short reply throws to the caller.
            Dim msg() As Byte = {102, 51, 0, 0, 0, 52}
            sendMsg(msg)
            Do While flBusy
            Loop
            If retMsg.Count > 0 Then

                Dim vgain As Integer = Math.Pow(2, mainVM.selectedChannel.voltRangeIndex)
                Dim cgain As Integer = Math.Pow(2, mainVM.selectedChannel.currentRangeIndex)

                Dim bytes() As Byte = {retMsg(3), retMsg(4), retMsg(5), retMsg(6)}
                Dim byts() As Byte = {bytes(1), bytes(0), 0, 0}
                Dim i As Integer = BitConverter.ToInt32(byts, 0)
                Dim V As Single
                If i < 2 ^ 15 Then
                    V = 0.0000625 * i / vgain
                Else
                    V = -(2 ^ 16 - i) * 62.5 / 1000 ^ 2 / vgain
                End If
                getVoltageCurrentMPP.X = V * mainVM.selectedChannel.Vslope(mainVM.selectedChannel.voltRangeIndex) + mainVM.selectedChannel.Vinter(mainVM.selectedChannel.voltRangeIndex)

                Dim byte2() As Byte = {bytes(3), bytes(2), 0, 0}
                Dim j As Integer = BitConverter.ToInt32(byte2, 0)
                Dim C As Single
                If j < 2 ^ 15 Then
                    C = 0.0000625 * j / cgain
                Else
                    C = -(2 ^ 16 - j) * 62.5 / 1000 ^ 2 / cgain
                End If
                getVoltageCurrentMPP.Y = C * mainVM.selectedChannel.Cslope(mainVM.selectedChannel.currentRangeIndex) + mainVM.selectedChannel.Cinter(mainVM.selectedChannel.currentRangeIndex)
                Return getVoltageCurrentMPP
            Else
                Return New Point(0, 0)
            End If
        End If
    End Function

    Public Function getTempHum_8CH() As Point
        Try

            ' Read timeout is set before ActivateUnit because ActivateUnit sleeps for exactly
            ' ReadTimeout milliseconds, here 200.
            serPort.ReadTimeout = 200
            If ActivateUnit(8) Then
                Do While flBusy
                Loop
                Dim msg() As Byte = {102, 42, 0, 0, 0, 52}
                sendMsg(msg)
                Do While flBusy
                Loop

                Dim bytes() As Byte = {retMsg(3), retMsg(4), retMsg(5), retMsg(6)}
                Dim byts() As Byte = {bytes(1), bytes(0), 0, 0}
                Dim i As Integer = BitConverter.ToInt32(byts, 0)
                ' Scales the first 16-bit word to temperature: i = 32768 gives 32768 * 175 / 65535
                ' - 45 ≈ 42.5.
                Dim temp As Double = (i * 175) / 65535 - 45
                byts = {bytes(3), bytes(2), 0, 0}
                Dim j As Integer = BitConverter.ToInt32(byts, 0)
                ' The second word scales to 0 to 100; j = 32768 gives about 50.0. The result Point
                ' carries temperature in X and humidity in Y.
                Dim hum As Double = (j * 100) / 65535

                serPort.ReadTimeout = 200
                ' Switches back to unit 0 on both branches, so later commands are not left
                ' addressed to unit 8.
                ActivateUnit(0)
                Return New Point(temp, hum)
            Else
                serPort.ReadTimeout = 200
                ActivateUnit(0)
                Return New Point(0, 0)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try
        Return New Point(0, 0)
    End Function
    Public Sub setToMPPtracking()
        'For USB
        If isDemo Then
        Else
            ' Sends the same mode argument that setMode uses for SMUmode.MPPT.
            Dim msg() As Byte = {102, 45, 0, 31, 0, 52}
            sendMsg(msg)
            Do While flBusy
            Loop
        End If
    End Sub
    Public Sub setToVFIX()
        'For USB
        If isDemo Then
        Else
            ' Sends the same mode argument that setMode uses for SMUmode.VFIX.
            Dim msg() As Byte = {102, 45, 0, 16, 0, 52}
            sendMsg(msg)
            Do While flBusy
            Loop
        End If

    End Sub

    Public Sub setupForMeasurement(ch As clsChannelVM)
        If isDemo Then
        Else
            ' Activates the unit of mainVM.selectedChannel, not of ch; the gains come from ch, so
            ' the two should refer to the same channel.
            ActivateUnit(mainVM.selectedChannel.ActiveUnitIndex)
            setVPGA(ch.voltRangeIndex)
            setCPGA(ch.currentRangeIndex)
        End If
    End Sub

    Public Sub setMPPT_Vmin(V As Double)
        If isDemo Then
        Else
            If V > mainVM.selectedChannel.Vmax Then V = mainVM.selectedChannel.Vmax
            If V < mainVM.selectedChannel.Vmin Then V = mainVM.selectedChannel.Vmin
            ' Same 12-bit scaling as setVoltage: the limit is clamped to the channel's Vmin..Vmax
            ' and mapped onto 0..4095.
            Dim L As Integer = Int((2 ^ 12 - 1) * (V - mainVM.selectedChannel.Vmin) / (mainVM.selectedChannel.Vmax - mainVM.selectedChannel.Vmin))
            Dim bytes() As Byte = BitConverter.GetBytes(L)
            ' The 12-bit level goes out high byte first in the third and fourth frame bytes.
            Dim msg() As Byte = {102, 48, bytes(1), bytes(0), 0, 52}
            sendMsg(msg)
            ' Waits 50 ms before polling flBusy; the other setters here poll flBusy immediately.
            System.Threading.Thread.Sleep(50)
            Do While flBusy
            Loop
        End If

    End Sub
    Public Sub setMPPT_Vmax(V As Double)
        If isDemo Then
        Else
            If V > mainVM.selectedChannel.Vmax Then V = mainVM.selectedChannel.Vmax
            If V < mainVM.selectedChannel.Vmin Then V = mainVM.selectedChannel.Vmin
            ' Same scaling as setMPPT_Vmin, sent with a different command.
            Dim L As Integer = Int((2 ^ 12 - 1) * (V - mainVM.selectedChannel.Vmin) / (mainVM.selectedChannel.Vmax - mainVM.selectedChannel.Vmin))
            Dim bytes() As Byte = BitConverter.GetBytes(L)
            Dim msg() As Byte = {102, 49, bytes(1), bytes(0), 0, 52}
            sendMsg(msg)
            System.Threading.Thread.Sleep(50)
            Do While flBusy
            Loop
        End If

    End Sub

    Public Sub GetCalibrationValues(ch As clsChannelVM)
        Try
            Debug.Print("--------------- UNIT: " & ch.ActiveUnitIndex)
            Dim msg() As Byte = {102, 62, 0, 0, 0, 52}
            sendMsg(msg)
            Do While flBusy
            Loop
            ' Q formats, one byte per quantity or per range, are read first because every later
            ' conversion in this method needs them.
            ch.qVmin = retMsg(3)
            ch.qVmax = retMsg(4)
            ch.qCmin = retMsg(5)
            ch.qCmax = retMsg(6)

            msg = {102, 52, 0, 0, 0, 52}
            sendMsg(msg)
            Do While flBusy
            Loop
            ' The bytes are reversed into a little-endian buffer, so retMsg(3) is the most
            ' significant byte of the 32-bit fixed-point word.
            Dim byts() As Byte = {retMsg(6), retMsg(5), retMsg(4), retMsg(3)}
            Dim vmn As Integer = BitConverter.ToInt32(byts, 0)
            ch.Vmin = calcDoubleFromQint(vmn, ch.qVmin)

            msg = {102, 53, 0, 0, 0, 52}
            sendMsg(msg)
            Do While flBusy
            Loop
            byts = {retMsg(6), retMsg(5), retMsg(4), retMsg(3)}
            Dim vmx As Integer = BitConverter.ToInt32(byts, 0)
            ch.Vmax = calcDoubleFromQint(vmx, ch.qVmax)

            msg = {102, 63, 0, 0, 0, 52}
            sendMsg(msg)
            Do While flBusy
            Loop
            ch.qVslope(0) = retMsg(3)
            ch.qVslope(1) = retMsg(4)
            ch.qVslope(2) = retMsg(5)
            ch.qVslope(3) = retMsg(6)

            msg = {102, 65, 0, 0, 0, 52}
            sendMsg(msg)
            Do While flBusy
            Loop
            ch.qVinter(0) = retMsg(3)
            ch.qVinter(1) = retMsg(4)
            ch.qVinter(2) = retMsg(5)
            ch.qVinter(3) = retMsg(6)

            msg = {102, 64, 0, 0, 0, 52}
            sendMsg(msg)
            Do While flBusy
            Loop
            ch.qCslope(0) = retMsg(3)
            ch.qCslope(1) = retMsg(4)
            ch.qCslope(2) = retMsg(5)
            ch.qCslope(3) = retMsg(6)

            msg = {102, 66, 0, 0, 0, 52}
            sendMsg(msg)
            Do While flBusy
            Loop
            ch.qCinter(0) = retMsg(3)
            ch.qCinter(1) = retMsg(4)
            ch.qCinter(2) = retMsg(5)
            ch.qCinter(3) = retMsg(6)

            ' For each gain 2^i, the VPGA is selected before its slope and intercept are read, and
            ' the CPGA before its pair. Each reply is stored under index i, so the order of
            ' selection and reading must be kept.
            For i As Integer = 0 To 3

                msg = {102, 67, 0, 2 ^ i, 0, 52}
                sendMsg(msg)
                Do While flBusy
                Loop

                msg = {102, 56, 0, 0, 0, 52}
                sendMsg(msg)
                Do While flBusy
                Loop
                byts = {retMsg(6), retMsg(5), retMsg(4), retMsg(3)}
                Dim vsl As Integer = BitConverter.ToInt32(byts, 0)
                ch.Vslope(i) = calcDoubleFromQint(vsl, ch.qVslope(i))

                msg = {102, 57, 0, 0, 0, 52}
                sendMsg(msg)
                Do While flBusy
                Loop
                byts = {retMsg(6), retMsg(5), retMsg(4), retMsg(3)}
                Dim vin As Integer = BitConverter.ToInt32(byts, 0)
                ch.Vinter(i) = calcDoubleFromQint(vin, ch.qVinter(i))
                Debug.Print("VPGA " & i & vbTab & ch.Vslope(i) & vbTab & ch.Vinter(i))

                msg = {102, 68, 0, 2 ^ i, 0, 52}
                sendMsg(msg)
                Do While flBusy
                Loop

                msg = {102, 58, 0, 0, 0, 52}
                sendMsg(msg)
                Do While flBusy
                Loop
                byts = {retMsg(6), retMsg(5), retMsg(4), retMsg(3)}
                Dim csl As Integer = BitConverter.ToInt32(byts, 0)
                ch.Cslope(i) = calcDoubleFromQint(csl, ch.qCslope(i))

                msg = {102, 59, 0, 0, 0, 52}
                sendMsg(msg)
                Do While flBusy
                Loop
                byts = {retMsg(6), retMsg(5), retMsg(4), retMsg(3)}
                Dim cin As Integer = BitConverter.ToInt32(byts, 0)
                ch.Cinter(i) = calcDoubleFromQint(cin, ch.qCinter(i))
            Next

            ' Both gains are left at index 0 (gain 1) after the loop, whatever the channel's range
            ' indices were before.
            msgBytes = {102, 67, 0, 1, 0, 52}
            sendMsg(msgBytes)
            Do While flBusy
            Loop
            msgBytes = {102, 68, 0, 1, 0, 52}
            sendMsg(msgBytes)
            Do While flBusy
            Loop

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    Public Function ActivateUnit(index As Integer) As Boolean
        Dim ok As Boolean = False
        ' The unit index goes out as a 16-bit big-endian argument.
        Dim bts() As Byte = BitConverter.GetBytes(index)
        Dim msg() As Byte = {102, 41, bts(1), bts(0), 0, 52}
        sendMsg(msg)
        ' Sleeps a fixed ReadTimeout instead of spinning, then gives up if the link is still busy.
        System.Threading.Thread.Sleep(serPort.ReadTimeout)
        If flBusy Then Return False
        If retMsg.Count > 0 Then
            Dim ebyte() As Byte = {retMsg(4), retMsg(3), 0, 0}
            Dim ind As Integer = BitConverter.ToInt32(ebyte, 0)
            ' Succeeds only when the reply echoes the requested index in retMsg(3) (high) and
            ' retMsg(4) (low); an empty or mismatched reply returns False.
            If ind = index Then ok = True
        End If
        Return ok
    End Function
    Public Sub setVPGA(index As Integer)
        'index 0 means gain 1, index = 1 gain 2, etc.
        Try
            ' The gain itself (1, 2, 4 or 8) is sent, not the index; index 8 or more would not fit
            ' in a byte.
            Dim msg() As Byte = {102, 67, 0, 2 ^ index, 0, 52}
            sendMsg(msg)
            Do While flBusy
            Loop
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub
    Public Sub setCPGA(index As Integer)
        'index 0 means gain 1, index = 1 gain 2, etc.
        Try
            Dim msg() As Byte = {102, 68, 0, 2 ^ index, 0, 52}
            sendMsg(msg)
            Do While flBusy
            Loop
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub
    Public Function getCPGA()
        Dim msg() As Byte = {102, 61, 0, 0, 0, 52}
        sendMsg(msg)
        Do While flBusy
        Loop
        ' Returns the raw 16-bit word from retMsg(3) (high) and retMsg(4) (low), as an untyped
        ' Object.
        Dim bytes() As Byte = {retMsg(3), retMsg(4), retMsg(5), retMsg(6)}
        Dim byts() As Byte = {bytes(1), bytes(0), 0, 0}
        Dim i As Integer = BitConverter.ToInt32(byts, 0)
        Return i
    End Function
    Public Function getVPGA()
        Dim msg() As Byte = {102, 60, 0, 0, 0, 52}
        sendMsg(msg)
        Do While flBusy
        Loop
        Dim bytes() As Byte = {retMsg(3), retMsg(4), retMsg(5), retMsg(6)}
        Dim byts() As Byte = {bytes(1), bytes(0), 0, 0}
        Dim i As Integer = BitConverter.ToInt32(byts, 0)
        Return i
    End Function
    Public Sub setMode(m As SMUmode)
        Dim ind As Byte
        ' Any other mode value leaves ind at 0, and unlike setToVFIX this method sends even in
        ' demo mode.
        If m = SMUmode.VFIX Then
            ind = 16
        ElseIf m = SMUmode.MPPT Then
            ind = 31
        End If
        Dim msg() As Byte = {102, 45, 0, ind, 0, 52}
        sendMsg(msg)
        Do While flBusy
        Loop
    End Sub
    Public Sub setVoltage(V As Double)
        Try
            If isDemo Then
            Else
                If V > mainVM.selectedChannel.Vmax Then V = mainVM.selectedChannel.Vmax
                If V < mainVM.selectedChannel.Vmin Then V = mainVM.selectedChannel.Vmin
                ' The clamped voltage is mapped linearly onto a 12-bit DAC level: with Vmin = -1
                ' and Vmax = 1, V = 0 gives Int(4095 * 0.5) = 2047, sent as bytes 7 and 255.
                Dim L As Integer = Int((2 ^ 12 - 1) * (V - mainVM.selectedChannel.Vmin) / (mainVM.selectedChannel.Vmax - mainVM.selectedChannel.Vmin))
                Dim bytes() As Byte = BitConverter.GetBytes(L)
                Dim msg() As Byte = {102, 43, bytes(1), bytes(0), 0, 52}
                sendMsg(msg)
                System.Threading.Thread.Sleep(50)
                Do While flBusy
                Loop
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub
    Private Function calcDoubleFromQint(qInt As Integer, q As Integer) As Double
        If qInt <= 2 ^ 31 - 1 Then
            ' Fixed-point conversion with q fractional bits: qInt = 196608 and q = 16 give 3.0.
            Return qInt * 2 ^ -q
        Else
            Return -(2 ^ 32 - qInt) * 2 ^ -q
        End If
    End Function
    Public Sub selectMUXchannel(channelIndex As Integer)
        Dim bytes() As Byte = BitConverter.GetBytes(channelIndex)
        ' Channel index is sent as a 16-bit big-endian argument; a 100 ms pause precedes the busy
        ' wait.
        sendMsg({102, 11, bytes(1), bytes(0), 0, 52})
        System.Threading.Thread.Sleep(100)
        Do While flBusy
        Loop
    End Sub


    Public Sub setToRemote()
        ' Neither this nor setToLocal waits for the link afterwards, and both overwrite the shared
        ' msgBytes field.
        msgBytes = {102, 10, 0, 255, 0, 52}
        sendMsg(msgBytes)
    End Sub
    Public Sub setToLocal()
        msgBytes = {102, 10, 0, 0, 0, 52}
        sendMsg(msgBytes)
    End Sub

    Public Sub setDateAndTimeForScreen()
        'transmit date and time to screen
        System.Threading.Thread.Sleep(100)
        ActivateUnit(8)
        Do While IsBusy
        Loop
        System.Threading.Thread.Sleep(100)

        ' Packs the date into one word: day in bits 0 to 4, month in bits 5 to 8, and years since
        ' 2000 from bit 9 up.
        Dim dateValue As Integer = Now.Day + 2 ^ 5 * Now.Month + 2 ^ 9 * (Now.Year - 2000)
        Dim bytes() As Byte = BitConverter.GetBytes(dateValue)
        msgBytes = {102, 70, bytes(1), bytes(0), 0, 52}
        sendMsg(msgBytes)
        System.Threading.Thread.Sleep(200)
        Do While IsBusy
        Loop
        System.Threading.Thread.Sleep(100)

        bytes = BitConverter.GetBytes(Now.Hour)
        Dim bytes2() As Byte = BitConverter.GetBytes(Now.Minute)
        ' Hour and minute each go out as their low byte, in the two argument positions.
        msgBytes = {102, 71, bytes(0), bytes2(0), 0, 52}
        sendMsg(msgBytes)
        Do While IsBusy
        Loop
        System.Threading.Thread.Sleep(200)
    End Sub
    Public Sub setActiveChannels()
        ActivateUnit(8)
        Do While IsBusy
        Loop
        System.Threading.Thread.Sleep(100)
        Dim actChannel As Byte
        For i As Integer = 0 To 7
            ' Sets bits 0 through 7, so the mask sent is always 255.
            actChannel += 2 ^ i
        Next
        msgBytes = {102, 72, 0, actChannel, 0, 52}
        sendMsg(msgBytes)
        Do While IsBusy
        Loop
        System.Threading.Thread.Sleep(100)
        ActivateUnit(0)
        Do While IsBusy
        Loop
        System.Threading.Thread.Sleep(100)
    End Sub

    Public Sub setIVlist(ch As clsChannelVM)
        ' Only an 8-channel unit gets results, and only the channel's last IV record is
        ' sent.
        If SMU(ch.SMUindex).info.IDN = instrumentIDNs.SMU8C And ch.ivData.Count > 0 Then

            Dim dat As clsIVdata = ch.ivData(ch.ivData.Count - 1)

            ActivateUnit(8)
            Do While IsBusy
            Loop
            System.Threading.Thread.Sleep(100)
            Try
                ' Command bytes come in blocks of eight, one per unit index 0 to 7: 80 for Voc, 88
                ' for Isc, 96 for FF and 104 for PCE.
                Dim index() As Byte = BitConverter.GetBytes(80 + ch.ActiveUnitIndex)
                ' Voc goes out in units of 2^-13: 0.6 gives Fix(4915.2) = 4915. A negative value
                ' or one of 8 or more makes CUShort throw, and only this upload is skipped.
                Dim value As UInt16 = CUShort(Fix(dat.Voc * 2 ^ 13))
                Dim bytes() As Byte = BitConverter.GetBytes(value)
                msgBytes = {102, index(0), bytes(1), bytes(0), 0, 52}
                sendMsg(msgBytes)
                Do While IsBusy
                Loop
                System.Threading.Thread.Sleep(100)
            Catch
            End Try
            Try
                Dim index() As Byte = BitConverter.GetBytes(88 + ch.ActiveUnitIndex)
                ' The magnitude of Isc is sent in units of 2^-10, so 20 becomes 20480; the sign is
                ' dropped.
                Dim value As UInt16 = CUShort(Fix(Math.Abs(dat.Isc * 2 ^ 10)))
                Dim bytes() As Byte = BitConverter.GetBytes(value)
                msgBytes = {102, index(0), bytes(1), bytes(0), 0, 52}
                sendMsg(msgBytes)
                Do While IsBusy
                Loop
                System.Threading.Thread.Sleep(100)
            Catch
            End Try
            Try
                Dim index() As Byte = BitConverter.GetBytes(96 + ch.ActiveUnitIndex)
                ' FF is taken as a percentage of 2^16: 75 gives 49152. Exactly 100 would overflow
                ' UInt16 and skip this value.
                Dim value As UInt16 = CUShort(Fix(dat.FF / 100 * 2 ^ 16))
                Dim bytes() As Byte = BitConverter.GetBytes(value)
                msgBytes = {102, index(0), bytes(1), bytes(0), 0, 52}
                sendMsg(msgBytes)
                Do While IsBusy
                Loop
                System.Threading.Thread.Sleep(100)
            Catch
            End Try
            Try
                Dim index() As Byte = BitConverter.GetBytes(104 + ch.ActiveUnitIndex)
                ' PCE uses the same percentage scaling as FF, and 100 or more is skipped by the
                ' empty Catch.
                Dim value As UInt16 = CUShort(Fix(dat.PCE / 100 * 2 ^ 16))
                Dim bytes() As Byte = BitConverter.GetBytes(value)
                msgBytes = {102, index(0), bytes(1), bytes(0), 0, 52}
                sendMsg(msgBytes)
                Do While IsBusy
                Loop
                System.Threading.Thread.Sleep(100)
            Catch
            End Try
            ' Switches back to unit 0 after all four uploads, even if some were skipped.
            ActivateUnit(0)
        End If
    End Sub

    Public Sub setSMUcolor(i As Integer)
        System.Threading.Thread.Sleep(100)
        ActivateUnit(8)
        Do While IsBusy
        Loop
        System.Threading.Thread.Sleep(100)
        ' The colour value is sent as the single low argument byte, and unit 8 is activated again
        ' afterwards rather than switching back to unit 0.
        msgBytes = {102, 21, 0, i, 0, 52}
        sendMsg(msgBytes)
        System.Threading.Thread.Sleep(100)
        ActivateUnit(8)
        Do While IsBusy
        Loop
    End Sub
    Public Function getSMUcolor() As Integer
        'send command
        msgBytes = {102, 135, 0, 0, 0, 52}
        sendMsg(msgBytes)
        Do While IsBusy
        Loop
        System.Threading.Thread.Sleep(100)
        ' Reads whatever reply is in retMsg after the pause; no unit is activated first, so it
        ' answers from the currently addressed unit.
        Dim bytes() As Byte = {retMsg(3), retMsg(4), retMsg(5), retMsg(6)}
        Dim byts() As Byte = {bytes(1), bytes(0), 0, 0}
        Dim i As Integer = BitConverter.ToInt32(byts, 0)
        Return i
    End Function
End Class
