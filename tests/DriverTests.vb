Imports Seldevio.Calbevio.CMU

Public Class DriverTests
   <Fact>
   Public Sub EnumerationListsFreeUnitsOfTheExpectedDescriptionOnly()
      Cable()
      Dim first As New Driver, second As New Driver
      Assert.Equal(0UI, first.NumDevices)
      ' The middle unit has another description and is left out of the count, so index 1 is L1b.
      Cable(Unit("L1a"), "unit L1x Another Unit", Unit("L1b"))
      Assert.Equal(2UI, first.NumDevices)
      Assert.True(first.Open(1))
      Assert.Equal("L1b", first.UsbSerialNumber)
      ' L1b is held by first, so second counts only L1a and has no index 1; Open then throws with
      ' InvalidDeviceMessage.
      Assert.Equal(1UI, second.NumDevices)
      Assert.Equal(Messages.InvalidDeviceMessage, Assert.Throws(Of Exception)(Function() second.Open(1)).Message)
      first.Close()
      ' Close frees L1b, so it is counted again.
      Assert.Equal(2UI, second.NumDevices)
   End Sub

   <Fact>
   Public Sub WatchInitBytesFindsTheStartUpBytesAfterLongerOutput()
      Dim init As String = ChrW(27) & ChrW(27) & ChrW(6) & ChrW(27) & ChrW(27) & ChrW(21) & ChrW(27) & ChrW(27)
      ' The power-up bytes come first; the debug rows follow one at a time once the input is
      ' empty, and the last row carries the start-up sequence again.
      Dim d As Driver = Opened(Unit("L2"), "debug 1500-87-PH-SD", "debug 1480-65-PL-TF", "debug " & init)
      Assert.True(d.WatchInitBytes())
      ' Once the power-up bytes are read, two rows (30 bytes) come before the sequence.
      Assert.True(d.WatchInitBytes())
   End Sub

   <Fact>
   Public Sub ReadEventTakesAnHourPast23AsMidnight()
      ' The stored hour is 25; the expected time is 00:10 on the same day, 1 February.
      Dim d As Driver = Opened(Unit("L4"), "event 01.02.2026 25:10:00 3")
      Dim time As Date, code As Integer
      Assert.Equal(1, d.ReadNumEvents())
      Assert.True(d.ReadEvent(0, time, code))
      Assert.Equal(New Date(2026, 2, 1, 0, 10, 0), time)
      Assert.Equal(3, code)
   End Sub

   <Fact>
   Public Sub WriteHWVerChangesTheHardwareVersion()
      Dim d As Driver = Opened(Unit("L3"), "hw 1 3")
      Assert.True(d.WriteHWVer(2, 7))
      ' The written bytes 2 and 7 read back as 2 × 100 + 7 = 207.
      Assert.Equal(207, d.ReadHWVersion())
   End Sub

   <Fact>
   Public Sub ReadParametersGivesBackTheWrittenBlock()
      Dim d As Driver = Opened(Unit("L6"))
      Dim back(4) As Byte
      Assert.True(d.WriteParameters(New Byte() {10, 20, 30}))
      Assert.True(d.ReadParameters(5, back))
      ' The unit answers with 27, the echoed command 6 and the stored parameters, with no trailing
      ' acknowledge, so these five bytes fill the block.
      Assert.Equal(New Byte() {27, 6, 10, 20, 30}, back)
   End Sub

   <Fact>
   Public Sub SetOutputIsAcknowledgedAndGetInputReadsTheValue()
      ' The unit replies 3, 232 and an acknowledge, and 3 × 256 + 232 gives 1000.
      Dim d As Driver = Opened(Unit("L7"), "input 2 1000")
      Assert.True(d.SetOutput(3, 1))
      Assert.Equal(1000, d.GetInput(2))
   End Sub

   <Fact>
   Public Sub RTCCalibrationIsAcknowledged()
      Dim d As Driver = Opened(Unit("L8"))
      Assert.True(d.RTCCCalOn())
      Assert.True(d.RTCCCalSet(12))
      Assert.True(d.RTCCCalOff())
   End Sub

   <Fact>
   Public Sub ReadDebugParsesSpeedPressureAndStatusCodes()
      Dim rows() As String = {"1500-87-SD", "1400-80-DW", "1300-70-PH-TS", "1200-60-PH-SD", "1100-50-PL-SU",
                              "1000-40-PL-TF", "900-30-PG-SU", "800-20-PG-SD", "700-10-PG-SG", "600-5-XX", "abc-1-SD"}
      Dim d As Driver = Opened(New String() {Unit("L9")}.Concat(rows.Select(Function(r) "debug " & r)).ToArray())
      Assert.True(d.WatchInitBytes())
      ' Pressure tags map PH 0, PL 1, PG 2, and speed tags SD 0, DW 1, TS 2, SU 3, TF 4, SG 5; a
      ' row without a pressure tag keeps the last pressure status, and 600-5-XX expects the same
      ' statuses as the row before it.
      Dim expected(,) As Integer = {{1500, 87, 0, 0}, {1400, 80, 0, 1}, {1300, 70, 0, 2}, {1200, 60, 0, 0}, {1100, 50, 1, 3},
                                    {1000, 40, 1, 4}, {900, 30, 2, 3}, {800, 20, 2, 0}, {700, 10, 2, 5}, {600, 5, 2, 5}}
      For i As Integer = 0 To expected.GetUpperBound(0)
         d.ClearDebugString()
         Assert.True(d.ReadDebug(), rows(i))
         Assert.Equal({expected(i, 0), expected(i, 1), expected(i, 2), expected(i, 3)}, {d.DebugSpeed, d.DebugPressure, d.DebugPressureStatus, d.DebugSpeedStatus})
      Next
      d.ClearDebugString()
      ' The last row's speed, abc, is not a number, and the cast failure is expected to pass out
      ' of ReadDebug rather than give False.
      Assert.Throws(Of InvalidCastException)(Function() d.ReadDebug())
   End Sub

   <Fact>
   Public Sub AFailedCommandAdvisesNoMatchOrNoResponse()
      Dim time As Date, code As Integer
      ' With no handler the failure is only the result.
      Assert.False(Opened(Unit("L10a"), "debug 1500-87-SD").ReadEvent(0, time, code))
      Dim d As Driver = Opened(Unit("L10"), "debug 1500-87-SD")
      Dim advised As New List(Of String)
      AddHandler d.adviseDriverError, Sub(sender, message) advised.Add(message)
      ' The unit has no events and does not answer; the first call meets other waiting bytes, such
      ' as the queued debug row, and advises NoMatchError, while the second finds nothing and
      ' advises ResponseError.
      Assert.False(d.ReadEvent(0, time, code))
      Assert.False(d.ReadEvent(0, time, code))
      Assert.Equal({Messages.NoMatchError, Messages.ResponseError}, advised)
   End Sub
End Class
