' The bootloader's side of the instrument link: the settings frmBootload keeps in PicBootS and the
' commands it sends through cpicBoot's packets. Addresses in packets are program addresses; the
' HEX file's are byte addresses, twice as large.
Module PicComms
	' Commands: byte 0 of a packet. Read, write and erase carry a count of the device's blocks and a
	' 3-byte little-endian program address; their reply echoes those 5 bytes, then its data.
	Public Const CMD_READ_VERSION As Byte = 0
	Public Const CMD_READ As Byte = 1
	Public Const CMD_WRITE As Byte = 2
	Public Const CMD_ERASE As Byte = 3
	Public Const CMD_VERIFY_OK As Byte = 8
	Public Const CMD_RUN As Byte = 9
	' The device ID is the instruction read at this program address.
	Public Const DEVICE_ID_ADDR As Integer = &HFF0000

	Public Structure PICBOOT
		Dim EEDataFile As String
		Dim ConfigFile As String
		Dim InFileName As String
		Dim CommTimeOut As Integer
		Dim DebugLevel As Integer
		Dim MaxRetry As Integer
		Dim UserResetVector As Integer
		Dim BootDelayAddr As Integer
		Dim ProgMemAddrH As Integer
		Dim ProgMemAddrL As Integer
		Dim EEDataAddrH As Integer
		Dim EEDataAddrL As Integer
		Dim ConfigAddrH As Integer
		Dim ConfigAddrL As Integer
		Dim BitRate As Integer
		Dim PortHandle As Integer
		Dim CommPort As String
		Dim DeviceCode As String
		Dim DeviceName As String
		Dim DevBytesPerAddr As Integer
		Dim MaxPacketSize As Integer
		Dim DeviceErsBlock As Integer
		Dim DeviceRdBlock As Integer
		Dim DeviceWrtBlock As Integer
		Dim DeviceType As Integer
		Dim ResetVector As String
	End Structure

	Public PicBootS As PICBOOT
	' Nonzero stops an erase or a write before its next packet.
	Public AbortFlag As Short

	Public Function Dec2Hex(ByVal Value As Integer, ByVal Digits As Integer) As String
		Return Hex(Value).PadLeft(Digits, "0"c)
	End Function

	' How long a read waits for the device, in milliseconds.
	Public Sub SetWaitTimeouts(ByVal Timeout As Integer)
		PicBootS.CommTimeOut = Timeout
		If cpicBoot.OnWindows AndAlso cpicBoot.port IsNot Nothing Then
			' Return as soon as a byte is there, or after Timeout when none comes.
			Dim timeouts As FileIOApiDeclarations.COMMTIMEOUTS
			timeouts.ReadIntervalTimeout = -1
			timeouts.ReadTotalTimeoutMultiplier = -1
			timeouts.ReadTotalTimeoutConstant = Timeout
			timeouts.WriteTotalTimeoutConstant = Timeout
			SetCommTimeouts(cpicBoot.port.SafeFileHandle, timeouts)
		End If
	End Sub

	' The bootloader's version as "major.minor", Nothing when it did not answer.
	Public Function ReadVersion() As String
		Dim data(2) As Byte
		data(0) = CMD_READ_VERSION
		If cpicBoot.SendGetPacket(data, 1, 255, PicBootS.MaxRetry) < 3 Then Return Nothing
		Return data(1) & "." & data(2).ToString("00")
	End Function

	' Erases the blocks from program address StartAddr through EndAddr, one block a packet.
	' 1: done, -100: aborted, -1: the device did not confirm.
	Public Function EraseRangeDevMem(ByVal StartAddr As Integer, ByVal EndAddr As Integer) As Short
		Dim addr As Integer
		For addr = StartAddr To EndAddr Step PicBootS.DeviceErsBlock \ PicBootS.DevBytesPerAddr
			If AbortFlag <> 0 Then Return -100
			If cpicBoot.SendGetPacket(Packet(CMD_ERASE, 1, addr, 5), 5, 255, PicBootS.MaxRetry) < 5 Then Return -1
		Next
		Return 1
	End Function

	' Gathers the HEX records into rows of WriteBlock bytes, blank where the file has nothing, and
	' writes each row that lies in the program range with WriteCmd, then reads it back.
	' 1: done, -100: aborted, -101: a row read back differs, -1: the device did not confirm.
	Public Function WriteRangeDevMem(ByRef HexData() As HEXDATA, ByVal WriteBlock As Integer, ByVal BytesPerAddr As Integer, ByVal WriteCmd As Byte) As Short
		Dim rows As New SortedDictionary(Of Integer, Byte())
		Dim rowStart, addr, j, k As Integer
		Dim data() As Byte
		For Each record As HEXDATA In HexData
			For j = 0 To Len(record.data) \ 2 - 1
				rowStart = (record.address + j) - (record.address + j) Mod WriteBlock
				If Not rows.ContainsKey(rowStart) Then
					' Blank flash reads FF FF FF 00 for each instruction.
					rows(rowStart) = New Byte(WriteBlock - 1) {}
					For k = 0 To WriteBlock - 1
						rows(rowStart)(k) = If((k + 1) Mod 4 = 0, 0, &HFF)
					Next
				End If
				rows(rowStart)(record.address + j - rowStart) = CByte("&H" & Mid(record.data, j * 2 + 1, 2))
			Next
		Next

		For Each row As KeyValuePair(Of Integer, Byte()) In rows
			addr = row.Key \ BytesPerAddr
			If addr < PicBootS.ProgMemAddrL OrElse addr + WriteBlock \ BytesPerAddr - 1 > PicBootS.ProgMemAddrH Then Continue For
			If AbortFlag <> 0 Then Return -100
			data = Packet(WriteCmd, 1, addr, 5 + WriteBlock)
			row.Value.CopyTo(data, 5)
			If cpicBoot.SendGetPacket(data, data.Length, 255, PicBootS.MaxRetry) < 5 Then Return -1
			data = Packet(CMD_READ, WriteBlock \ PicBootS.DeviceRdBlock, addr, 5)
			If cpicBoot.SendGetPacket(data, 5, PicBootS.MaxPacketSize, PicBootS.MaxRetry) <> 5 + WriteBlock Then Return -1
			For j = 0 To WriteBlock - 1
				If data(5 + j) <> row.Value(j) Then Return -101
			Next
		Next
		Return 1
	End Function

	' Tells the bootloader to start the instrument's firmware.
	Public Sub GotoRunMode()
		Dim data() As Byte = {CMD_RUN}
		cpicBoot.SendGetPacket(data, 1, 255, PicBootS.MaxRetry)
	End Sub

	' A packet of Size bytes that starts with a command, a count and a program address.
	Friend Function Packet(ByVal Cmd As Byte, ByVal Count As Integer, ByVal Addr As Integer, ByVal Size As Integer) As Byte()
		Dim data(Size - 1) As Byte
		data(0) = Cmd
		data(1) = Count
		data(2) = Addr And &HFF
		data(3) = (Addr >> 8) And &HFF
		data(4) = (Addr >> 16) And &HFF
		Return data
	End Function
End Module
