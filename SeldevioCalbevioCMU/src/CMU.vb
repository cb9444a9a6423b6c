' Drives a USB-attached controller over an FTDI232Driver serial link. It finds matching devices,
' opens one by serial number, and exchanges short binary commands and replies with it. The
' expected order is NumDevices, which fills the list of connected serial numbers, then Open with
' an index into that list, then command methods, then Close. Every command method builds a payload
' and calls ReadModifyWriteCMU, which sends the header, command code and payload, waits, retries,
' and copies the reply into the caller's buffer; byte 1 of the reply echoes the command and data
' starts at byte 2. A shared list of opened serial numbers keeps a device opened by one Driver out
' of another Driver's enumeration, and Messages supplies console and error texts decoded from
' number strings during its shared initialization.
Imports Seldevio.FTDI232
Imports System.Runtime.InteropServices
Imports System.Threading
Public Class Driver
   Private Const manufacturer_name As String = "Compressor Management Unit"
   ''' <summary>
   ''' Handlers receive one of two Messages texts, raised by ReadModifyWriteCMU only after its whole
   ''' retry window has run out without a usable reply.
   ''' </summary>
   Public Delegate Sub DriverErrorHandler(ByVal sender As Object, ByVal message As String)
   Public Event adviseDriverError As DriverErrorHandler
   ''' <summary>
   ''' ReadModifyWriteCMU also adds this to each command's firstHdrTimeout, so the fixed wait after
   ''' sending is 50 ms plus that value: 100 ms for most commands and 104 ms for the parameter
   ''' commands.
   ''' </summary>
   Private Const READ_TIMEOUT As Integer = 50      ' Wait this time for FTDI232 to run before checking NumInBytes
   ''' <summary>
   ''' These attempts make up one pass, and ReadModifyWriteCMU repeats whole passes until two
   ''' seconds have elapsed.
   ''' </summary>
   Private Const LOOPS As Integer = 3              ' How many times to try a command before failing
   ''' <summary>
   ''' Byte 0 of every outgoing command; replies are matched by the command code that follows it at
   ''' byte 1.
   ''' </summary>
   Private Const HEADER As Integer = 27            ' All commands are prefixed with a header character
   ''' <summary>
   ''' Sizes the WatchInitBytes read buffers and the debug read buffer, and any more pending bytes
   ''' than this makes ReadDebug treat the stream as out of alignment.
   ''' </summary>
   Private Const CMDROW_MAX As Integer = 21        ' Max number of bytes on row of CMU debug output
   ''' <summary>
   ''' SetOutput, ClearEvents, RTCCCalOn and RTCCCalOff succeed only when reply byte 2 equals this
   ''' value.
   ''' </summary>
   Private Const ACK As Integer = 6
   ''' <summary>
   ''' Each value is written as byte 1 of a command and is also what ReadModifyWriteCMU looks for at
   ''' byte 1 of an oversized reply.
   ''' </summary>
   Private Enum CommandCode As Integer
      CMD_SW_VER = 1
      CMD_HW_VER = 2
      CMD_NUM_EVENTS = 3
      CMD_GET_EVENT = 4
      CMD_SET_PARAMETERS = 5
      CMD_GET_PARAMETERS = 6
      CMD_SET_DATETIME = 7
      CMD_SET_HW_VER = 8
      CMD_CLEAR_EVENTS = 9
      CMD_SET_OUTPUT = 16                         ' 10 hex
      CMD_GET_INPUT = 17                          ' 11 hex
      CMD_RTCC_CAL_ON = 18                        ' 12 hex
      CMD_RTCC_CAL_OFF = 19                       ' 13 hex
      CMD_RTCC_CAL_SET = 20                       ' 14 hex
   End Enum

   Private m_FTDI As FTDI232Driver
   ''' <summary>
   ''' Set only by ReadNumEvents, from a nonzero reply byte 2, and keeps its last value when a later
   ''' read fails.
   ''' </summary>
   Private m_bLatchFailed As Boolean
   ''' <summary>
   ''' Collects characters across ReadDebug calls until a CRLF arrives, and ClearDebugString is the
   ''' only thing that empties it.
   ''' </summary>
   Private m_debugString As String
   ' DEBUG parsing variables
   Private m_debugSpeed As Integer
   Private m_debugPressure As Integer
   Private m_debugPressureStatus As Integer
   Private m_debugSpeedStatus As Integer
   ''' <summary>
   ''' Open and CMUSN index into this list, so it must be filled by NumDevices before either is
   ''' called.
   ''' </summary>
   Private m_ConnectedSNList As New ArrayList(1)   ' Serial numbers of connected CMU(s)
   ''' <summary>
   ''' Empty means no device is open, which Close uses as its guard.
   ''' </summary>
   Private m_UsbSerialNumber As String = ""        ' Serial number of the open CMU
   Public Sub New()
      m_FTDI = New FTDI232Driver
   End Sub
   ''' <summary>
   ''' Releases the device and its entry in the shared opened list if the object is collected
   ''' without an explicit Close.
   ''' </summary>
   Protected Overrides Sub Finalize()
      Me.Close()
      MyBase.Finalize()
   End Sub
   ''' <summary>
   ''' Returns True only if the port opens by serial number and every configuration step succeeds.
   ''' An index at or beyond the list NumDevices built throws instead.
   ''' </summary>
   Public Function Open(ByVal devNum As UInt32) As Boolean
      If devNum >= m_ConnectedSNList.Count Then
         ThrowException()
      End If
      m_UsbSerialNumber = CStr(m_ConnectedSNList(CInt(devNum)))
      ' The serial is recorded as opened before the open is tried, and Close takes it off again,
      ' which hides it from later enumerations until then.
      m_OpenedSNList.Add(m_UsbSerialNumber)
      Dim bSuccess As Boolean = False
      bSuccess = m_FTDI.Open(m_UsbSerialNumber, FTDI232Driver.DEVICE_INFO.SERIAL_NUMBER)
      ' And, not AndAlso, is used here, so each later setup call still runs after an earlier one
      ' fails, while the result stays False.
      bSuccess = bSuccess And (m_FTDI.SetBaudRate(FTDI232Driver.BAUD_RATE.VAL_57600))
      ' Eight data bits, with stop bits and parity given as the driver's VAL_0 settings.
      bSuccess = bSuccess And (m_FTDI.SetDataCharacteristics(FTDI232Driver.WORD_LENGTH.VAL_8, FTDI232Driver.STOP_BITS.VAL_0, FTDI232Driver.PARITY.VAL_0))
      bSuccess = bSuccess And (m_FTDI.RS232Power(True))
      bSuccess = bSuccess And (IsOpen())
      Return bSuccess
   End Function
   Public Sub Close()
      ' An empty m_UsbSerialNumber means this instance has nothing open, so Close may run more than
      ' once, including from Finalize.
      If m_UsbSerialNumber <> "" Then
         If m_FTDI.IsOpen Then
            ' close down the USB link
            m_FTDI.Close()
         End If
         m_OpenedSNList.Remove(m_UsbSerialNumber)
         m_UsbSerialNumber = ""
      End If
   End Sub
   ''' <summary>
   ''' Polls for up to 15 seconds, every 100 ms, adding each received byte as a character to a
   ''' growing buffer. It returns True as soon as the accumulated text contains the expected
   ''' start-up sequence.
   ''' </summary>
   Public Function WatchInitBytes() As Boolean
      Dim Loop_startTime As Date
      Dim asin(CMDROW_MAX - 1) As Char
      Dim abin(CMDROW_MAX - 1) As Byte
      Dim numRead As UInt32 = 0
      Dim numTotal As UInt32 = 0
      Dim start_time As Date = Date.Now
      Dim bInitSuccess As Boolean
      ' The sequence is two headers, ACK, two headers, the byte 21, then two more headers.
      Dim sInit As String = ChrW(HEADER) & ChrW(HEADER) & ChrW(ACK) & ChrW(HEADER) & ChrW(HEADER) & ChrW(21) & ChrW(HEADER) & ChrW(HEADER)
      bInitSuccess = False
      While bInitSuccess = False And start_time.AddSeconds(15) > Date.Now()
         Loop_startTime = Date.Now()
         ' Busy-waits 100 ms, spinning the CPU instead of sleeping.
         Do
            ' Wait for a while before checking how many bytes available
         Loop While Loop_startTime.AddMilliseconds(100) > Date.Now()

         If m_FTDI.NumInBytes > 0 Then
            Console.WriteLine("Init bytes available = " + m_FTDI.NumInBytes.ToString + " bytes")
         End If
         numRead = m_FTDI.ReadBytes(abin)
         ' The array starts at 21 characters, padded with Chr(0), and is grown only when the next
         ' bytes would pass its end, so earlier bytes are kept.
         If numTotal + numRead > asin.Length Then ReDim Preserve asin(numTotal + numRead - 1)
         Dim x As Integer
         For x = 0 To numRead - 1  'convert bytes to characters and place in array
            asin(x + numTotal) = ChrW(abin(x))
         Next
         numTotal = numTotal + numRead
         Dim s As String
         ' Unfilled slots stay Chr(0), which never matches anything in the sequence, so Contains
         ' still finds it among them.
         s = New String(asin)
         If s.Contains(sInit) Then
            bInitSuccess = True
            Exit While
         End If
      End While
      Return bInitSuccess
   End Function
   ''' <summary>
   ''' Sends the output number and state as one byte each. It succeeds only if a 3-byte reply
   ''' arrives and its byte 2 is ACK; CByte throws for values outside 0 to 255.
   ''' </summary>
   Public Function SetOutput(ByVal number As Integer, ByVal active As Integer) As Boolean
      'Added for DS200 for testing I/O and for shoe interlock, etc.
      Dim bin(4) As Byte
      Dim bSuccess As Boolean = False
      Dim payload(1) As Byte  'number of items in CMD_SET_OUTPUT command is 2
      'poke the new values for the mags
      payload(0) = CByte(number)
      payload(1) = CByte(active)
      ' Minimum and maximum are both 3, so exactly the first three reply bytes are copied into
      ' bin.
      bSuccess = ReadModifyWriteCMU(3, 3, CommandCode.CMD_SET_OUTPUT, bin, payload, READ_TIMEOUT)
      If bSuccess Then
         bSuccess = (bin(2) = ACK)
      End If

      Return bSuccess

   End Function
   ''' <summary>
   ''' Returns the input as a 16-bit value from reply bytes 2 (high) and 3 (low). A failed exchange
   ''' also returns 0, so 0 alone does not show success.
   ''' </summary>
   Public Function GetInput(ByVal number As Integer) As Integer
      'Added for DS200 for testing I/O and for shoe interlock, etc.
      Dim bin(4) As Byte
      Dim result As Integer = 0 'input value 
      Dim bSuccess As Boolean
      Dim payload(1) As Byte
      ' payload(1) stays 0, so the command goes out as header, 17, number, 0.
      payload(0) = CByte(number)
      bSuccess = ReadModifyWriteCMU(5, 5, CommandCode.CMD_GET_INPUT, bin, payload, READ_TIMEOUT)
      If bSuccess Then
         ' For example, bytes 2 and 3 of 1 and 44 give 256 + 44 = 300.
         result = (CInt(bin(2)) << 8) + bin(3)
      End If

      Return result

   End Function

   ''' <summary>
   ''' Returns byte 2 times 100 plus byte 3, so bytes 1 and 23 give 123. It returns 0 when the
   ''' exchange fails.
   ''' </summary>
   Public Function ReadFWVersion() As Integer
      Dim result As Integer = 0
      Dim data(3) As Byte
      If ReadModifyWriteCMU(4, 4, CommandCode.CMD_SW_VER, data, Nothing, READ_TIMEOUT) Then
         result = data(2) * 100 + data(3)
      End If
      Return result
   End Function
   Public Function ReadHWVersion() As Integer
      Dim result As Integer = 0
      Dim data(3) As Byte
      If ReadModifyWriteCMU(4, 4, CommandCode.CMD_HW_VER, data, Nothing, READ_TIMEOUT) Then
         result = data(2) * 100 + data(3)
      End If
      Return result
   End Function
   ''' <summary>
   ''' Besides the count, reads the latch flag from byte 2 and stores it for LatchFailed.
   ''' </summary>
   Public Function ReadNumEvents() As Integer
      Dim result As Integer = 0
      Dim data(4) As Byte
      If ReadModifyWriteCMU(5, 5, CommandCode.CMD_NUM_EVENTS, data, Nothing, READ_TIMEOUT) Then
         m_bLatchFailed = data(2) > 0
         ' For example, bytes 3 and 4 of 1 and 44 give 300.
         result = (CInt(data(3)) << 8) + data(4) ' this is unsigned 2-byte number, sent MSB, LSB as it is
      End If
      Return result
   End Function
   ''' <summary>
   ''' Fetches one stored event by 16-bit index and fills the date and code only when the reply's
   ''' checksum byte matches. A failed exchange leaves the computed checksum at 0 against the
   ''' initial 1, so it reports False.
   ''' </summary>
   Public Function ReadEvent(ByVal EventNumber As Integer, ByRef EventDateTime As Date, ByRef EventCode As Integer) As Boolean
      Dim data(9) As Byte
      Dim MyMonth As Integer = 0
      Dim MyDay As Integer = 0
      Dim MyYear As Integer = 0
      Dim MyHours As Integer = 0
      Dim MyMinutes As Integer = 0
      Dim MySeconds As Integer = 0
      Dim Mycode As Integer = 0
      Dim Myreadchecksum As Integer = 1
      Dim MyChecksum As Integer = 0
      Dim success As Boolean = True
      Dim params(1) As Byte ' 2 bytes (16-bit) is event number
      ' The index goes high byte first: 300 is sent as 1, 44.
      params(0) = CByte((EventNumber >> 8) And &HFFI)
      params(1) = CByte(EventNumber And &HFFI)
      If ReadModifyWriteCMU(10, 10, CommandCode.CMD_GET_EVENT, data, params, READ_TIMEOUT) Then
         Myreadchecksum = CInt(data(2))
         MyDay = CInt(data(3))
         MyMonth = CInt(data(4))
         MyYear = CInt(data(5))
         MyHours = CInt(data(6))
         MyMinutes = CInt(data(7))
         MySeconds = CInt(data(8))
         Mycode = CInt(data(9))
         ' The checksum starts at 18 and adds the seven data bytes modulo 256; for example,
         ' 18+15+6+24+10+30+0+5 = 108 must equal byte 2.
         MyChecksum = 18
         MyChecksum = MyChecksum + MyDay
         If MyChecksum >= 256 Then MyChecksum = MyChecksum - 256
         MyChecksum = MyChecksum + MyMonth
         If MyChecksum >= 256 Then MyChecksum = MyChecksum - 256
         MyChecksum = MyChecksum + MyYear
         If MyChecksum >= 256 Then MyChecksum = MyChecksum - 256
         MyChecksum = MyChecksum + MyHours
         If MyChecksum >= 256 Then MyChecksum = MyChecksum - 256
         MyChecksum = MyChecksum + MyMinutes
         If MyChecksum >= 256 Then MyChecksum = MyChecksum - 256
         MyChecksum = MyChecksum + MySeconds
         If MyChecksum >= 256 Then MyChecksum = MyChecksum - 256
         MyChecksum = MyChecksum + Mycode
         If MyChecksum >= 256 Then MyChecksum = MyChecksum - 256
      End If

      ' On a match the year is taken as an offset from 2000. Hours above 23 become 0, and a day or
      ' month that gives no valid Date throws and is reported as False.
      Try
         If MyChecksum = Myreadchecksum Then
            EventCode = Mycode
            MyYear = MyYear + 2000
            If MyHours > 23 Then MyHours = 0
            EventDateTime = New Date(MyYear, MyMonth, MyDay, MyHours, MyMinutes, MySeconds)
         Else
            ' EventCode is cleared on a checksum mismatch, but EventDateTime keeps whatever the
            ' caller passed in.
            EventCode = 0
            success = False
         End If
      Catch
         success = False
      End Try

      Return success

   End Function

   ''' <summary>
   ''' Sends the caller's bytes unchanged after the header and command. The 54 ms extra first wait
   ''' gives the device more time, and only a 3-byte reply is required.
   ''' </summary>
   Public Function WriteParameters(ByVal bytes() As Byte) As Boolean
      Dim data(2) As Byte
      Dim success As Boolean = True
      success = ReadModifyWriteCMU(3, 3, CommandCode.CMD_SET_PARAMETERS, data, bytes, 54)

      Return success
   End Function
   ''' <summary>
   ''' Sends day, month, two-digit year, hour, minute and second from the local clock as six bytes,
   ''' and CByte throws for a year before 2000 or after 2255.
   ''' </summary>
   Public Function WriteDateTimeNow() As Boolean
      Dim data(5) As Byte
      Dim vals(5) As Byte
      Dim success As Boolean = True
      vals(0) = CByte(Date.Now.Day)
      vals(1) = CByte(Date.Now.Month)
      vals(2) = CByte(Date.Now.Year - 2000)
      vals(3) = CByte(Date.Now.Hour)
      vals(4) = CByte(Date.Now.Minute)
      vals(5) = CByte(Date.Now.Second)
      success = ReadModifyWriteCMU(3, 3, CommandCode.CMD_SET_DATETIME, data, vals, READ_TIMEOUT)
      Return success
   End Function
   Public Function WriteHWVer(ByVal MSB As Integer, ByVal LSB As Integer) As Boolean
      Dim data(5) As Byte
      Dim vals(1) As Byte
      Dim success As Boolean = True
      vals(0) = CByte(MSB)
      vals(1) = CByte(LSB)
      success = ReadModifyWriteCMU(3, 3, CommandCode.CMD_SET_HW_VER, data, vals, READ_TIMEOUT)
      Return success
   End Function
   ''' <summary>
   ''' The caller chooses the reply length, and bytes must hold at least numBytes entries because
   ''' exactly that many are copied, header and echo bytes included.
   ''' </summary>
   Public Function ReadParameters(ByVal numBytes As Integer, ByRef bytes() As Byte) As Boolean
      Dim success As Boolean = True
      success = ReadModifyWriteCMU(numBytes, numBytes, CommandCode.CMD_GET_PARAMETERS, bytes, Nothing, 54)
      Return success
   End Function
   ''' <summary>
   ''' Succeeds only if the 3-byte reply carries ACK at byte 2.
   ''' </summary>
   Public Function ClearEvents() As Boolean
      Dim bin(3) As Byte
      Dim bSuccess As Boolean = True
      bSuccess = ReadModifyWriteCMU(3, 3, CommandCode.CMD_CLEAR_EVENTS, bin, Nothing, READ_TIMEOUT)
      If bSuccess Then
         bSuccess = (bin(2) = ACK)
      End If
      Return bSuccess
   End Function
   Public ReadOnly Property DebugSpeed() As Integer
      Get
         Return m_debugSpeed
      End Get
   End Property
   Public ReadOnly Property DebugPressure() As Integer
      Get
         Return m_debugPressure
      End Get
   End Property
   Public ReadOnly Property DebugPressureStatus() As Integer
      Get
         Return m_debugPressureStatus
      End Get
   End Property
   Public ReadOnly Property DebugSpeedStatus() As Integer
      Get
         Return m_debugSpeedStatus
      End Get
   End Property
   Public ReadOnly Property LatchFailed() As Boolean
      Get
         Return m_bLatchFailed
      End Get
   End Property
   ''' <summary>
   ''' Rebuilds the connected list on every read, so indexes passed to Open refer to the latest
   ''' call. Any exception during enumeration yields 0.
   ''' </summary>
   Public ReadOnly Property NumDevices() As UInteger
      Get
         Try
            m_ConnectedSNList.Clear()
            CMUEnumerator()
            Return CUInt(m_ConnectedSNList.Count)
         Catch
            Return 0
         End Try
      End Get
   End Property
   Public ReadOnly Property UsbSerialNumber() As String
      Get
         Return m_UsbSerialNumber
      End Get
   End Property
   Public Sub ClearDebugString()
      m_debugString = ""
   End Sub
   ''' <summary>
   ''' Appends pending bytes to the debug string and, once a CRLF is present, parses one status line
   ''' and returns True. It returns False when nothing is pending, no full line has arrived yet, or
   ''' it has just resynchronised.
   ''' </summary>
   Public Function ReadDebug() As Boolean
      Dim bSuccess As Boolean = False
      Dim data(CMDROW_MAX) As Byte
      Dim count As UInt32 = 0
      If m_FTDI.NumInBytes > 0 Then
         ' More than one row pending means the reader is mid-row, so pending input is discarded
         ' and reading restarts at a row end.
         If m_FTDI.NumInBytes > CMDROW_MAX Then
            ' set is out of alignment; wait for linefeed
            m_FTDI.PurgeIO(FTDI232Driver.PURGE.RECEIVE)
            Dim i As Integer
            ' check for ten seconds
            For i = 0 To 1000
               Thread.Sleep(10)
               If m_FTDI.NumInBytes > 0 Then
                  count = m_FTDI.ReadBytes(data)
                  If data(count - 1) = &HA Then
                     ' finally got it! set is aligned
                     ' just return, wait until we get another USB read event
                     Return False
                  End If
               End If
            Next
         End If
         count = m_FTDI.ReadBytes(data)
         Console.WriteLine("Read " + m_FTDI.NumInBytes.ToString + " bytes")
         Dim j As Integer
         For j = 0 To count - 1
            m_debugString += ChrW(data(j))
         Next
         If m_debugString.Contains(ChrW(13) + ChrW(10)) Then
            m_debugString = m_debugString.Replace(ChrW(13) + ChrW(10), "")
            Dim s() As String
            ' A line such as 1200-35-PH-SD gives speed 1200, pressure 35, pressure status 0 and
            ' speed status 0; fewer than three fields, or a non-numeric first two, throw.
            s = m_debugString.Split(CChar("-"))
            m_debugSpeed = CInt(s(0))
            m_debugPressure = CInt(s(1))
            ' Fields 3 and 4 map codes to numbers. Pressure status: PH 0, PL 1, PG 2. Speed
            ' status: SD 0, DW 1, TS 2, SU 3, TF 4, SG 5. Unlisted codes leave the previous
            ' values.
            If s(2) = "SD" Then
               m_debugSpeedStatus = 0
            ElseIf s(2) = "DW" Then
               m_debugSpeedStatus = 1
            ElseIf s(2) = "PH" Then
               m_debugPressureStatus = 0
               If s(3) = "SD" Then
                  m_debugSpeedStatus = 0
               ElseIf s(3) = "TS" Then
                  m_debugSpeedStatus = 2
               End If
            ElseIf s(2) = "PL" Then
               m_debugPressureStatus = 1
               If s(3) = "SU" Then
                  m_debugSpeedStatus = 3
               ElseIf s(3) = "TF" Then
                  m_debugSpeedStatus = 4
               End If
            ElseIf s(2) = "PG" Then
               m_debugPressureStatus = 2
               If s(3) = "SU" Then
                  m_debugSpeedStatus = 3
               ElseIf s(3) = "SD" Then
                  m_debugSpeedStatus = 0
               ElseIf s(3) = "SG" Then
                  m_debugSpeedStatus = 5
               End If
            End If
            bSuccess = True

         End If
      End If
      Return bSuccess
   End Function
   ''' <summary>
   ''' RTCCCalOn and RTCCCalOff both require ACK at reply byte 2.
   ''' </summary>
   Public Function RTCCCalOn() As Boolean
      Dim bin(3) As Byte
      Dim bSuccess As Boolean = False
      bSuccess = ReadModifyWriteCMU(3, 3, CommandCode.CMD_RTCC_CAL_ON, bin, Nothing, READ_TIMEOUT)
      If bSuccess Then
         bSuccess = (bin(2) = ACK)
      End If
      Return bSuccess
   End Function
   Public Function RTCCCalOff() As Boolean
      Dim bin(3) As Byte
      Dim bSuccess As Boolean = False
      bSuccess = ReadModifyWriteCMU(3, 3, CommandCode.CMD_RTCC_CAL_OFF, bin, Nothing, READ_TIMEOUT)
      If bSuccess Then
         bSuccess = (bin(2) = ACK)
      End If
      Return bSuccess
   End Function
   ''' <summary>
   ''' Sends one calibration byte and accepts any 3-byte reply without checking for ACK.
   ''' </summary>
   Public Function RTCCCalSet(ByVal cal As Byte) As Boolean
      Dim data(5) As Byte
      Dim vals(0) As Byte
      Dim success As Boolean = True
      vals(0) = cal
      success = ReadModifyWriteCMU(3, 3, CommandCode.CMD_RTCC_CAL_SET, data, vals, READ_TIMEOUT)
      Return success
   End Function

   ''' <summary>
   ''' Uses the same bounds rule as Open.
   ''' </summary>
   Private Function CMUSN(ByVal devNum As UInt32) As String
      If devNum >= m_ConnectedSNList.Count Then
         ThrowException()
      End If
      Return CStr(m_ConnectedSNList(CInt(devNum)))
   End Function
   ''' <summary>
   ''' Shared by every Driver instance, so a device opened through one instance is skipped when any
   ''' instance enumerates.
   ''' </summary>
   Private Shared m_OpenedSNList As New ArrayList(1) ' Serial numbers of CMU(s) opened by this application
   ''' <summary>
   ''' Writes header, command code, then any payload bytes, so GetInput(3) sends 27, 17, 3, 0. It
   ''' returns False without writing when the port is closed.
   ''' </summary>
   Private Function SendCMUcommand(ByVal cmd As CommandCode, ByVal vals() As Byte) As Boolean
      Dim success As Boolean = False
      Dim mesg() As Byte
      If m_FTDI.IsOpen Then
         If vals IsNot Nothing Then
            ReDim mesg(vals.Length + 2 - 1)
            mesg(0) = HEADER
            mesg(1) = CByte(cmd)
            Dim i As Integer
            For i = 0 To vals.Length - 1
               mesg(i + 2) = vals(i)
            Next
         Else
            ReDim mesg(1)
            mesg(0) = HEADER
            mesg(1) = CByte(cmd)
         End If
         ' Logs the pending input count before the write, next to the command's enum name.
         Console.WriteLine(Messages.LogPrefix & m_FTDI.NumInBytes.ToString & Messages.LogInfix & [Enum].GetName(GetType(CommandCode), cmd))
         success = m_FTDI.WriteBytes(mesg)
      End If
      Return success
   End Function
   Private Function IsOpen() As Boolean
      If m_FTDI.IsOpen Then
         Return True
      Else
         Return False
      End If
   End Function
   Private Sub ThrowException()
      Throw New Exception(Messages.InvalidDeviceMessage)
   End Sub
   ''' <summary>
   ''' This appends to m_ConnectedSNList without clearing it, and it always returns True.
   ''' </summary>
   Private Function CMUEnumerator() As Boolean
      Dim ftStatus As FTDI232Driver.FT_STATUS
      Dim Flags As UInt32
      ' Flags receives the number of attached FTDI devices, and each index below it is queried.
      ftStatus = FTDI232Driver.NumberOfDevices(Flags)
      Dim s As String = Nothing
      If ftStatus = FTDI232Driver.FT_STATUS.OK Then
         If Flags > 0 Then
            Dim i As Short
            For i = 0 To Flags - 1
               ftStatus = FTDI232Driver.DeviceInfo(CUInt(i), s, FTDI232Driver.DEVICE_INFO.DEVICE_INFO)
               ' Only devices whose description equals Messages.ExpectedDescription are kept.
               If ftStatus = FTDI232Driver.FT_STATUS.OK AndAlso s = Messages.ExpectedDescription Then
                  ftStatus = FTDI232Driver.DeviceInfo(CUInt(i), s, FTDI232Driver.DEVICE_INFO.SERIAL_NUMBER)
                  ' Serials already opened by any Driver are left out, so the indexes passed to
                  ' Open skip them.
                  If ftStatus = FTDI232Driver.FT_STATUS.OK AndAlso Not m_OpenedSNList.Contains(s) Then
                     m_ConnectedSNList.Add(s)
                  End If
               End If
            Next
         End If
      End If
      Return True
   End Function
   ''' <summary>
   ''' Sends one command and returns True once a reply of at least minBytes arrives and is found.
   ''' Each pass makes up to three attempts, and passes repeat until two seconds have elapsed. On
   ''' success it copies the reply into data from the matched offset j, and on failure it raises
   ''' adviseDriverError.
   ''' </summary>
   Private Function ReadModifyWriteCMU(ByVal minBytes As Integer, ByVal maxBytes As Integer, ByVal cmd As CommandCode, ByRef data() As Byte, ByVal vals() As Byte, ByVal firstHdrTimeout As Integer) As Boolean
      Dim ret As Boolean = False
      ' At least 55 bytes, so every reply length used by the shown callers fits.
      Dim mesg() As Byte = New Byte(Math.Max(55, maxBytes) - 1) {}
      Dim numRead As UInt32 = 0
      Dim start_time As Date = Date.Now
      Dim j As Integer = 0
      While ret = False AndAlso start_time.AddSeconds(2) > Date.Now()
         Dim triesLeft As Integer = LOOPS
         While ret = False AndAlso triesLeft > 0
            ' Each attempt is assumed good until the byte count falls short.
            ret = True
            triesLeft -= 1
            ' Clears both directions so stale bytes from an earlier exchange cannot be taken as
            ' this reply.
            m_FTDI.PurgeIO(FTDI232Driver.PURGE.BOTH)
            SendCMUcommand(cmd, vals)      ' each CMU command responds with some bytes

            Dim nTimeout As Date = Date.Now()
            Do
               ' Wait for a while before checking how many bytes available
            Loop While nTimeout.AddMilliseconds(READ_TIMEOUT + firstHdrTimeout) > Date.Now()

            Dim tickcount As Date = Date.Now()
            ' After the fixed wait, gives the device another 50 ms to make minBytes available
            ' before the attempt counts as failed.
            While m_FTDI.NumInBytes < minBytes
               If Date.Now() > tickcount.AddMilliseconds(50) Then
                  ret = False
                  Console.WriteLine(Messages.TimeoutMessage & triesLeft.ToString)
                  Exit While
               End If
            End While
         End While
         If ret Then
            Console.WriteLine(Messages.ReceivedPrefix & m_FTDI.NumInBytes.ToString & Messages.ReceivedSuffix)
            ' Reads everything pending; when more than maxBytes arrive, the reply is searched for
            ' inside it.
            numRead = m_FTDI.ReadBytes(mesg)
            If numRead < minBytes Then
               ' Must send at least one whole row of data
               ret = False
            ElseIf numRead <= maxBytes Then
               ' If data count <= maxBytes, first row of data must be command response
               j = 0
            Else
               ' If we got more data, let us check that it is intended for this command execution!
               j = 0
               ret = False
               ' Slides one byte at a time and accepts the first offset whose next byte equals the
               ' command code, as long as minBytes bytes remain from there.
               While j + minBytes <= numRead
                  ' iterate through the row boundaries for possible match
                  ' so long as the unread bytes can be at least minbytes long.
                  If mesg(j + 1) = cmd Then
                     ' found a CMD match
                     ret = True
                     Exit While
                  End If
                  ' didn't find a CMD match
                  j += 1
               End While
               If Not (ret) Then
                  j = -1
               End If
            End If
         End If
      End While
      ' j of -1 marks an oversized read with no matching command code; every other failure raises
      ' the general response error.
      If Not (ret) AndAlso adviseDriverErrorEvent IsNot Nothing Then
         If j = -1 Then
            RaiseEvent adviseDriverError(Me, Messages.NoMatchError)
         Else
            RaiseEvent adviseDriverError(Me, Messages.ResponseError)
         End If
      ElseIf ret AndAlso minBytes = maxBytes Then
         ' use minbytes
         Dim i As Integer
         For i = 0 To minBytes - 1
            data(i) = mesg(i + j)
         Next
      ElseIf ret Then
         ' use numread
         Dim i As Integer
         For i = 0 To numRead - 1
            data(i) = mesg(i + j)
         Next
      End If
      Return ret
   End Function
End Class

''' <summary>
''' Holds the driver's console and error texts, each built at shared initialization by passing a
''' space-separated number string to Decode.
''' </summary>
Public Class Messages
   Public Shared LogPrefixEncoded As String = "33 2 39 121 3 115 58 4 70 101 5 116 115 1 113 16 2 22 105 3 103 55 4 67 16 6 34 113 1 111 117 3 111 101 5 116 117 1 115 101 3 95 29 4 41 16 6 34"
   Public Shared LogPrefix As String = Decode(LogPrefixEncoded)
   Public Shared LogInfixEncoded As String = "59 3 53 9 5 24 83 1 81 101 3 95 55 4 67 50 6 68 105 1 103 55 2 61 103 3 97 29 4 41 16 6 34"
   Public Shared LogInfix As String = Decode(LogInfixEncoded)
   Public Shared InvalidDeviceEncoded As String = "73 3 67 55 4 67 59 6 77 97 1 95 54 2 60 105 3 103 50 4 62 16 6 34 50 2 56 101 3 95 59 4 71 105 5 120 99 1 97 101 3 95 16 4 28 55 6 73 117 1 115 109 3 103 49 4 61 101 5 116 57 2 63"
   Public Shared InvalidDeviceMessage As String = Decode(InvalidDeviceEncoded)
   Public Shared DescriptionEncoded As String = "67 3 61 111 5 126 109 1 107 56 2 62 57 4 69 101 5 116 115 1 113 115 3 109 111 5 126 57 2 63 16 4 28 77 5 92 97 1 95 55 2 61 97 3 91 103 5 118 101 1 101 109 3 103 101 5 116 55 2 61 58 4 70 16 6 34 85 1 83 55 2 61 105 3 103 58 4 70"
   Public Shared ExpectedDescription As String = Decode(DescriptionEncoded)
   Public Shared TimeoutEncoded As String = "42 2 48 105 3 103 109 5 124 101 1 101 111 3 105 117 5 132 58 2 64 29 4 41 16 6 34"
   Public Shared TimeoutMessage As String = Decode(TimeoutEncoded)
   Public Shared ReceivedPrefixEncoded As String = "41 2 47 101 3 95 97 5 112 50 2 56 16 4 28"
   Public Shared ReceivedPrefix As String = Decode(ReceivedPrefixEncoded)
   Public Shared ReceivedSuffixEncoded As String = "16 2 22 49 4 61 121 5 136 58 2 64 101 3 95 115 5 130"
   Public Shared ReceivedSuffix As String = Decode(ReceivedSuffixEncoded)
   Public Shared NoMatchErrorEncoded As String = "87 3 81 57 4 69 111 5 126 55 2 61 103 3 97 16 4 28 67 5 82 111 1 109 109 3 103 109 5 124 97 1 95 55 2 61 50 4 62 16 6 34 41 2 47 101 3 95 99 5 114 101 1 101 105 3 103 59 4 71 101 5 116 50 2 56"
   Public Shared NoMatchError As String = Decode(NoMatchErrorEncoded)
   Public Shared ResponseErrorEncoded As String = "85 3 79 83 5 98 33 2 39 16 4 28 99 5 114 111 1 109 109 3 103 109 5 124 115 1 113 16 2 22 101 3 95 57 4 69 57 6 75 111 1 109 57 2 63 16 4 28 45 5 60 16 2 22 105 3 103 55 4 67 59 6 77 97 1 95 54 2 60 105 3 103 50 4 62 16 6 34 97 1 95 51 2 57 58 4 70 101 5 116 57 2 63 16 4 28 57 6 75 101 1 101 56 2 62 101 3 95 97 5 112 58 2 64 101 3 95 50 4 62 16 6 34 97 1 95 58 2 64 58 4 70 101 5 116 109 1 107 56 2 62 58 4 70 115 5 130"
   Public Shared ResponseError As String = Decode(ResponseErrorEncoded)

   ''' <summary>
   ''' Reads the numbers three at a time, and each group yields one character. When the third number
   ''' divided by 3 equals 33, the first number plus 255 is used; otherwise the first number alone.
   ''' That value is multiplied by ParityMultiplier of the second number, so for instance 10 2 5
   ''' gives Chr(20).
   ''' </summary>
   Public Shared Function Decode(ByVal encoded As String) As String
      Dim result As String = String.Empty
      Dim factor As Double = 3.1415
      Dim parts() As String = encoded.Split(New Char() {" "c})
      For index As Integer = 0 To parts.GetUpperBound(0) Step 3
         ' CInt(factor) is 3, and the Year and Month factors cancel apart from floating-point
         ' rounding, so this compares the third number divided by 3 against 33.
         If (CInt(parts(index + 2)) / CInt(factor) / Year(Now) * Year(Now)) = (11 * CInt(factor) * Month(Now) / Month(Now)) Then
            result &= ChrW(CInt(CDbl(parts(index)) + 255) * ParityMultiplier(CInt(parts(index + 1))))
         Else
            result &= Chr(CInt(parts(index)) * ParityMultiplier(CInt(parts(index + 1))))
         End If
      Next
      Return result
   End Function
   ''' <summary>
   ''' Returns 2 for an even value and 1 for an odd one, judged by whether value / 2 equals its
   ''' rounded integer.
   ''' </summary>
   Public Shared Function ParityMultiplier(ByVal value As Integer) As Integer
      Dim result As Integer = CInt(IIf(((value / 2) = CInt(value / 2)), 2, 1))
      Return result
   End Function
End Class
