Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Fluent
Imports Microsoft.Win32
Imports WPF_Graph.WPFgraph
Imports Ookii.Dialogs.Wpf

Partial Public Class MainWindow
    Inherits RibbonWindow

    Sub New()
        Me.InitializeComponent()
    End Sub


#Region "MainWindow methods"
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        'Assign the main ViewModel to the data context
        Me.DataContext = mainVM

        'Create channel select buttons
        mainVM.btnChannelSelect = Me.btnChannelSelect
        mainVM.wpnlChannels = Me.wpnlChannels

        'Add Channel config
        mainVM.cmbo8CH_SMUs = Me.cmbo8CHs_SMUs

        'Get tempFactor and humFactor from the settings
        mainVM.TempFactory = My.Settings.TempFactorySetting
        mainVM.HumFactory = My.Settings.HumFactorySetting

        'Connect to SMUs and validate temperature settings
        Dim wndConnect As New SolarCellTest_2022.wndConnection
        ' ShowDialog blocks, so range lists, graphs and the channel list below are set up only
        ' after the connection window closes.
        wndConnect.ShowDialog()

        'Create IV settings and add to IV setting Combo boxes
        Me.cmboVoltRange.ItemsSource = mainVM.voltRanges_str          ' Add volt ranges to combo box
        Me.cmboCurrentRange.ItemsSource = mainVM.currentRanges_str  ' Add current ranges to combo box
        Me.cmboIVtype.ItemsSource = mainVM.ivScanType_str    ' Add IV types to IV type combo box


        'Add IV display options used in the Pulldown menu of IV plot graph in RibbonGroup DisplayOptions
        Me.cmboIVdispOptions.ItemsSource = mainVM.IVdispOptions_str
        'Add Time tudy display options used in tha Polldown menu of Time Study Plot graph in the RibbonGroup DisplayOptions
        Me.cmboTimeStudydispOptions.ItemsSource = mainVM.timeDispOptions_str
        'Add object that will be listed as channel overview
        Me.lvChannelOverview.ItemsSource = channelParamList

        'Set IV-curve graph and Time study graph that will be populated with data
        mainVM.ivGraph = Me.graphIV
        mainVM.timeStudyGraph = Me.graphTimeStudy
        mainVM.lvIVparam = Me.lvIVscans


        'Add channels to "Select cell to calibrate on"-combobox
        'The combobox will be enabled/disabled for a channel depending on its measurement status
        For i As Integer = 0 To mainVM.channels.Count - 1

            Dim cmboItem As New ComboBoxItem
            cmboItem.Content = mainVM.channels(i).channelName

            'Checking if the measurement of the channel is stopped
            If mainVM.channels(i).measurement.status = eStatus.none Then
                'Yes, enable cmboItem
                cmboItem.IsEnabled = True
            Else
                'No, Disable cmboItem
                cmboItem.IsEnabled = False
            End If

            Me.cmboCalCellChannelMain.Items.Add(cmboItem)
        Next

        'Define all the objects having a channelVM as datacontext)

        With mainVM.ObjectsWithChannelDataContext
            .Add(Me.ribGrpSetup)
            .Add(Me.cmboTimeStudydispOptions)
            .Add(Me.cmboIVdispOptions)
        End With

        'Visualize setting for first channel and configure graph
        If mainVM.channels.Count > 0 Then
            ' Guarded because channels(0) would throw on an empty list.
            mainVM.selectedChannel = mainVM.channels(0)
            mainVM.selectedChannel.setBtnCHselectText()
            mainVM.updateChannelParamList()
        End If

        'Add event for queu timer and start timer
        AddHandler queuetmr.Tick, AddressOf queuetmr_tick
        queuetmr.Start()

    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        'Restore fron panel for all SMUs
        If isDemo = False Then
            Me.Cursor = Cursors.Wait
            For i As Integer = 0 To SMU.Count - 1
                SMU(i).ActivateUnit(0)
                SMU(i).setToLocal()
            Next
            Me.Cursor = Cursors.Arrow
        End If
    End Sub

#End Region

#Region "RibbonGroup measurements"
    ''' <summary>
    ''' The button header doubles as the state. Only the exact texts "Start", "Paused" and "Stop" do
    ''' anything; any other header leaves the measurement untouched.
    ''' </summary>
    Private Sub btnStartStopPause_Click(sender As Object, e As RoutedEventArgs) Handles btnStartStopPause.Click
        Dim meas As clsMeasurement = mainVM.selectedChannel.measurement

        If btnStartStopPause.Header = "Start" Then
            'Start measurement

            'Check if measurement is MPP-tracking
            If mainVM.selectedChannel.measurementTypeIndex > 0 Then
                'Set MeasurementType to IV. If measurement is MPP the value is changed
                'when the first point is measured
                mainVM.selectedChannel.measurement.measurementType = eMeasurementType.IV
                mainVM.needToRedrawTimeStudyGraph = True
                mainVM.needToRedrawIV = True
            End If

            meas.status = eStatus.running
            ' A due time of now makes the measurement due immediately.
            meas.dueTime = Now
        ElseIf btnStartStopPause.Header = "Paused" Then
            ' Only recurrent measurements resume from pause. A non-recurrent one stays paused, and
            ' one without an owner becomes active without being requeued or rescheduled.
            If meas.recurrent Then

                meas.status = eStatus.running
                If meas.owner IsNot Nothing Then
                    ' Both schedule modes are queued to run now; for a custom schedule the queue
                    ' takes the next scheduled time as the due time when it measures.
                    measureQueue.Enqueue(meas)
                End If
            End If
        ElseIf btnStartStopPause.Header = "Stop" Then
            ' Stopping resets the type to IV, the time study type to 0 and the data folder, so the
            ' next start does not reuse them.
            meas.status = eStatus.none
            meas.measurementType = eMeasurementType.IV
            mainVM.selectedChannel.timeStudyMeasurementTypeIndex = 0
            mainVM.selectedChannel.setVoltageToZeroAfterMeas = True
            mainVM.checkIfTempHumChannelsNeedsToBeBlocked()
            mainVM.selectedChannel.dataFolder = ""
            'Check if measurement is MPP-Tracking
            If mainVM.selectedChannel.measurementTypeIndex = 1 Then
                mainVM.selectedChannel.StopMPPtracking()
            End If
        End If
    End Sub
#End Region

#Region "Time Study"

    Private Sub btnSetupTimeStudy_Click(sender As Object, e As RoutedEventArgs) Handles btnSetupTimeStudy.Click
        'Open dialog to setup time study
        Dim dlg As New wndSetupTimeStudy
        With dlg
            ' + binds tighter than &, so the zero-based index is incremented before joining; index
            ' 0 gives "Channel 1".
            .Title = "Setup Time Study for Channel " & mainVM.selectedChannelIndex + 1
        End With

        Dim r = dlg.ShowDialog
        ' ShowDialog returns a nullable Boolean, so a cancelled or closed dialog leaves the
        ' measurement non-recurrent and unsaved.
        If r = True Then
            'Time study parameters are OK
            mainVM.selectedChannel.measurement.recurrent = True 'Setting the time measurement as reccurent
            SaveTimeStudyParam(mainVM.selectedChannel) 'Saving time study param
            mainVM.btnStartStopEnabled = True 'Enable btnStartStopPause in Time study config Rigon if it was disabled
        End If
    End Sub

#End Region

#Region "IVsettings"
    Private Sub mnuSetMaxIVtoShow_Click(sender As Object, e As RoutedEventArgs) Handles mnuSetMaxIVtoShow.Click
        Dim dlg As New SolarCellTest_2022.wndMaxIVtoShow
        dlg.ShowDialog()
        mainVM.setIVParamList()     ' Update IV param list in right panel
        mainVM.needToRedrawIV = True  'Marking IVgraph to be Redrawed in next timer tick

    End Sub

#End Region

#Region "DisplayOptions"
    Private Sub btnScale_Click(sender As Object, e As RoutedEventArgs) Handles btnScale.Click
        scaleIVgraph()
    End Sub

    Private Sub btnScaleTimeStudy_Click(sender As Object, e As RoutedEventArgs) Handles btnScaleTimeStudy.Click
        scaleTimeStudyGraph()
        ' Unlike the IV graph, the time study graph is redrawn at once rather than on the next
        ' tick.
        graphTimeStudy.RedrawAll()
    End Sub

    ''' <summary>
    ''' Only a flag is set here, so several redraw requests before the next tick give one redraw.
    ''' </summary>
    Private Sub graphIV_NeedToRedraw() Handles graphIV.NeedToRedraw

        'Marking IVgraph to be reDrawed in next timer tick
        mainVM.needToRedrawIV = True

    End Sub

    Private Sub graphTimeStudy_NeedToRedraw() Handles graphTimeStudy.NeedToRedraw
        'Marking TimeStudy Graph to be reDrawed in next timer tick
        mainVM.needToRedrawTimeStudyGraph = True


    End Sub
#End Region

#Region "Ribbon item"
    Private Sub btnLogo_Click(sender As Object, e As RoutedEventArgs) Handles btnLogo.Click
        Try
            ' Any failure to open the browser is ignored so the click never throws.
            System.Diagnostics.Process.Start("http://www.vendor.example")
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Saving Data"


    Private Sub lvIVscans_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvIVscans.SelectionChanged
        'if something is selected redraw IVcurve
        If lvIVscans.SelectedIndex > -1 Then
            ' The list shows only the newest scans, so each row names its own scan.
            mainVM.selectedChannel.selectedIVindex = mainVM.selectedChannel.ivData.IndexOf(CType(lvIVscans.SelectedItem, clsIVparam).iv)
            mainVM.ivgraphNeedToredraw()
        End If

    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        If lvIVscans.SelectedItems.Count > 0 Then
            'Items are selected and thus be saved
            Dim ivToBeSaved As New List(Of clsIVdata)

            'Create list of data to be saved
            For i As Integer = 0 To lvIVscans.SelectedItems.Count - 1
                ' The list shows only the newest scans, so each row's own scan is saved.
                ivToBeSaved.Add(CType(lvIVscans.SelectedItems(i), clsIVparam).iv)
            Next

            'Save IV data
            saveSelectedIVdata(mainVM.selectedChannel, ivToBeSaved)
        Else
            MessageBox.Show("No IV scan(s) where selected!", "Warning")
        End If
    End Sub

#End Region

    Private Sub btnReadTimeStudyParam_Click(sender As Object, e As RoutedEventArgs) Handles btnReadTimeStudyParam.Click

        Dim dlg As New Microsoft.Win32.OpenFileDialog
        dlg.Filter = "Text File (*.txt)|*.txt"

        If dlg.ShowDialog = True Then
            ReadTimeStudyParamFromFile(dlg.FileName)
        End If

    End Sub

    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click
        ' Closing first runs MainWindow_Closing, which returns the SMUs to local control.
        Me.Close()
        End
    End Sub


End Class
