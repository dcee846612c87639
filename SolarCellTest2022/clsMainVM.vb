' Keeps the bindable state of a main window that shows IV and time-study graphs per channel: a
' collection of channel view models, the selected channel, and the texts, brushes and visibilities
' that the controls bind to. Setting selectedChannel hands that channel to the registered
' data-context objects and copies its measurement type. It then rebuilds both graphs, the
' start/stop button and the IV parameter list. A 200 ms DispatcherTimer polls two redraw flags,
' redraws the graphs and, while flMeasuring is false, refreshes the parameter lists. Command
' properties build clsMeasurement objects and enqueue them on measureQueue, and two factory values
' are written to application settings on every change.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class clsMainVM
    Inherits MvvmHelpers.BaseViewModel

    Private _connectText As String
    Public Property connectText As String
        Get
            Return _connectText
        End Get
        Set
            SetProperty(_connectText, Value)
        End Set
    End Property


    Private _foundInstrumentType As String = "Finding instruments..."
    Public Property foundInstrumentType As String
        Get
            Return _foundInstrumentType
        End Get
        Set
            SetProperty(_foundInstrumentType, Value)
        End Set
    End Property

    Private _progBarValue As Integer
    Public Property progBarValue As Integer
        Get
            Return _progBarValue
        End Get
        Set
            SetProperty(_progBarValue, Value)
        End Set
    End Property

    ''' <summary>
    ''' Controls created here rather than in XAML, exposed as public fields so other code can fill
    ''' and place them.
    ''' </summary>
    Public btnChannelSelect As New Fluent.DropDownButton
    Public wpnlChannels As New WrapPanel

    Private _btnSelectChannelTxt As String = "Channel 1"
    Public Property btnSelectChannelTxt As String
        Get
            Return _btnSelectChannelTxt
        End Get
        Set
            SetProperty(_btnSelectChannelTxt, Value)
        End Set
    End Property

    ''' <summary>
    ''' One view model per channel; the selection, measurementTypeIndex and the text refresh methods
    ''' all index into this collection.
    ''' </summary>
    Private _channels As New ObservableCollection(Of clsChannelVM)
    Public Property channels As ObservableCollection(Of clsChannelVM)
        Get
            Return _channels
        End Get
        Set(value As ObservableCollection(Of clsChannelVM))
            SetProperty(_channels, value)
        End Set
    End Property

    Private _selectedChannel As clsChannelVM
    Public Property selectedChannel As clsChannelVM
        Get
            Return _selectedChannel
        End Get
        Set(value As clsChannelVM)
            ' The backing field is set first so that selectedChannelIndex, which the
            ' measurementTypeIndex setter below uses, already points at the new channel.
            SetProperty(_selectedChannel, value)
            ' IndexOf gives -1 when value is not in channels, and channels(-1) then throws, so the
            ' value must be one of the collection's items.
            Dim index As Integer = channels.IndexOf(value)
            ' Every registered object gets the new channel as its datacontext; obj is typed
            ' Object, so the datacontext member is resolved at run time.
            For Each obj In ObjectsWithChannelDataContext
                obj.datacontext = channels(index)
            Next

            lblIVtxt = "IV Scan " & value.name
            lblTimeStudyTxt = "Time Study " & value.name

            ' Assigning through the property runs its setter, which writes the same value back to
            ' the channel and updates the time-study column, visibility and start/stop enablement
            ' for this channel.
            measurementTypeIndex = channels(index).measurementTypeIndex

            setupIVgraph()
            setupTimeStudyGraph()
            setBtnStartStopPausedText()
            setIVParamList()
        End Set
    End Property

    Private _has8CH_SMU As Boolean
    Public Property has8CH_SMU As Boolean
        Get
            Return _has8CH_SMU
        End Get
        Set(value As Boolean)
            SetProperty(_has8CH_SMU, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns -1 when no channel is selected or the selected one is not in channels.
    ''' </summary>
    ReadOnly Property selectedChannelIndex As Integer
        Get
            Return channels.IndexOf(selectedChannel)
        End Get
    End Property

    Private _wpnlChannelsWidth As Double = 122
    Public Property wpnlChannelsWidth As Double
        Get
            Return _wpnlChannelsWidth
        End Get
        Set(value As Double)
            SetProperty(_wpnlChannelsWidth, value)
        End Set
    End Property

    Private _canMeasureTempHum As Boolean
    Public Property canMeasureTempHum As Boolean
        Get
            Return _canMeasureTempHum
        End Get
        Set
            SetProperty(_canMeasureTempHum, Value)
        End Set
    End Property

    Private _btnStartStopEnabled As Boolean = True

    Public Property btnStartStopEnabled As Boolean
        Get
            Return _btnStartStopEnabled
        End Get
        Set
            SetProperty(_btnStartStopEnabled, Value)
        End Set
    End Property

    Private _btnStartStopPausedText As String = "Start"

    Public Property btnStartStopPausedText As String
        Get
            Return _btnStartStopPausedText
        End Get
        Set
            SetProperty(_btnStartStopPausedText, Value)
        End Set
    End Property

    Private _btnStartStopPausedBackground As Brush = Brushes.Green

    Public Property btnStartStopPausedBackground As Brush
        Get
            Return _btnStartStopPausedBackground
        End Get
        Set
            SetProperty(_btnStartStopPausedBackground, Value)
        End Set
    End Property

    Private _timeStudyVisibility As Visibility = Visibility.Collapsed

    Public Property timeStudyVisibility As Visibility
        Get
            Return _timeStudyVisibility
        End Get
        Set(value As Visibility)
            SetProperty(_timeStudyVisibility, value)
        End Set
    End Property

    Private _measurementTypeIndex As Integer

    ''' <summary>
    ''' Reads the selected channel's value, not _measurementTypeIndex; with no channels, no selected
    ''' channel, or an index at or beyond Count, it falls through and returns 0, the Integer default.
    ''' </summary>
    Public Property measurementTypeIndex As Integer
        Get
            If channels.Count > 0 Then
                If channels.Count > selectedChannelIndex And selectedChannelIndex >= 0 Then
                    Return channels(selectedChannelIndex).measurementTypeIndex
                Else

                End If
            Else

            End If
        End Get
        Set
            SetProperty(_measurementTypeIndex, Value)
            ' Stores the type on the selected channel, so the getter, which reads from the
            ' channel, returns the new value; this needs a valid selectedChannelIndex.
            channels(selectedChannelIndex).measurementTypeIndex = Value
            ' Type 1 opens the time-study column at one star width. Start/stop stays disabled
            ' while the channel's measurement status is still none.
            If Value = 1 Then
                timeStudyVisibility = Visibility.Visible
                colWidth = New GridLength(1, GridUnitType.Star)
                If selectedChannel.measurement.status = eStatus.none Then
                    btnStartStopEnabled = False
                Else
                    btnStartStopEnabled = True
                End If
            Else
                ' Any other type hides the column at zero width and forces the channel's
                ' measurement back to a one-off IV scan by clearing recurrent.
                timeStudyVisibility = Visibility.Collapsed
                colWidth = New GridLength(0, GridUnitType.Star)
                btnStartStopEnabled = True
                selectedChannel.measurement.recurrent = False
                selectedChannel.measurement.measurementType = eMeasurementType.IV
            End If
        End Set
    End Property

    Private _colWidth As GridLength = New GridLength(0, GridUnitType.Star)

    Public Property colWidth As GridLength
        Get
            Return _colWidth
        End Get
        Set
            SetProperty(_colWidth, Value)
        End Set
    End Property

    Private _lblIVtxt As String = "IV Scan CH 1"

    Public Property lblIVtxt As String
        Get
            Return _lblIVtxt
        End Get
        Set
            SetProperty(_lblIVtxt, Value)
        End Set
    End Property

    Private _lblTimeStudyTxt As String = "Time Study CH 1"

    Public Property lblTimeStudyTxt As String
        Get
            Return _lblTimeStudyTxt
        End Get
        Set
            SetProperty(_lblTimeStudyTxt, Value)
        End Set
    End Property

    ''' <summary>
    ''' Set without change notification: the timer polls this flag and clears it after redrawing.
    ''' </summary>
    Private _needToRedrawIV As Boolean
    Public Property needToRedrawIV As Boolean
        Get
            Return _needToRedrawIV
        End Get
        Set(value As Boolean)
            _needToRedrawIV = value
        End Set
    End Property

    ''' <summary>
    ''' Polled and cleared by the timer like needToRedrawIV, with no change notification.
    ''' </summary>
    Private _needToRedrawTimeStudyGraph As Boolean
    Public Property needToRedrawTimeStudyGraph As Boolean
        Get
            Return _needToRedrawTimeStudyGraph
        End Get
        Set(value As Boolean)
            _needToRedrawTimeStudyGraph = value
        End Set
    End Property

    ''' <summary>
    ''' Plain flag with no change notification.
    ''' </summary>
    Private _tempHumChannelOccupied As Boolean = False
    Public Property tempHumChannelOccupied As Boolean
        Get
            Return _tempHumChannelOccupied
        End Get
        Set(value As Boolean)
            _tempHumChannelOccupied = value
        End Set
    End Property

    Private _signConventionIndex As Integer = 0
    Public Property signConventionIndex As Integer
        Get
            Return _signConventionIndex
        End Get
        Set(value As Integer)
            ' A new sign convention changes the plotted axes, so the IV graph is set up, scaled
            ' and redrawn. The time-study graph is rebuilt only when the selected channel's
            ' measurement type is above 0, which needs selectedChannel to be set.
            SetProperty(_signConventionIndex, value)
            setupIVgraph()
            scaleIVgraph()
            ivgraphNeedToredraw()
            If selectedChannel.measurementTypeIndex > 0 Then
                setupTimeStudyGraph()
                scaleTimeStudyGraph()
                timeStudyGraphNeedToRedraw()
            End If
        End Set
    End Property

    Private _measurementFinished As Boolean
    ''' <summary>
    ''' Upper bound on how many of the selected channel's IV curves go into the parameter list; see
    ''' setIVParamList.
    ''' </summary>
    Private _maxIVtoShow As Integer = 20
    Public Property maxIVtoShow As Integer
        Get
            Return _maxIVtoShow
        End Get
        Set(value As Integer)
            SetProperty(_maxIVtoShow, value)
        End Set
    End Property

    Private _lastTemp As String = "- °C"

    Public Property lastTemp As String
        Get
            Return _lastTemp
        End Get
        Set
            SetProperty(_lastTemp, Value)
        End Set
    End Property

    Private _lastHum As String = "- % RH"

    Public Property lastHum As String
        Get
            Return _lastHum
        End Get
        Set
            SetProperty(_lastHum, Value)
        End Set
    End Property

    Private _calCellChannelIndex As Integer

    ''' <summary>
    ''' Used by btnMeasureLampPower_Click as an index into channels, so it must lie between 0 and
    ''' channels.Count - 1.
    ''' </summary>
    Public Property calCellIndex As Integer
        Get
            Return _calCellChannelIndex
        End Get
        Set
            SetProperty(_calCellChannelIndex, Value)

        End Set
    End Property

    Private _calCellConvFactor As Double = 0.733

    Public Property calCellConvFactor As Double
        Get
            Return _calCellConvFactor
        End Get
        Set(value As Double)
            SetProperty(_calCellConvFactor, value)
        End Set
    End Property

    Private _lastLampPower As String = "- W/m²"

    Public Property lastLampPower As String
        Get
            Return _lastLampPower
        End Get
        Set
            SetProperty(_lastLampPower, Value)
        End Set
    End Property

    Private _instrumentInfo As String

    Public Property instrumentInfo As String
        Get
            Return _instrumentInfo
        End Get
        Set
            SetProperty(_instrumentInfo, Value)
        End Set
    End Property

    Private _canChangeMeasurementType As Boolean = True
    Public Property canChangeMeasurementType As Boolean
        Get
            Return _canChangeMeasurementType
        End Get
        Set(value As Boolean)
            SetProperty(_canChangeMeasurementType, value)
        End Set
    End Property

    Private _numIVtoShow As Integer = 20

    Public Property numIVtoShow As Integer
        Get
            Return _numIVtoShow
        End Get
        Set
            SetProperty(_numIVtoShow, Value)
        End Set
    End Property

    ' add a list of object to setup its datacontext after selecting a new channel
    Public ObjectsWithChannelDataContext As New List(Of Object)

    Public Sub setBtnStartStopPausedText()

        ' Finished and -1 (set up, not started) are handled like none, so such a channel shows
        ' Start; other statuses leave the button as it is.
        If selectedChannel.measurement.status = eStatus.none Or selectedChannel.measurement.status = eStatus.finished Or selectedChannel.measurement.status = -1 Then
            btnStartStopPausedText = "Start"
            btnStartStopPausedBackground = Brushes.Green
            canChangeMeasurementType = True
        ElseIf selectedChannel.measurement.status = eStatus.running Then
            btnStartStopPausedText = "Stop"
            btnStartStopPausedBackground = Brushes.Red
            canChangeMeasurementType = False
        ElseIf selectedChannel.measurement.status = eStatus.paused Then
            btnStartStopPausedText = "Paused"
            btnStartStopPausedBackground = Brushes.Orange
            canChangeMeasurementType = False
        End If
    End Sub


    ''' <summary>
    ''' The temperature/humidity sensor belongs to an 8-channel SMU: while one of its channels has a
    ''' time study (set up, running or paused) that measures it, the other channels of that SMU
    ''' lose the option. Channels of other SMUs keep what populateChannelBtn set.
    ''' </summary>
    Public Sub checkIfTempHumChannelsNeedsToBeBlocked()
        For Each ch As clsChannelVM In channels
            ' Only channels on an 8-channel SMU are checked; the lookup assumes ch.SMUindex is a
            ' valid index into mdlDeclarations.SMU.
            If mdlDeclarations.SMU(ch.SMUindex).info.IDN <> instrumentIDNs.SMU8C Then Continue For
            Dim blocked As Boolean = False
            For Each other As clsChannelVM In channels
                ' Blocks ch when another channel on the same SMU has a status other than none and
                ' measures temperature/humidity after its IV scan. Example: channel A running with
                ' the option on blocks channel B on that SMU. A is blocked only if some other such
                ' channel also has the option on.
                If other IsNot ch And other.SMUindex = ch.SMUindex And other.measurement.status <> eStatus.none And other.measureTempHumAfterIV Then blocked = True
            Next
            ch.canMeasureTempHum = Not blocked
            ' A blocked channel also loses its selection, so it cannot stay set after the option
            ' is taken away.
            If blocked Then ch.measureTempHumAfterIV = False
        Next
    End Sub


    Public ivGraph As New WPF_Graph.WPFgraph
    Public timeStudyGraph As New WPF_Graph.WPFgraph


    ''' <summary>
    ''' Draws over whatever the graph already shows; clearing comes from RedrawAll in tmr_tick. A
    ''' Nothing from getIVcurves draws nothing.
    ''' </summary>
    Public Sub ivgraphNeedToredraw()
        If selectedChannel Is Nothing Then Exit Sub
        Dim ivs As List(Of clsIVcurve) = getIVcurves()
        If ivs IsNot Nothing Then
            For i As Integer = 0 To ivs.Count - 1
                ivGraph.DrawPolyLineWithCircles(ivs(i).pts, ivs(i).lineBrush, 1, 3)
            Next
        End If
    End Sub

    Public Sub timeStudyGraphNeedToRedraw()
        If selectedChannel Is Nothing Then Exit Sub
        ' The graph is rescaled before each draw so that newly added points stay inside the axes.
        scaleTimeStudyGraph()
        timeStudyGraph.DrawPolyLineWithCircles(getTimeStudyCurve(selectedChannel), Brushes.Red, 1, 3)
    End Sub

    ''' <summary>
    ''' Runs on the dispatcher thread every 200 ms, so graph and list updates stay on the UI thread
    ''' without explicit invoking.
    ''' </summary>
    Private Sub tmr_tick()
        If needToRedrawIV Then
            ' Drawing errors are swallowed, and the flag is cleared again after the Try, so a
            ' failing redraw is not retried on every tick.
            Try
                ivGraph.RedrawAll()
                ivgraphNeedToredraw()
                needToRedrawIV = False
            Catch ex As Exception
            End Try
            needToRedrawIV = False
            If Not flMeasuring Then
                ' A new collection is built and assigned to ItemsSource, so the ListView takes the
                ' current ivParamList contents as a fresh source.
                Dim paramList As New ObservableCollection(Of clsIVparam)
                For Each param As clsIVparam In ivParamList
                    paramList.Add(param)
                Next
                lvIVparam.ItemsSource = paramList
                updateChannelParamList()
            End If
        End If
        If needToRedrawTimeStudyGraph Then
            timeStudyGraph.RedrawAll()
            timeStudyGraphNeedToRedraw()
            needToRedrawTimeStudyGraph = False
        End If
    End Sub

    ''' <summary>
    ''' Keeps the last maxIVtoShow curves at most, oldest first. With 25 curves and maxIVtoShow 20
    ''' the loop runs from i = 5 to 24. With 20 curves it also takes all 20 (0 to 19), and with 10
    ''' the first branch takes all 10.
    ''' </summary>
    Public Sub setIVParamList()
        Try
            ivParamList.Clear()
            If selectedChannel.ivData.Count < maxIVtoShow Then
                For Each iv As clsIVdata In selectedChannel.ivData
                    Dim param As New clsIVparam
                    param.loadFrom(iv)
                    ivParamList.Add(param)
                Next
            Else
                For i As Integer = selectedChannel.ivData.Count - maxIVtoShow To selectedChannel.ivData.Count - 1
                    Dim param As New clsIVparam
                    param.loadFrom(selectedChannel.ivData(i))
                    ivParamList.Add(param)
                Next
            End If
            ' Only flags the redraw; the timer performs it on its next tick, at most 200 ms later.
            needToRedrawIV = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Display labels for selection lists; the array index is the option's index.
    ''' </summary>
    Public voltRanges_str() As String = {"-4 to 4 V", "-2 to 2 V", "-1 to 1 V", "-0.5 to 0.5 V"}
    Public currentRanges_str() As String = {"-1 to 40 mA", "-1 to 20 mA", "-1 to 10 mA", "-1 to 5 mA"}
    Public ivScanType_str() As String = {"Forward", "Reverse", "Forward then Reverse"}
    Public IVdispOptions_str() As String = {"I vs V", "J vs V", "P vs V", "log(I) vs V"}
    Public timeDispOptions_str() As String = {"PCE vs Time", "Voc vs Time", "Isc vs Time", "Jsc vs Time", "FF vs Time", "MPP V vs Time", "MPP I vs Time", "MPP P vs Time"}

    Public cmboChannel As New ComboBox
    Public cmbo8CH_SMUs As New ComboBox

    Private tmr As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, 200)}

    ' 200 ms

    Public lBox As New ListBox

    Public lvIVparam As New ListView

    Public Sub New()
        ' The timer starts with the view model and runs on the dispatcher of the thread that
        ' constructs it; no code here stops it.
        AddHandler tmr.Tick, AddressOf tmr_tick
        tmr.Start()
    End Sub

    Public Sub showNumSMU()
        MessageBox.Show("# SMU: " & mdlDeclarations.SMU.Count)
    End Sub

    Private _maxIVtoRemember As Integer = 10

    Public Sub updateChannelParamList()
        ' No SMU means nothing to label, so the shared list is left as it was rather than cleared.
        If mdlDeclarations.SMU.Count = 0 Then Exit Sub

        mdlDeclarations.channelParamList.Clear()

        For Each ch As clsChannelVM In channels
            ' Each channel's SMUindex must be a valid index into mdlDeclarations.SMU.
            Dim SMU As clsSMU = mdlDeclarations.SMU(ch.SMUindex)

            Dim txt As String

            ' With an 8-channel SMU and more than one num8ch, the 1-based SMU number is prefixed:
            ' SMUindex 1 gives "SMU2 " before the channel text.
            If SMU.info.IDN = instrumentIDNs.SMU8C And num8ch > 1 Then
                txt = "SMU" & (ch.SMUindex + 1) & " " & ch.btnCHcontent
            Else
                txt = ch.btnCHcontent
            End If

            ' Paused channels that still need to notify the user get instructions appended before
            ' their figures.
            If ch.measurement.status = eStatus.paused And ch.measurement.notifyUser Then
                txt += "Paused, select this channel and click start/stop/paused button to start -  "

            End If
            If ch.ivData.Count > 0 Then
                ' Only the newest curve is summarized. PCE and FF use two decimals and Voc and Isc
                ' use three, so a PCE of 12.345 shows as "12.35 %".
                Dim iv As clsIVdata = ch.ivData(ch.ivData.Count - 1)
                txt += " PCE: " & iv.PCE.ToString("f2") & " %, Voc: " & iv.Voc.ToString("f3") & " V, Isc: " & iv.Isc.ToString("f3") & " mA, FF: " & iv.FF.ToString("f2") & " %"
            End If
            channelParamList.Add(txt)

        Next

    End Sub

    Private _tempHumSMUindex As Integer

    Public Property tempHumSMUindex As Integer
        Get
            Return _tempHumSMUindex
        End Get
        Set
            SetProperty(_tempHumSMUindex, Value)
        End Set
    End Property

    Public ReadOnly Property cmdMeasureTempHum_Click As Object
        Get
            ' Each read returns a new Command bound to the handler.
            Return New MvvmHelpers.Commands.Command(AddressOf btnMeasureTempHum_Click)
        End Get
    End Property

    ''' <summary>
    ''' Does not measure itself: it enqueues a temperature/humidity measurement due now on the SMU
    ''' at tempHumSMUindex, marked running.
    ''' </summary>
    Private Sub btnMeasureTempHum_Click()
        Dim measurement As New clsMeasurement With {.measurementType = eMeasurementType.TempHum, .dueTime = Now, .SMUindex = tempHumSMUindex, .status = eStatus.running}
        measureQueue.Enqueue(measurement)
    End Sub

    ''' <summary>
    ''' Same as the temperature/humidity command but with the other measurement type and SMU index
    ''' fixed at 0.
    ''' </summary>
    Private Sub measTempHumGaltec()
        Dim measurement As New clsMeasurement With {.measurementType = eMeasurementType.TempHumGaltec, .dueTime = Now, .SMUindex = 0, .status = eStatus.running}
        measureQueue.Enqueue(measurement)
    End Sub

    Public ReadOnly Property cmdMeasureLampPower_Click As Object
        Get
            Return New MvvmHelpers.Commands.Command(AddressOf btnMeasureLampPower_Click)
        End Get
    End Property

    Private Sub btnMeasureLampPower_Click()
        ' The lamp-power measurement is owned by the channel at calCellIndex and is due
        ' immediately.
        Dim measurement As New clsMeasurement With {.measurementType = eMeasurementType.LampPower, .dueTime = Now, .owner = channels(calCellIndex), .status = eStatus.running}
        measureQueue.Enqueue(measurement)
    End Sub

    ''' <summary>
    ''' Set without change notification, unlike most properties here.
    ''' </summary>
    Public Property MaxIVtoRemember As Integer
        Get
            Return _maxIVtoRemember
        End Get
        Set(value As Integer)
            _maxIVtoRemember = value
        End Set
    End Property

    Private _res As Double
    Public Property res As Double
        Get
            Return _res
        End Get
        Set(value As Double)
            SetProperty(_res, value)
        End Set
    End Property
    
    ''' <summary>
    ''' Shown modeless, so the main window stays usable while it is open.
    ''' </summary>
    Private Sub SetFactorySettings()
        'window with two entries for Temp and Hum
        Dim w As New wndFactorySettings
        w.Show()
    End Sub

    ReadOnly Property cmdSetFactorySettings As Object
        Get
            Return New MvvmHelpers.Commands.Command(AddressOf SetFactorySettings)
        End Get
    End Property

    ''' <summary>
    ''' Starts from the saved setting when the view model is constructed.
    ''' </summary>
    Private _TempFactory As Double = My.Settings.TempFactorySetting
    Public Property TempFactory As Double
        Get
            Return _TempFactory
        End Get
        Set(value As Double)
            SetProperty(_TempFactory, value)
            ' Every assignment writes the value to the settings and saves them at once, so it
            ' persists even without a clean shutdown.
            My.Settings.TempFactorySetting = value
            My.Settings.Save()
        End Set
    End Property
    Private _HumFactory As Double = My.Settings.HumFactorySetting
    Public Property HumFactory As Double
        Get
            Return _HumFactory
        End Get
        Set(value As Double)
            SetProperty(_HumFactory, value)
            ' Persisted and saved on every change, like TempFactory.
            My.Settings.HumFactorySetting = value
            My.Settings.Save()
        End Set
    End Property

End Class
