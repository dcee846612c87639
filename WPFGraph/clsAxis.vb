''' <summary>
''' One axis of the graph: its title, the range shown, the tick values across that range, and the
''' scales that SetScale replaced, so that undoSetScale can step back through them.
''' </summary>
Public Class clsAxis
    Public Property Title As String
    Public Property MinVal As Double
    Public Property MaxVal As Double
    Public Property TickVal As New List(Of Double)
    Private previousScales As New Stack(Of Double())

    ''' <summary>
    ''' A new axis shows 0 to 1, since the graph draws as soon as it has a size.
    ''' </summary>
    Public Sub New()
        applyScale(0, 1)
    End Sub

    ''' <summary>
    ''' A range that is not a finite number above 0, such as that of an empty curve, leaves the
    ''' scale as it is and is not remembered.
    ''' </summary>
    Public Sub SetScale(min As Double, max As Double)
        Dim range As Double = max - min
        If Not range > 0 Or Double.IsInfinity(range) Then Exit Sub
        previousScales.Push({MinVal, MaxVal})
        applyScale(min, max)
    End Sub

    ''' <summary>
    ''' Goes back one scale per call; with nothing to go back to, the scale stays.
    ''' </summary>
    Public Sub undoSetScale()
        If previousScales.Count > 0 Then
            Dim scale() As Double = previousScales.Pop()
            applyScale(scale(0), scale(1))
        End If
    End Sub

    ''' <summary>
    ''' Ticks fall on a round step, 1, 2 or 5 times a power of ten, that gives about six across the
    ''' range; 0 to 1 gives 0, 0.2, ... 1.
    ''' </summary>
    Private Sub applyScale(min As Double, max As Double)
        MinVal = min
        MaxVal = max
        TickVal.Clear()
        Dim range As Double = max - min
        Dim power As Double = Math.Floor(Math.Log10(range / 5))
        Dim stepSize As Double = 10 ^ power
        Dim mantissa As Double = range / 5 / stepSize
        If mantissa >= 7 Then
            stepSize *= 10
        ElseIf mantissa >= 3 Then
            stepSize *= 5
        ElseIf mantissa >= 1.5 Then
            stepSize *= 2
        End If
        ' Each value is rounded to the step's decimals, so a label never shows floating-point
        ' noise such as 0.30000000000000004.
        Dim decimals As Integer = CInt(Math.Min(15, Math.Max(0, 1 - power)))
        Dim first As Double = Math.Ceiling(min / stepSize - 0.000001)
        Dim count As Double = Math.Floor(max / stepSize + 0.000001) - first
        ' Far from zero, a range too small for distinct doubles gives no sensible count: no ticks.
        If Not (count >= 0 And count <= 20) Then Exit Sub
        For i As Integer = 0 To CInt(count)
            TickVal.Add(Math.Round((first + i) * stepSize, decimals))
        Next
    End Sub
End Class
