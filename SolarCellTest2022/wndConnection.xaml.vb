' Finds the connected instruments when the window loads, builds the SMU list, then closes the
' window. The Loaded handler starts a dot-animation timer and runs GetInstruments on a worker
' thread, which probes WMI serial ports and fills instrumentList. It then stops the timer and sets
' the found-type text from the shared instrument counts. Next it creates one clsSMU per listed
' instrument, connects and configures it, sorts multi-8CH groups by UIDN and links each channel to
' its SMU. Unless in demo mode, it finally runs getCalibrationValues on a worker thread.
Imports System.IO.Ports
Imports System.Management
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input

Public Class wndConnection

    ''' <summary>
    ''' Ticks every 200 ms. tmr_tick is attached and the timer started in the Loaded handler, and
    ''' the timer is stopped once the port scan returns.
    ''' </summary>
    Private tmr As New System.Windows.Threading.DispatcherTimer() With {.Interval = New TimeSpan(0, 0, 0, 0, 200)}
    Private counter As Integer = 0

    ''' <summary>
    ''' Moves the bar one step and wraps it from 10 back to 0. It also cycles counter through 0 to
    ''' 3, so the text shows zero to three dots: at counter 2 it reads "Finding instruments..", and
    ''' the fourth tick resets it to no dots.
    ''' </summary>
    Private Sub tmr_tick()

        progBar.Value += 1

        If progBar.Value = 10 Then
            progBar.Value = 0
        End If

        counter += 1
        If counter = 4 Then
            counter = 0
        End If
        Dim MyStr As String = ""
        For i = 0 To counter - 1
            MyStr &= "."
        Next
        mainVM.foundInstrumentType = "Finding instruments" & MyStr

    End Sub

    Public Sub GetInstruments()

        Dim DeviceID As String
        Dim dev As clsTaltezoInstr = New clsTaltezoInstr
        Dim instrInfo As clsInstrumentInfo

        Dim manObjSearch As New ManagementObjectSearcher("SELECT * FROM Win32_SerialPort")

        Dim ports As ManagementObjectCollection = manObjSearch.Get()
        For Each manObj As ManagementObject In ports

            ' Only ports whose WMI description contains this text are probed, and all other serial
            ' ports are skipped.
            If manObj.Properties("Description").Value.ToString.Contains("Silicon Labs CP210") Then

                Try

                    DeviceID = manObj.Properties("DeviceID").Value.ToString
                    Thread.Sleep(200)

                    If dev.connectTo(DeviceID) Then

                        dev.GetIDN()

                        ' Spins until the device clears its busy flag, so dev.IDN is read only
                        ' after the GetIDN reply has been handled.
                        Do While dev.flBusy
                        Loop

                        instrInfo = New clsInstrumentInfo With {
                        .IDN = dev.IDN,
                        .COM = DeviceID
                    }
                        instrumentList.Add(instrInfo)

                    End If


                Catch exc As Exception
                    ' A failure on one port only shows its message, and the scan goes on with the
                    ' next port.
                    MessageBox.Show(exc.Message)
                Finally
                    ' The port is released here, also after an error, because the clsSMU built
                    ' later opens the same COM name again.
                    dev.serPort.Close()
                End Try

            End If

        Next

        ports.Dispose()
        manObjSearch.Dispose()
        Thread.Sleep(100)

    End Sub

    Public Sub getCalibrationValues()

        For Each chVM As clsChannelVM In mainVM.channels

            mainVM.progBarValue += 1

            ' Combined multi-8CH setups label a channel by its one-based position in
            ' mainVM.channels, and other setups by its one-based SMU and channel index.
            If (num2x8ch > 0 Or num3x8ch > 0 Or num4x8ch > 0) Then

                mainVM.connectText = "Getting calibration values for channel " &
                                                     mainVM.channels.IndexOf(chVM) + 1 & "..."
            Else
                mainVM.connectText = "Getting calibration values for SMU " &
                                                     chVM.SMUindex + 1 & " Channel " & chVM.chIndex + 1 & "..."
            End If

            ' The channel's unit is activated on its SMU before that unit's calibration values are
            ' read into the channel VM.
            SMU(chVM.SMUindex).ActivateUnit(chVM.ActiveUnitIndex)
            SMU(chVM.SMUindex).GetCalibrationValues(chVM)

        Next

    End Sub

    Private Async Sub wndConnection_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        progBar.Maximum = 10

        ' The timer runs on the UI thread while the scan runs on a worker thread, so the dots keep
        ' animating until the await returns.
        AddHandler tmr.Tick, AddressOf tmr_tick
        tmr.Start()

        Me.DataContext = mainVM
        Cursor = Cursors.Wait

        Await System.Threading.Tasks.Task.Run(Sub() GetInstruments())

        tmr.Stop()

        If isInstrumentListValid() Then

            If instrumentList.Count > 0 Then

                If num2x8ch = 2 Then
                    mainVM.foundInstrumentType = "Found a 16CH SMU"
                ElseIf num3x8ch = 3 Then
                    mainVM.foundInstrumentType = "Found a 24CH SMU"
                ElseIf num4x8ch = 4 Then
                    mainVM.foundInstrumentType = "Found a 32CH SMU"
                Else
                    If num1ch > 0 And num8ch = 0 Then
                        mainVM.foundInstrumentType = "Found " & num1ch & " 1CH SMU"
                    ElseIf num1ch = 0 And num8ch > 0 Then
                        mainVM.foundInstrumentType = "Found " & num8ch & " 8CH SMU"
                        mainVM.has8CH_SMU = True
                    Else
                        mainVM.foundInstrumentType = "Found " & num1ch & " 1CH SMU and " & num8ch & " 8CH SMU"
                        mainVM.has8CH_SMU = True
                    End If
                End If

                isDemo = False

            End If

        ElseIf instrumentList.Count = 0 Then
            MessageBox.Show("No instruments are connected!")
            ' With no instruments the program runs in demo mode, and one unconnected clsSMU is
            ' added so SMU is not empty.
            isDemo = True
            SMU.Add(New clsSMU)
        Else
            ' An invalid combination ends the whole application through End.
            MessageBox.Show("This combination of SMUs is not valid!")
            End
        End If

        smu4x8CHlist.Clear()

        If instrumentList.Count > 0 Then

            Dim instrInfo As clsInstrumentInfo

            For i = 0 To instrumentList.Count - 1
                instrInfo = instrumentList(i)
                ' The new SMU is always the last entry, so SMU.Count - 1 is its index in the steps
                ' below.
                SMU.Add(New clsSMU With {
                .info = instrInfo,
                .IDN = instrInfo.IDN
            })

                If isDemo = False Then
                    SMU(SMU.Count - 1).connectTo(instrInfo.COM)
                    SMU(SMU.Count - 1).ActivateUnit(0)
                    SMU(SMU.Count - 1).getUIDN()

                    If instrInfo.IDN = instrumentIDNs.SMU8C Then
                        SMU(SMU.Count - 1).is8CHsmu = True
                        SMU(SMU.Count - 1).setSMUcolor(SMU.Count)
                        SMU(SMU.Count - 1).setDateAndTimeForScreen()
                        SMU(SMU.Count - 1).setActiveChannels()
                    End If

                    If num2x8ch = 2 Then
                        ' Each pair holds the SMU index as key and that SMU's UIDN as value.
                        smu2x8CHlist.Add(New KeyValuePair(Of Integer, Integer)(SMU.Count - 1, SMU(SMU.Count - 1).UIDN))
                    ElseIf num3x8ch = 3 Then
                        smu3x8CHlist.Add(New KeyValuePair(Of Integer, Integer)(SMU.Count - 1, SMU(SMU.Count - 1).UIDN))
                    ElseIf num4x8ch = 4 Then
                        smu4x8CHlist.Add(New KeyValuePair(Of Integer, Integer)(SMU.Count - 1, SMU(SMU.Count - 1).UIDN))
                    End If

                End If
            Next

            'Find which SMU1x8 is the neg and which is the pos using UIDN
            'pos is lower; neg is higher
            'order smu2x8CHlist by value of UIDN --> lowest UIDN = pos, highest UIDN = neg
            'by default, smu2x8CHlist is sorted by SMUindex (the key)
            If num2x8ch = 2 Then
                ' Sorting by value puts the lowest UIDN first, so pairs (0, 57) and (1, 12) become
                ' (1, 12), (0, 57).
                smu2x8CHlist.Sort(Function(kv1, kv2)
                                      Return kv1.Value.CompareTo(kv2.Value)
                                  End Function)
            ElseIf num3x8ch = 3 Then
                smu3x8CHlist.Sort(Function(kv1, kv2)
                                      Return kv1.Value.CompareTo(kv2.Value)
                                  End Function)
            ElseIf num4x8ch = 4 Then
                smu4x8CHlist.Sort(Function(kv1, kv2)
                                      Return kv1.Value.CompareTo(kv2.Value)
                                  End Function)
            End If

            ' A lone 1CH SMU is probed for units 1 to 16, and each unit that activates is recorded
            ' in activeLoadList.
            If instrumentList.Count = 1 And SMU(0).IDN = instrumentIDNs.SMU1C Then
                SMU(0).ActivateUnit(0)
                For i = 1 To 16
                    If SMU(0).ActivateUnit(i) Then SMU(0).activeLoadList.Add(i)
                Next
            End If

        End If

        populateChannelBtn()

        For Each chVM In mainVM.channels
            ' Each channel's position in mainVM.channels is added to the channelIndices of the SMU
            ' it belongs to.
            SMU(chVM.SMUindex).channelIndices.Add(mainVM.channels.IndexOf(chVM))
        Next

        ' The maximum matches the one step per channel that getCalibrationValues adds to
        ' mainVM.progBarValue.
        progBar.Maximum = mainVM.channels.Count

        If Not isDemo Then
            ' Calibration is read only from real hardware, so demo mode skips it.
            Await System.Threading.Tasks.Task.Run(Sub() getCalibrationValues())
        End If

        Cursor = Cursors.Arrow

        Me.Close()


    End Sub

End Class
