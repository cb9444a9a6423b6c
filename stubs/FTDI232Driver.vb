' STAND-IN: not the maker's FTDI232 USB-serial driver, which can't be had here. It plays the cable
' and the monitoring units on it, with only the members that CMU.vb calls. The units come from the
' text file named by CMU_UNITS (see units.txt); each frame Driver writes gets the unit's reply.
Public Class FTDI232Driver
   Public Enum FT_STATUS
      OK = 0
   End Enum
   Public Enum DEVICE_INFO
      SERIAL_NUMBER
      DEVICE_INFO
   End Enum
   Public Enum BAUD_RATE
      VAL_57600 = 57600
   End Enum
   Public Enum WORD_LENGTH
      VAL_8 = 8
   End Enum
   Public Enum STOP_BITS
      VAL_0 = 0
   End Enum
   Public Enum PARITY
      VAL_0 = 0
   End Enum
   Public Enum PURGE
      RECEIVE = 1
      BOTH = 3
   End Enum

   Private Class Unit
      Public Serial As String
      Public Description As String
      Public Fw As Byte() = {0, 0}
      Public Hw As Byte() = {0, 0}
      Public Latch As Byte
      Public Events As New List(Of Byte())            ' day, month, year - 2000, h, m, s, code
      Public Inputs As New Dictionary(Of Integer, Integer)
      Public DebugRows As New Queue(Of String)
      Public Parameters As Byte() = {}
      Public Holder As FTDI232Driver
   End Class

   Private Const ACK As Byte = 6
   Private Shared s_File As String
   Private Shared s_Units As New List(Of Unit)
   Private m_Unit As Unit
   Private m_Powered As Boolean
   Private m_In As New List(Of Byte)                 ' bytes waiting to be read

   ''' <summary>
   ''' The units on the cable: the CMU_UNITS file is read again only when the variable names
   ''' another file than the last one read, so each unit's state lasts for the process.
   ''' </summary>
   Private Shared Function Units() As List(Of Unit)
      Dim file As String = Environment.GetEnvironmentVariable("CMU_UNITS")
      If file <> s_File Then
         s_File = file
         s_Units = New List(Of Unit)
         If file <> "" AndAlso IO.File.Exists(file) Then
            For Each line As String In IO.File.ReadAllLines(file)
               Dim w() As String = line.Split("#"c)(0).Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
               If w.Length = 0 Then Continue For
               If w(0) = "unit" Then
                  s_Units.Add(New Unit With {.Serial = w(1), .Description = String.Join(" ", w, 2, w.Length - 2)})
                  Continue For
               End If
               Dim u As Unit = s_Units(s_Units.Count - 1)
               Select Case w(0)
                  Case "fw" : u.Fw = New Byte() {CByte(w(1)), CByte(w(2))}
                  Case "hw" : u.Hw = New Byte() {CByte(w(1)), CByte(w(2))}
                  Case "latch" : u.Latch = CByte(w(1))
                  Case "event"
                     Dim d() As String = w(1).Split("."c)
                     Dim t() As String = w(2).Split(":"c)
                     u.Events.Add(New Byte() {CByte(d(0)), CByte(d(1)), CByte(CInt(d(2)) - 2000), CByte(t(0)), CByte(t(1)), CByte(t(2)), CByte(w(3))})
                  Case "input" : u.Inputs(CInt(w(1))) = CInt(w(2))
                  Case "debug" : u.DebugRows.Enqueue(w(1))
               End Select
            Next
         End If
      End If
      Return s_Units
   End Function

   Public Shared Function NumberOfDevices(ByRef count As UInt32) As FT_STATUS
      count = CUInt(Units().Count)
      Return FT_STATUS.OK
   End Function
   Public Shared Function DeviceInfo(ByVal index As UInt32, ByRef value As String, ByVal info As DEVICE_INFO) As FT_STATUS
      Dim u As Unit = Units()(CInt(index))
      value = If(info = DEVICE_INFO.SERIAL_NUMBER, u.Serial, u.Description)
      Return FT_STATUS.OK
   End Function

   Public Function Open(ByVal serial As String, ByVal info As DEVICE_INFO) As Boolean
      Dim u As Unit = Units().Find(Function(x) x.Serial = serial)
      If u Is Nothing OrElse u.Holder IsNot Nothing Then Return False
      u.Holder = Me
      m_Unit = u
      Return True
   End Function
   Public Function SetBaudRate(ByVal rate As BAUD_RATE) As Boolean
      Return IsOpen
   End Function
   Public Function SetDataCharacteristics(ByVal length As WORD_LENGTH, ByVal stops As STOP_BITS, ByVal parity As PARITY) As Boolean
      Return IsOpen
   End Function
   ''' <summary>
   ''' Powering the unit makes it send its start-up bytes.
   ''' </summary>
   Public Function RS232Power(ByVal powerOn As Boolean) As Boolean
      If Not IsOpen Then Return False
      m_Powered = powerOn
      If powerOn Then m_In.AddRange(New Byte() {27, 27, 6, 27, 27, 21, 27, 27})
      Return True
   End Function
   Public ReadOnly Property IsOpen() As Boolean
      Get
         Return m_Unit IsNot Nothing
      End Get
   End Property
   Public Sub Close()
      If IsOpen Then m_Unit.Holder = Nothing
      m_Unit = Nothing
      m_Powered = False
      m_In.Clear()
   End Sub
   ''' <summary>
   ''' A powered unit with nothing waiting (its start-up bytes read) sends its next debug row.
   ''' </summary>
   Public ReadOnly Property NumInBytes() As UInt32
      Get
         If m_In.Count = 0 AndAlso m_Powered AndAlso m_Unit.DebugRows.Count > 0 Then
            m_In.AddRange(Text.Encoding.ASCII.GetBytes(m_Unit.DebugRows.Dequeue() & vbCrLf))
         End If
         Return CUInt(m_In.Count)
      End Get
   End Property
   Public Function ReadBytes(ByVal buffer() As Byte) As UInt32
      Dim n As Integer = Math.Min(buffer.Length, m_In.Count)
      m_In.CopyTo(0, buffer, 0, n)
      m_In.RemoveRange(0, n)
      Return CUInt(n)
   End Function
   Public Sub PurgeIO(ByVal mask As PURGE)
      m_In.Clear()
   End Sub
   ''' <summary>
   ''' A frame is 27, the command, then its values; the reply is 27, the command echoed, then the
   ''' answer. An unknown command or an event past the last gets no reply.
   ''' </summary>
   Public Function WriteBytes(ByVal frame() As Byte) As Boolean
      If Not m_Powered Then Return False
      Dim answer() As Byte = Nothing
      If frame.Length >= 2 AndAlso frame(0) = 27 Then answer = Reply(frame(1), frame.Skip(2).ToArray())
      If answer IsNot Nothing Then
         m_In.Add(27)
         m_In.Add(frame(1))
         m_In.AddRange(answer)
      End If
      Return True
   End Function

   Private Function Reply(ByVal command As Byte, ByVal v() As Byte) As Byte()
      Dim u As Unit = m_Unit
      Select Case command
         Case 1 : Return u.Fw
         Case 2 : Return u.Hw
         Case 3 : Return New Byte() {u.Latch, CByte(u.Events.Count >> 8), CByte(u.Events.Count And 255)}
         Case 4
            Dim n As Integer = (CInt(v(0)) << 8) + v(1)
            If n >= u.Events.Count Then Return Nothing
            Return New Byte() {CByte((18 + u.Events(n).Sum(Function(b) CInt(b))) Mod 256)}.Concat(u.Events(n)).ToArray()
         Case 5
            u.Parameters = v
            Say("parameters set to " & String.Join(" ", v))
         Case 6 : Return u.Parameters
         Case 7 : Say(String.Format("clock set to {0:00}.{1:00}.{2} {3:00}:{4:00}:{5:00}", v(0), v(1), 2000 + v(2), v(3), v(4), v(5)))
         Case 8
            u.Hw = v
            Say("hardware version set to " & v(0) & "." & v(1))
         Case 9
            u.Events.Clear()
            Say("log erased")
         Case 16 : Say("output " & v(0) & " set to " & v(1))
         Case 17
            Dim value As Integer = 0
            u.Inputs.TryGetValue(v(0), value)
            Return New Byte() {CByte(value >> 8), CByte(value And 255), ACK}
         Case 18 : Say("RTC calibration on")
         Case 19 : Say("RTC calibration off")
         Case 20 : Say("RTC calibration set to " & v(0))
         Case Else : Return Nothing
      End Select
      Return New Byte() {ACK}
   End Function
   Private Sub Say(ByVal change As String)
      Console.WriteLine("CMU " & m_Unit.Serial & ": " & change)
   End Sub
End Class
