' Stand-in for a CYLETRA instrument: a device is not rebuilt here. It sits on the far end of the pty
' pair whose near end is COMn in the programmer's folder, and speaks cpicBoot's packets.
'   mono Instrument.exe <link> <firmware version word> <device ID> <bootloader version>
'   e.g. mono Instrument.exe instrument 2110 &H4889 1.02
' In run mode it answers the RPC with its version word (none when the word is 0: it then starts in
' its bootloader) and restarts in its bootloader when asked. In its bootloader it keeps a program
' memory (erase to blank, write, read back), answers with its device ID and bootloader version, and
' goes back to run mode when told to run. It prints one line for each command it serves.
Module Instrument
	' Program addresses 0 to &H2BFFF, two bytes each as in the HEX file.
	Private ReadOnly memory(&H58000 - 1) As Byte

	Sub Main(ByVal args() As String)
		Dim versionWord As Integer = CInt(args(1))
		Dim deviceId As Integer = CInt(args(2))
		Dim bootVersion() As String = args(3).Split("."c)
		Dim inBootloader As Boolean = versionWord = 0
		' One stream each way: Mono's FileStream would write back the bytes its read buffer holds.
		Dim linkIn As New IO.FileStream(args(0), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite, 1)
		Dim linkOut As New IO.FileStream(args(0), IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.ReadWrite, 1)
		Dim packet(), reply(), frame() As Byte
		Dim count, addr, i As Integer

		Blank(0, memory.Length)
		Console.WriteLine("Instrument on {0}, {1}", args(0), If(inBootloader, "in its bootloader", "in run mode"))
		Do
			packet = cpicBoot.ReceivePacket(Function() NextByte(linkIn))
			If packet Is Nothing OrElse packet.Length = 0 Then Continue Do
			reply = Nothing
			count = 0
			addr = 0
			If packet.Length >= 5 Then
				count = packet(1)
				addr = packet(2) + packet(3) * 256 + packet(4) * 65536
			End If
			If Not inBootloader Then
				Select Case packet(0)
					Case RPC.RPC_READ_VERSION
						If versionWord <> 0 Then reply = {packet(0), versionWord And &HFF, versionWord >> 8}
					Case RPC.RPC_RUN_BOOTLOADER
						reply = Echo(packet, 1, 0)
						inBootloader = True
				End Select
			Else
				Select Case packet(0)
					Case CMD_READ_VERSION
						reply = {packet(0), CByte(bootVersion(0)), CByte(bootVersion(1))}
					Case CMD_READ
						' count instructions of 4 bytes; the device ID's upper bytes are 0.
						reply = Echo(packet, 5, count * 4)
						For i = 0 To count - 1
							If addr >= DEVICE_ID_ADDR Then
								reply(5 + i * 4) = deviceId And &HFF
								reply(6 + i * 4) = deviceId >> 8
							Else
								Array.Copy(memory, addr * 2 + i * 4, reply, 5 + i * 4, 4)
							End If
						Next
					Case CMD_WRITE
						' count rows of 256 bytes after the header.
						Array.Copy(packet, 5, memory, addr * 2, count * 256)
						reply = Echo(packet, 5, 0)
					Case CMD_ERASE
						' count blocks of 1024 addresses.
						Blank(addr * 2, count * 2048)
						reply = Echo(packet, 5, 0)
					Case CMD_VERIFY_OK
						reply = Echo(packet, 1, 0)
					Case CMD_RUN
						reply = Echo(packet, 1, 0)
						inBootloader = False
				End Select
			End If
			If reply Is Nothing Then
				Console.WriteLine("command {0:X2}: not answered", packet(0))
				Continue Do
			End If
			Console.WriteLine("command {0:X2}: address {1:X6}, count {2}, now in {3}", packet(0), addr, count, If(inBootloader, "the bootloader", "run mode"))
			frame = cpicBoot.FramePacket(reply, reply.Length)
			linkOut.Write(frame, 0, frame.Length)
			linkOut.Flush()
		Loop
	End Sub

	' The packet's first headerLength bytes, then room for dataLength bytes.
	Private Function Echo(ByVal packet() As Byte, ByVal headerLength As Integer, ByVal dataLength As Integer) As Byte()
		Dim reply(headerLength + dataLength - 1) As Byte
		Array.Copy(packet, reply, headerLength)
		Return reply
	End Function

	' Erased flash reads FF FF FF 00 for each instruction.
	Private Sub Blank(ByVal start As Integer, ByVal length As Integer)
		Dim i As Integer
		For i = start To start + length - 1
			memory(i) = If(i Mod 4 = 3, 0, &HFF)
		Next
	End Sub

	' The next byte from the link; the program ends with the link.
	Private Function NextByte(ByVal link As IO.FileStream) As Integer
		Dim b As Integer = link.ReadByte()
		If b < 0 Then End
		Return b
	End Function
End Module
