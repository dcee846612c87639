' Builds the channel selector from the detected instruments. isInstrumentListValid tallies the
' connected instruments by IDN into shared counters and decides whether the mix is usable.
' populateChannelBtn reads those same counters to choose a layout. For each channel it adds a
' ucBtnCH control to mainVM.wpnlChannels, binds it to a new clsChannelVM and appends that view
' model to mainVM.channels, so button order and list order match. A final pass turns
' mainVM.channels into calibration combo items and fills the 8-channel SMU selector.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Module mdlInitiate


    ''' <summary>
    ''' Demo mode ignores the instrument counters. Otherwise the branch conditions repeat the tests
    ''' in isInstrumentListValid, so the counters must already be filled. A mix that matches no
    ''' branch adds no buttons, but the two trailing loops still run.
    ''' </summary>
    Public Sub populateChannelBtn()
        ' Demo mode builds eight 50-wide buttons, all on SMU index 0, with chIndex and
        ' ActiveUnitIndex both equal to the loop position.
        If isDemo Then
            mainVM.wpnlChannelsWidth = 201
            For ch = 0 To 7
                Dim btnCH As New ucBtnCH
                mainVM.wpnlChannels.Children.Add(btnCH)
                Dim channel As New clsChannelVM With {.chIndex = ch, .ActiveUnitIndex = ch, .btnCHcontent = "CH" & ch + 1, .btnCHwidth = 50, .SMUindex = 0}
                btnCH.DataContext = channel
                mainVM.channels.Add(channel)
            Next
        Else
            ' Each multi-channel instrument contributes a thin blank separator and eight buttons.
            ' chIndex runs across instruments: the second instrument's third channel gets 1*8+2 =
            ' 10 and the label CH11. ActiveUnitIndex stays the local 0–7 position, and SMUindex
            ' comes from the Key of the matching smu2x8CHlist entry rather than from the loop
            ' counter.
            If num2x8ch = 2 And instrumentList.Count = 2 Then
                mainVM.wpnlChannelsWidth = 201
                For smuIndex = 0 To num2x8ch - 1
                    Dim line = New Label With {.Width = 200, .Height = 5, .Background = Brushes.White, .Content = "", .HorizontalContentAlignment = HorizontalAlignment.Center}
                    mainVM.wpnlChannels.Children.Add(line)
                    For ch = 0 To 7
                        Dim btnCH As New ucBtnCH
                        mainVM.wpnlChannels.Children.Add(btnCH)
                        Dim channel As New clsChannelVM With {.chIndex = smuIndex * 8 + ch, .ActiveUnitIndex = ch,
                                                              .btnCHcontent = "CH" & smuIndex * 8 + ch + 1, .btnCHwidth = 50, .SMUindex = smu2x8CHlist(smuIndex).Key}
                        btnCH.DataContext = channel
                        mainVM.channels.Add(channel)
                    Next
                Next
            ElseIf num3x8ch = 3 And instrumentList.Count = 3 Then
                mainVM.wpnlChannelsWidth = 201
                For smuIndex = 0 To num3x8ch - 1
                    Dim line = New Label With {.Width = 200, .Height = 5, .Background = Brushes.White, .Content = "", .HorizontalContentAlignment = HorizontalAlignment.Center}
                    mainVM.wpnlChannels.Children.Add(line)
                    For ch = 0 To 7
                        Dim btnCH As New ucBtnCH
                        mainVM.wpnlChannels.Children.Add(btnCH)
                        Dim channel As New clsChannelVM With {.chIndex = smuIndex * 8 + ch, .ActiveUnitIndex = ch,
                                                              .btnCHcontent = "CH" & smuIndex * 8 + ch + 1, .btnCHwidth = 50, .SMUindex = smu3x8CHlist(smuIndex).Key}
                        btnCH.DataContext = channel
                        mainVM.channels.Add(channel)
                    Next
                Next
            ElseIf num4x8ch = 4 And instrumentList.Count = 4 Then
                mainVM.wpnlChannelsWidth = 201
                For smuIndex = 0 To num4x8ch - 1
                    Dim line = New Label With {.Width = 200, .Height = 5, .Background = Brushes.White, .Content = "", .HorizontalContentAlignment = HorizontalAlignment.Center}
                    mainVM.wpnlChannels.Children.Add(line)
                    For ch = 0 To 7
                        Dim btnCH As New ucBtnCH
                        mainVM.wpnlChannels.Children.Add(btnCH)
                        Dim channel As New clsChannelVM With {.chIndex = smuIndex * 8 + ch, .ActiveUnitIndex = ch,
                                                              .btnCHcontent = "CH" & smuIndex * 8 + ch + 1, .btnCHwidth = 50, .SMUindex = smu4x8CHlist(smuIndex).Key}
                        ' Writes the SMU index, the unit index and the list entry's Value,
                        ' tab-separated, to debug output only.
                        Debug.Print(channel.SMUindex & vbTab & channel.ActiveUnitIndex & vbTab & smu4x8CHlist(smuIndex).Value)
                        btnCH.DataContext = channel
                        mainVM.channels.Add(channel)
                    Next
                Next
            ElseIf num2x8ch = 0 And num3x8ch = 0 And num4x8ch = 0 Then
                If num1ch > 0 Or num8ch > 0 Then
                    If num1ch > 0 And num8ch = 0 Then
                        mainVM.wpnlChannelsWidth = 102
                        ' With exactly one single-channel SMU that has active loads, the loop runs
                        ' to Count inclusive and gives Count+1 buttons. Position 0 is the plain
                        ' CH1 channel, and each later position k maps to activeLoadList(k-1). For
                        ' activeLoadList {3, 5} this yields CH1, then "CH2 dip#3" with
                        ' ActiveUnitIndex 3, then "CH3 dip#5" with ActiveUnitIndex 5.
                        If num1ch = 1 And SMU(0).activeLoadList.Count > 0 Then
                            For ch = 0 To SMU(0).activeLoadList.Count
                                Dim btnCH As New ucBtnCH
                                mainVM.wpnlChannels.Children.Add(btnCH)
                                If ch = 0 Then
                                    Dim channel As New clsChannelVM With {.chIndex = 0, .ActiveUnitIndex = 0, .btnCHcontent = "CH" & ch + 1, .btnCHwidth = 100, .SMUindex = 0}
                                    btnCH.DataContext = channel
                                    mainVM.channels.Add(channel)
                                Else
                                    Dim channel As New clsChannelVM With {.chIndex = ch, .ActiveUnitIndex = SMU(0).activeLoadList(ch - 1), .btnCHcontent = "CH" & ch + 1 & " dip#" & SMU(0).activeLoadList(ch - 1), .btnCHwidth = 100, .SMUindex = 0}
                                    channel.isActiveLoad = True
                                    btnCH.DataContext = channel
                                    mainVM.channels.Add(channel)
                                End If
                            Next
                        Else
                            ' Otherwise there is one 100-wide button per single-channel SMU,
                            ' labelled SMU1, SMU2 and so on. Each has chIndex 0 and SMUindex equal
                            ' to its position.
                            For ch = 0 To num1ch - 1
                                Dim btnCH As New ucBtnCH
                                mainVM.wpnlChannels.Children.Add(btnCH)
                                Dim channel As New clsChannelVM With {.chIndex = 0,
                                                                  .ActiveUnitIndex = 0,
                                                                  .btnCHcontent = "SMU" & ch + 1, .btnCHwidth = 100, .SMUindex = ch}
                                btnCH.DataContext = channel
                                mainVM.channels.Add(channel)
                            Next
                        End If
                    ElseIf num1ch = 0 And num8ch > 0 Then
                        mainVM.wpnlChannelsWidth = 201
                        ' chIndex restarts at 0 for each 8-channel SMU, so SMUindex together with
                        ' chIndex identifies a channel. The "SMU n" heading is added only when
                        ' there is more than one such SMU.
                        For smuIndex = 0 To num8ch - 1
                            If num8ch > 1 Then
                                Dim line = New Label With {.Width = 200, .Height = 26, .Background = Brushes.White, .Content = "SMU " & smuIndex + 1, .HorizontalContentAlignment = HorizontalAlignment.Center}
                                mainVM.wpnlChannels.Children.Add(line)
                            End If
                            For ch = 0 To 7
                                Dim btnCH As New ucBtnCH
                                mainVM.wpnlChannels.Children.Add(btnCH)
                                Dim channel As New clsChannelVM With {.chIndex = ch,
                                                                  .ActiveUnitIndex = ch,
                                                                  .btnCHcontent = "CH" & ch + 1, .btnCHwidth = 50, .SMUindex = smuIndex}
                                btnCH.DataContext = channel
                                mainVM.channels.Add(channel)
                            Next
                        Next
                    Else
                        mainVM.wpnlChannelsWidth = 201
                        ' In a mixed setup the single-channel SMUs come first and take SMU indices
                        ' 0 to num1ch-1, each as one full-width button.
                        For smuIndex = 0 To num1ch - 1
                            Dim btnCH As New ucBtnCH
                            mainVM.wpnlChannels.Children.Add(btnCH)
                            Dim channel As New clsChannelVM With {.chIndex = 0,
                                                                  .ActiveUnitIndex = 0,
                                                                  .btnCHcontent = "SMU" & smuIndex + 1 & " (1 CH)", .btnCHwidth = 200, .SMUindex = smuIndex}
                            btnCH.DataContext = channel
                            mainVM.channels.Add(channel)
                        Next
                        ' The 8-channel SMUs are numbered after them by adding num1ch. With two
                        ' single-channel units, the first 8-channel block uses SMU index 2 and is
                        ' headed "SMU 3 (8 CH)".
                        For smuIndex = 0 To num8ch - 1
                            Dim line = New Label With {.Width = 200, .Height = 26, .Background = Brushes.White, .Content = "SMU " & smuIndex + num1ch + 1 & " (8 CH)", .HorizontalContentAlignment = HorizontalAlignment.Center}
                            mainVM.wpnlChannels.Children.Add(line)
                            For ch = 0 To 7
                                Dim btnCH As New ucBtnCH
                                mainVM.wpnlChannels.Children.Add(btnCH)
                                Dim channel As New clsChannelVM With {.chIndex = ch,
                                                                  .ActiveUnitIndex = ch,
                                                                  .btnCHcontent = "CH" & ch + 1, .btnCHwidth = 50, .SMUindex = smuIndex + num1ch}
                                btnCH.DataContext = channel
                                mainVM.channels.Add(channel)
                                ' Only this branch records, in the owning SMU's channelIndices,
                                ' each channel's position in mainVM.channels. With two
                                ' single-channel entries ahead of it, the first 8-channel channel
                                ' is recorded as 2.
                                SMU(channel.SMUindex).channelIndices.Add(mainVM.channels.IndexOf(channel))
                            Next
                        Next
                    End If
                End If
            Else
            End If
        End If
        ' Every channel's SMUindex must be a valid index into SMU. Channels on SMU8C instruments
        ' get an "SMU n" prefix in the combo text because their CH labels repeat for each
        ' instrument. They are also the only channels flagged as able to measure temperature and
        ' humidity.
        For Each channel In mainVM.channels
            Dim smu As clsSMU = mdlDeclarations.SMU(channel.SMUindex)
            If smu.info.IDN = instrumentIDNs.SMU8C Then
                channelListCalCell.Add(New ComboBoxItem With {.Content = "SMU" & channel.SMUindex + 1 & " " & channel.btnCHcontent})
                channel.canMeasureTempHum = True
            Else
                channelListCalCell.Add(New ComboBoxItem With {.Content = channel.btnCHcontent})
                channel.canMeasureTempHum = False
            End If
        Next
        ' Lists the 8-channel SMUs by 1-based number, one entry per counted SMU8C instrument.
        For i = 0 To num8ch - 1
            mainVM.cmbo8CH_SMUs.Items.Add(i + 1)
        Next
    End Sub
    ''' <summary>
    ''' Increments the shared counters from whatever values they already hold. It then accepts two
    ''' cases: exactly two, three or four units of the matching multi-channel type with nothing else
    ''' connected, or any mix with no multi-channel instruments and at least one single- or
    ''' 8-channel SMU. Unrecognised instruments only raise numOther, so one SMU1C plus one unknown
    ''' device still returns True.
    ''' </summary>
    Public Function isInstrumentListValid() As Boolean
        For Each instrument In instrumentList
            Select Case instrument.IDN
                Case instrumentIDNs.SMU1C
                    num1ch += 1
                Case instrumentIDNs.SMU8C
                    num8ch += 1
                Case instrumentIDNs.SMU2x8C
                    num2x8ch += 1
                Case instrumentIDNs.SMU3x8C
                    num3x8ch += 1
                Case instrumentIDNs.SMU4x8C
                    num4x8ch += 1
                Case Else
                    numOther += 1
            End Select
        Next
        If num2x8ch = 2 And instrumentList.Count = 2 Then
            Return True
        ElseIf num3x8ch = 3 And instrumentList.Count = 3 Then
            Return True
        ElseIf num4x8ch = 4 And instrumentList.Count = 4 Then
            Return True
        ElseIf num2x8ch = 0 And num3x8ch = 0 And num4x8ch = 0 Then
            ' If no single- or 8-channel SMU was counted either, control leaves the If without a
            ' Return, and the function yields the default False.
            If num1ch > 0 Or num8ch > 0 Then
                ' These inner branches take no action; every mix that reaches this point returns
                ' True.
                If num1ch > 0 And num8ch = 0 Then
                ElseIf num1ch = 0 And num8ch > 0 Then
                End If
                Return True
            End If
        Else
            ' Reached when a multi-channel instrument appears in any other combination, such as
            ' one 2x8 unit plus anything else, or two 2x8 units alongside a third instrument.
            Return False
        End If
    End Function
End Module
