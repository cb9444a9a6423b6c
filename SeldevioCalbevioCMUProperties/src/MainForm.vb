' Drives a USB CMU unit through the Driver in mDriver: OpenButton opens the one attached device
' and shows its firmware, hardware and serial number, ReadLogButton downloads the event log into
' LogValue, and other buttons erase the log, set the clock or save the text. The open state is
' kept in mDriverOpened, so every open goes through EnsureOpened and every close through
' CloseIfOpened. Log and SaveLogButton are enabled only after the step before them succeeds. The
' last save folder is kept in the user settings between runs.
Imports Seldevio.Calbevio.CMU
Imports System.Text

#Region " Class "
Public Class MainForm
#Region " Properties "
#Region " Members "
    Private mDriver As Seldevio.Calbevio.CMU.Driver
    Private mDriverOpened As Boolean
    Private mFirmwareVersion As Integer
    Private mHardwareVersion As Integer
    Private mSettings As Seldevio.Calbevio.CMU.Properties.Settings
#End Region
#End Region
#Region " Methods "
#Region " Windows Form "
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        mDriver = New Driver()

        ' Add any initialization after the InitializeComponent() call.
        mDriverOpened = False

        Me.Text &= " - Ver " & Application.ProductVersion.Substring(0, Application.ProductVersion.LastIndexOf("."c))
        mSettings = New Seldevio.Calbevio.CMU.Properties.Settings()
        ' CallUpgrade defaults to True, so this runs once after an install; the False value
        ' persists when Save is called on closing.
        If mSettings.CallUpgrade Then
            mSettings.Upgrade()
            mSettings.CallUpgrade = False
            ' This runs after Upgrade, so DataPath starts at the user's Documents folder only
            ' when Upgrade brought no value.
            If mSettings.DataPath = "" Then mSettings.DataPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
        End If
        ' The save dialog opens in the folder remembered from the last session.
        SaveFileDialog1.InitialDirectory = mSettings.DataPath
    End Sub
    ''' <summary>
    ''' Erases the unit's log only after a Yes answer. On success the text box is cleared and
    ''' SaveLogButton stays disabled until a later log read finishes.
    ''' </summary>
    Private Sub EraseLogButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If (System.Windows.Forms.MessageBox.Show("Do you want to erase log?", "WARNING", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Hand) = DialogResult.Yes) Then
            ' Only a True result counts as a successful erase; any other result leaves the text
            ' box and buttons unchanged.
            If (mDriver.ClearEvents() = True) Then
                System.Windows.Forms.MessageBox.Show("Erase process successfully completed!")
                LogValue.Clear()
                SaveLogButton.Enabled = False
            Else
                System.Windows.Forms.MessageBox.Show("Missbehaviour occured. The log have not been erased. Please check device connection and try again.")
            End If
        End If
    End Sub
    Private Sub SetDateTimeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If (mDriver.WriteDateTimeNow() = True) Then
            System.Windows.Forms.MessageBox.Show("Date & Time have been succesfully written.")
        Else
            System.Windows.Forms.MessageBox.Show("Missbehaviour occured. Date & Time have not been written.")
        End If
    End Sub
    Private Sub SaveLogButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If (SaveFileDialog1.ShowDialog() = DialogResult.OK) Then

            ' CreateText overwrites an existing file, and Using closes the writer even if the
            ' write throws.
            Using sw As IO.StreamWriter = IO.File.CreateText(SaveFileDialog1.FileName)
                sw.Write(LogValue.Text)
                sw.Close()
                System.Windows.Forms.MessageBox.Show("Save successfully completed !")
            End Using
            ' Remembers the folder of this save, which FormClosing writes back to DataPath.
            SaveFileDialog1.InitialDirectory = IO.Path.GetDirectoryName(SaveFileDialog1.FileName)
        End If
    End Sub
    Private Sub ReadLogButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim _internalLog As New StringBuilder
        Dim _eventCount As Integer
        Dim _latchfail As Boolean
        LogValue.Clear()
        Cursor = Cursors.WaitCursor
        ' No button is taken until the download ends.
        Log.Enabled = False
        OpenButton.Enabled = False
        ' The latch-failed flag is read once, before the loop, and used only for the header line.
        _eventCount = mDriver.ReadNumEvents()
        _latchfail = mDriver.LatchFailed
        Dim _evTime As System.DateTime = System.DateTime.Now
        Dim _evParam As Integer = 0
        If (_eventCount = 0) Then

            LogValue.Text = "The log is empty."

        Else
            ' The bar maximum equals the event count, so the steps fill it as events are read.
            BarDownloadProgress.Maximum = _eventCount
            BarDownloadProgress.Value = 0

            For i As Integer = 0 To _eventCount - 1 Step 1
                _internalLog.Clear()
                If (mDriver.ReadEvent(i, _evTime, _evParam) = True) Then
                    ' An _evParam with no matching EventCode value gives Nothing from GetName, so
                    ' that line holds only the time stamp.
                    Dim _evType As EventCode = CType(_evParam, EventCode)
                    _internalLog.Append(_evTime.ToString("dd.MM.yyyy - HH:mm:ss "))
                    _internalLog.Append(System.Enum.GetName(GetType(EventCode), _evType))
                Else
                    ' A failed read still gives a line carrying its index, so the number of lines
                    ' matches the event count.
                    _internalLog.Append("<Unknown error (" & i.ToString & ")")

                End If
                _internalLog.Append( _
                    System.Environment.NewLine)
                ' Each line is put in front of the earlier text, so event 0 ends at the bottom and
                ' the last event read at the top.
                LogValue.Text = _internalLog.ToString() & LogValue.Text
                BarDownloadProgress.PerformStep()
                ' Repaints the bar and text during the download.
                Application.DoEvents()
            Next
            BarDownloadProgress.Value = 0
            If _latchfail Then
                ' The header goes above all events: time now, FW, HW and SN as shown on the form,
                ' and the latch_failed name when the device set that flag.
                LogValue.Text = System.DateTime.Now.ToString("dd.MM.yyyy - HH:mm:ss ") & "FW: " & FWValue.Text & ", HW: " & HWValue.Text & ", SN: " & SnValue.Text & ", " & System.Enum.GetName(GetType(EventCode), EventCode.event_latch_failed) & System.Environment.NewLine & LogValue.Text
            Else
                LogValue.Text = System.DateTime.Now.ToString("dd.MM.yyyy - HH:mm:ss ") & "FW: " & FWValue.Text & ", HW: " & HWValue.Text & ", SN: " & SnValue.Text & System.Environment.NewLine & LogValue.Text
            End If


        End If
        Cursor = Cursors.Default
        Log.Enabled = True
        OpenButton.Enabled = True
        ' SaveLogButton is enabled even for an empty log, so the "log is empty" text can be saved.
        SaveLogButton.Enabled = True

    End Sub
    Private Sub OpenButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Log stays disabled until the device information below is read; it is re-enabled only on
        ' success.
        Log.Enabled = False
        SaveLogButton.Enabled = False
        LogValue.Clear()
        Cursor = Cursors.WaitCursor
        FWValue.Text = "-"
        HWValue.Text = "-"
        SnValue.Text = "-"
        ' Repaints the dashes and wait cursor before the open call, which may block.
        Application.DoEvents()
        If EnsureOpened() Then
            ' WatchInitBytes must succeed before the version reads are trusted.
            If mDriver.WatchInitBytes() Then
                mFirmwareVersion = mDriver.ReadFWVersion()
                mHardwareVersion = mDriver.ReadHWVersion()
                ' Versions are held in hundredths: 123 / 100 gives 1.23, and the escaped v makes
                ' it "v1.23".
                FWValue.Text = (mFirmwareVersion / 100.0F).ToString("\v0.00")
                HWValue.Text = (mHardwareVersion / 100.0F).ToString("\v0.00")
                SnValue.Text = mDriver.UsbSerialNumber

                Log.Enabled = True
            Else
                System.Windows.Forms.MessageBox.Show("Failed to read device information. Please check device connection.")
            End If
        End If
        Cursor = Cursors.Default
    End Sub

#End Region
#Region " Watch Process "
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        CloseIfOpened()
        ' Saves the folder last used by SaveLogButton, or the starting folder if nothing was
        ' saved.
        mSettings.DataPath = SaveFileDialog1.InitialDirectory
        mSettings.Save()
    End Sub
    ''' <summary>
    ''' Opens only when exactly one device is attached, always at index 0; with none or several it
    ''' shows a message and returns False. Any earlier connection is closed first, so a second call
    ''' reopens the device fresh.
    ''' </summary>
    Private Function EnsureOpened() As Boolean
        If (mDriverOpened) Then
            CloseIfOpened()
        End If

        Dim _devNum As UInt32 = mDriver.NumDevices
        mDriverOpened = False

        If _devNum = 1 Then
            mDriverOpened = mDriver.Open(0)
        ElseIf _devNum > 1 Then
            System.Windows.Forms.MessageBox.Show("More than one instance of device was found. Please disconnect devices to make sure that none of them has port opened.")
        Else
            System.Windows.Forms.MessageBox.Show("No CMU device was found.")
        End If

        Return mDriverOpened
    End Function
    ''' <summary>
    ''' The flag is cleared before Close, so repeated calls from EnsureOpened and FormClosing close
    ''' the driver at most once per open.
    ''' </summary>
    Private Sub CloseIfOpened()
        If (mDriverOpened = True) Then
            mDriverOpened = False
            mDriver.Close()
        End If
    End Sub
#End Region
#End Region
#Region " Types "
    ''' <summary>
    ''' Integer values match the event parameter returned by ReadEvent; names are printed as is in
    ''' the log text.
    ''' </summary>
    Private Enum EventCode As Integer
        event_null = 0
        event_wakeup = 1
        event_init_checks = 2
        event_fuel_low = 3
        event_gas_detected = 4
        event_vacuum_active = 5
        event_max_engine_temperature = 6
        event_max_compressor_temperature = 7
        event_retry = 8
        event_check_hp_on = 9
        event_set_min_speed = 10
        event_check_glow = 11
        event_start_sol = 12
        event_start_timeout = 13
        event_engine_warming_time = 14
        event_dead = 15
        event_start_compressing = 16
        event_running = 17
        event_delatch_cylinders = 18
        event_check_hp_off = 19
        event_hp1_error = 20
        event_hp2_error = 21
        event_sleep = 22
        event_stop_requested = 23
        event_emergency_stop = 24
        event_engine_stopped = 25
        event_latch_failed = 26
        event_latch_fail_override = 27
        event_wait_for_min_pressure_to_start_running = 28
        event_delay_remove_start_sol = 29
        event_initiate_restart = 30
        event_previous_latch_failed = 31
    End Enum
#End Region
End Class
#End Region
