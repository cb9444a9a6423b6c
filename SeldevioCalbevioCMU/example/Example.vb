Imports Seldevio.Calbevio.CMU

''' <summary>
''' The driver library's example: opens the one unit on the cable and runs the calls that the
''' window does not make, printing each result.
''' </summary>
Module Example
   Sub Main()
      Dim cmu As New Driver
      ' OrElse stops at any count other than one, so Open is tried only then, and index 0 is that
      ' single unit.
      If cmu.NumDevices <> 1 OrElse Not cmu.Open(0) Then
         Console.WriteLine("No single unit to open.")
         Return
      End If
      Console.WriteLine("Opened " & cmu.UsbSerialNumber & ", start-up bytes: " & cmu.WatchInitBytes())
      For row As Integer = 1 To 3
         ' Cleared before each read, as the tests do; each ReadDebug then fills the speed,
         ' pressure and status values printed after it.
         cmu.ClearDebugString()
         Console.WriteLine("ReadDebug: " & cmu.ReadDebug() & ", speed " & cmu.DebugSpeed & ", pressure " & cmu.DebugPressure &
                           ", pressure status " & cmu.DebugPressureStatus & ", speed status " & cmu.DebugSpeedStatus)
      Next
      Console.WriteLine("WriteHWVer(1, 4): " & cmu.WriteHWVer(1, 4) & ", ReadHWVersion: " & cmu.ReadHWVersion())
      ' Five bytes, matching the count given to ReadParameters; after the write below it holds 27
      ' 6 10 20 30, the echoed frame header followed by the three parameters.
      Dim block(4) As Byte
      Console.WriteLine("WriteParameters(10 20 30): " & cmu.WriteParameters(New Byte() {10, 20, 30}) &
                        ", ReadParameters: " & cmu.ReadParameters(5, block) & ", " & String.Join(" ", block))
      Console.WriteLine("SetOutput(3, 1): " & cmu.SetOutput(3, 1) & ", GetInput(1): " & cmu.GetInput(1))
      Console.WriteLine("RTCCCalOn: " & cmu.RTCCCalOn() & ", RTCCCalSet(12): " & cmu.RTCCCalSet(12) & ", RTCCCalOff: " & cmu.RTCCCalOff())
      ' Added only now, so just the ReadEvent failure below reaches the handler; a unit with fewer
      ' than 1000 events does not answer that request.
      AddHandler cmu.adviseDriverError, Sub(sender, message) Console.WriteLine("adviseDriverError: " & message)
      Dim time As Date, code As Integer
      Console.WriteLine("ReadEvent(999): " & cmu.ReadEvent(999, time, code))
      cmu.Close()
   End Sub
End Module
