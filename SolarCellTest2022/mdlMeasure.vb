' Runs the solar-cell measurements for one channel at a time through the SMU array. measure
' dispatches a clsMeasurement to one of four jobs: an I-V sweep, a maximum-power-point tracking
' step, a temperature/humidity reading or a lamp-power reading. MeasureIV wraps the forward and
' reverse sweeps, which fill ch.tempIV and ch.ivData. Afterwards it reapplies the channel's SMU
' settings, leaves a bias voltage, can switch the channel to MPP tracking, and saves files.
' measureMPP starts from ch.lastMPPV, which each sweep sets, and fits a parabola through three
' power points. State is shared through mainVM, isDemo, flMeasuring and SMU, and the routines
' catch their own exceptions.
Imports System.Threading
Imports System.Reflection
Imports System.Windows
Imports MvvmHelpers

Module mdlMeasure


    ''' <summary>
    ''' scanDir 0 sweeps from minVoltage up and 1 sweeps from maxVoltage down. Any other value skips
    ''' the sweep but still runs every later step, and the value is passed on to saveSummaryData.
    ''' </summary>
    Private Sub MeasureIV(ch As clsChannelVM, scanDir As Integer) 'scanDir=0 forward, scandir=1 reverse

        Try
            'lamppower
            If ch.measureLampPowerBeforeIV = True Then
                ch.lampPower = measureLampPower(ch)
            End If

            'after lamppower try to set the units back to correct settings
            If isDemo = False Then
                ' measureLampPower switches the SMU to the cal cell's unit and forces both of its
                ' ranges to index 0. The channel's own unit and ranges are therefore reapplied
                ' before sweeping, even when no lamp power was taken.
                SMU(ch.SMUindex).ActivateUnit(ch.ActiveUnitIndex)
                SMU(ch.SMUindex).setVPGA(ch.voltRangeIndex)
                SMU(ch.SMUindex).setCPGA(ch.currentRangeIndex)
                SMU(ch.SMUindex).setToVFIX()
            End If

            'measure forward or reverse
            If scanDir = 0 Then
                measureIVforward(ch)
            ElseIf scanDir = 1 Then
                measureIVreverse(ch)
            End If

            'set voltage to zero or to mpp voltage after ivMeasurement
            If ch.setVoltageToZeroAfterMeas Then
                If isDemo = False Then SMU(ch.SMUindex).setVoltage(0)
            ElseIf ch.setVoltageToMPPVafterMeas Then
                ' The last ivData entry is the sweep just made, so its MPPV becomes the bias left
                ' on the cell. With an empty list the voltage is left as the sweep ended.
                If ch.ivData.Count > 0 Then
                    If isDemo = False Then SMU(ch.SMUindex).setVoltage(ch.ivData(ch.ivData.Count - 1).MPPV)
                End If
            End If

            'timestudy measurement type index for mpptracking
            If ch.timeStudyMeasurementTypeIndex = 1 And ch.ivData.Count > 0 Then
                'measure mpp tracking
                ch.measurement.measurementType = eMeasurementType.MPP
                ' Tracking starts from this sweep's fitted MPPV. Because measure dispatches on
                ' measurementType, a later measure call with this measurement object goes to
                ' measureMPP instead of sweeping again.
                If isDemo = False Then SMU(ch.SMUindex).setVoltage(ch.ivData(ch.ivData.Count - 1).MPPV)
                If isDemo = False Then SMU(ch.SMUindex).setToMPPtracking()
            Else
                ch.measurement.measurementType = eMeasurementType.IV
            End If


            'measure temperature humidity
            If ch.measureTempHumAfterIV = True Then
                Dim p = measureTempHum(ch)
                ch.temp = p.X
                ch.hum = p.Y

            End If
            ' When both flags are set, this reading replaces the temperature and humidity stored
            ' just above. In demo mode both readers return a zero Point.
            If ch.measureTempHumISOS = True Then
                Dim p = measureTempHumGaltec()
                ch.temp = p.X
                ch.hum = p.Y
            End If

            'save files
            If ch.measurementTypeIndex = 1 Then
                'save ivscan and summarydata
                If ch.ivData.Count > 0 Then
                    Dim iv As clsIVdata = ch.ivData(ch.ivData.Count - 1)
                    Dim t As DateTime = iv.timeStamp
                    ' The name has one-second resolution (six-digit date, underscore, six-digit
                    ' time), so two scans stamped in the same second map to the same path.
                    Dim ivFilename As String = t.ToString("MMddyy") & "_" & t.ToString("HHmmss")
                    saveIVscan(ch, iv, ch.dataFolder + "\" + ivFilename + ".txt")
                    saveSummaryData(ch, iv, scanDir)
                    scaleTimeStudyGraph()
                End If
            End If

            'write I-V data list to cell board
            SMU(ch.SMUindex).setIVlist(ch)

        Catch ex As Exception
            ' An exception ends every remaining step here, including the setIVlist write.
            MessageBox.Show(ex.Message + vbNewLine + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' In one tracking step the code probes power at three voltages dv apart around lastMPPV, fits
    ''' P(V) through them, moves the bias to the vertex and records the result as a new clsIVdata.
    ''' In demo mode it repeats the first stored record instead.
    ''' </summary>
    Private Sub measureMPP(ch As clsChannelVM)
        Try
            If isDemo = False Then
                ' Errors in the hardware part are dropped without a message, so the temperature
                ' and humidity steps below still run.
                Try
                    If ch.measureLampPowerBeforeIV = True Then
                        ch.lampPower = measureLampPower(ch)
                    End If
                    'after lamppower try to set the units back to correct settings
                    SMU(ch.SMUindex).ActivateUnit(ch.ActiveUnitIndex)
                    SMU(ch.SMUindex).setVPGA(ch.voltRangeIndex)
                    SMU(ch.SMUindex).setCPGA(ch.currentRangeIndex)
                    SMU(ch.SMUindex).setToVFIX()

                    Dim dv As Double = 0.05


                    ' The window must hold all three probe points. For example, minVmpp 0.3 and
                    ' maxVmpp 0.8 pass, while a window narrower than 0.1 goes to the Else branch.
                    If ch.maxVmpp - ch.minVmpp >= 2 * dv Then

                        Dim v As Double = ch.lastMPPV
                        ' Clamping keeps all three probes inside the window. With minVmpp 0.3 and
                        ' lastMPPV 0.32, v becomes 0.35 and the probes sit at 0.30, 0.35 and 0.40.
                        If v - dv < ch.minVmpp Then v = ch.minVmpp + dv
                        If v + dv > ch.maxVmpp Then v = ch.maxVmpp - dv

                        Dim vp As New Point



                        SMU(ch.SMUindex).setVoltage(v - dv)
                        'measure left point
                        Dim p_left As Point = SMU(ch.SMUindex).getVoltageCurrent()
                        Thread.Sleep(10)

                        'set voltage to vmpp and measure middle point
                        SMU(ch.SMUindex).setVoltage(v)
                        Dim p_mid As Point = SMU(ch.SMUindex).getVoltageCurrent()
                        Thread.Sleep(10)

                        'set voltage right
                        SMU(ch.SMUindex).setVoltage(v + dv)
                        'measure right point
                        Dim p_right As Point = SMU(ch.SMUindex).getVoltageCurrent()
                        Thread.Sleep(10)

                        'get power out of the current 
                        p_left.Y = -p_left.X * p_left.Y
                        ' Each Y now holds -V·I, which is positive when voltage and current have
                        ' opposite signs. The fit therefore looks for the maximum of that
                        ' delivered power.
                        p_mid.Y = -p_mid.X * p_mid.Y
                        p_right.Y = -p_right.X * p_right.Y

                        'fit a parabola P = aV2 + bV + c through the three points
                        Dim mArray(2, 2) As Double
                        ' Each row is [V², V, 1] for one measured point, using the voltage read
                        ' back rather than the one set. The determinant is zero only when two
                        ' read-back voltages coincide.
                        mArray(0, 0) = p_left.X ^ 2
                        mArray(0, 1) = p_left.X
                        mArray(0, 2) = 1

                        mArray(1, 0) = p_mid.X ^ 2
                        mArray(1, 1) = p_mid.X
                        mArray(1, 2) = 1

                        mArray(2, 0) = p_right.X ^ 2
                        mArray(2, 1) = p_right.X
                        mArray(2, 2) = 1

                        Dim yArray(2) As Double
                        yArray(0) = p_left.Y
                        yArray(1) = p_mid.Y
                        yArray(2) = p_right.Y

                        'find a,b,c by solving mArray * uArray = yArray ==> uArray = mArray**-1*yArray
                        Dim mArrayInv(2, 2) As Double
                        Dim uArray(2) As Double

                        ' If the matrix is singular, or a or b comes out as zero, vp stays at
                        ' (0,0).
                        Dim deter = mdlHelperFunctions.Determinant3X3Matrix(mArray)
                        If deter <> 0 Then
                            mArrayInv = mdlHelperFunctions.Invert3X3Matrix(mArray)
                            uArray(0) = mArrayInv(0, 0) * yArray(0) + mArrayInv(0, 1) * yArray(1) + mArrayInv(0, 2) * yArray(2)
                            uArray(1) = mArrayInv(1, 0) * yArray(0) + mArrayInv(1, 1) * yArray(1) + mArrayInv(1, 2) * yArray(2)
                            uArray(2) = mArrayInv(2, 0) * yArray(0) + mArrayInv(2, 1) * yArray(1) + mArrayInv(2, 2) * yArray(2)
                            If uArray(0) <> 0 And uArray(1) <> 0 Then
                                ' The vertex of P = aV² + bV + c lies at V = -b/(2a), and the
                                ' current there is -P/V. For a = -4, b = 4, c = 0 this gives V =
                                ' 0.5, P = 1 and I = -2.
                                vp.X = -uArray(1) / (2 * uArray(0))
                                vp.Y = -(uArray(0) * vp.X ^ 2 + uArray(1) * vp.X + uArray(2)) / vp.X
                            End If

                        End If

                        Dim V_mpp As Double = vp.X
                        Dim I_mpp As Double = vp.Y

                        'check if v is within min voltage and max 
                        If V_mpp > ch.minVmpp And V_mpp <= ch.maxVmpp Then
                            ch.lastMPPV = V_mpp
                            SMU(ch.SMUindex).setVoltage(ch.lastMPPV)
                        End If

                        ' The record is added even when the fit failed or the vertex was out of
                        ' range. It then carries vp's values, for example 0 and 0.
                        Dim iv As New clsIVdata With {
                            .owner = ch,
                            .MPPV = V_mpp,
                            .MPPI = I_mpp,
                            .timeStamp = Now()
                            }
                        'add iv data
                        ch.ivData.Add(iv)

                        calculateIVprop(iv)



                        If ch.measurementTypeIndex = 1 Then
                            'save ivscan and summarydata

                            If ch.ivData.Count > 0 Then
                                Dim t As DateTime = iv.timeStamp
                                Dim ivFilename As String = t.ToString("MMddyy") & "_" & t.ToString("HHmmss")
                                saveIVscan(ch, iv, ch.dataFolder + "\" + ivFilename + ".txt")
                                ' -1 marks a tracking record for saveSummaryData, where sweeps
                                ' pass 0 or 1.
                                saveSummaryData(ch, iv, -1)
                                scaleTimeStudyGraph()
                            End If

                            mainVM.needToRedrawTimeStudyGraph = True
                        End If


                        ch.selectedIVindex = ch.ivData.Count - 1
                        mainVM.needToRedrawIV = True

                    Else
                        ' With too narrow a window there is no fit and nothing is recorded; the
                        ' bias is simply held at lastMPPV.
                        SMU(ch.SMUindex).setVoltage(ch.lastMPPV)
                    End If

                Catch ex As Exception
                End Try
            Else
                ' Demo mode copies MPPV and MPPI of the first stored record under a new timestamp.
                ' An empty ivData raises here, and the outer handler then shows it and skips the
                ' temperature/humidity steps.
                Dim iv As New clsIVdata With {
                            .owner = ch,
                            .MPPV = ch.ivData(0).MPPV,
                            .MPPI = ch.ivData(0).MPPI,
                            .timeStamp = Now()
                            }
                'add iv data
                ch.ivData.Add(iv)
                calculateIVprop(iv)

                If ch.measurementTypeIndex = 1 Then
                    'save ivscan and summarydata

                    If ch.ivData.Count > 0 Then
                        Dim t As DateTime = iv.timeStamp
                        Dim ivFilename As String = t.ToString("MMddyy") & "_" & t.ToString("HHmmss")
                        saveIVscan(ch, iv, ch.dataFolder + "\" + ivFilename + ".txt")
                        saveSummaryData(ch, iv, -1)
                        scaleTimeStudyGraph()
                    End If

                    mainVM.needToRedrawTimeStudyGraph = True
                End If


                ch.selectedIVindex = ch.ivData.Count - 1
                mainVM.needToRedrawIV = True


            End If

            'measure temperature humidity
            If ch.measureTempHumAfterIV = True Then
                Dim p = measureTempHum(ch)
                ch.temp = p.X
                ch.hum = p.Y

            End If
            If ch.measureTempHumISOS = True Then
                Dim p = measureTempHumGaltec()
                ch.temp = p.X
                ch.hum = p.Y
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message + vbNewLine + ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Sweeps from minVoltage to maxVoltage and draws each point live through ch.tempIV. It then
    ''' stores the finished curve in ch.ivData, has calculateIVprop derive its parameters, and seeds
    ''' lastMPPV for tracking.
    ''' </summary>
    Private Sub measureIVforward(ch As clsChannelVM)
        Try
            Dim minV As Double = ch.minVoltage
            Dim maxV As Double = ch.maxVoltage
            ' voltageStep is divided by 1000. A step of 50 gives dV = 0.05, so 0 to 1 yields 21
            ' points.
            Dim dV As Double = ch.voltageStep / 1000

            Randomize() 'make sure we're in a new random space
            ch.tempIV.dataPoints.Clear()
            Dim iv As New clsIVdata With {
                .owner = ch,
                .timeStamp = Now()
                }

            ' The half-step margin keeps maxV as the last point when repeated floating-point
            ' additions land slightly above it.
            For v As Double = minV To maxV + dV / 2 Step dV

                Dim p As Point
                If isDemo = True Then
                    ' In demo mode the SMU returns a point for the requested voltage without any
                    ' voltage being set.
                    p = SMU(ch.SMUindex).getVoltageCurrent(v)
                Else
                    SMU(ch.SMUindex).setVoltage(v)
                    p = SMU(ch.SMUindex).getVoltageCurrent()
                    Thread.Sleep(10)
                End If
                ' tempIV is the live curve redrawn on every point. iv gets the same points and is
                ' the copy that is kept.
                ch.tempIV.dataPoints.Add(p)
                'add point to parallel data list
                iv.dataPoints.Add(p)
                mainVM.needToRedrawIV = True

            Next

            ' The curve joins ivData only after the loop completes, so an exception mid-sweep
            ' leaves ivData unchanged and tempIV partly filled.
            ch.ivData.Add(iv)

            calculateIVprop(iv)
            ' measureMPP reads lastMPPV as the centre of its first probe triple.
            ch.lastMPPV = iv.MPPV

            ch.selectedIVindex = ch.ivData.Count - 1

            ch.tempIV.dataPoints.Clear()


            If ch.measurementTypeIndex = 1 Then
                mainVM.needToRedrawTimeStudyGraph = True
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message + vbNewLine + ex.StackTrace)
        End Try

    End Sub

    Private Sub measureIVreverse(ch As clsChannelVM)

        Try
            Dim minV As Double = ch.minVoltage
            Dim maxV As Double = ch.maxVoltage
            Dim dV As Double = ch.voltageStep / 1000

            Randomize()
            ch.tempIV.dataPoints.Clear()


            Dim iv As New clsIVdata With {
                .owner = ch,
                .timeStamp = Now()
                }


            ' The same half-step margin as the forward sweep applies, downward, so minV is the
            ' last point and the stored curve runs from high to low voltage.
            For v As Double = maxV To minV - dV / 2 Step -dV

                Dim p As Point
                If isDemo = True Then
                    p = SMU(ch.SMUindex).getVoltageCurrent(v)
                Else
                    SMU(ch.SMUindex).setVoltage(v)
                    p = SMU(ch.SMUindex).getVoltageCurrent()
                    Thread.Sleep(10)
                End If
                ch.tempIV.dataPoints.Add(p)
                'add point to parallel data list
                iv.dataPoints.Add(p)
                mainVM.needToRedrawIV = True
            Next
            ch.ivData.Add(iv)

            calculateIVprop(iv)
            ch.lastMPPV = iv.MPPV

            ch.selectedIVindex = ch.ivData.Count - 1
            ch.tempIV.dataPoints.Clear()

            If ch.measurementTypeIndex = 1 Then
                mainVM.needToRedrawTimeStudyGraph = True
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message + vbNewLine + ex.StackTrace)
        End Try

    End Sub


    ''' <summary>
    ''' Returns the default Point (0,0) in demo mode or after an error, since no Return is reached.
    ''' </summary>
    Private Function measureTempHum(ch As clsChannelVM) As Point
        Try
            If isDemo = False Then
                Dim p As Point = SMU(ch.SMUindex).getTempHum_8CH()

                mainVM.lastTemp = "Temp.: " + p.X.ToString("f0") + " " + ChrW(176) + "C"
                mainVM.lastHum = "Hum. :  " + p.Y.ToString("f0") + " " + "% RH"
                Return p
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + vbNewLine + ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Same reading, addressed by SMU index, for TempHum measurements that measure dispatches
    ''' without using a channel.
    ''' </summary>
    Private Function measureTempHum(smuIndex As Integer) As Point
        Try
            If isDemo = False Then
                Dim p As Point = SMU(smuIndex).getTempHum_8CH()

                mainVM.lastTemp = "Temp.: " + p.X.ToString("f0") + " " + ChrW(176) + "C"
                mainVM.lastHum = "Hum. :  " + p.Y.ToString("f0") + " " + "% RH"
                Return p
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + vbNewLine + ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Reads two sensors on SMU 0 and returns temperature in X and humidity in Y. It finishes with
    ''' unit 0 active and returns (0,0) in demo mode or on error.
    ''' </summary>
    Function measureTempHumGaltec() As Point
        Try
            'measure temperature with smu 1 channel 8.
            If isDemo = False Then
                SMU(0).ActivateUnit(7)
                SMU(0).setVPGA(3)
                SMU(0).setCPGA(1)
                SMU(0).setToVFIX()

                Dim resTemp As Single = 0
                SMU(0).setVoltage(0.3)
                Thread.Sleep(100)

                Dim p As Point = SMU(0).getVoltageCurrent()
                ' Resistance is |V/I| scaled by 10000, plus the TempFactory offset.
                resTemp = Math.Abs(p.X / p.Y) * 10000 + mainVM.TempFactory

                SMU(0).setVoltage(0)
                SMU(0).ActivateUnit(0)

                Dim a As Single = 0.00391
                Dim b As Single = -0.00000058
                Dim temp As Single = 0

                ' temp is the root of b·T² + a·T + (1 − R/100) = 0, that is R = 100·(1 + a·T +
                ' b·T²). A negative discriminant leaves temp at 0.
                If a ^ 2 - 4 * b * (1 - resTemp / 100) >= 0 Then
                    temp = (-a + Math.Sqrt(a ^ 2 - 4 * b * (1 - resTemp / 100))) / (2 * b)
                Else

                End If

                SMU(0).ActivateUnit(6)
                SMU(0).setVPGA(0)
                SMU(0).setCPGA(0)
                SMU(0).setToVFIX()
                SMU(0).setVoltage(0)
                Thread.Sleep(100)
                Dim hum As Double = 0

                p = SMU(0).getVoltageCurrent()
                ' Linear mapping: (p.Y + HumFactory)/1000 equal to 0.004 gives 0, 0.012 gives 50
                ' and 0.020 gives 100. The result is then clamped to 0..100.
                hum = 100 * ((p.Y + mainVM.HumFactory) / 1000 - 0.004) / 0.016


                If hum < 0 Then hum = 0
                If hum > 100 Then hum = 100

                SMU(0).ActivateUnit(0)

                mainVM.lastTemp = "Temp.: " + temp.ToString("f0") + " " + ChrW(176) + "C"
                mainVM.lastHum = "Hum. :  " + hum.ToString("f0") + " " + "% RH"
                ' res is stored without the TempFactory offset, as the raw scaled resistance.
                mainVM.res = resTemp - mainVM.TempFactory
                Return New Point(temp, hum)

            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + vbNewLine + ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Reads the cal-cell channel named by ch at 0 V and returns Int(1000·current/calcellValue). A
    ''' current equal to calcellValue gives 1000, and Int floors 999.7 to 999. It returns 0 in demo
    ''' mode or on error.
    ''' </summary>
    Private Function measureLampPower(ch As clsChannelVM) As Double

        Try
            If isDemo = False Then
                Dim chCalcell As clsChannelVM = mainVM.channels(ch.CalCellChannelIndex)
                SMU(chCalcell.SMUindex).ActivateUnit(chCalcell.ActiveUnitIndex)
                SMU(chCalcell.SMUindex).setToVFIX()
                ' These cal-cell channel fields stay at 0 after the reading, which is why callers
                ' reapply their ranges afterwards.
                chCalcell.vpga = 0
                chCalcell.cpga = 0
                'set pga 0 0
                SMU(chCalcell.SMUindex).setVPGA(0)
                chCalcell.currentRangeIndex = 0
                SMU(chCalcell.SMUindex).setCPGA(0)
                SMU(chCalcell.SMUindex).setVoltage(0)
                Thread.Sleep(100)
                Dim p As Point = SMU(chCalcell.SMUindex).getVoltageCurrentLampPow(chCalcell)
                Dim curLampPower As Double = p.Y
                Debug.Print("lamppow " & ch.CalCellChannelIndex & vbTab & curLampPower)
                Dim lampPower As Double = 1000 * curLampPower / ch.calcellValue
                Return Int(lampPower)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message + vbNewLine + ex.StackTrace)
        End Try
        Return 0

    End Function

    ''' <summary>
    ''' Same 0 V reading, but on ch itself and scaled by mainVM.calCellConvFactor. The result is
    ''' only shown as text in lastLampPower, not returned or stored on a channel.
    ''' </summary>
    Private Sub measureLampPowerToMainVM(ch As clsChannelVM)
        'use calcell smu
        Try
            If isDemo = False Then

                SMU(ch.SMUindex).ActivateUnit(ch.ActiveUnitIndex)
                SMU(ch.SMUindex).setToVFIX()
                ch.vpga = 0
                ch.cpga = 0
                'set pga 0 0
                SMU(ch.SMUindex).setVPGA(0)
                ch.currentRangeIndex = 0
                SMU(ch.SMUindex).setCPGA(0)
                SMU(ch.SMUindex).setVoltage(0)
                Thread.Sleep(100)
                Dim p As Point = SMU(ch.SMUindex).getVoltageCurrentLampPow(ch)
                Dim curLampPower As Double = p.Y
                Debug.Print("cal cell cur: " & p.Y)
                Dim lampPower As Double = 1000 * curLampPower / mainVM.calCellConvFactor
                mainVM.lastLampPower = "Lamp Power: " + (lampPower).ToString("f0") + " W/m" + Chr(178)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message + vbNewLine + ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' As an Async Sub it cannot be awaited by its caller. I-V sweeps run on pool threads through
    ''' Task.Run, while the other types run on the calling thread, including their Thread.Sleep
    ''' pauses. flMeasuring stays True until the end.
    ''' </summary>
    Public Async Sub measure(m As clsMeasurement)
        flMeasuring = True
        'check if it is a IV or MPP measurement type and the corresponding settings
        If m.measurementType = eMeasurementType.IV Then
            Dim ch As clsChannelVM = m.owner
            If ch.ivMeasureMode = eIVMeasureMode.fwd Then
                Await Task.Run(Sub() MeasureIV(m.owner, 0))
                If Not m.recurrent Then m.status = eStatus.finished
            ElseIf ch.ivMeasureMode = eIVMeasureMode.bwd Then
                Await Task.Run(Sub() MeasureIV(m.owner, 1))
                If Not m.recurrent Then m.status = eStatus.finished
            ElseIf ch.ivMeasureMode = eIVMeasureMode.both Then
                ' The forward sweep completes before the reverse one starts, so this mode adds two
                ' ivData entries.
                Await Task.Run(Sub() MeasureIV(m.owner, 0))
                Await Task.Run(Sub() MeasureIV(m.owner, 1))
                If Not m.recurrent Then m.status = eStatus.finished
            End If
        Else
            If m.measurementType = eMeasurementType.MPP Then
                measureMPP(m.owner)
            ElseIf m.measurementType = eMeasurementType.TempHum Then
                measureTempHum(m.SMUindex)
            ElseIf m.measurementType = eMeasurementType.LampPower Then
                measureLampPowerToMainVM(m.owner)
            ElseIf m.measurementType = eMeasurementType.TempHumGaltec Then
                measureTempHumGaltec()
            End If
        End If
        'reset datalabels and itervalues and display
        mainVM.setIVParamList()
        ' Recurrent measurements keep their status; every other measurement type is marked
        ' finished here.
        If Not m.recurrent Then m.status = eStatus.finished
        flMeasuring = False
    End Sub



End Module
