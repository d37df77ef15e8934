' The instrument's USB serial port and the packets on it. On Windows the port is \\.\COMn, opened
' through FileIOApiDeclarations; elsewhere it is the file COMn in the program's folder (a link to
' a terminal device), whose reads wait through libc's poll.
Module cpicBoot
	' A packet travels as STX, its bytes and a checksum byte, then ETX; a byte equal to STX, ETX or
	' DLE goes with a DLE before it. The checksum makes the sum of all the bytes 0 modulo 256.
	Private Const STX As Byte = &H2
	Private Const ETX As Byte = &H3
	Private Const DLE As Byte = &H10
	' The ports tried, COM1 up to this one.
	Private Const MAX_COM_PORT As Integer = 16

	Friend ReadOnly OnWindows As Boolean = Environment.OSVersion.Platform = PlatformID.Win32NT
	Friend port As IO.FileStream
	Private received(511) As Byte
	Private receivedCount, receivedPos As Integer

	Private Structure PollFd
		Dim fd As Integer
		Dim events As Short
		Dim revents As Short
	End Structure
	Private Const POLLIN As Short = 1
	Private Declare Function poll Lib "libc" (ByRef fds As PollFd, ByVal nfds As UIntPtr, ByVal timeout As Integer) As Integer

	' Finds the bootloader: the number n of the port COMn where it answered (0 for none), which
	' stays open, with its device ID in PicBootS.DeviceCode.
	Public Function OpenPIC() As Integer
		Dim data() As Byte = Packet(CMD_READ, 1, DEVICE_ID_ADDR, 9)
		Dim n As Integer = FindPort(data, 5)
		If n <> 0 Then
			PicBootS.DeviceCode = "&H" & Hex(data(5) + data(6) * 256)
			PicBootS.PortHandle = n
		End If
		Return n
	End Function

	Public Sub ClosePIC()
		If port IsNot Nothing Then port.Close()
		port = Nothing
		PicBootS.PortHandle = 0
	End Sub

	' Opens COM1, COM2, ... in turn until one answers the packet in data(0 .. sendLength - 1).
	' Returns that port's number and leaves it open with the reply in data; 0 when
	' none answered.
	Friend Function FindPort(ByRef data() As Byte, ByVal sendLength As Integer) As Integer
		Dim n As Integer
		ClosePIC()
		For n = 1 To MAX_COM_PORT
			If OpenPort(n) Then
				If SendGetPacket(data, sendLength, 255, PicBootS.MaxRetry) > 0 Then Return n
				ClosePIC()
			End If
		Next
		Return 0
	End Function

	Private Function OpenPort(ByVal n As Integer) As Boolean
		Try
			If OnWindows Then
				Dim handle As Microsoft.Win32.SafeHandles.SafeFileHandle = CreateFile("\\.\COM" & n, GENERIC_READ Or GENERIC_WRITE, 0, IntPtr.Zero, OPEN_EXISTING, 0, 0)
				If handle.IsInvalid Then Return False
				port = New IO.FileStream(handle, IO.FileAccess.ReadWrite, 1)
			Else
				port = New IO.FileStream(IO.Path.Combine(My.Application.Info.DirectoryPath, "COM" & n), IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite, 1)
			End If
		Catch ex As IO.IOException
			Return False
		End Try
		SetWaitTimeouts(PicBootS.CommTimeOut)
		Return True
	End Function

	' Sends data(0 .. sendLength - 1) as one packet and waits PicBootS.CommTimeOut for the reply,
	' sending again up to retries times. The reply, which starts with the same command, goes into
	' data; returns its length, or -1 when no port is open and -2 when no reply of at most
	' maxReceive bytes came.
	Public Function SendGetPacket(ByRef data() As Byte, ByVal sendLength As Integer, ByVal maxReceive As Integer, ByVal retries As Integer) As Integer
		Dim frame() As Byte = FramePacket(data, sendLength)
		Dim command As Byte = data(0)
		Dim reply() As Byte
		Dim attempt As Integer
		Dim deadline As Date
		If port Is Nothing Then Return -1
		For attempt = 0 To retries
			receivedPos = receivedCount
			port.Write(frame, 0, frame.Length)
			port.Flush()
			deadline = Now.AddMilliseconds(PicBootS.CommTimeOut)
			' A late reply to an earlier packet is passed over.
			Do
				reply = ReceivePacket(Function() NextByte(deadline))
			Loop Until reply Is Nothing OrElse (reply.Length > 0 AndAlso reply(0) = command)
			If reply IsNot Nothing AndAlso reply.Length <= maxReceive Then
				If reply.Length > data.Length Then ReDim Preserve data(reply.Length - 1)
				reply.CopyTo(data, 0)
				Return reply.Length
			End If
		Next
		Return -2
	End Function

	' The next byte from the port, or -1 when none came before the deadline.
	Private Function NextByte(ByVal deadline As Date) As Integer
		Dim wait As Integer
		Dim ready As PollFd
		Do While receivedPos >= receivedCount
			wait = (deadline - Now).TotalMilliseconds
			If wait <= 0 Then Return -1
			If Not OnWindows Then
				ready.fd = port.SafeFileHandle.DangerousGetHandle().ToInt32()
				ready.events = POLLIN
				If poll(ready, New UIntPtr(1), wait) <= 0 Then Return -1
			End If
			receivedCount = port.Read(received, 0, received.Length)
			receivedPos = 0
		Loop
		receivedPos += 1
		Return received(receivedPos - 1)
	End Function

	Friend Function FramePacket(ByVal data() As Byte, ByVal length As Integer) As Byte()
		Dim frame As New List(Of Byte)
		Dim sum As Integer = 0
		Dim i As Integer
		Dim b As Byte
		frame.Add(STX)
		For i = 0 To length
			If i < length Then b = data(i) Else b = (256 - (sum And &HFF)) And &HFF
			sum += b
			If b = STX OrElse b = ETX OrElse b = DLE Then frame.Add(DLE)
			frame.Add(b)
		Next
		frame.Add(ETX)
		Return frame.ToArray()
	End Function

	' Reads one framed packet, a byte at a time from nextByte (-1: no more), and returns its bytes
	' without the checksum; Nothing when none came whole or its checksum is wrong.
	Friend Function ReceivePacket(ByVal nextByte As Func(Of Integer)) As Byte()
		Dim packet As New List(Of Byte)
		Dim b As Integer
		Dim sum As Integer = 0
		Do
			b = nextByte()
			If b < 0 Then Return Nothing
		Loop Until b = STX
		Do
			b = nextByte()
			If b = DLE Then
				b = nextByte()
			ElseIf b = STX Then
				packet.Clear()
				Continue Do
			ElseIf b = ETX Then
				Exit Do
			End If
			If b < 0 Then Return Nothing
			packet.Add(b)
		Loop
		For Each b In packet
			sum += b
		Next
		If packet.Count = 0 OrElse (sum And &HFF) <> 0 Then Return Nothing
		packet.RemoveAt(packet.Count - 1)
		Return packet.ToArray()
	End Function
End Module
