Imports System.Windows

''' <summary>
''' Polls every 200 ms, runs at most one queued measurement per tick, then queues any channel
''' measurement that has come due.
''' </summary>
Module mdlMeasureQueue

    'this timer checks to see that queue items are evaluated when due and are measured or set to latest
    Public queuetmr As New System.Windows.Threading.DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, 200)}    'change to possibly as shorter

    'load this with items that need to be measured and have gone over their dueTime.  Once in queue,
    'you lose your sequence of your measurement.  ie you will be able to tell that you have missed doing a measurement
    'but tough luck - it will be done when allowed.  Doing the measurement will take the same time as before.  so
    'subsequent measurements will be just as much out of time as the first one that was missed.  Basically, it will
    'not try to get back in sync which might be impossible if things are missed all the time.
    Public measureQueue As New Queue(Of clsMeasurement)

    ''' <summary>
    ''' A tick does nothing while flMeasuring is set. Any exception is shown to the user and the
    ''' timer keeps running.
    ''' </summary>
    Async Sub queuetmr_tick()

        Try

            'see if another measurement is being done and we are still waiting
            If flMeasuring Then Exit Sub

            'dequeue any immediate measurements since they override all others
            If measureQueue.Count > 0 Then
                Dim m = measureQueue.Dequeue

                Await Task.Run(Sub()
                                   ' One-shot measurements run once and are then marked complete.
                                   If Not m.recurrent Then
                                       measure(m)
                                       m.status = eStatus.finished    'set to complete for non-recurrent types
                                   Else   'set the measurement to progress

                                       'if this measurement is for an IV channel - set its next time to try and to progress
                                       If m.owner IsNot Nothing Then
                                           Dim chvm As clsChannelVM = m.owner
                                           If chvm.isSimpleInterval Then
                                               ' The next due time counts from now, before
                                               ' measuring, so measurement time sits inside the
                                               ' interval. For example, intervalTime 1.5 makes the
                                               ' item due 90 s later.
                                               m.dueTime = Now.AddSeconds(m.intervalTime * 60)
                                               m.status = eStatus.running
                                           ElseIf chvm.isCustomSchedule Then
                                               If chvm.customSchedule.Count > 0 Then
                                                   ' This pops the entry from the channel's schedule,
                                                   ' so each scheduled time is used once.
                                                   m.dueTime = chvm.nextCustomScheduleDateTime
                                                   m.status = eStatus.running
                                               Else    'this should never happen - but if so, lets mark the measurement as completed
                                                   ' An empty schedule ends the study: the item is
                                                   ' marked complete and the button reverts to Start.
                                                   m.status = eStatus.finished
                                                   mainVM.btnStartStopPausedText = "Start"
                                               End If
                                           End If

                                       End If

                                       ' A recurrent item is measured here even when the branch
                                       ' above has just marked it complete.
                                       measure(m)
                                   End If   'not recurrent 

                               End Sub)   ' task
            End If   'queuecount 

            'cycle through the channels to see who is still measuring and then if any are late and should be added to the measurement queue
            'all channels measuring removed on stop
            For i = 0 To mainVM.channels.Count - 1
                ' The scan runs after the awaited measurement has finished, so a just-run item
                ' already has its new dueTime.
                Dim m = mainVM.channels.Item(i).measurement

                'is this measurement overdue
                If (Now - m.dueTime).TotalMilliseconds > 0 Then

                    ' An item moved to paused, for the user to be notified, fails the running test
                    ' below and is not queued.
                    If m.notifyUser And m.status = eStatus.running Then
                        m.status = eStatus.paused
                        mainVM.updateChannelParamList()
                    End If

                    'If it is - then the item is still in a state to be measured then put it on the measurement queue
                    If m.status = eStatus.running AndAlso Not measureQueue.Contains(m) Then
                        measureQueue.Enqueue(m)
                    End If

                End If

            Next


        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace)
        End Try



    End Sub

End Module
