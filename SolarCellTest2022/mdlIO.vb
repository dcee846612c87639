' Reads and writes the text files for IV scans and time studies. saveIVscan writes one scan as
' labelled header lines followed by tab-separated voltage/current pairs. OpenIVFromfile reads that
' layout back by matching label text and by passing each line through isIVCdataLine and
' GetPoint_fromString. SaveTimeStudyParam stores a channel's settings one value per line in its
' data folder, and ReadTimeStudyParamFromFile reads them back in the same order, then reloads each
' scan file in that folder whose name starts with a digit. saveSummaryData adds one row per scan
' to a tab-separated summary, and writeToLog appends to the log file in the folder chosen by
' getTestLogDir.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Ookii.Dialogs.Wpf

Module mdlIO

    ''' <summary>
    ''' Overwrites filename with bracketed section headers, "Label: value" lines, then one
    ''' voltage&lt;tab&gt;current line per data point. OpenIVFromfile depends on these label texts
    ''' and on data lines holding only digits, signs, separators and tabs.
    ''' </summary>
    Public Sub saveIVscan(ByVal channel As clsChannelVM, ByVal iv As clsIVdata, ByVal filename As String)

        ' Any error is shown to the user, and the file is released.
        Dim sw As StreamWriter = Nothing
        Try

            '-- write the ivdata to filename
            sw = New StreamWriter(filename)

            sw.WriteLine("[General information]")
            sw.WriteLine("Created Date: " & Now)
            ' The channel number is stored 1-based, and OpenIVFromfile subtracts 1 to get back the
            ' index into mainVM.channels.
            sw.WriteLine("Channel: " & (mainVM.channels.IndexOf(channel) + 1))

            sw.WriteLine("[Sample information]")
            ' Any comma is turned into a period so that Val, which reads only periods, parses the
            ' value back in any culture. For example, 0,2500 under a comma culture is written as
            ' 0.2500.
            sw.WriteLine("Area (cm^2): " & channel.area.ToString("f4").Replace(",", "."))

            sw.WriteLine("[Measurement settings]")
            sw.WriteLine("Lamp Power (W/m^2): " & channel.lampPower.ToString("f4").Replace(",", "."))
            ''Add Temp and Hum data if needed.
            If channel.measureTempHumAfterIV Then
                ' Temperature and humidity are written as whole numbers, and OpenIVFromfile does
                ' not read these lines back.
                sw.WriteLine("Temperature: " & channel.temp.ToString("f0"))
                sw.WriteLine("Humidity: " & channel.hum.ToString("f0"))
            End If
            If channel.measureTempHumISOS Then
                sw.WriteLine("Temperature: " & channel.temp.ToString("f0"))
                sw.WriteLine("Humidity: " & channel.hum.ToString("f0"))
            End If

            'save the iv data
            sw.WriteLine("[iv data]")

            sw.WriteLine("PCE (%): " & iv.PCE.ToString("f4").Replace(",", "."))
            sw.WriteLine("Voc (V): " & iv.Voc.ToString("f4").Replace(",", "."))
            sw.WriteLine("Isc (mA): " & iv.Isc.ToString("f4").Replace(",", "."))
            sw.WriteLine("FF (%): " & iv.FF.ToString("f4").Replace(",", "."))
            sw.WriteLine("MPP Voltage (V): " & iv.MPPV.ToString("f4").Replace(",", "."))
            sw.WriteLine("MPP Current (mA): " & iv.MPPI.ToString("f4").Replace(",", "."))

            sw.WriteLine("[*data definitions]")
            sw.WriteLine("Voltage [V]")
            sw.WriteLine("Current [mA]")

            sw.WriteLine("[*data]")

            ' Current gets seven decimals so that small currents keep their digits: 0.0000123 mA
            ' would round to 0.0000 with four.
            For i As Int32 = 0 To iv.dataPoints.Count - 1
                sw.WriteLine(iv.dataPoints(i).X.ToString("f4").Replace(",", ".") _
                             & vbTab & iv.dataPoints(i).Y.ToString("f7").Replace(",", "."))
            Next

            sw.Close()

            sw.Dispose()

        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
        Finally
            If sw IsNot Nothing Then sw.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds a scan from a file in the saveIVscan layout, one line at a time. Each label test is
    ''' a substring match, and the value is the text after the first colon parsed with Val, which
    ''' skips leading spaces and stops at the first character it cannot read, so " 12.3456" gives
    ''' 12.3456. Channel index, area and lamp power go out through the ByRef arguments.
    ''' </summary>
    Public Function OpenIVFromfile(ByVal fileName As String, ByRef channelIndex As Integer,
                                   ByRef area As Single, ByRef lampPow As Single) As clsIVdata
        Dim ivdata1 As clsIVdata = Nothing
        Dim sr As StreamReader = Nothing

        Try

            Dim ivdata As New clsIVdata

            sr = New StreamReader(fileName)

            While Not sr.EndOfStream

                Dim line As String = sr.ReadLine()

                If line.Contains("Created Date") Then
                    ' Only the first colon is searched for, so the time's own colons stay in the
                    ' stored text.
                    Dim dateStr As String = line.Substring(line.IndexOf(":") + 1)
                    ivdata.timeStamp = dateStr
                End If

                If line.Contains("Channel") Then
                    ' Turns the 1-based channel number in the file back into a 0-based index.
                    channelIndex = Val(line.Substring(line.IndexOf(":") + 1)) - 1
                End If

                If line.Contains("Area") Then
                    Dim ar As String = line.Substring(line.IndexOf(":") + 1)
                    area = Val(ar)

                End If

                If line.Contains("Lamp Power") Then
                    Dim lp As String = line.Substring(line.IndexOf(":") + 1)
                    lampPow = Val(lp)
                End If

                If line.Contains("PCE") Then
                    Dim PCE As String = line.Substring(line.IndexOf(":") + 1)
                    ivdata.PCE = Val(PCE)
                End If

                If line.Contains("Isc") Then
                    Dim isc As String = line.Substring(line.IndexOf(":") + 1)
                    ivdata.Isc = Val(isc)
                End If

                If line.Contains("Voc") Then
                    Dim voc As String = line.Substring(line.IndexOf(":") + 1)

                    ivdata.Voc = Val(voc)
                End If

                If line.Contains("FF (%)") Then
                    Dim FF As String = line.Substring(line.IndexOf(":") + 1)

                    ivdata.FF = Val(FF)
                End If

                If line.Contains("MPP Voltage") Then
                    ivdata.MPPV = Val(line.Substring(line.IndexOf(":") + 1))
                End If

                If line.Contains("MPP Current") Then
                    ivdata.MPPI = Val(line.Substring(line.IndexOf(":") + 1))
                End If

                ' Header and label lines contain letters or brackets and fail this test, so only
                ' the voltage/current pairs become points.
                If isIVCdataLine(line) Then

                    Dim p As System.Windows.Point = GetPoint_fromString(line)

                    ivdata.dataPoints.Add(p)

                End If


            End While

            sr.Close()
            sr.Dispose()

            ' The result is assigned only after the whole file has been read, so any exception
            ' returns Nothing instead of a partial scan.
            ivdata1 = ivdata

        Catch ex As Exception

        Finally
            If sr IsNot Nothing Then sr.Dispose()
        End Try

        Return ivdata1
    End Function

    ''' <summary>
    ''' Adds one tab-separated row for this scan to Summary.txt in the channel's data folder. The
    ''' first call creates the file with a column header plus the row, and later calls open it in
    ''' append mode. A scanDir of 1 is labelled Reverse, and any other value is labelled Forward.
    ''' </summary>
    Public Sub saveSummaryData(ByVal channel As clsChannelVM, ByVal iv As clsIVdata, ByVal scanDir As Int32)

        '--the filename that will save the summary data
        Dim filename As String = channel.dataFolder & "\" & "Summary.txt"

        '--elapsed time of the study as text
        Dim elapsedTimeText As String = channel.elapsedTimeStudyMinutes.ToString("f2")

        '--convert scan direction to text
        Dim scanDirText As String = "Forward"
        If scanDir = 1 Then
            scanDirText = "Reverse"
        End If

        Dim sw1 As StreamWriter = Nothing
        Dim sw As StreamWriter = Nothing
        Try
            ' The Exit Sub after the first row stops the append branch from writing the same row a
            ' second time.
            If Not File.Exists(filename) Then
                sw1 = New StreamWriter(filename)
                sw1.WriteLine("Time Elapsed (min)" & vbTab & "PCE (%)" & vbTab & "Voc (V)" _
                              & vbTab & "Isc (mA)" _
                      & vbTab & "FF(%)" _
                              & vbTab & "MPP Voltage (V)" & vbTab & "MPP Current (mA)" & vbTab & "Forward/Reverse")

                '--write the data
                sw1.WriteLine(elapsedTimeText & vbTab & iv.PCE.ToString("f3") _
                              & vbTab & iv.Voc.ToString("f3") & vbTab & iv.Isc.ToString("f3") _
                              & vbTab & iv.FF.ToString("f3") _
                              & vbTab & iv.MPPV.ToString("f3") & vbTab & iv.MPPI.ToString("f3") & vbTab & scanDirText)

                '--close and dispose streamwriter
                sw1.Close()

                sw1.Dispose()

                Exit Sub
            End If

            sw = New StreamWriter(filename, True)

            'each iv reading appends into the same file
            sw.WriteLine(elapsedTimeText & vbTab & iv.PCE.ToString("f3") _
                         & vbTab & iv.Voc.ToString("f3") & vbTab & iv.Isc.ToString("f3") _
                         & vbTab & iv.FF.ToString("f3") _
                         & vbTab & iv.MPPV.ToString("f3") & vbTab & iv.MPPI.ToString("f3") & vbTab & scanDirText)

            '--close and dispose streamwriter
            sw.Close()

            sw.Dispose()

        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
        Finally
            If sw1 IsNot Nothing Then sw1.Dispose()
            If sw IsNot Nothing Then sw.Dispose()
        End Try


    End Sub


    ''' <summary>
    ''' Saves the chosen scans with saveIVscan. A single scan goes to a file the user names, and
    ''' several go to a chosen folder, each named MMddyy_HHmmss.txt from its own timestamp.
    ''' </summary>
    Public Sub saveSelectedIVdata(ByVal ch As clsChannelVM, ByVal ivs As List(Of clsIVdata))
        If ivs.Count = 1 Then
            Dim sfile As New VistaSaveFileDialog
            sfile.Filter = "Text File (*.txt)|*.txt"
            If sfile.ShowDialog Then
                Dim filename As String = sfile.FileName
                If Not filename.EndsWith(".txt") Then filename += ".txt"
                saveIVscan(ch, ivs(0), filename)
            End If
        Else
            Dim fld As New VistaFolderBrowserDialog
            If fld.ShowDialog() Then
                Dim folderPath As String = fld.SelectedPath

                If Directory.Exists(folderPath) Then
                    For Each iv In ivs
                        ' Two scans stamped within the same second get the same name, and the
                        ' later write replaces the earlier file. The names start with a digit,
                        ' which is how ReadTimeStudyParamFromFile tells scan files apart from
                        ' Summary.txt and TimeStudyParm.txt.
                        Dim s = iv.timeStamp.ToString("MMddyy") + "_" + iv.timeStamp.ToString("HHmmss")
                        saveIVscan(ch, iv, folderPath + "\" + s + ".txt")
                    Next

                Else
                    System.Windows.Forms.MessageBox.Show("The selected folder does not exist!", "Warning")
                End If

            End If
        End If
    End Sub


    ''' <summary>
    ''' Overwrites TimeStudyParm.txt in the channel's data folder with 18 values, one per line, in
    ''' exactly the order ReadTimeStudyParamFromFile reads them. Adding, removing or moving a line
    ''' here needs the same change there.
    ''' </summary>
    Public Sub SaveTimeStudyParam(ByVal ch As clsChannelVM)
        Dim filename As String = ch.dataFolder & "\" & "TimeStudyParm.txt"
        Dim sw As StreamWriter = Nothing

        Try

            '--write the data so that when user wants to continue experiment to which can start from zero time
            ' and continue to write data starting from current time not from last saved time.
            sw = New StreamWriter(filename, False)


            ' Unlike in the scan files, the channel is stored here as its 0-based index.
            sw.WriteLine(mainVM.channels.IndexOf(ch))

            '--Area ( cm^2)
            sw.WriteLine(ch.area)

            sw.WriteLine(ch.timeStudyMeasurementTypeIndex)

            ''min voltage
            sw.WriteLine(ch.minVoltage)

            ''max voltage
            sw.WriteLine(ch.maxVoltage)

            ''voltage step
            sw.WriteLine(ch.voltageStep)

            ''voltage range index
            sw.WriteLine(ch.voltRangeIndex)

            ''current range index
            sw.WriteLine(ch.currentRangeIndex)

            ''iv measurement mode Index
            ''if 0 then single current index, if 1 then MultiMeter mode
            sw.WriteLine(ch.ivMeasureMode)

            ''Interval time(min)
            sw.WriteLine(ch.intervalTime)
            ''Notify user
            sw.WriteLine(ch.notifyUser)

            ''Measure lamp power before each IV
            sw.WriteLine(ch.measureLampPowerBeforeIV)

            '' Cal cell channel
            sw.WriteLine(ch.CalCellChannelIndex)
            ' Numbers are written in the current culture, possibly with a decimal comma, and the
            ' reader swaps commas for periods before calling Val. Booleans are written as True or
            ' False, which is the exact text the reader compares against.
            sw.WriteLine(ch.calcellValue)

            ''set voltage = 0 after measure.
            sw.WriteLine(ch.setVoltageToZeroAfterMeas)

            ''set voltage = MPPV after measure.
            sw.WriteLine(ch.setVoltageToMPPVafterMeas)

            ''min max Vmpp
            sw.WriteLine(ch.minVmpp)
            sw.WriteLine(ch.maxVmpp)


            '--close and dispose streamwriter
            sw.Close()

            sw.Dispose()

        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
        Finally
            If sw IsNot Nothing Then sw.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Restores a time study from a TimeStudyParm.txt file. It reads the channel index first and
    ''' refuses a channel with a running recurrent measurement. It then loads the remaining 17
    ''' values into that channel, points the data folder at the file's own folder, and reloads the
    ''' stored scans from it.
    ''' </summary>
    Public Sub ReadTimeStudyParamFromFile(filename As String)
        Dim sr As StreamReader = Nothing
        Try
            sr = New StreamReader(filename)

            ' An index outside mainVM.channels throws here and is reported by the outer Catch.
            Dim channelIndex As Integer = Int(sr.ReadLine())
            Dim ch As clsChannelVM = mainVM.channels(channelIndex)

            If ch.measurement.recurrent And ch.measurement.status = eStatus.running Then
                System.Windows.Forms.MessageBox.Show("Cannot change parameters for an active channel")
                Exit Sub
            End If

            ' Everything before the last backslash is the folder, so
            ' C:\data\run1\TimeStudyParm.txt gives C:\data\run1.
            Dim ii As Int32 = filename.LastIndexOf("\")
            Dim fn As String = filename.Substring(0, ii)

            With ch
                .dataFolder = fn

                .measurementTypeIndex = 1
                .measurement.recurrent = True

                ' Val reads only a period as the decimal point. "0,0250" therefore becomes
                ' "0.0250" and parses as 0.025, instead of stopping at the comma and giving 0.
                Dim s As String = sr.ReadLine.Replace(",", ".")
                .area = Val(s)

                s = sr.ReadLine()
                .timeStudyMeasurementTypeIndex = Val(s)
                s = sr.ReadLine.Replace(",", ".")
                .minVoltage = Val(s)

                s = sr.ReadLine.Replace(",", ".")
                .maxVoltage = Val(s)

                s = sr.ReadLine.Replace(",", ".")
                .voltageStep = Val(s)

                s = sr.ReadLine()
                .voltRangeIndex = Val(s)

                s = sr.ReadLine()
                .currentRangeIndex = Val(s)

                s = sr.ReadLine()
                .ivMeasureMode = Val(s)

                s = sr.ReadLine.Replace(",", ".")
                .intervalTime = Val(s)

                s = sr.ReadLine()
                ' Any text other than exactly "True", including an empty line, sets the flag to
                ' False.
                If s = "True" Then
                    .notifyUser = True
                Else
                    .notifyUser = False
                End If

                s = sr.ReadLine()
                If s = "True" Then
                    .measureLampPowerBeforeIV = True
                Else
                    .measureLampPowerBeforeIV = False
                End If

                s = sr.ReadLine()
                .CalCellChannelIndex = Val(s)

                s = sr.ReadLine.Replace(",", ".")
                .calcellValue = Val(s)

                s = sr.ReadLine()
                If s = "True" Then
                    .setVoltageToZeroAfterMeas = True
                Else
                    .setVoltageToZeroAfterMeas = False
                End If

                s = sr.ReadLine()
                If s = "True" Then
                    .setVoltageToMPPVafterMeas = True
                Else
                    .setVoltageToMPPVafterMeas = False
                End If

                s = sr.ReadLine.Replace(",", ".")
                .minVmpp = Val(s)

                s = sr.ReadLine.Replace(",", ".")
                .maxVmpp = Val(s)



                '--load the iv data from the folder
                Try
                    ' This load runs in its own Try, so a failure is reported but the channel is
                    ' still selected and the start button is still enabled.
                    Dim allfiles() As String = Directory.GetFiles(fn)

                    For i As Int32 = 0 To allfiles.Count - 1
                        Dim filePath As String = allfiles(i)
                        Dim shortName As String = filePath.Substring(filePath.LastIndexOf("\") + 1)
                        Dim chars As String = "0123456789"
                        ' Only names starting with a digit are loaded, which keeps Summary.txt and
                        ' the parameter file out.
                        If chars.Contains(shortName.Substring(0, 1)) Then

                            ' ch.area and ch.lampPower are passed ByRef, so each loaded file
                            ' writes its values back to the channel and the last file read decides
                            ' them. A file that fails to load adds Nothing to ivData.
                            ch.ivData.Add(OpenIVFromfile(filePath, channelIndex, ch.area, ch.lampPower))

                        End If

                    Next

                Catch ex As Exception
                    System.Windows.Forms.MessageBox.Show(ex.Message & vbNewLine & ex.StackTrace)
                End Try

                '--make it the selected channel, as its channel button does, once its scans are loaded
                .setBtnCHselectText()

                mainVM.btnStartStopEnabled = True

            End With


            sr.Close()

            sr.Dispose()

        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
        Finally
            ' Also reached by the early Exit Sub above, so the file is always released.
            If sr IsNot Nothing Then sr.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when every character is a digit, sign, exponent letter, comma, period, space or
    ''' tab. For example, "0.5000&lt;tab&gt;0.0012345" passes, while "PCE (%): 12.3" fails at P. An
    ''' empty line also passes, because there is no character to reject.
    ''' </summary>
    Public Function isIVCdataLine(ByVal line As String) As Boolean
        For Each c In line
            If Not "0123456789+-Ee,. ".Contains(c) And Not c = vbTab Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the first number-like run in str, or 0 when there is none. The pattern has no
    ''' capture groups, so the loop only appends the whole match. Commas become periods for Val, so
    ''' " -0,5000" matches "-0,5000" and yields -0.5.
    ''' </summary>
    Public Function ExtractNumberFromString(ByVal str As String) As Single
        Dim posOrNeg As String = "[+,-]?"       '+ or -
        Dim deciFracts As String = "[.,,]*"      'matches . or , or neither
        Dim expon As String = "[e]*"            '0 or more exponent characters
        Dim eplusminus As String = "[-,+]*"     '- or + after exponent

        Dim regexString As String = posOrNeg & "\d+" & deciFracts &
                                    "\d*" & expon & eplusminus & "\d*"

        Dim nStr As String = ""
        Dim regex As New Regex(regexString, RegexOptions.IgnoreCase)
        Dim numberMatch As Match = regex.Match(str)
        If numberMatch.Success Then
            For i As Integer = 0 To numberMatch.Groups.Count - 1
                Dim groupx As Group = numberMatch.Groups(i)
                nStr = nStr & groupx.ToString
            Next
            Return Val(nStr.Replace(",", "."))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Splits on tab and fills the point only when there are exactly two fields, X as voltage and Y
    ''' as current, as saveIVscan writes them. Any other field count, such as from an empty line,
    ''' returns (0,0).
    ''' </summary>
    Public Function GetPoint_fromString(ByVal str As String) As System.Windows.Point
        Dim pnt As System.Windows.Point
        pnt = New System.Windows.Point

        Dim strArr() As String = str.Split(vbTab)

        If strArr.Count = 2 Then
            pnt.X = ExtractNumberFromString(strArr(0))
            pnt.Y = ExtractNumberFromString(strArr(1))
        End If


        Return pnt
    End Function

    Public Sub openIVfile()

    End Sub

    Public Sub openTimeStudy()

    End Sub

    ''' <summary>
    ''' Lets the user pick the folder for testLog.txt and stores it in testLogDir, which writeToLog
    ''' appends to.
    ''' </summary>
    Public Sub getTestLogDir()

        Dim fb = New System.Windows.Forms.FolderBrowserDialog

        If fb.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            testLogDir = fb.SelectedPath

            '--create the testLog.txt file
            '--this may not be necessary
            If Not File.Exists(testLogDir & "/testLog.txt") Then
                ' File.Create returns an open stream, and disposing it at once releases the file
                ' so that writeToLog can open it.
                File.Create(testLogDir & "/testLog.txt").Dispose()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Appends str and the current time as one tab-separated line. Append mode also creates the
    ''' file if getTestLogDir has not.
    ''' </summary>
    Public Sub writeToLog(str As String)
        '--write to test Log file
        Dim sw As New StreamWriter(mdlDeclarations.testLogDir & "/testLog.txt", True)

        '--write the data
        sw.WriteLine(str & vbTab & Now().ToLongTimeString)

        '--close and dispose streamwriter
        sw.Close()

        sw.Dispose()
    End Sub


End Module
