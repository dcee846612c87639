' Draws a zoomable 2D plot inside a WPF control. Data values become pixels through the Xs/Ys
' mappings, which use the current axis ranges, and Xr/Yr turn pixels back into data values.
' RedrawAll clears the three canvases, redraws the ticks, grid, axes and titles, and then raises
' NeedToRedraw. Listeners must then call the DrawPolyLine methods again, because clearing
' graphCanvas removes every series. A left-button drag draws a selection rectangle, and releasing
' the button sets both axis scales to the selected region. Context-menu items undo the scaling or
' open a dialog to enter the limits.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Shapes
Partial Public Class WPFgraph
    ''' <summary>
    ''' mp1 is where the drag started and mp2 is the latest drag point, both in graphCanvas
    ''' coordinates. Because the mouse handlers are attached to the whole control, these can fall
    ''' outside graphCanvas or be negative.
    ''' </summary>
    Dim mp1 As New Point(0, 0)
    Dim mp2 As New Point(0, 0)
    ''' <summary>
    ''' Read only by DrawAxes; changing either flag has no effect until the next RedrawAll.
    ''' </summary>
    Dim mDrawAxes As Boolean = True
    ''' <summary>
    ''' A single rectangle is reused for every drag; RedrawAll removes it from graphCanvas along
    ''' with everything else.
    ''' </summary>
    Private selectionRect As New Rectangle
    ''' <summary>
    ''' Filled in Loaded from graphCanvas's own ContextMenu.
    ''' </summary>
    Public CntxtMnu As ContextMenu
    Dim mDrawGrid As Boolean = True
    Public Property flDrawAxes As Boolean
        Get
            Return mDrawAxes
        End Get
        Set(ByVal value As Boolean)
            mDrawAxes = value
        End Set
    End Property
    Public Property flDrawGrid As Boolean
        Get
            Return mDrawGrid
        End Get
        Set(value As Boolean)
            mDrawGrid = value
        End Set
    End Property
    ''' <summary>
    ''' Raised at the end of RedrawAll, after graphCanvas has been cleared, so that listeners can
    ''' draw their series again at the new scale.
    ''' </summary>
    Public Event NeedToRedraw()
    Public Property xAxis As New clsAxis
    Public Property yAxis As New clsAxis
    Dim _xAxisTitle As String
    Dim _yAxisTitle As String
    ''' <summary>
    ''' The setter also copies the text to the axis Title, which is the value
    ''' DrawAxisTitlesAndPlotTitle reads. It does not trigger a redraw.
    ''' </summary>
    Public Property xAxisTitle As String
        Get
            Return _xAxisTitle
        End Get
        Set(ByVal value As String)
            _xAxisTitle = value
            xAxis.Title = value
        End Set
    End Property
    Public Property yAxisTitle As String
        Get
            Return _yAxisTitle
        End Get
        Set(ByVal value As String)
            _yAxisTitle = value
            yAxis.Title = value
        End Set
    End Property
    ''' <summary>
    ''' Adds a label and a 5-unit tick mark for every axis tick value to the scale canvases. Each
    ''' axis has its own Try, so an error on the x axis is shown in a message box and the y ticks
    ''' are still drawn.
    ''' </summary>
    Private Sub DrawTicks()
        Dim textblok As TextBlock = New TextBlock
        textblok.FontFamily = New FontFamily("Segoe UI")
        textblok.FontSize = 12
        Dim X As Integer = 0
        Dim Y As Integer = 0
        Dim i As Integer = 0
        Try
            For i = 0 To xAxis.TickVal.Count - 1
                ' XsXaxis works in canvasXscale coordinates; CInt rounds the position to a whole
                ' unit.
                X = CInt(Me.XsXaxis(xAxis.TickVal(i)))
                Y = 0
                textblok = New TextBlock
                textblok.Text = xAxis.TickVal(i).ToString
                textblok.Foreground = Brushes.Black
                Dim formattedstring As FormattedText = New FormattedText(textblok.Text, Globalization.CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, New Typeface("SegoeUI"), 12, Brushes.Black)
                ' Centres the label horizontally on the tick and puts its top 5 units down, just
                ' below the tick line that runs from 0 to 5.
                textblok.Margin = New Thickness(X - (formattedstring.Width / 2), Y + 5, 0, 0)
                textblok.HorizontalAlignment = HorizontalAlignment.Left
                textblok.VerticalAlignment = VerticalAlignment.Top
                Me.canvasXscale.Children.Add(textblok)
                Dim tickline As Line = New Line
                tickline.Stroke = Brushes.Black
                tickline.StrokeThickness = 1

                tickline.X1 = X
                tickline.X2 = X
                tickline.Y1 = Y
                tickline.Y2 = Y + 5
                Me.canvasXscale.Children.Add(tickline)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Try
            For i = 0 To yAxis.TickVal.Count - 1
                ' The y tick marks run from 45 to 50. Each label ends 5 units left of the tick, so
                ' its right edge is at 40, and it is centred vertically on the tick.
                X = 45
                Y = CInt(Me.YsYaxis(yAxis.TickVal(i)))
                textblok = New TextBlock
                textblok.Text = yAxis.TickVal(i).ToString
                textblok.Foreground = Brushes.Black
                Dim formattedstring As FormattedText = New FormattedText(textblok.Text, Globalization.CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, New Typeface("SegoeUI"), 12, Brushes.Black)
                textblok.Margin = New Thickness(X - formattedstring.Width - 5, Y - (formattedstring.Height / 2), 0, 0)
                textblok.HorizontalAlignment = HorizontalAlignment.Left
                textblok.VerticalAlignment = VerticalAlignment.Top
                Me.canvasYscale.Children.Add(textblok)
                Dim tickline As Line = New Line
                tickline.Stroke = Brushes.Black
                tickline.StrokeThickness = 1
                tickline.X1 = X
                tickline.X2 = X + 5
                tickline.Y1 = Y
                tickline.Y2 = Y
                Me.canvasYscale.Children.Add(tickline)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Clipping keeps grid and axis lines inside the plot area, for example the line at Xs(0) when
    ''' 0 lies outside the x range.
    ''' </summary>
    Private Sub WPFgraph_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles MyBase.Loaded
        Me.graphCanvas.ClipToBounds = True
        Me.CntxtMnu = Me.graphCanvas.ContextMenu
        With Me.selectionRect
            .Stroke = Brushes.Black
            .StrokeThickness = 1
        End With
        Me.RedrawAll()
    End Sub
    Public Sub RedrawAll()
        ' Skips drawing before layout has given the control a size, because the mappings divide
        ' and scale by the actual canvas sizes.
        If Me.ActualWidth > 0 And Me.ActualHeight > 0 Then
            Me.canvasXscale.Children.Clear()
            Me.canvasYscale.Children.Clear()
            Me.graphCanvas.Children.Clear()
            Me.DrawTicks()
            Me.DrawAxes()
            Me.DrawAxisTitlesAndPlotTitle()
            RaiseEvent NeedToRedraw()
        End If
    End Sub
    ''' <summary>
    ''' Equals Xs(x) + 51, which places a tick in canvasXscale coordinates rather than graphCanvas
    ''' coordinates.
    ''' </summary>
    Private Function XsXaxis(ByVal x As Double) As Double
        XsXaxis = 50 + ((graphCanvas.ActualWidth + 1) * (x - xAxis.MinVal)) / _
            (xAxis.MaxVal - xAxis.MinVal)
    End Function
    ''' <summary>
    ''' Maps MaxVal to 5 and MinVal to ActualHeight + 7 in canvasYscale coordinates, using a scale
    ''' of ActualHeight + 2 where Ys uses ActualHeight + 1.
    ''' </summary>
    Private Function YsYaxis(ByVal y As Double) As Double
        YsYaxis = 5 + ((graphCanvas.ActualHeight + 2) * (1 - (y - yAxis.MinVal) / _
            (yAxis.MaxVal - yAxis.MinVal)))
    End Function
    ''' <summary>
    ''' Maps MinVal to -1 and MaxVal to ActualWidth. For example, with a width of 399 and a range of
    ''' 0 to 100, Xs(50) = 400*50/100 - 1 = 199, and Xr(199) gives back 50.
    ''' </summary>
    Private Function Xs(ByVal x As Double) As Double
        Xs = ((graphCanvas.ActualWidth + 1) * (x - xAxis.MinVal)) / _
            (xAxis.MaxVal - xAxis.MinVal) - 1
    End Function
    Private Function Xr(ByVal x As Double) As Double
        'inverse of Xs
        Xr = xAxis.MinVal + ((x + 1) * (xAxis.MaxVal - xAxis.MinVal)) / _
            (graphCanvas.ActualWidth + 1)
    End Function
    ''' <summary>
    ''' The pixel y axis points downward, so MinVal maps to ActualHeight and MaxVal maps to -1.
    ''' </summary>
    Private Function Ys(ByVal y As Double) As Double
        Ys = graphCanvas.ActualHeight - _
            ((graphCanvas.ActualHeight + 1) * (y - yAxis.MinVal) _
            / (yAxis.MaxVal - yAxis.MinVal))
    End Function
    ''' <summary>
    ''' Example: with a height of 399 and a range of 0 to 100, Yr(300) = 99*100/400 = 24.75.
    ''' </summary>
    Private Function Yr(ByVal y As Double) As Double
        'inverse of Ys
        Yr = yAxis.MinVal + ((graphCanvas.ActualHeight - y) * _
            (yAxis.MaxVal - yAxis.MinVal)) / (graphCanvas.ActualHeight + 1)
    End Function
    ''' <summary>
    ''' Draws light-gray grid lines across the whole plot at every tick value, then black axis lines
    ''' at data value 0. Because the grid is added first, the axes are drawn on top of it.
    ''' </summary>
    Public Sub DrawAxes()
        'first draw the grid lines
        If mDrawGrid Then
            Dim i As Integer
            For i = 0 To yAxis.TickVal.Count - 1
                Dim ln As New Line
                ln.Stroke = Brushes.LightGray
                ln.StrokeThickness = 1
                ln.X1 = 0
                ln.Y1 = Ys(yAxis.TickVal(i))
                ln.X2 = graphCanvas.ActualWidth
                ln.Y2 = Ys(yAxis.TickVal(i))
                Me.graphCanvas.Children.Add(ln)
            Next
            For i = 0 To xAxis.TickVal.Count - 1
                Dim ln As New Line
                ln.Stroke = Brushes.LightGray
                ln.StrokeThickness = 1
                ln.X1 = Xs(xAxis.TickVal(i))
                ln.Y1 = 0
                ln.X2 = Xs(xAxis.TickVal(i))
                ln.Y2 = graphCanvas.ActualHeight
                Me.graphCanvas.Children.Add(ln)
            Next
        End If
        If mDrawAxes Then
            Dim axesline As Line
            axesline = New Line
            axesline.Stroke = Brushes.Black
            axesline.StrokeThickness = 1
            axesline.X1 = 0
            axesline.Y1 = Ys(0)
            axesline.X2 = graphCanvas.ActualWidth
            axesline.Y2 = Ys(0)
            Me.graphCanvas.Children.Add(axesline)

            axesline = New Line
            axesline.Stroke = Brushes.Black
            axesline.StrokeThickness = 1
            axesline.X1 = Xs(0)
            axesline.Y1 = 0
            axesline.X2 = Xs(0)
            axesline.Y2 = graphCanvas.ActualHeight
            Me.graphCanvas.Children.Add(axesline)
        End If
    End Sub
    ''' <summary>
    ''' Puts the axis titles in the scale canvases in bold 14-point text. The x title goes 40 units
    ''' down, and the y title is rotated to read upward.
    ''' </summary>
    Private Sub DrawAxisTitlesAndPlotTitle()
        Dim textblok As TextBlock
        If xAxis.Title <> "" Then
            textblok = New TextBlock
            textblok.FontFamily = New FontFamily("Segoe UI")
            textblok.FontSize = 14
            textblok.FontWeight = FontWeights.Bold
            textblok.Text = xAxis.Title
            textblok.Foreground = Brushes.Black
            canvasXscale.Children.Add(textblok)
            ' The title's centre lands at canvasXscale.ActualWidth - graphCanvas.ActualWidth/2.
            ' For example, widths of 450 and 400 give 250, the middle of the right-hand 400 units.
            Dim titlepoint As New Point((canvasXscale.ActualWidth / 2) + ((canvasXscale.ActualWidth - graphCanvas.ActualWidth) / 2) - measureString(textblok.Text, textblok).Width / 2, 40)
            Canvas.SetLeft(textblok, titlepoint.X)
            Canvas.SetTop(textblok, titlepoint.Y)
        End If
        If yAxis.Title <> "" Then
            textblok = New TextBlock
            textblok.FontFamily = New FontFamily("Segoe UI")
            textblok.FontSize = 14
            textblok.FontWeight = FontWeights.Bold
            textblok.Text = yAxis.Title
            textblok.Foreground = Brushes.Black
            textblok.RenderTransform = New System.Windows.Media.RotateTransform(-90)
            ' The rotation turns about the block's top-left corner, so the text extends upward
            ' from its anchor. Adding half the text width puts the text's middle at
            ' graphCanvas.ActualHeight/2.
            Dim titlepoint As New Point(0, (canvasYscale.ActualHeight / 2) - ((canvasYscale.ActualHeight - graphCanvas.ActualHeight) / 2) + measureString(textblok.Text, textblok).Width / 2)
            Canvas.SetLeft(textblok, titlepoint.X)
            Canvas.SetTop(textblok, titlepoint.Y)
            canvasYscale.Children.Add(textblok)
        End If
    End Sub
    ''' <summary>
    ''' Measures through FormattedText with the text block's font settings, so the block does not
    ''' need to have been laid out.
    ''' </summary>
    Private Function measureString(ByVal str As String, ByVal txtBlock As TextBlock) As Size
        Dim formattedText As New FormattedText(str, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(txtBlock.FontFamily, txtBlock.FontStyle, txtBlock.FontWeight, txtBlock.FontStretch), txtBlock.FontSize, Brushes.Black, New NumberSubstitution, 1)
        Return New Size(formattedText.Width, formattedText.Height)
    End Function
    ''' <summary>
    ''' The mappings depend on the actual canvas sizes, so every resize rebuilds the whole plot.
    ''' </summary>
    Private Sub WPFgraph_SizeChanged(sender As Object, e As Windows.SizeChangedEventArgs) Handles MyBase.SizeChanged
        Me.RedrawAll()
    End Sub
    ''' <summary>
    ''' Maps each data point to pixels and adds a single Polyline; an empty list draws nothing.
    ''' </summary>
    Public Sub DrawPolyLine(ByVal pts As List(Of Windows.Point), ByVal brush As Windows.Media.Brush, ByVal linewidth As Integer)
        If pts.Count > 0 Then
            Dim polyln As New Polyline
            Dim i As Integer
            For i = 0 To pts.Count - 1
                polyln.Points.Add(New Point(Xs(pts(i).X), Ys(pts(i).Y)))
            Next
            polyln.Stroke = brush
            polyln.StrokeThickness = linewidth
            Canvas.SetLeft(graphCanvas, Xs(pts(0).X))
            Canvas.SetTop(graphCanvas, Ys(pts(0).Y))
            graphCanvas.Children.Add(polyln)
        End If
    End Sub
    ''' <summary>
    ''' Draws the same polyline as the overload above and adds a marker image at each vertex. The
    ''' markers are added after the line, so they appear over it.
    ''' </summary>
    Public Sub DrawPolyLine(ByVal pts As List(Of Windows.Point), ByVal brush As Windows.Media.Brush, ByVal linewidth As Integer, ByVal pointType As PointType, ByVal PointSize As Integer)
        If pts.Count > 0 Then
            Dim grGrp As New Windows.Media.GeometryGroup
            Dim drGrp As New Windows.Media.GeometryDrawing()
            drGrp.Geometry = grGrp
            ' The marker is white-filled with a 1-wide outline in the series brush; the Filled
            ' variants below replace the fill with the series brush.
            drGrp.Brush = Brushes.White
            drGrp.Pen = New Windows.Media.Pen(brush, 1)
            Dim ellpse As New Windows.Media.EllipseGeometry
            ellpse.Center = New Point(0 - PointSize, 0 - PointSize)
            ellpse.RadiusX = PointSize / 2
            ellpse.RadiusY = PointSize / 2
            Dim rectangle As New Windows.Media.RectangleGeometry
            rectangle.Rect = New Rect(0, 0, PointSize, PointSize)
            ' One DrawingImage is shared by every marker Image. Geometry added to grGrp after this
            ' point still shows in it, because the drawing refers to that same group. A pointType
            ' other than the four listed adds no geometry, so the markers are empty.
            Dim imagedr As New Windows.Media.DrawingImage(drGrp)
            If pointType = PointType.Circle Then
                grGrp.Children.Add(ellpse)
            ElseIf pointType = PointType.FilledCircle Then
                grGrp.Children.Add(ellpse)
                drGrp.Brush = brush
            ElseIf pointType = PointType.Square Then
                grGrp.Children.Add(rectangle)
            ElseIf pointType = PointType.FilledSquare Then
                grGrp.Children.Add(rectangle)
                drGrp.Brush = brush
            End If
            Dim polyln As New Polyline
            Dim i As Integer
            For i = 0 To pts.Count - 1
                polyln.Points.Add(New Point(Xs(pts(i).X), Ys(pts(i).Y)))
            Next
            polyln.Stroke = brush
            polyln.StrokeThickness = linewidth
            Canvas.SetLeft(graphCanvas, Xs(pts(0).X))
            Canvas.SetTop(graphCanvas, Ys(pts(0).Y))
            graphCanvas.Children.Add(polyln)
            For i = 0 To polyln.Points.Count - 1
                Dim imgobj As New Controls.Image
                imgobj.Source = imagedr
                ' Subtracts half of PointSize so that each marker is centred on its vertex.
                Canvas.SetLeft(imgobj, polyln.Points(i).X - (PointSize / 2))
                Canvas.SetTop(imgobj, polyln.Points(i).Y - (PointSize / 2))
                graphCanvas.Children.Add(imgobj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Draws the series as one Path of line segments and a second Path of circles with the given
    ''' pixel radius.
    ''' </summary>
    Public Sub DrawPolyLineWithCircles(ByVal pts As List(Of Windows.Point), ByVal brush As Windows.Media.Brush, ByVal linewidth As Integer, ByVal radius As Integer)
        If pts.Count > 0 Then
            Dim polyline As New Windows.Shapes.Path
            polyline.Stroke = brush
            polyline.StrokeThickness = linewidth
            Dim grpline As New Windows.Media.GeometryGroup
            polyline.Data = grpline
            Dim i As Integer
            ' Runs to Count - 2 because each segment joins point i to point i + 1; a single point
            ' gives no segments but still gets a circle.
            For i = 0 To pts.Count - 2
                Dim lngeometry As New Windows.Media.LineGeometry
                lngeometry.StartPoint = New Point(Xs(pts(i).X), Ys(pts(i).Y))
                lngeometry.EndPoint = New Point(Xs(pts(i + 1).X), Ys(pts(i + 1).Y))
                grpline.Children.Add(lngeometry)
            Next
            graphCanvas.Children.Add(polyline)

            ' The white-filled circles are added after the line path, so they cover the segment
            ' ends at each point.
            Dim circles As New Windows.Shapes.Path
            circles.Stroke = brush
            circles.StrokeThickness = linewidth
            circles.Fill = Brushes.White
            Dim grpCircles As New Windows.Media.GeometryGroup
            circles.Data = grpCircles
            For i = 0 To pts.Count - 1
                Dim elCircle As New Windows.Media.EllipseGeometry
                elCircle.Center = New Point(Xs(pts(i).X), Ys(pts(i).Y))
                elCircle.RadiusX = radius
                elCircle.RadiusY = radius
                grpCircles.Children.Add(elCircle)
            Next
            graphCanvas.Children.Add(circles)
        End If
    End Sub
    Private Sub WPFgraph_MouseDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If Mouse.LeftButton = Input.MouseButtonState.Pressed Then
            mp1 = e.GetPosition(graphCanvas)
        End If
    End Sub
    Private Sub WPFgraph_MouseMove(sender As Object, e As Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If Mouse.LeftButton = Input.MouseButtonState.Pressed Then
            mp2 = e.GetPosition(graphCanvas)
            ' Removing the rectangle before adding it again prevents it from being added to
            ' Children twice.
            If graphCanvas.Children.Contains(selectionRect) Then
                graphCanvas.Children.Remove(selectionRect)
            End If
            With Me.selectionRect
                ' Width and height are absolute differences, and the top-left corner is the
                ' smaller coordinate on each axis, so a drag in any direction gives a valid
                ' rectangle.
                .Width = Math.Abs(mp2.X - mp1.X)
                .Height = Math.Abs(mp2.Y - mp1.Y)
                If mp1.X < mp2.X Then
                    Canvas.SetLeft(selectionRect, mp1.X)
                Else
                    Canvas.SetLeft(selectionRect, mp2.X)
                End If
                If mp1.Y < mp2.Y Then
                    Canvas.SetTop(selectionRect, mp1.Y)
                Else
                    Canvas.SetTop(selectionRect, mp2.Y)
                End If
                graphCanvas.Children.Add(selectionRect)
            End With
        End If
    End Sub

    Private Sub WPFgraph_MouseUp(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp

    End Sub
    ''' <summary>
    ''' Calls undoSetScale on both axes together, then redraws.
    ''' </summary>
    Private Sub mnuUndoScaling_Click(sender As Object, e As Windows.RoutedEventArgs) Handles mnuUndoScaling.Click
        xAxis.undoSetScale()
        yAxis.undoSetScale()
        RedrawAll()
    End Sub
    ''' <summary>
    ''' Requires both width and height above zero, so a plain click without a drag does not change
    ''' the scale.
    ''' </summary>
    Private Sub WPFgraph_MouseLeftButtonUp(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        If selectionRect.Width > 0 And selectionRect.Height > 0 Then
            If mp1.X < mp2.X Then
                xAxis.SetScale(Xr(mp1.X), Xr(mp2.X))
            Else
                xAxis.SetScale(Xr(mp2.X), Xr(mp1.X))
            End If
            If mp1.Y < mp2.Y Then
                ' A larger pixel y means a smaller data value, so Yr of the lower screen point is
                ' the minimum. Example: height 399, range 0 to 100, drag from y 100 to 300 gives
                ' SetScale(24.75, 74.75).
                yAxis.SetScale(Yr(mp2.Y), Yr(mp1.Y))
            Else
                yAxis.SetScale(Yr(mp1.Y), Yr(mp2.Y))
            End If
            ' Forgets the rectangle, so that a later click without a drag does not zoom again.
            selectionRect.Width = 0
            RedrawAll()
        End If
    End Sub

    ''' <summary>
    ''' Prefills the dialog with the current limits rounded down, and applies the values only when
    ''' the dialog returns True.
    ''' </summary>
    Private Sub mnuSetScale_Click(sender As Object, e As Windows.RoutedEventArgs) Handles mnuSetScale.Click
        Dim wndSS As New wndSetScale
        Dim diff As Double
        Dim nPow As Integer

        'set initial values of fields for setting the scale
        diff = xAxis.MaxVal - xAxis.MinVal
        ' A range of zero or less skips the rounding, since Log10 needs a positive argument.
        If diff > 0 Then
            ' Rounds one power of ten below the size of the range. For example, limits of 3.7 and
            ' 87.2 give a range of 83.5, and Int(1.92 - 1) = 0, so the fields show 3 and 87. Int
            ' rounds toward negative infinity, so -3.75 becomes -4.
            nPow = CInt(Int(Math.Log10(diff) - 1))
            wndSS.txtXmin.Text = CStr(Int(xAxis.MinVal / 10 ^ nPow) * 10 ^ nPow)
            wndSS.txtXmax.Text = CStr(Int(xAxis.MaxVal / 10 ^ nPow) * 10 ^ nPow)
        Else
            wndSS.txtXmin.Text = CStr(xAxis.MinVal)
            wndSS.txtXmax.Text = CStr(xAxis.MaxVal)
        End If
        diff = yAxis.MaxVal - yAxis.MinVal
        If diff > 0 Then
            nPow = CInt(Int(Math.Log10(diff) - 1))
            wndSS.txtYmin.Text = CStr(Int(yAxis.MinVal / 10 ^ nPow) * 10 ^ nPow)
            wndSS.txtYmax.Text = CStr(Int(yAxis.MaxVal / 10 ^ nPow) * 10 ^ nPow)
        Else
            wndSS.txtYmin.Text = CStr(yAxis.MinVal)
            wndSS.txtYmax.Text = CStr(yAxis.MaxVal)
        End If
        ' ShowDialog returns a nullable Boolean; both False and Nothing leave the scales
        ' unchanged.
        If wndSS.ShowDialog Then
            xAxis.SetScale(wndSS.xmin, wndSS.xmax)
            yAxis.SetScale(wndSS.ymin, wndSS.ymax)
            RedrawAll()
        End If
    End Sub
End Class
