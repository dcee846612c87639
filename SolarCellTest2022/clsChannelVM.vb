' Holds the settings, calibration values, data and scheduling state of one measurement channel,
' and raises change notifications through SetProperty so the bound view updates. Each channel owns
' a clsMeasurement whose owner points back to it. The queue timer reads isSimpleInterval and
' customSchedule through that owner, and takes the next due time from intervalTime or from
' nextCustomScheduleDateTime. intervalTime and notifyUser are copied into the measurement when
' set, so the timer sees them without going through the channel. Clicking the channel button
' labels the main selector and makes this channel mainVM.selectedChannel.
Imports MvvmHelpers
Imports MvvmHelpers.Commands
Imports System.Windows.Controls
Imports System.ComponentModel

''' <summary>
''' BaseViewModel supplies SetProperty, which stores a value and raises PropertyChanged only when
''' the value differs; properties backed by a plain field assignment raise nothing.
''' </summary>
Public Class clsChannelVM : Inherits BaseViewModel

    ''' <summary>
    ''' Display labels for the four ranges, widest first. Their order matches the vpga and cpga
    ''' codes, where 0 means the 4 V or 40 mA range.
    ''' </summary>
    Public voltRanges_str() As String = {"-4 to 4 V", "-2 to 2 V", "-1 to 1 V", "-0.5 to 0.5 V"}
    Public currentRanges_str() As String = {"-1 to 40 mA", "-1 to 20 mA", "-1 to 10 mA", "-1 to 5 mA"}

    Public Vmin As Double          'minimum voltage from calibration file
    Public Vmax As Double          'maximum voltage from calibration file
    Public Cmin As Double          'minimum current from calibration file
    Public Cmax As Double          'maximum current from calibration file

    Public qVmin As Integer          'minimum voltage from calibration file
    Public qVmax As Double          'maximum voltage from calibration file
    Public qCmin As Double          'minimum current from calibration file
    Public qCmax As Double          'maximum current from calibration file


    Public vpga As Integer = 0         'voltage pga  0= +-4V 1= +-2V 2= +-1v   3= 
    Public cpga As Integer = 0         'current pga  0= +- 40mA 1= +-20mA 2= +-10mA 3= +-5mA

    ''' <summary>
    ''' A bound of 3 gives four entries, indices 0 to 3, one per range code in vpga. Each q array
    ''' beside it has the same four slots.
    ''' </summary>
    Public Vslope(3) As Double     'slope for voltage 4 ranges
    Public qVslope(3) As Integer

    Public Vinter(3) As Double     'y-intercept for voltage 4 ranges
    Public qVinter(3) As Integer

    ''' <summary>
    ''' The current arrays follow the same four-slot layout, one slot per cpga code.
    ''' </summary>
    Public Cslope(3) As Double     'slope for current 4 ranges
    Public qCslope(3) As Integer

    Public Cinter(3) As Double     'y-intercept for 4 ranges
    Public qCinter(3) As Integer


    Private _isActiveLoad As Boolean   'true if this channel used for Active Load

    ''' <summary>
    ''' Backed by a plain field, so a change raises no notification and a bound view will not
    ''' refresh on its own.
    ''' </summary>
    Public Property isActiveLoad As Boolean
        Get
            Return _isActiveLoad
        End Get
        Set(value As Boolean)
            _isActiveLoad = value
        End Set
    End Property


    ''' <summary>
    ''' Computed on each read. Because + binds tighter than &amp;, SMUindex is shifted to one-based
    ''' before joining, so btnCHcontent "3" with SMUindex 0 gives "3 - SMU 1". Setting btnCHcontent
    ''' or SMUindex raises notice only for those names, not for this one.
    ''' </summary>
    Public ReadOnly Property channelName As String
        Get
            Return btnCHcontent & " - SMU " & SMUindex + 1
        End Get

    End Property

    ''' <summary>
    ''' Zero-based position in the global SMU list. StopMPPtracking indexes SMU with it, and labels
    ''' show it plus 1.
    ''' </summary>
    Private _SMUindex As Integer
    Public Property SMUindex As Integer
        Get
            Return _SMUindex
        End Get
        Set(value As Integer)
            SetProperty(_SMUindex, value)
        End Set
    End Property

    Private _chIndex As Integer
    ''' <summary>
    ''' Zero-based; labels show chIndex + 1, so 0 appears as "CH 1".
    ''' </summary>
    Public Property chIndex As Integer
        Get
            Return _chIndex
        End Get
        Set(value As Integer)
            _chIndex = value
        End Set
    End Property

    Private _ActiveUnitIndex As Integer
    ''' <summary>
    ''' Passed to ActivateUnit in StopMPPtracking to pick the unit on this channel's SMU.
    ''' </summary>
    Public Property ActiveUnitIndex As Integer
        Get
            Return _ActiveUnitIndex
        End Get
        Set(value As Integer)
            _ActiveUnitIndex = value
        End Set
    End Property


    ''' <summary>
    ''' Text on the channel button and the first part of channelName.
    ''' </summary>
    Private _btnCHcontent As String = "1"
    Public Property btnCHcontent As String
        Get
            Return _btnCHcontent
        End Get
        Set(ByVal value As String)
            SetProperty(_btnCHcontent, value)
        End Set
    End Property

    Private _btnCHwidth As Double = 30

    Public Property btnCHwidth As Double
        Get
            Return _btnCHwidth
        End Get
        Set(ByVal value As Double)
            SetProperty(_btnCHwidth, value)
        End Set
    End Property

    ''' <summary>
    ''' Each read returns a new Command that runs btn_click; nothing is cached between reads.
    ''' </summary>
    Public ReadOnly Property cmdBtn_click
        Get
            Return New Command(Sub() btn_click())
        End Get
    End Property

    Private Sub btn_click()
        setBtnCHselectText()
    End Sub

    Private _name As String
    Public Property name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            SetProperty(_name, value)
        End Set
    End Property


    ''' <summary>
    ''' Branches are tried in order. If none matches, the label and name keep their old values, but
    ''' the dropdown still closes and the channel is still selected.
    ''' </summary>
    Sub setBtnCHselectText()

        If num2x8ch > 0 Or num3x8ch Or num4x8ch > 0 Then
            mainVM.btnSelectChannelTxt = "CH " & chIndex + 1
            name = "CH " & chIndex + 1
        ElseIf num1ch > 0 Or num8ch > 0 Then
            ' Example: chIndex 2 and SMUindex 0 give the button two lines, "CH 3" and "SMU 1", and
            ' give name "CH 3 SMU 1".
            mainVM.btnSelectChannelTxt = "CH " & chIndex + 1 & vbCrLf & "SMU " & SMUindex + 1
            name = "CH " & chIndex + 1 & " SMU " & SMUindex + 1
        ElseIf isDemo Then
            mainVM.btnSelectChannelTxt = "CH " & chIndex + 1
            name = "CH " & chIndex + 1
        End If

        mainVM.btnChannelSelect.IsDropDownOpen = False

        ' Selection is set last, after the label and name are already updated.
        mainVM.selectedChannel = Me
    End Sub

    Private _minVoltage As Double = -1
    Public Property minVoltage As Double
        Get
            Return _minVoltage
        End Get
        Set(ByVal value As Double)
            SetProperty(_minVoltage, value)
        End Set
    End Property

    Private _maxVoltage As Double = 1
    Public Property maxVoltage As Double
        Get
            Return _maxVoltage
        End Get
        Set(ByVal value As Double)
            SetProperty(_maxVoltage, value)
        End Set
    End Property

    Private _voltageStep As Double = 50
    Public Property voltageStep As Double
        Get
            Return _voltageStep
        End Get
        Set(ByVal value As Double)
            SetProperty(_voltageStep, value)
        End Set
    End Property


    Private _voltRangeIndex As Integer
    Public Property voltRangeIndex As Integer
        Get
            Return _voltRangeIndex
        End Get
        Set(ByVal value As Integer)
            SetProperty(_voltRangeIndex, value)
        End Set
    End Property

    Private _currentRangeIndex As Integer
    Public Property currentRangeIndex As Integer
        Get
            Return _currentRangeIndex
        End Get
        Set(ByVal value As Integer)
            SetProperty(_currentRangeIndex, value)
        End Set
    End Property


    Private _area As Double = 1
    Public Property area As Double
        Get
            Return _area
        End Get
        Set(ByVal value As Double)
            SetProperty(_area, value)
        End Set
    End Property

    Private _lampPower As Double = 1000
    Public Property lampPower As Double
        Get
            Return _lampPower
        End Get
        Set(ByVal value As Double)
            SetProperty(_lampPower, value)
        End Set
    End Property

    Private _ivMeasureMode As Integer
    Public Property ivMeasureMode As Integer
        Get
            Return _ivMeasureMode
        End Get
        Set(ByVal value As Integer)
            SetProperty(_ivMeasureMode, value)
        End Set
    End Property


    Private _measurementTypeIndex As Integer = 0
    Public Property measurementTypeIndex As Integer
        Get
            Return _measurementTypeIndex
        End Get
        Set(ByVal value As Integer)
            SetProperty(_measurementTypeIndex, value)
        End Set
    End Property

    Private _ivDispOptionIndex As Integer
    Public Property ivDispOptionIndex As Integer
        Get
            Return _ivDispOptionIndex
        End Get
        Set(ByVal value As Integer)
            SetProperty(_ivDispOptionIndex, value)
            ' Setup and redraw run on every assignment, even when SetProperty finds the value
            ' unchanged, and always after the new index is stored.
            setupIVgraph()
            mainVM.ivgraphNeedToredraw()
        End Set
    End Property

    Private _timeDispOptionIndex As Integer
    Public Property timeDispOptionIndex As Integer
        Get
            Return _timeDispOptionIndex
        End Get
        Set(ByVal value As Integer)
            SetProperty(_timeDispOptionIndex, value)
            ' As with ivDispOptionIndex, setup and redraw follow every assignment.
            setupTimeStudyGraph()
            mainVM.timeStudyGraphNeedToRedraw()
        End Set
    End Property


    ''' <summary>
    ''' Starts as an IV measurement already owned by this channel, so the queue timer can reach the
    ''' channel from the first instance.
    ''' </summary>
    Private _measurement As New clsMeasurement With {.owner = Me, .measurementType = eMeasurementType.IV}

    Public Property measurement As clsMeasurement
        Get
            Return _measurement
        End Get
        Set(ByVal value As clsMeasurement)
            SetProperty(_measurement, value)
            ' value must not be Nothing, since owner is then set on it. The temp/hum flag is
            ' cleared through its field, so no notification is raised for measureTempHumAfterIV.
            _measureTempHumAfterIV = False
            ' The queue reaches this channel through owner, so an assigned measurement is owned by Me.
            _measurement.owner = Me
        End Set
    End Property

    ''' <summary>
    ''' In minutes. When the queue timer takes a simple-interval measurement, it sets dueTime to Now
    ''' plus intervalTime * 60 seconds, so 1 puts the next run 60 s after the dequeue.
    ''' </summary>
    Private _intervalTime As Double = 1
    Public Property intervalTime As Double
        Get
            Return _intervalTime
        End Get
        Set(ByVal value As Double)
            SetProperty(_intervalTime, value)
            ' Copied only into the current measurement. A measurement assigned afterwards keeps
            ' its own interval until this is set again.
            measurement.intervalTime = value
        End Set
    End Property

    Private _measureTempHumAfterIV As Boolean
    Public Property measureTempHumAfterIV As Boolean
        Get
            Return _measureTempHumAfterIV
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_measureTempHumAfterIV, value)
        End Set
    End Property

    Private _measureTempHumISOS As Boolean = False
    Public Property measureTempHumISOS As Boolean
        Get
            Return _measureTempHumISOS
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_measureTempHumISOS, value)
        End Set
    End Property


    Private _canMeasureTempHum As Boolean = True
    Public Property canMeasureTempHum As Boolean
        Get
            Return _canMeasureTempHum
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_canMeasureTempHum, value)
        End Set
    End Property

    Public Property temp As Double

    ''' <summary>
    ''' A TextBlock built in the view model and exposed for binding, starting with the label shown.
    ''' </summary>
    Private _chkMeasTempHumText As New TextBlock With {.Text = "Measure Temp./Hum."}


    Public Property chkMeasTempHumText As TextBlock
        Get
            Return _chkMeasTempHumText
        End Get
        Set(ByVal value As TextBlock)
            SetProperty(_chkMeasTempHumText, value)
        End Set
    End Property

    Public Property hum As Double

    Private _measureLampPowerBeforeIV As Boolean

    Public Property measureLampPowerBeforeIV As Boolean
        Get
            Return _measureLampPowerBeforeIV
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_measureLampPowerBeforeIV, value)
        End Set
    End Property


    Private _CalCellChannelIndex As Integer
    Public Property CalCellChannelIndex As Integer
        Get
            Return _CalCellChannelIndex
        End Get
        Set(ByVal value As Integer)
            SetProperty(_CalCellChannelIndex, value)
            ' Every assignment is also written to the debug output.
            Debug.Print("Cal Cell index " & value)
        End Set
    End Property

    ''' <summary>
    ''' IV results in list order; elapsedTimeStudyMinutes reads the first and last entries.
    ''' Replacing the list raises no change notification.
    ''' </summary>
    Private _ivData As New List(Of clsIVdata)
    Public Property ivData As List(Of clsIVdata)
        Get
            Return _ivData
        End Get
        Set(ByVal value As List(Of clsIVdata))
            _ivData = value

        End Set
    End Property

    Private _selectedIVindex As Integer

    Public Property selectedIVindex As Integer
        Get
            Return _selectedIVindex
        End Get
        Set(value As Integer)
            _selectedIVindex = value
        End Set
    End Property

    Private _tempIV As New clsIVdata
    Public Property tempIV As clsIVdata
        Get
            Return _tempIV
        End Get
        Set(value As clsIVdata)
            _tempIV = value
        End Set
    End Property

    Private _dataFolder As String
    Public Property dataFolder As String
        Get
            Return _dataFolder
        End Get
        Set(ByVal value As String)
            SetProperty(_dataFolder, value)
        End Set
    End Property


    Private _timeStudyMeasurementTypeIndex As Integer
    Public Property timeStudyMeasurementTypeIndex As Integer      'measurement type 0 = voc 1= mpp
        Get
            Return _timeStudyMeasurementTypeIndex
        End Get
        Set(ByVal value As Integer)
            SetProperty(_timeStudyMeasurementTypeIndex, value)
            ' A value of 1 turns MPP tracking on and disables the zero/MPPV options; any other
            ' value turns zeroing on and enables them. Neither branch clears the flag the other
            ' sets, so going from 1 back to 0 leaves mppTrackingAfterMeas true.
            If value = 1 Then
                mppTrackingAfterMeas = True
                isZeroAndMPPV_enabled = False
            Else
                setVoltageToZeroAfterMeas = True
                isZeroAndMPPV_enabled = True
            End If

        End Set
    End Property

    Private _isZeroAndMPPV_enabled As Boolean = True
    Public Property isZeroAndMPPV_enabled As Boolean
        Get
            Return _isZeroAndMPPV_enabled
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_isZeroAndMPPV_enabled, value)
        End Set
    End Property

    Private _setVoltageToZeroAfterMeas As Boolean = True

    Public Property setVoltageToZeroAfterMeas As Boolean
        Get
            Return _setVoltageToZeroAfterMeas
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_setVoltageToZeroAfterMeas, value)
        End Set
    End Property

    Private _setVoltageToMPPVafterMeas As Boolean

    Public Property setVoltageToMPPVafterMeas As Boolean
        Get
            Return _setVoltageToMPPVafterMeas
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_setVoltageToMPPVafterMeas, value)
        End Set
    End Property


    Private _mppTrackingAfterMeas As Boolean

    Public Property mppTrackingAfterMeas As Boolean
        Get
            Return _mppTrackingAfterMeas
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_mppTrackingAfterMeas, value)
        End Set
    End Property


    Private _isSimpleInterval As Boolean = True
    Public Property isSimpleInterval As Boolean
        Get
            Return _isSimpleInterval
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_isSimpleInterval, value)
        End Set
    End Property

    ''' <summary>
    ''' Always the opposite of isSimpleInterval. The queue timer tests isSimpleInterval first, so
    ''' exactly one branch applies. No notification is raised for this property when
    ''' isSimpleInterval changes.
    ''' </summary>
    ReadOnly Property isCustomSchedule As Boolean
        Get
            Return Not isSimpleInterval
        End Get
    End Property

    ''' <summary>
    ''' Entries must be in run order, since nextCustomScheduleDateTime removes from the front. The
    ''' queue timer calls it only while Count &gt; 0.
    ''' </summary>
    Private _customSchedule As New List(Of Date)
    Public Property customSchedule As List(Of Date)
        Get
            Return _customSchedule
        End Get
        Set(ByVal value As List(Of Date))
            SetProperty(_customSchedule, value)
        End Set
    End Property



    Private _notifyUser As Boolean             'flag if X minutes before scheduled measurement should show notice on the screen
    Public Property notifyUser As Boolean
        Get
            Return _notifyUser
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_notifyUser, value)
            ' Mirrored into measurement. With this set, the queue moves an overdue item from
            ' running to paused instead of queueing it.
            measurement.notifyUser = value
        End Set
    End Property

    ''' <summary>
    ''' Span between the first and last entries in list order, not between the earliest and latest
    ''' stamps. With 0 or 1 entries it returns 0. Example: a first stamp of 10:00 and a last of
    ''' 10:45 give 45.
    ''' </summary>
    ReadOnly Property elapsedTimeStudyMinutes As Double
        Get
            If ivData.Count > 1 Then
                Dim start As Date = ivData.Item(0).timeStamp
                Dim e As Date = ivData.Item(ivData.Count - 1).timeStamp
                Return (e - start).TotalMinutes
            Else
                Return 0
            End If

        End Get
    End Property

    ''' <summary>
    ''' Consumes the schedule: each call removes and returns the head, so entries must be stored in
    ''' the order they are to run. When the list is empty it marks the measurement finished and
    ''' returns Now.
    ''' </summary>
    Public Function nextCustomScheduleDateTime() As Date

        If customSchedule.Count > 0 Then
            Dim nextdt As Date = customSchedule.Item(0)
            customSchedule.RemoveAt(0)
            Return nextdt
        Else
            ' Returning Now makes the item overdue at once. With status finished, the queue timer
            ' never enqueues it again, because it queues only running items.
            measurement.status = eStatus.finished
            Return Now
        End If

    End Function


    Private _minVmpp As Double = 0

    Public Property minVmpp As Double
        Get
            Return _minVmpp
        End Get
        Set(ByVal value As Double)
            SetProperty(_minVmpp, value)
        End Set
    End Property

    Private _maxVmpp As Double = 1

    Public Property maxVmpp As Double
        Get
            Return _maxVmpp
        End Get
        Set(ByVal value As Double)
            SetProperty(_maxVmpp, value)
        End Set
    End Property


    Private _lastMPPV As Double            'track the last mpp voltage measured during MPP tracking in MPP mode

    Public Property lastMPPV As Double
        Get
            Return _lastMPPV
        End Get
        Set(ByVal value As Double)
            SetProperty(_lastMPPV, value)
        End Set
    End Property

    Private _calCellValue As Double = 0.724

    Public Property calcellValue As Double
        Get
            Return _calCellValue
        End Get
        Set(ByVal value As Double)
            SetProperty(_calCellValue, value)
        End Set
    End Property

    ''' <summary>
    ''' Outside demo mode the channel's unit is activated on its SMU first, so setToVFIX applies to
    ''' this channel; in demo mode only setToVFIX runs. SMUindex must be a valid index into SMU.
    ''' </summary>
    Public Sub StopMPPtracking()
        If isDemo = False Then SMU.Item(SMUindex).ActivateUnit(ActiveUnitIndex)
        SMU.Item(SMUindex).setToVFIX()
    End Sub


End Class
