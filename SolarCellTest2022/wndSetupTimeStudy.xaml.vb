' Sets up a time study for the channel selected in mainVM. On load the window binds to that
' channel and fills the calibration cell combo. It also shows the data folder, shortened if too
' wide, presets the date and time to now, and loads the channel's custom schedule into dateList.
' The hour and minute buttons and the date picker build DateTime entries that are added to or
' removed from dateList. OK requires a data folder, clears existing IV data only after the user
' confirms, marks the channel as set up but not started, and closes with DialogResult True.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports MvvmHelpers
Imports Ookii.Dialogs.Wpf
Imports SolarCellTest_2022.mdlDeclarations

Public Class wndSetupTimeStudy
    ''' <summary>
    ''' Hour and minute picked with the up and down buttons, kept within 0–23 and 0–59, and joined
    ''' with the picked day in btnAddDateTo_Click.
    ''' </summary>
    Private hr As Integer = 0
    Private min As Integer = 0
    ''' <summary>
    ''' Entries shown in lvCustomSchedule, taken from the channel's customSchedule on load.
    ''' </summary>
    Private dateList As New List(Of DateTime)

    Private Sub wndSetupTimeStudy_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Title = "Time Study Setup for Channel " & mainVM.selectedChannel.btnCHcontent
        Dim ch As clsChannelVM = mainVM.selectedChannel

        ' OK is disabled while the channel is measuring, so a running study can't be set up again
        ' from here.
        If ch.measurement.status = eStatus.running Then ' besides the eStatus codes, -1 = not ready (set up, not started)
            btnOK.IsEnabled = False
        Else
            btnOK.IsEnabled = True
        End If


        DataContext = ch
        cmboCalCellchannel.Items.Clear()
        For i = 0 To mainVM.channels.Count - 1
            Dim newItem As New ComboBoxItem
            newItem.Content = mainVM.channels(i).channelName
            ' Only channels with status none (ready) can be picked as calibration cell channel. Items
            ' are added in channel order, so a combo index matches mainVM.channels.
            If mainVM.channels(i).measurement.status = eStatus.none Then
                newItem.IsEnabled = True
            Else
                newItem.IsEnabled = False
            End If

            cmboCalCellchannel.Items.Add(newItem)
        Next i

        'check if folder is defined
        If ch.dataFolder <> "" Then
            lblDataFolder.ToolTip = ch.dataFolder
            If mdlHelperFunctions.MeasureString(New Controls.TextBlock() With {.Text = ch.dataFolder}).Width > lblDataFolder.ActualWidth _
                AndAlso ch.dataFolder.IndexOf("\", 5) > -1 Then
                Dim s As String = ch.dataFolder
                ' Keeps the text up to the first "\" at or after index 5 and the last segment,
                ' e.g. "C:\Data\Solar\Run1" becomes "C:\Data...\Run1". Without such a "\" the
                ' whole folder is shown.
                lblDataFolder.Content = s.Substring(0, s.IndexOf("\", 5)) & "..." & s.Substring(s.LastIndexOf("\"))
            Else
                lblDataFolder.Content = ch.dataFolder
            End If
        End If

        ' Time defaults to now, shown with two digits, so hour 9 appears as "09".
        dp.SelectedDate = Now
        hr = Now.Hour
        min = Now.Minute
        If hr < 10 Then
            txtHr.Text = "0" & hr.ToString
        Else
            txtHr.Text = hr.ToString
        End If
        If min < 10 Then
            txtMin.Text = "0" & min.ToString
        Else
            txtMin.Text = min.ToString
        End If

        ' Without a custom schedule, any old entries are cleared, so the list starts empty.
        If ch.isCustomSchedule Then
            rButCustomScheduling.IsChecked = True
        Else
            ch.customSchedule.Clear()
        End If
        dateList = ch.customSchedule
        lvCustomSchedule.ItemsSource = dateList

    End Sub

    Private Sub btnBrowseDataFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowseDataFolder.Click
        Dim dialog As New VistaFolderBrowserDialog
        Dim result = dialog.ShowDialog()

        If result = True Then
            mainVM.selectedChannel.dataFolder = dialog.SelectedPath
            lblDataFolder.ToolTip = dialog.SelectedPath
            If mdlHelperFunctions.MeasureString(New Controls.TextBlock() With {.Text = dialog.SelectedPath}).Width > lblDataFolder.ActualWidth _
                AndAlso dialog.SelectedPath.IndexOf("\", 5) > -1 Then
                Dim s As String = dialog.SelectedPath
                lblDataFolder.Content = s.Substring(0, s.IndexOf("\", 5)) & "..." & s.Substring(s.LastIndexOf("\"))
            Else
                lblDataFolder.Content = dialog.SelectedPath
            End If
        End If
    End Sub

    Private Sub btnClearDateList_Click(sender As Object, e As RoutedEventArgs) Handles btnClearDateList.Click
        dateList.Clear()
        ' A List raises no change notifications, so ItemsSource is cleared and set again to make
        ' the ListView re-read the entries.
        lvCustomSchedule.ItemsSource = Nothing
        lvCustomSchedule.ItemsSource = dateList

    End Sub

    Private Sub btnremoveSelDates_Click(sender As Object, e As RoutedEventArgs) Handles btnremoveSelDates.Click
        If lvCustomSchedule.SelectedItems.Count > 0 Then
            Try
                ' Only the entry at SelectedIndex is removed, which is the first selected one even
                ' when several are selected. Any exception is shown in a message box.
                dateList.RemoveAt(lvCustomSchedule.SelectedIndex)
                lvCustomSchedule.ItemsSource = Nothing
                lvCustomSchedule.ItemsSource = dateList
            Catch ex As Exception

                MessageBox.Show(ex.Message)
            End Try
        End If
    End Sub

    Private Sub btnHrUp_Click(sender As Object, e As RoutedEventArgs) Handles btnHrUp.Click
        ' The value is clamped and does not wrap, so 23 stays 23 on Up and 0 stays 0 on Down. The
        ' other three buttons follow the same rule.
        If hr < 23 Then hr += 1
        If hr < 10 Then
            txtHr.Text = "0" & hr.ToString
        Else
            txtHr.Text = hr.ToString
        End If

    End Sub

    Private Sub btnHrDown_Click(sender As Object, e As RoutedEventArgs) Handles btnHrDown.Click
        If hr > 0 Then hr -= 1
        If hr < 10 Then
            txtHr.Text = "0" & hr.ToString
        Else
            txtHr.Text = hr.ToString
        End If
    End Sub

    Private Sub btnMinUp_Click(sender As Object, e As RoutedEventArgs) Handles btnMinUp.Click
        If min < 59 Then min += 1
        If min < 10 Then
            txtMin.Text = "0" & min.ToString
        Else
            txtMin.Text = min.ToString
        End If
    End Sub

    Private Sub btnMinDown_Click(sender As Object, e As RoutedEventArgs) Handles btnMinDown.Click
        If min > 0 Then min -= 1
        If min < 10 Then
            txtMin.Text = "0" & min.ToString
        Else
            txtMin.Text = min.ToString
        End If
    End Sub

    Private Sub btnAddDateTo_Click(sender As Object, e As RoutedEventArgs) Handles btnAddDateTo.Click
        ' Nothing is added when no day is picked.
        If dp.SelectedDate Is Nothing Then Exit Sub
        lvCustomSchedule.ItemsSource = Nothing
        Dim dt As DateTime = dp.SelectedDate.Value
        ' Seconds are always zero. For example, hr 14 and min 5 give the picked day at 14:05:00.
        ' The list is neither sorted nor checked for duplicates, so entries keep the order they
        ' were added in.
        dt = New DateTime(dt.Year, dt.Month, dt.Day, hr, min, 0)
        dateList.Add(dt)
        lvCustomSchedule.ItemsSource = dateList

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' The window stays open until a data folder is chosen.
        If mainVM.selectedChannel.dataFolder = "" Then
            MessageBox.Show("You must enter a data folder", "Warning")
            Exit Sub
        End If
        ' Existing IV data is cleared and a redraw is flagged only on Yes. On No the window stays
        ' open and nothing changes.
        If mainVM.selectedChannel.ivData.Count > 0 Then
            Dim dr = MessageBox.Show("This channel already have some IV data. These will be cleared if you continue.", "Warning", MessageBoxButton.YesNo)
            If dr = MessageBoxResult.Yes Then
                mainVM.selectedChannel.ivData.Clear()
                mainVM.needToRedrawIV = True

            Else
                Exit Sub
            End If
        End If

        ' -1 marks the channel as set up but not started, as described where the status is checked
        ' in the Loaded handler. The temperature and humidity channel blocking is then re-checked
        ' before the window closes.
        mainVM.selectedChannel.measurement.status = -1
        mainVM.checkIfTempHumChannelsNeedsToBeBlocked()
        DialogResult = True
        Close()
    End Sub

End Class
