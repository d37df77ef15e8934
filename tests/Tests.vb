' The programmer's jobs, run through frmBootload as a user runs them, against the instrument
' stand-in (stubs/Instrument) on a socat pty pair, and the rules they rest on. Run from the build
' folder under Xvfb; it ends with the line "N passed, N failed".
Module Tests
	Private ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
	Private socat, instrument As Process
	' Holds COM3 open so that the pty pair outlives the programmer closing and reopening its port.
	Private holder As IO.FileStream
	Private failed As Integer

	''' <summary>
	''' Each public static method whose name starts with Test runs in turn. Detach in Finally
	''' releases the window, processes and pty links even after a failure, so the next test can
	''' create COM3 again. Invoke wraps a test's exception, so the message comes from
	''' InnerException. The return value is the process exit code: 0 only when no test failed.
	''' </summary>
	<STAThread()> Function Main() As Integer
		Dim passed As Integer = 0
		Dim test As Reflection.MethodInfo
		' ValidateHEXFile and File.Open below are given bare names such as "rules.hex", which
		' resolve against the build folder set here.
		IO.Directory.SetCurrentDirectory(Folder)
		For Each test In GetType(Tests).GetMethods(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public)
			If Not test.Name.StartsWith("Test") Then Continue For
			Try
				test.Invoke(Nothing, Nothing)
				Console.WriteLine("ok   " & test.Name)
				passed += 1
			Catch ex As Exception
				Console.WriteLine("FAIL " & test.Name & ": " & If(ex.InnerException, ex).Message)
				failed += 1
			Finally
				Detach()
			End Try
		Next
		Console.WriteLine("{0} passed, {1} failed", passed, failed)
		Return If(failed = 0, 0, 1)
	End Function

	Private Sub Check(ByVal expected As Object, ByVal actual As Object, ByVal what As String)
		' Shared Equals compares the boxed values with their types, so Short 1 and Integer 1
		' differ; the code tests below use CShort for that reason. Two Nothing values count as
		' equal.
		If Not Equals(expected, actual) Then Throw New Exception(what & ": expected '" & expected & "', got '" & actual & "'")
	End Sub

	' A HEX record with its checksum.
	Private Function Record(ByVal address As Integer, ByVal type As Integer, ByVal ParamArray data() As Byte) As String
		Dim bytes As New List(Of Byte) From {data.Length, address >> 8, address And &HFF, type}
		bytes.AddRange(data)
		Dim line As String = ":"
		Dim sum As Integer = 0
		For Each b As Byte In bytes
			line &= b.ToString("X2")
			sum += b
		Next
		' The checksum makes every byte of the line sum to 0 modulo 256. For example, Record(0, 1)
		' sums to 01, giving FF and ":00000001FF".
		Return line & ((256 - sum Mod 256) Mod 256).ToString("X2")
	End Function

	''' <summary>
	''' The file has a type-4 record with upper address 0 and two data records at byte addresses
	''' &amp;H2000 (four instructions) and &amp;H2100 (one). It ends with an end record. Only the
	''' two data records are expected in hexArray.
	''' </summary>
	Private ReadOnly Firmware() As String = {Record(0, 4, 0, 0), Record(&H2000, 0, 1, 2, 3, 0, 4, 5, 6, 0, 7, 8, 9, 0, &H10, &H11, &H12, 0), Record(&H2100, 0, &H55, &HAA, 2, 0), Record(0, 1)}

	' Leaves only the named HEX files in the folder.
	Private Sub HexFiles(ByVal lines() As String, ByVal ParamArray names() As String)
		For Each file As String In IO.Directory.GetFiles(Folder, "*.hex")
			IO.File.Delete(file)
		Next
		For Each name As String In names
			' Each named file gets the same lines, joined with CRLF, plus a trailing CRLF unless
			' there are no lines. With no names, the folder is left without any HEX file.
			IO.File.WriteAllText(IO.Path.Combine(Folder, name), String.Join(vbCrLf, lines) & If(lines.Length > 0, vbCrLf, ""))
		Next
	End Sub

	' Starts the stand-in on a new pty pair, linked to COM3 in the folder.
	Private Sub Attach(ByVal versionWord As Integer, ByVal deviceId As Integer)
		Dim ready As New Threading.ManualResetEvent(False)
		socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=COM3 pty,raw,echo=0,link=instrument") With {.WorkingDirectory = Folder, .UseShellExecute = False})
		' socat makes the COM3 and instrument links only once it is running, so the test waits for
		' both before opening COM3.
		Do Until IO.File.Exists(IO.Path.Combine(Folder, "COM3")) AndAlso IO.File.Exists(IO.Path.Combine(Folder, "instrument"))
			Threading.Thread.Sleep(20)
		Loop
		holder = New IO.FileStream(IO.Path.Combine(Folder, "COM3"), IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite, 1)
		instrument = New Process With {.StartInfo = New ProcessStartInfo("mono", "Instrument.exe instrument " & versionWord & " " & deviceId & " 1.02") With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}}
		' The Instrument program prints its first line after opening its link, so the first output
		' line signals that it can take packets.
		AddHandler instrument.OutputDataReceived, Sub(sender, e) ready.Set()
		instrument.Start()
		instrument.BeginOutputReadLine()
		If Not ready.WaitOne(20000) Then Throw New Exception("the instrument stand-in did not start")
	End Sub

	' Closes the window as a user does, then the stand-in and the pty pair.
	Private Sub Detach()
		' ToArray copies the list first, because closing a form removes it from OpenForms during
		' the loop.
		For Each form As Form In Application.OpenForms.Cast(Of Form).ToArray()
			form.Close()
		Next
		For Each p As Process In {instrument, socat}
			If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
			If p IsNot Nothing Then p.WaitForExit()
		Next
		If holder IsNot Nothing Then holder.Close()
		For Each link As String In {"COM3", "instrument"}
			IO.File.Delete(IO.Path.Combine(Folder, link))
		Next
		' The fields are cleared so a second Detach, such as the one in Main's Finally after a
		' test already called Detach, finds nothing left to kill or close. File.Delete does not
		' fail on a missing link.
		instrument = Nothing
		socat = Nothing
		holder = Nothing
	End Sub

	' Opens the window with the firmware file CYLETRAr124.hex in the folder.
	Private Function Start() As frmBootload
		Dim form As New frmBootload()
		HexFiles(Firmware, "CYLETRAr124.hex")
		form.Show()
		' This lets pending window messages be handled before the test reads the form or clicks
		' its buttons.
		Application.DoEvents()
		Return form
	End Function

	Private Function Connected(ByVal versionWord As Integer, ByVal deviceId As Integer) As frmBootload
		Dim form As frmBootload
		' The pty pair comes first, so COM3 exists when Connect searches the ports.
		Attach(versionWord, deviceId)
		form = Start()
		form.Connect.PerformClick()
		Return form
	End Function

	Private Sub CheckConnected(ByVal form As frmBootload)
		Check("Device found...", form.StatusBar1.Items(0).Text, "status")
		Check("COM3", form.StatusBar1.Items(3).Text, "port")
		Check(" Bootload mode ok ", form.StatusBar1.Items(2).Text, "device panel")
		' This is the name expected for device ID &H4889, which the Instrument program reports.
		Check("PIC24FJ128GC006", PicBootS.DeviceName, "device")
		Check(True, form.Write.Enabled, "Write Device enabled")
	End Sub

	Sub TestStartImportsTheNewestFirmwareFile()
		Dim form As New frmBootload()
		' r124 is expected to win over r110, and the file named with x is passed over.
		HexFiles(Firmware, "CYLETRAr110.hex", "CYLETRAr124.hex", "CYLETRAx130.hex")
		form.Show()
		Check("Using firmware upgrade file: 'CYLETRAr124.hex'", form.StatusBar1.Items(0).Text, "status")
		Check(True, form.Connect.Enabled, "Connect enabled")
		Check(2, hexArray.Length, "records imported")
	End Sub

	Sub TestStartWithoutFirmwareFile()
		Dim form As New frmBootload()
		HexFiles(Firmware)
		form.Show()
		Check("No firmware upgrade file found", form.Label1.Text, "message")
		Check(False, form.Connect.Enabled, "Connect enabled")
	End Sub

	Sub TestValidateHEXFileCodes()
		' Each case maps the expected result code to the file's lines. The -3 case changes digits
		' of the first data record but keeps its old checksum; -4 lacks the leading colon; -5 has
		' no end record.
		Dim cases As New Dictionary(Of Integer, String()) From {
			{1, Firmware},
			{-1, {}},
			{-3, {Firmware(1).Replace("0001", "0101"), Firmware(3)}},
			{-4, {"x" & Firmware(1), Firmware(3)}},
			{-5, {Firmware(0), Firmware(1)}}}
		For Each c As KeyValuePair(Of Integer, String()) In cases
			HexFiles(c.Value, "rules.hex")
			Check(CShort(c.Key), ValidateHEXFile("rules.hex"), "code")
		Next
		Check(CShort(-6), ValidateHEXFile("missing.hex"), "missing file")
		' 128 bytes of FF overflow the checksum sum after the file is open; it must still be closed.
		HexFiles({Record(0, 0, Enumerable.Repeat(CByte(&HFF), 128).ToArray()), Record(0, 1)}, "rules.hex")
		Check(CShort(-6), ValidateHEXFile("rules.hex"), "error after opening")
		' An open with FileShare.None fails while another handle still holds the file, so it
		' checks that ValidateHEXFile closed it.
		IO.File.Open("rules.hex", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Close()
	End Sub

	Sub TestImportSortsRecordsUnderTheirUpperAddress()
		Dim records() As HEXDATA = Nothing
		' The type-4 record sets upper address 1, so the following record at &H10 is expected at
		' &H10010. The two records before it come back in address order.
		HexFiles({Record(&H2010, 0, 1, 2, 3, 0), Record(&H2000, 0, 4, 5, 6, 0), Record(0, 4, 0, 1), Record(&H10, 0, 7, 8, 9, 0), Record(0, 1)}, "rules.hex")
		ImportP24HEXFile("rules.hex", records)
		Check("2000 2010 10010", String.Join(" ", records.Select(Function(r) Hex(r.address))), "addresses")
		Check("07080900", records(2).data, "data")
	End Sub

	Sub TestImportOneRecordOrNone()
		Dim records() As HEXDATA = Nothing
		HexFiles({Record(&H2000, 0, 1, 2, 3, 0), Record(0, 1)}, "rules.hex")
		Check(CShort(1), ImportP24HEXFile("rules.hex", records), "result")
		Check(1, records.Length, "records")
		HexFiles({Record(0, 1)}, "rules.hex")
		Check(CShort(1), ImportP24HEXFile("rules.hex", records), "result without data")
		' A file with only an end record gives an empty array, not Nothing.
		Check(0, records.Length, "no records")
	End Sub

	Sub TestPacketsCarryEveryByteValue()
		Dim data(255) As Byte
		For i As Integer = 0 To 255
			data(i) = i
		Next
		Dim frame() As Byte = cpicBoot.FramePacket(data, 256)
		Dim pos As Integer = 0
		' The Interlocked.Increment call serves as a post-increment inside the lambda, handing out
		' frame bytes in order. Bytes 2, 3 and 16 exercise the DLE escape.
		Check(String.Join(",", data), String.Join(",", cpicBoot.ReceivePacket(Function() frame(Threading.Interlocked.Increment(pos) - 1))), "packet")
		' The bytes 0 to 255 sum to 32640, which is 128 modulo 256, so the checksum byte is 128
		' and is not escaped. Frame(Length - 3) is therefore the data byte 255; flipping it to 254
		' leaves the sum off by one.
		frame(frame.Length - 3) = frame(frame.Length - 3) Xor 1
		pos = 0
		Check(Nothing, cpicBoot.ReceivePacket(Function() If(pos < frame.Length, frame(Threading.Interlocked.Increment(pos) - 1), -1)), "corrupted packet")
	End Sub

	Sub TestConnectToAnOlderInstrument()
		' 2110 is r1.10, with and without bit 15, the bootloader flag.
		For Each versionWord As Integer In {&H8000 Or 2110, 2110}
			CheckConnected(Connected(versionWord, &H4889))
			Detach()
		Next
	End Sub

	Sub TestConnectToAnInstrumentInItsBootloader()
		' With version word 0, the Instrument program starts in its bootloader and gives no reply
		' to the version request.
		Dim form As frmBootload = Connected(0, &H4889)
		Check("Firmware version could not be read. But overwrite with r1.24 possible", form.Label1.Text, "message")
		CheckConnected(form)
	End Sub

	Sub TestConnectRefusals()
		' The keys are the version word and device ID. 2124 equals the file's r1.24, 2130 is
		' newer, 2011 reads as r0.11, and &H1019 is another device.
		Dim cases As New Dictionary(Of Integer(), String) From {
			{{2124, &H4889}, "Upgrade file is the same version as the instrument!"},
			{{2130, &H4889}, "Downgrade from 'r1.30' to 'r1.24' not possible"},
			{{2011, &H4889}, "'r0.11' can not be upgraded by this program"},
			{{2110, &H1019}, "Firmware upgrade file is not compatible with the attached instrument"}}
		Dim form As frmBootload
		For Each c As KeyValuePair(Of Integer(), String) In cases
			form = Connected(c.Key(0), c.Key(1))
			Check(c.Value, form.Label1.Text, "message")
			Check("Not connected...", form.StatusBar1.Items(0).Text, "status")
			Check(False, form.Write.Enabled, "Write Device enabled")
			Detach()
		Next
		' An unknown device ID fails before any version check.
		form = Connected(2110, &H1234)
		Check("Unable to connect to device...", form.StatusBar1.Items(0).Text, "status")
	End Sub

	Sub TestWriteDevice()
		Dim form As frmBootload = Connected(2110, &H4889)
		Dim record As HEXDATA
		Dim data() As Byte
		form.Write.PerformClick()
		Check("Upgrade to 'r1.24' complete", form.Label1.Text, "message")
		Check("Not connected...", form.StatusBar1.Items(0).Text, "status")
		' Back in run mode: send the instrument into its bootloader again and read the rows.
		RPCConnect()
		Check(True, RunBootLoader(), "restart in the bootloader")
		Check(3, cpicBoot.OpenPIC(), "port")
		For Each record In hexArray
			' The HEX addresses are byte addresses, so they are halved. Each instruction is 4
			' bytes: the 16-byte record at &H2000 reads as count 4 at program address &H1000.
			data = Packet(CMD_READ, record.datLen \ 4, record.address \ 2, 5)
			cpicBoot.SendGetPacket(data, 5, 255, 0)
			Check(record.data, String.Concat(data.Skip(5).Select(Function(b) b.ToString("X2"))), "memory at " & Hex(record.address \ 2))
		Next
	End Sub

	Sub TestRunMode()
		Dim form As frmBootload = Connected(2110, &H4889)
		form.Run.PerformClick()
		Check("Run mode is set...", form.StatusBar1.Items(0).Text, "status")
		RPCConnect()
		' The Instrument program keeps its version word through the write, so run mode reports
		' 2110 again.
		Check(2110, m_firmwareversion, "version word in run mode")
		CloseRPC()
	End Sub

	Sub TestDisconnect()
		Dim form As frmBootload = Connected(2110, &H4889)
		' A second click on Connect disconnects and closes the port.
		form.Connect.PerformClick()
		Check("Not connected...", form.StatusBar1.Items(0).Text, "status")
		Check(False, form.Write.Enabled, "Write Device enabled")
		Check(Nothing, cpicBoot.port, "port")
	End Sub

	Sub TestClosingTheWindowClosesTheConnection()
		Dim form As frmBootload = Connected(2110, &H4889)
		form.Close()
		Check(0, PicBootS.PortHandle, "port handle")
		Check(Nothing, cpicBoot.port, "port")
	End Sub
End Module
