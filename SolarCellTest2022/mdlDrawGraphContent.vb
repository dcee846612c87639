' Turns the selected channel's stored IV measurements into point lists and sets axis titles and
' ranges for the IV graph and the time study graph held on mainVM. setupIVgraph and
' setupTimeStudyGraph apply fixed default ranges chosen by display option and sign convention.
' getIVcurves, getIVcurveFrom and getTimeStudyCurve build the points. scaleIVgraph and
' scaleTimeStudyGraph replace the ranges with ones fitted to the data. Every routine reads shared
' state on mainVM (selectedChannel, signConventionIndex, maxIVtoShow), so those must be set before
' any of them is called. The per-option transform (current, current density, power, log current)
' is written out three times, and the copies match each other.
Imports System.Windows
Imports System.Windows.Media

Module mdlDrawGraphContent

    ''' <summary>
    ''' Sets the initial values for the IV graph. This function needs to be called when selected channel changes or IV display option changes
    ''' </summary>
    Public Sub setupIVgraph()
        Try
            ' The channel is read once. Any failure here or below is shown in a message box with
            ' its stack trace and is not passed to the caller.
            Dim theChannel As clsChannelVM = mainVM.selectedChannel
            With mainVM.ivGraph
                .xAxis.Title = "Voltage (V)"
                ' The x range comes from the channel's sweep limits, so this routine has to run
                ' again after those limits change.
                .xAxis.SetScale(theChannel.minVoltage, theChannel.maxVoltage)

                ' An index outside 0 to 3 leaves the y axis title and range as they were, but the
                ' x axis is still set and the graph is still redrawn.
                Select Case theChannel.ivDispOptionIndex
                    Case 0  ' Current
                        .yAxis.Title = "Current (mA)"
                        ' With convention 1 the range is -1 to 25. Any other value mirrors it to
                        ' -25 to 1.
                        If mainVM.signConventionIndex = 1 Then
                            .yAxis.SetScale(-1, 25)
                        Else
                            .yAxis.SetScale(-25, 1)
                        End If
                    Case 1  ' Current Density
                        .yAxis.Title = "Current Density (mA/cm²)"
                        If mainVM.signConventionIndex = 1 Then
                            .yAxis.SetScale(-1, 25)
                        Else
                            .yAxis.SetScale(-25, 1)
                        End If
                    Case 2  ' Power
                        .yAxis.Title = "Power (mW)"
                        ' Power keeps one range whatever the sign convention, because getIVcurves
                        ' plots X*Y with no sign flip.
                        .yAxis.SetScale(-1, 25)
                    Case 3  ' log(I)
                        .yAxis.Title = "log(I)"
                        ' The points are log10 of the current in amps, so -5 to 0 covers 0.01 mA
                        ' up to 1000 mA.
                        .yAxis.SetScale(-5, 0)
                End Select
                .RedrawAll()
            End With
        Catch ex As Exception
            MessageBox.Show(ex.Message + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a list of IV curves of the selected channel to the drawing function
    ''' </summary>
    ''' <returns></returns>
    Public Function getIVcurves() As List(Of clsIVcurve)
        ' A new list is built on each call. It stays empty when there are no stored curves and no
        ' tempIV points. After an exception it holds only the curves finished before the failure.
        Dim curveList As New List(Of clsIVcurve)
        Try
            If mainVM.selectedChannel.ivData.Count > 0 Then
                Dim ii As Integer = 0
                ' Only the newest maxIVtoShow curves are drawn, as the parameter list shows. Example:
                ' with 12 stored and maxIVtoShow 5, i runs from 7 to 11.
                If mainVM.selectedChannel.ivData.Count > mainVM.maxIVtoShow Then ii = mainVM.selectedChannel.ivData.Count - mainVM.maxIVtoShow
                For i = ii To mainVM.selectedChannel.ivData.Count - 1
                    Dim ivCurve As New clsIVcurve
                    Dim theIVdata As clsIVdata = mainVM.selectedChannel.ivData(i)
                    ' When a curve is selected, only that index is red and every other curve is
                    ' gray. If the selected index is older than the first drawn index, every drawn
                    ' curve is gray; for example, with 12 stored, maxIVtoShow 5 and selection 3,
                    ' indices 7 to 11 are all gray. With no selection (-1), the newest curve is
                    ' red.
                    If mainVM.selectedChannel.selectedIVindex > -1 Then
                        If i = mainVM.selectedChannel.selectedIVindex Then
                            ivCurve.lineBrush = Brushes.Red
                        Else
                            ivCurve.lineBrush = Brushes.LightGray
                        End If
                    Else
                        If i < mainVM.selectedChannel.ivData.Count - 1 Then
                            ivCurve.lineBrush = Brushes.LightGray
                        Else
                            ivCurve.lineBrush = Brushes.Red
                        End If
                    End If

                    Select Case mainVM.selectedChannel.ivDispOptionIndex
                        Case 0  ' Current
                            For j = 0 To theIVdata.dataPoints.Count - 1
                                ' Convention 0 negates the measured current, so a reading of -18
                                ' mA is plotted as +18.
                                If mainVM.signConventionIndex = 0 Then     ' if measure -I, -V
                                    ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, -theIVdata.dataPoints(j).Y))
                                Else   ' if measure J, +V
                                    ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, theIVdata.dataPoints(j).Y))
                                End If
                            Next
                        Case 1  ' Current Density
                            Dim tempArea As Double = mainVM.selectedChannel.area
                            ' An area of 0 is replaced by 1 to avoid dividing by zero, so the
                            ' density equals the raw current. A negative area is not caught.
                            If tempArea = 0 Then
                                tempArea = 1
                            End If
                            For j = 0 To theIVdata.dataPoints.Count - 1
                                If mainVM.signConventionIndex = 0 Then     ' if measure -I, -V
                                    ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, -theIVdata.dataPoints(j).Y / tempArea))
                                Else   ' if measure J, +V
                                    ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, theIVdata.dataPoints(j).Y / tempArea))
                                End If
                            Next
                        Case 2  ' Power
                            For j = 0 To theIVdata.dataPoints.Count - 1
                                ' X in V times Y in mA gives mW, which matches the axis title. The
                                ' sign comes straight from the data.
                                ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, theIVdata.dataPoints(j).X * theIVdata.dataPoints(j).Y))
                            Next
                        Case 3  ' log(I)
                            For j = 0 To theIVdata.dataPoints.Count - 1
                                ' Zero currents are skipped because log10(0) is negative infinity.
                                ' Dividing by 1000 turns mA into A, so -2 mA plots at
                                ' log10(0.002), about -2.7.
                                If theIVdata.dataPoints(j).Y <> 0 Then
                                    ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, Math.Log10(Math.Abs(theIVdata.dataPoints(j).Y / 1000))))
                                End If
                            Next
                    End Select
                    ' The curve is added even when it holds no points, which happens with an
                    ' unknown option index or with log(I) when every current is zero.
                    curveList.Add(ivCurve)
                Next
            End If

            ' tempIV is added after the stored curves, so it is always last in the list. It is
            ' always red, whatever is selected.
            If mainVM.selectedChannel.tempIV.dataPoints.Count > 0 Then
                Dim ivCurve As New clsIVcurve
                ivCurve.lineBrush = Brushes.Red
                Dim theIVdata As clsIVdata = mainVM.selectedChannel.tempIV

                Select Case mainVM.selectedChannel.ivDispOptionIndex
                    Case 0  ' Current
                        For j = 0 To theIVdata.dataPoints.Count - 1
                            If mainVM.signConventionIndex = 0 Then     ' if measure -I, -V
                                ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, -theIVdata.dataPoints(j).Y))
                            Else   ' if measure J, +V
                                ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, theIVdata.dataPoints(j).Y))
                            End If
                        Next
                    Case 1  ' Current Density
                        ' Same area rule as for the stored curves: a zero area counts as 1.
                        Dim tempArea As Double = mainVM.selectedChannel.area
                        If tempArea = 0 Then
                            tempArea = 1
                        End If
                        For j = 0 To theIVdata.dataPoints.Count - 1
                            If mainVM.signConventionIndex = 0 Then     ' if measure -I, -V
                                ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, -theIVdata.dataPoints(j).Y / tempArea))
                            Else   ' if measure J, +V
                                ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, theIVdata.dataPoints(j).Y / tempArea))
                            End If
                        Next
                    Case 2  ' Power
                        For j = 0 To theIVdata.dataPoints.Count - 1
                            ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, theIVdata.dataPoints(j).X * theIVdata.dataPoints(j).Y))
                        Next
                    Case 3  ' log(I)
                        For j = 0 To theIVdata.dataPoints.Count - 1
                            If theIVdata.dataPoints(j).Y <> 0 Then
                                ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, Math.Log10(Math.Abs(theIVdata.dataPoints(j).Y / 1000))))
                            End If
                        Next
                End Select
                ' At most one extra curve is added, so the list holds up to maxIVtoShow plus one
                ' entries.
                curveList.Add(ivCurve)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message + vbCrLf + ex.StackTrace)
        End Try
        Return curveList
    End Function

    ''' <summary>
    ''' Returns an IV curve of the selected channel based on channel and iv index
    ''' </summary>
    ''' <param name="ch"></param>
    ''' <param name="ivIndex"></param>
    ''' <returns></returns>
    Private Function getIVcurveFrom(ch As clsChannelVM, ivIndex As Integer) As clsIVcurve
        ' The returned curve has only its points filled in. No lineBrush is set.
        Dim ivCurve As New clsIVcurve
        ' An index below 0, as with no curve selected, or at or past the end of ivData returns an
        ' empty curve.
        If ivIndex >= 0 And ch.ivData.Count > ivIndex Then
            Dim theIVdata As clsIVdata = ch.ivData(ivIndex)
            Select Case ch.ivDispOptionIndex
                Case 0  ' Current
                    For j = 0 To theIVdata.dataPoints.Count - 1
                        If mainVM.signConventionIndex = 0 Then     ' if measure -I, -V
                            ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, -theIVdata.dataPoints(j).Y))
                        Else   ' if measure J, +V
                            ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, theIVdata.dataPoints(j).Y))
                        End If
                    Next
                Case 1  ' Current Density
                    ' The area comes from mainVM.selectedChannel, not from ch. The sign convention
                    ' is also the global one. The only caller here passes the selected channel.
                    Dim tempArea As Double = mainVM.selectedChannel.area
                    If tempArea = 0 Then
                        tempArea = 1
                    End If
                    For j = 0 To theIVdata.dataPoints.Count - 1
                        If mainVM.signConventionIndex = 0 Then     ' if measure -I, -V
                            ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, -theIVdata.dataPoints(j).Y / tempArea))
                        Else   ' if measure J, +V
                            ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, theIVdata.dataPoints(j).Y / tempArea))
                        End If
                    Next
                Case 2  ' Power
                    For j = 0 To theIVdata.dataPoints.Count - 1
                        ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, theIVdata.dataPoints(j).X * theIVdata.dataPoints(j).Y))
                    Next
                Case 3  ' log(I)
                    For j = 0 To theIVdata.dataPoints.Count - 1
                        If theIVdata.dataPoints(j).Y <> 0 Then
                            ivCurve.pts.Add(New Point(theIVdata.dataPoints(j).X, Math.Log10(Math.Abs(theIVdata.dataPoints(j).Y / 1000))))
                        End If
                    Next
            End Select
        End If
        ' The curve has no points when the index is out of range or the display option is not 0 to
        ' 3.
        Return ivCurve
    End Function


    ''' <summary>
    ''' Sets the timeStudy graph's parameters, needs to run then switching selected channel or display options
    ''' </summary>
    Public Sub setupTimeStudyGraph()
        ' Unlike setupIVgraph, this routine has no Try, so an exception goes up to the caller.
        Dim theChannel As clsChannelVM = mainVM.selectedChannel
        With mainVM.timeStudyGraph

            .xAxis.Title = "Time (min)"
            ' The x range is set by the shared helper, so it follows the channel's elapsed study
            ' time and not a fixed span.
            setTimestudyGraphXaxis(theChannel)

            ' An index outside 0 to 7 leaves the y axis title and range unchanged.
            Select Case theChannel.timeDispOptionIndex
                Case 0
                    .yAxis.Title = "PCE (%)"
                    .yAxis.SetScale(0, 20)
                Case 1
                    .yAxis.Title = "Voc (V)"
                    .yAxis.SetScale(0, 1)
                Case 2
                    .yAxis.Title = "Isc (mA)"
                    ' Convention 0 gets -1 to 25 because getTimeStudyCurve negates Isc for it.
                    ' Convention 1 gets -25 to 1. Any other value keeps the previous range.
                    If mainVM.signConventionIndex = 0 Then
                        .yAxis.SetScale(-1, 25)
                    ElseIf mainVM.signConventionIndex = 1 Then
                        .yAxis.SetScale(-25, 1)
                    End If
                Case 3
                    .yAxis.Title = "Jsc (mA/cm²)"
                    If mainVM.signConventionIndex = 0 Then
                        .yAxis.SetScale(-1, 25)
                    ElseIf mainVM.signConventionIndex = 1 Then
                        .yAxis.SetScale(-25, 1)
                    End If
                Case 4
                    .yAxis.Title = "FF (%)"
                    .yAxis.SetScale(0, 100)
                Case 5
                    .yAxis.Title = "MPP V (V)"
                    .yAxis.SetScale(0, 1)
                Case 6
                    .yAxis.Title = "MPP I (mA)"
                    If mainVM.signConventionIndex = 0 Then
                        .yAxis.SetScale(-1, 25)
                    ElseIf mainVM.signConventionIndex = 1 Then
                        .yAxis.SetScale(-25, 1)
                    End If
                Case 7
                    .yAxis.Title = "MPP Pow. (mW)"
                    ' Power needs no sign handling because getTimeStudyCurve plots the absolute
                    ' value of MPPV*MPPI.
                    .yAxis.SetScale(-1, 25)
            End Select
            ' The redraw comes after both axes are set, so a single repaint shows the new titles
            ' and ranges.
            .RedrawAll()
        End With
    End Sub

    ''' <summary>
    ''' Set's the xaxis ranges for time study graphs. Needs to be run after new iv is taken
    ''' </summary>
    ''' <param name="ch"></param>
    Public Sub setTimestudyGraphXaxis(ch As clsChannelVM)
        With mainVM.timeStudyGraph
            ' The integer division binds tighter than the addition, so the result is the next
            ' multiple of 5 above the rounded minutes. For example, 12.6 rounds to 13, 13\5 is 2,
            ' and (1+2)*5 gives 15. An elapsed time of 0 gives 5. Math.Round uses banker's
            ' rounding, so 2.5 becomes 2.
            Dim maxPos As Integer = 5 * (1 + Math.Round(ch.elapsedTimeStudyMinutes) \ 5)
            .xAxis.SetScale(0, maxPos)
        End With
    End Sub

    ''' <summary>
    ''' Returns a time study curve of the selected channel to the drawing function
    ''' </summary>
    ''' <returns></returns>
    Public Function getTimeStudyCurve(ch As clsChannelVM) As List(Of Point)
        ' The list gets one point per stored IV, in list order. tempIV is not included.
        Dim tsCurve As New List(Of Point)
        If ch.ivData.Count > 0 Then
            ' Times are measured from the first entry's timestamp. If the list is not in time
            ' order, later entries can get negative x values.
            Dim startTime As DateTime = ch.ivData(0).timeStamp
            For i = 0 To ch.ivData.Count - 1
                Dim cIV As clsIVdata = ch.ivData(i)
                Dim mTime As DateTime = cIV.timeStamp

                ' Fractional minutes are kept, so 90 seconds gives x = 1.5.
                Dim tDiff As Double = (mTime - startTime).TotalSeconds / 60
                Dim newPt As Point

                ' An unknown option index plots 0 for every point.
                Dim theValue As Double = 0
                Select Case ch.timeDispOptionIndex
                    Case 0
                        theValue = cIV.PCE
                    Case 1
                        theValue = cIV.Voc
                    Case 2
                        If mainVM.signConventionIndex = 0 Then
                            theValue = -cIV.Isc
                        ElseIf mainVM.signConventionIndex = 1 Then
                            theValue = cIV.Isc
                        End If
                    Case 3
                        ' When the area is 0 or less, the Jsc point is still added, but with value
                        ' 0.
                        If ch.area > 0 Then
                            If mainVM.signConventionIndex = 0 Then
                                theValue = -cIV.Isc / ch.area
                            ElseIf mainVM.signConventionIndex = 1 Then
                                theValue = cIV.Isc / ch.area
                            End If

                        End If
                    Case 4
                        theValue = cIV.FF
                    Case 5
                        theValue = cIV.MPPV
                    Case 6
                        If mainVM.signConventionIndex = 0 Then
                            theValue = -cIV.MPPI
                        ElseIf mainVM.signConventionIndex = 1 Then
                            theValue = cIV.MPPI
                        End If
                    Case 7
                        ' The absolute value makes power positive under either sign convention.
                        theValue = Math.Abs(cIV.MPPV * cIV.MPPI)
                End Select
                newPt = New Point(tDiff, theValue)
                tsCurve.Add(newPt)
            Next
        End If
        Return tsCurve
    End Function

    ''' <summary>
    ''' This subroutine scales the Z -axis range of the IV Graph. It's run after a new IV is completed and when the z-scaling button is clicked
    ''' It will auto scale both x and y
    ''' </summary>
    Public Sub scaleIVgraph()
        ' Only the selected stored curve is used for scaling. Other drawn curves and tempIV can
        ' fall outside the new range.
        Dim theChannel As clsChannelVM = mainVM.selectedChannel
        Dim theIVcurve As clsIVcurve = getIVcurveFrom(theChannel, theChannel.selectedIVindex)
        Try
            Dim minX As Double = Double.MaxValue
            Dim maxX As Double = Double.MinValue
            Dim minY As Double = Double.MaxValue
            Dim maxY As Double = Double.MinValue
            For i = 0 To theIVcurve.pts.Count - 1
                If theIVcurve.pts(i).X < minX Then
                    minX = theIVcurve.pts(i).X
                End If
                If theIVcurve.pts(i).X > maxX Then
                    maxX = theIVcurve.pts(i).X
                End If
                If theIVcurve.pts(i).Y < minY Then
                    minY = theIVcurve.pts(i).Y
                End If
                If theIVcurve.pts(i).Y > maxY Then
                    maxY = theIVcurve.pts(i).Y
                End If
            Next
            ' The y axis gets 10% of its span as padding at each end, and the x axis gets none.
            ' For example, minY -20 and maxY 2 give a margin of 2.2 and a range of -22.2 to 4.2.
            Dim yMargin As Double = Math.Abs(maxY - minY) / 10
            mainVM.ivGraph.xAxis.SetScale(minX, maxX)
            mainVM.ivGraph.yAxis.SetScale(minY - yMargin, maxY + yMargin)
            ' This routine only sets needToRedrawIV and does not call RedrawAll. Any exception is
            ' silently ignored and leaves the axes as they were.
            mainVM.needToRedrawIV = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' This subroutine scales the axis ranges of the time study graph of the selected channel
    ''' It will auto scale both x and y
    ''' </summary>
    Public Sub scaleTimeStudyGraph()
        ' With no stored IVs the axes are left as they are.
        If mainVM.selectedChannel.ivData.Count > 0 Then
            Try
                Dim theTimeStudyPts As List(Of Point) = getTimeStudyCurve(mainVM.selectedChannel)
                Dim minX As Double = Double.MaxValue
                Dim maxX As Double = Double.MinValue
                Dim minY As Double = Double.MaxValue
                Dim maxY As Double = Double.MinValue
                For i = 0 To theTimeStudyPts.Count - 1
                    If theTimeStudyPts(i).X < minX Then
                        minX = theTimeStudyPts(i).X
                    End If
                    If theTimeStudyPts(i).X > maxX Then
                        maxX = theTimeStudyPts(i).X
                    End If
                    If theTimeStudyPts(i).Y < minY Then
                        minY = theTimeStudyPts(i).Y
                    End If
                    If theTimeStudyPts(i).Y > maxY Then
                        maxY = theTimeStudyPts(i).Y
                    End If
                Next
                Dim yMargin As Double = Math.Abs(maxY - minY) / 10
                Dim tDiffX As Double = maxX - minX
                ' A span of 5 minutes or less is shown as a fixed 0 to 5. A longer span runs from
                ' the first point to one minute past the last.
                If tDiffX > 5 Then
                    mainVM.timeStudyGraph.xAxis.SetScale(minX, maxX + 1)
                Else
                    mainVM.timeStudyGraph.xAxis.SetScale(0, 5)
                End If
                ' A margin under 1 is replaced by a fixed 0.5 at each end. For example, Voc values
                ' from 0.55 to 0.60 give a margin of 0.005, so the axis becomes 0.05 to 1.10.
                If yMargin >= 1 Then
                    mainVM.timeStudyGraph.yAxis.SetScale(minY - yMargin, maxY + yMargin)
                Else
                    mainVM.timeStudyGraph.yAxis.SetScale(minY - 0.5, maxY + 0.5)
                End If
                ' This routine redraws at once and also sets the redraw flag, unlike scaleIVgraph,
                ' which only sets its flag.
                mainVM.timeStudyGraph.RedrawAll()
                mainVM.needToRedrawTimeStudyGraph = True
            Catch ex As Exception
            End Try
        End If
    End Sub

End Module
