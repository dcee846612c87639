Imports System.Globalization
Imports System.Windows
Imports System.Windows.Media


Module mdlHelperFunctions


    ''' <summary>
    ''' Measures a rendered string of text in a textblock, especially helpful for wrapped text and multi-line text
    ''' </summary>
    ''' <param name="txtBlck">The tetblock control to be measured</param>
    ''' <returns>Estimated size of the rendered text</returns>
    Public Function MeasureString(txtBlck As System.Windows.Controls.TextBlock) As Size
        ' Text that wraps within a set width is measured at that width; otherwise it is measured
        ' on unbroken lines and only explicit line breaks add height. pixelsPerDip is fixed at 1.
        Dim ftx As New FormattedText(txtBlck.Text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(txtBlck.FontFamily, txtBlck.FontStyle, txtBlck.FontWeight, txtBlck.FontStretch), txtBlck.FontSize, Brushes.Black, New NumberSubstitution(), 1)
        If txtBlck.TextWrapping <> TextWrapping.NoWrap And txtBlck.Width > 0 Then ftx.MaxTextWidth = txtBlck.Width
        Return New Size(ftx.Width, ftx.Height)
    End Function

    ''' <summary>
    ''' calculate the PV parameters based on the IV points to get most accurate data. MPP valus usually not recorded from C-Probe, so they need to be recalculated
    ''' </summary>
    ''' <param name="ivData">The iv to calculate with</param>
    Public Sub calculateIVprop(ivData As clsIVdata)
        Try
            Dim minVdistantIndex As Integer
            Dim minIdistantIndex As Integer
            Dim mppIndex As Integer
            Dim minVdistant As Double = Double.MaxValue
            Dim minIdistant As Double = Double.MaxValue
            Dim posPowerValue As Double = Double.MinValue
            Dim posPointsCount As Integer

            ' Without points, only PCE is recalculated, from the stored MPPV and MPPI. Example:
            ' 0.5 V × 20 mA with lampPower 1000 and area 1 gives 1000 × 10 / 1000 / 1 = 10.
            If ivData.dataPoints.Count = 0 Then   ' if iv data is null, calculate from the MPPI and MPPV recorded from c-Probe
                ivData.PCE = 1000 * Math.Abs(ivData.MPPV * ivData.MPPI) / ivData.owner.lampPower / ivData.owner.area
            ElseIf ivData.dataPoints.Count >= 3 Then    'full formula for more than 3 pts, can use derivative as well, but I don't want to include that now, to simple
                Dim pt As Point
                ' The loop seeds the values: Voc is X at the smallest |Y|, Isc is Y at the
                ' smallest |X|, and the MPP is the largest X*Y among points with both X and Y ≥ 0.
                ' Ties keep the earliest point.
                For h = 0 To ivData.dataPoints.Count - 1
                    pt = ivData.dataPoints(h)
                    If Math.Abs(pt.Y) < minVdistant Then
                        minVdistant = Math.Abs(pt.Y)
                        minVdistantIndex = h
                        ivData.Voc = pt.X
                    End If
                    If Math.Abs(pt.X) < minIdistant Then
                        minIdistant = Math.Abs(pt.X)
                        minIdistantIndex = h
                        ivData.Isc = pt.Y
                    End If
                    If pt.X >= 0 And pt.Y >= 0 Then
                        posPointsCount += 1
                        If Math.Abs(pt.X * pt.Y) > posPowerValue Then
                            posPowerValue = Math.Abs(pt.X * pt.Y)
                            mppIndex = h
                            ivData.MPPV = pt.X
                            ivData.MPPI = pt.Y
                        End If
                    End If
                Next
                ' Refinement, FF and PCE need more than two points with X and Y both ≥ 0.
                ' Otherwise only the values from the loop remain.
                If posPointsCount > 2 Then
                    Dim pt1 As Point
                    Dim pt2 As Point
                    ' If this step fails, the Voc found by the loop is kept.
                    Try    'calulate Voc
                        ' Voc is where the line through the nearest point and its next neighbour
                        ' crosses Y = 0; near the end the previous neighbour is used instead.
                        ' Example: (0.60, 2) and (0.62, -1) give m = -150, a = 92 and Voc ≈ 0.613.
                        If minVdistantIndex < ivData.dataPoints.Count - 2 Then
                            pt1 = ivData.dataPoints(minVdistantIndex)
                            pt2 = ivData.dataPoints(minVdistantIndex + 1)
                        Else
                            pt1 = ivData.dataPoints(minVdistantIndex - 1)
                            pt2 = ivData.dataPoints(minVdistantIndex)
                        End If
                        If pt1.X <> pt2.X Then
                            Dim m As Double = (pt2.Y - pt1.Y) / (pt2.X - pt1.X)
                            Dim a As Double = pt1.Y - m * pt1.X
                            If m <> 0 Then
                                ivData.Voc = -a / m
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    Try    'calculate Isc
                        ' Isc is the Y intercept of the line through the point nearest X = 0 and
                        ' its previous neighbour, or its next neighbour at index 0.
                        If minIdistantIndex > 0 Then
                            pt1 = ivData.dataPoints(minIdistantIndex - 1)
                            pt2 = ivData.dataPoints(minIdistantIndex)
                        Else
                            pt1 = ivData.dataPoints(minIdistantIndex)
                            pt2 = ivData.dataPoints(minIdistantIndex + 1)
                        End If
                        If pt1.X <> pt2.X Then
                            Dim m As Double = (pt2.Y - pt1.Y) / (pt2.X - pt1.X)
                            Dim a As Double = pt1.Y - m * pt1.X
                            If m <> 0 Then
                                ivData.Isc = a
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    If ivData.owner.area > 0 Then
                        ivData.Jsc = ivData.Isc / ivData.owner.area
                    End If

                    Try   'calculate MPPV and MPPI
                        ' The parabola needs a neighbour on each side.
                        If mppIndex > 0 And mppIndex < ivData.dataPoints.Count - 1 Then
                            pt1 = New Point(ivData.dataPoints(mppIndex - 1).X, -ivData.dataPoints(mppIndex - 1).X * ivData.dataPoints(mppIndex - 1).Y)
                            pt2 = New Point(ivData.dataPoints(mppIndex).X, -ivData.dataPoints(mppIndex).X * ivData.dataPoints(mppIndex).Y)
                            Dim pt3 As New Point(ivData.dataPoints(mppIndex + 1).X, -ivData.dataPoints(mppIndex + 1).X * ivData.dataPoints(mppIndex + 1).Y)
                            Dim m3x3(2, 2) As Double
                            m3x3(0, 0) = pt1.X ^ 2   ' a
                            m3x3(0, 1) = pt1.X ' b
                            m3x3(0, 2) = 1
                            m3x3(1, 0) = pt2.X ^ 2
                            m3x3(1, 1) = pt2.X
                            m3x3(1, 2) = 1
                            m3x3(2, 0) = pt3.X ^ 2
                            m3x3(2, 1) = pt3.X
                            m3x3(2, 2) = 1
                            ' Rows are [V², V, 1], so the determinant is zero exactly when two of
                            ' the three voltages coincide.
                            Dim det As Double = Determinant3X3Matrix(m3x3)
                            If det <> 0 Then
                                Dim im3x3(2, 2) As Double
                                im3x3 = Invert3X3Matrix(m3x3)
                                Dim va As Double
                                Dim vb As Double
                                Dim vc As Double
                                ' This computes [va, vb, vc] = inverse × [P1, P2, P3].
                                va = im3x3(0, 0) * pt1.Y + im3x3(0, 1) * pt2.Y + im3x3(0, 2) * pt3.Y
                                vb = im3x3(1, 0) * pt1.Y + im3x3(1, 1) * pt2.Y + im3x3(1, 2) * pt3.Y
                                vc = im3x3(2, 0) * pt1.Y + im3x3(2, 1) * pt2.Y + im3x3(2, 2) * pt3.Y
                                If va <> 0 And vb <> 0 Then
                                    ' v is the vertex of the parabola, and I = -P(v)/v turns the
                                    ' fitted power back into current. Example: (0.4, 20), (0.5,
                                    ' 18) and (0.6, 12) give va = 140, vb = -136, vc = 24, so v ≈
                                    ' 0.486 and I ≈ 18.6.
                                    Dim v As Double = -vb / (2 * va)
                                    Dim i As Double = -(va * v ^ 2 + vb * v + vc) / v
                                    ivData.MPPV = v
                                    ivData.MPPI = i
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    ' Example: 0.486 × 18.6 ≈ 9.04, and Voc 0.61 × Isc 20 = 12.2, so FF ≈ 74.
                    ivData.FF = 100 * Math.Abs(ivData.MPPV * ivData.MPPI) / Math.Abs(ivData.Voc * ivData.Isc)
                    ivData.PCE = 1000 * Math.Abs(ivData.MPPV * ivData.MPPI) / ivData.owner.lampPower / ivData.owner.area
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the determinant of a 3x3 matrix for simultaneous solving of 3 equations with 3 unknowns using inversion matrix
    ''' </summary>
    ''' <param name="M">The  3x3 matrix</param>
    ''' <returns>The value of the Determinant</returns>
    Public Function Determinant3X3Matrix(M(,) As Double) As Double
        ' This is a cofactor expansion along the first column.
        Return M(0, 0) * (M(2, 2) * M(1, 1) - M(2, 1) * M(1, 2)) - M(1, 0) * (M(2, 2) * M(0, 1) - M(2, 1) * M(0, 2)) + M(2, 0) * (M(1, 2) * M(0, 1) - M(1, 1) * M(0, 2))
    End Function

    ''' <summary>
    ''' Returns a inverted 3x3 matrix for simultaneous solving of 3 equations with 3 unknowns
    ''' </summary>
    ''' <param name="M"></param>
    ''' <returns></returns>
    Public Function Invert3X3Matrix(M(,) As Double) As Double(,)
        Dim det As Double = Determinant3X3Matrix(M)
        Dim Mi(2, 2) As Double
        ' A singular matrix returns all zeros; calculateIVprop checks the determinant before
        ' calling.
        If det = 0 Then
            Return Mi
        End If
        ' Each entry is the adjugate (the transposed cofactor) divided by the determinant.
        Mi(0, 0) = (M(2, 2) * M(1, 1) - M(2, 1) * M(1, 2)) / det
        Mi(0, 1) = -(M(2, 2) * M(0, 1) - M(2, 1) * M(0, 2)) / det
        Mi(0, 2) = (M(1, 2) * M(0, 1) - M(1, 1) * M(0, 2)) / det
        Mi(1, 0) = -(M(2, 2) * M(1, 0) - M(2, 0) * M(1, 2)) / det
        Mi(1, 1) = (M(2, 2) * M(0, 0) - M(2, 0) * M(0, 2)) / det
        Mi(1, 2) = -(M(1, 2) * M(0, 0) - M(1, 0) * M(0, 2)) / det
        Mi(2, 0) = (M(2, 1) * M(1, 0) - M(2, 0) * M(1, 1)) / det
        Mi(2, 1) = -(M(2, 1) * M(0, 0) - M(2, 0) * M(0, 1)) / det
        Mi(2, 2) = (M(1, 1) * M(0, 0) - M(1, 0) * M(0, 1)) / det
        Return Mi
    End Function

End Module
