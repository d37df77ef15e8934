' A form that upgrades an instrument's firmware. On load it picks the newest matching hex file in
' the working folder and imports it into hexArray. ConnectToPIC reads the instrument's firmware
' version, decides whether the bootloader may be started, opens the bootloader port and sets
' memory ranges for the detected chip. The Write button then erases and writes program memory and
' sends a verify-ok command. Settings in PicComms.PicBootS, hexArray and NewFirmwareVer are shared
' across these steps. SetDisplayMode enables Write and Run only after a successful connect.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Friend Class frmBootload
	Inherits System.Windows.Forms.Form
	
	'Constant declarations
	Const TOOL_Connect As Short = 0
	Const TOOL_Write As Short = 3
	Const TOOL_Run As Short = 5
	
	'Status bar messages
	Const STATUS_NOT_CON As String = "Not connected..."
	Const STATUS_CONNECTING As String = "Connecting..."
	Const STATUS_DEVICE_FOUND As String = " detected..."
	Const STATUS_DATA_FILE_NOT_FOUND As String = "Data file not found..."
	Const STATUS_FAILED_TO_OPEN_PORT As String = "Failed to open port..."
	Const STATUS_NO_VERSION_INFO As String = "No firmware version available..."
	Const STATUS_FOUND_DEVICE As String = "Device found..."
	Const STATUS_NO_DEVICE As String = "Unable to connect to device..."
	Const STATUS_READ_FAILURE As String = "Failed to read device..."
	Const STATUS_WRITE_FAILURE As String = "Failed to write device..."
	Const STATUS_ABORT As String = "Operation aborted..."
	Const STATUS_FINISHED As String = "Finished operation..."
	Const STATUS_VERIFY_ERROR As String = "Verify error received..."
	Const STATUS_RUNMODE_SET As String = "Run mode is set..."
	Const STATUS_HEX_FORMAT As String = "HEX file not padded properly..."
	Const STATUS_HEX_IMPORTED As String = "HEX file imported..."
	Const STATUS_INVALID_HEX As String = "Invalid HEX file..."
	Const STATUS_HEX_EXPORTED As String = "HEX file exported..."
	Const STATUS_VERIFYOK_ERROR As String = "Verify Ok command failed..."
	
	''' <summary>
	''' Display states passed to SetDisplayMode, which sets button availability and the hint text
	''' for each one.
	''' </summary>
	Const MODE_NOT_CONNECTED As Short = 0
	Const MODE_CONNECTED_IDLE As Short = 1
	Const MODE_WORKING As Short = 2
	Const MODE_DONE As Short = 3
	
	''' <summary>
	''' Indexes into StatusBar1.Items for the status, firmware version, device and port panels.
	''' </summary>
	Public Const PANEL_STATUS As Short = 0
	Const PANEL_FWVER As Short = 1
	Const PANEL_DEVICE As Short = 2
	Public Const PANEL_PORT As Short = 3
	Const PANEL_RPCFWVER As Short = 4
	
	''' <summary>
	''' NewFirmwareFile holds the display label of the chosen file, such as "r1.05". NewFirmwareVer
	''' holds its three-digit number, which Load later offsets by 2000.
	''' </summary>
	Private NewFirmwareFile As String
	Private NewFirmwareVer As Short
	
	Sub frmBootload_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim FWVer As Short
		Dim firmwareCode As String
		Dim DevCode As Char
		Dim Result As Short
		Dim File As String
		
		On Error GoTo Core_Error
		
		Me.Height = Me.Toolbar1.Height + Me.StatusBar1.Height + 50
		Me.Width = Me.Toolbar1.Width + 50
		
		SetDisplayMode(MODE_NOT_CONNECTED)
		
		'Initialize default program variables
		With PicComms.PicBootS
			.EEDataFile = "EEDATA.TXT"
			.ConfigFile = "CONFIG.TXT"
			.CommTimeOut = 300
			.DebugLevel = 0
			.MaxRetry = 2
			.UserResetVector = &H100s
			.BootDelayAddr = &H102s
			.ProgMemAddrH = &H200s
			.ProgMemAddrL = &H200s
			.EEDataAddrH = &H0s
			.EEDataAddrL = &H0s
			.ConfigAddrH = &H300000
			.ConfigAddrL = &H300000
			.BitRate = 115200
		End With
		 
		StatusBar1.Items(PANEL_STATUS).Text = STATUS_NOT_CON
		' Only names laid out as "CYLETRA", then 'r' or 't', then three digits are accepted; for
		' example, "CYLETRAr105.hex" gives FWVer 105 and the label "r1.05". If those three
		' characters are not numeric, CShort raises an error and control jumps to Core_Error.
		For	Each File In My.Computer.FileSystem.GetFiles(".", FileIO.SearchOption.SearchTopLevelOnly, "*.hex")
			File = IO.Path.GetFileName(File)
			firmwareCode = Mid(File, 1, 7)
			DevCode = Mid(File, 8, 1)
			If firmwareCode = "CYLETRA" And InStr("rt",DevCode) Then
				FWVer = CShort(Mid(File, 9, 3))
			End If
			' Keeps the highest version seen, so on a tie the file found first wins.
			If FWVer > NewFirmwareVer Then
				NewFirmwareVer = FWVer
				PICBootS.InFileName = File
				NewFirmwareFile = DevCode & (FWVer/100).ToString("0.00")
			End If
		Next
		
		' A zero version means no matching file was found, so Connect is disabled and nothing can
		' be written.
		If NewFirmwareVer = 0 Then
			Label1.Text = "No firmware upgrade file found"
			Toolbar1.Items(TOOL_Connect).Enabled = False
			
		Else 
			' Shifts the file number into the device's numbering so ConnectToPIC can compare the
			' two directly; for example, 105 becomes 2105.
			NewFirmwareVer = NewFirmwareVer + 2000
			Result = ImportP24HEXFile(PICBootS.InFileName, hexArray)
			
			' A result of -2 means bad padding, a positive result means success and anything else
			' means an invalid file. Connect is disabled on both failures, so bad data is never
			' written.
			If Result = - 2 Then
				StatusBar1.Items(PANEL_STATUS).Text = STATUS_HEX_FORMAT
				Toolbar1.Items(TOOL_Connect).Enabled = False
			ElseIf Result > 0 Then 
				StatusBar1.Items(PANEL_STATUS).Text = "Using firmware upgrade file: '" & PicComms.PICBootS.InFileName & "'"
			Else 
				StatusBar1.Items(PANEL_STATUS).Text = STATUS_INVALID_HEX
				Toolbar1.Items(TOOL_Connect).Enabled = False
			End If
			
		End If
		
		Exit Sub
		
' Any runtime error in Load lands here and is shown in the status panel instead of stopping the
' form.
Core_Error: 
		
		StatusBar1.Items(PANEL_STATUS).Text = "Core error:  " & Err.Description
		Err.Clear()
	End Sub
	
	Private Sub frmBootload_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		'Ensure connection is closed
		If PicComms.PicBootS.PortHandle > 0 Then
			cpicBoot.ClosePIC()
			PicComms.PicBootS.PortHandle = 0
		End If
	End Sub
	
	Private Sub frmBootload_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Resize
		On Error GoTo Resize_Error
		' Keeps the form at least 200 by 500 so the toolbar and status bar stay visible; errors
		' from resizing are discarded.
		If Me.Height < 200 Then Me.Height = 200
		If Me.Width < 500 Then Me.Width = 500
		Exit Sub
Resize_Error: 
		Err.Clear()
	End Sub
	
	Private Sub ConnectToPIC()
		Dim bRxData(20) As Byte
		Dim Result As Short
		Dim i As Short
        Dim bootloaderFound As Boolean = False
        Dim upgraded As Boolean = False
        Dim l_version As String
		
		On Error GoTo Core_Error
		
		ToolTip1.RemoveAll()
		StatusBar1.Items(PANEL_STATUS).Text = STATUS_CONNECTING
		Label1.Text = "Searching for CYLETRA instrument"
		Application.DoEvents()
		
		RPCConnect()		
		' The low 12 bits of the version word carry the version and bit 15 marks a running
		' bootloader. For example, 0x8000 + 2105 gives "t1.05", sets bootloaderFound and leaves
		' m_firmwareversion at 2105.
		l_version = Format((((m_firmwareversion And 4095) - 2000)/100),"0.00")
		If (m_firmwareversion And 32768) Then
		    bootloaderFound = True
		    l_version = "t" & l_version
		Else
		    l_version = "r" & l_version
		End If
		m_firmwareversion = m_firmwareversion And 4095
		' This first sets a generic message; the Select below may replace it.
		If NewFirmwareVer > m_firmwareversion Then
		    Label1.Text = "Upgrade from '" & l_version & "' to '" & NewFirmwareFile & "' possible"
		ElseIf NewFirmwareVer < m_firmwareversion Then
		    Label1.Text = "Downgrade from '" & l_version & "' to '" & NewFirmwareFile & "' possible"
        Else
            Label1.Text = "Change from '" & l_version & "' to '" & NewFirmwareFile & "' possible"
		End If
		
		' Select Case takes the first matching case, so 0, 2011 and an exact match are handled
		' before the range case. A device at 2090 with file 2105 falls into 2000 To NewFirmwareVer
		' and starts the bootloader without needing the flag. A newer device firmware can only be
		' changed when the bootloader flag is set. Values between 1 and 1999 reach Case Else.
		Select Case m_firmwareversion
		    Case 0
		        Label1.Text = "Firmware version could not be read."
				' With an unreadable version, a successful direct bootloader port open is treated
				' as permission to overwrite.
				m_Portnum = cpicBoot.OpenPIC()
                If m_Portnum <> 0 Then
                    Label1.Text = "Firmware version could not be read. But overwrite with " & NewFirmwareFile & " possible"
                    upgraded = True
                Else
                    Label1.Text = "Failed to connect to instrument"
                End If
			Case 2011
				Label1.Text = "'r0.11' can not be upgraded by this program"
			Case NewFirmwareVer
			    If bootloaderFound Then
			        If RunBootLoader() Then
				        upgraded = True
				    End If
			    Else
			        Label1.Text = "Upgrade file is the same version as the instrument!"
			    End If
			Case 2000 To NewFirmwareVer
				If RunBootLoader() Then
					upgraded = True
				End If
            Case Is > NewFirmwareVer
                If bootloaderFound Then
                    If RunBootLoader() Then
                        upgraded = True
                    End If
                Else
                    Label1.Text = "Downgrade from '" & l_version & "' to '" & NewFirmwareFile & "' not possible"
                End If
            Case Else
                Label1.Text = "Can not upgrade the attached instrument"
			    
		End Select
		' The version connection is closed in every case before the bootloader port is opened
		' below.
		CloseRPC()
		
		If Not upgraded Then
		    StatusBar1.Items(PANEL_STATUS).Text = STATUS_NOT_CON
		    SetDisplayMode(MODE_NOT_CONNECTED)
		    Exit Sub
		End If
		
		Application.DoEvents()
		
		' OpenPIC returns the port number, or 0 on failure; with Option Strict Off the string
		' CommPort is compared numerically with 0.
		PicComms.PICBootS.CommPort = CStr(cpicBoot.OpenPIC())
		If PicComms.PicBootS.CommPort = 0 Then
			StatusBar1.Items(PANEL_PORT).Text = "COM?"
			StatusBar1.Items(PANEL_STATUS).Text = STATUS_FAILED_TO_OPEN_PORT
			CType(Toolbar1.Items(TOOL_Connect), System.Windows.Forms.ToolStripButton).Checked = False
			Label1.Text = "Check connection to instrument"
			SetDisplayMode(MODE_NOT_CONNECTED)
			Exit Sub
		End If
		StatusBar1.Items(PANEL_PORT).Text = "COM" & PicComms.PICBootS.CommPort.ToString()

		' The device code selects the program memory range. On the first chip type, files numbered
		' 2100 or higher are refused, and the device is returned to run mode and disconnected.
		If Val(PicComms.PicBootS.DeviceCode) = &H1019S Then
			PicComms.PicBootS.DeviceName = "PIC24FJ256GB106"
			PicComms.PICBootS.ProgMemAddrL = &HC00s
			PicComms.PICBootS.ProgMemAddrH = &H2ABFF
			If NewFirmwareVer >= 2100  Then
               Label1.Text = "Firmware upgrade file is not compatible with the attached instrument"
               GotoRunMode
               DisconnectDev
               Exit Sub
			End If
		ElseIf Val(PicComms.PicBootS.DeviceCode) = &H4889s Then 
			PicComms.PicBootS.DeviceName = "PIC24FJ128GC006"
			PicComms.PICBootS.ProgMemAddrL = &H1000s
			PicComms.PICBootS.ProgMemAddrH = &H157F8
		Else
			StatusBar1.Items(PANEL_STATUS).Text = STATUS_NO_DEVICE
			SetDisplayMode(MODE_NOT_CONNECTED)
			Exit Sub
		End If
		
		StatusBar1.Items(PANEL_FWVER).Text = PicComms.ReadVersion()
		' An empty result from ReadVersion only changes the status message; the connection
		' continues.
		If IsNothing(StatusBar1.Items(PANEL_FWVER).Text) Then
			StatusBar1.Items(PANEL_STATUS).Text = STATUS_NO_VERSION_INFO
		End If
		 
		'Fill out global variables related to target device
		PicComms.PicBootS.EEDataAddrL = 0
		PicComms.PicBootS.EEDataAddrH = 0
		PicComms.PicBootS.ConfigAddrL = 0
		PicComms.PicBootS.ConfigAddrH = 0
		' Block sizes are in bytes at 2 bytes per address: erase blocks are 2048 bytes, reads 4
		' and writes 256.
		PicComms.PicBootS.DevBytesPerAddr = 2
		
		PicComms.PICBootS.MaxPacketSize = 261
		PicComms.PICBootS.DeviceErsBlock = 1024 * 2
		PicComms.PICBootS.DeviceRdBlock = 2 * 2
		PicComms.PICBootS.DeviceWrtBlock = 2 * 128
		 
		PicComms.PICBootS.DeviceType = 2
        
		'Get the reset vector and boot delay command
		bRxData(0) = CMD_READ
		bRxData(1) = 2
		bRxData(2) = 0
		bRxData(3) = 0
		bRxData(4) = 0
		Result = cpicBoot.SendGetPacket(bRxData, 5, 255, 5)
		If Result < 0 Then
			StatusBar1.Items(PANEL_STATUS).Text = "Reset Vector not read"
		Else
            PicComms.PICBootS.ResetVector = ""
			For i = 0 To 7
				PicComms.PICBootS.ResetVector = PicComms.PICBootS.ResetVector & PicComms.Dec2Hex(bRxData(i + 5), 2) & " "
			Next i
		End If

        StatusBar1.Items(PANEL_DEVICE).Text = " Bootload mode ok "
		StatusBar1.Items(PANEL_STATUS).Text = STATUS_FOUND_DEVICE
		SetDisplayMode(MODE_CONNECTED_IDLE)
		
		Exit Sub
		
Core_Error: 
		StatusBar1.Items(PANEL_STATUS).Text = "Core error:  " & Err.Description
		Err.Clear()
	End Sub
	
	Private Sub Toolbar1_ButtonClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OpenFile.Click,Connect.Click,Write.Click,Run.Click
		Dim cmd As String
		Dim b() As Byte = New Byte(5){}
		Dim i As Integer
		Dim Value As Object
		Dim WriteFail As Boolean
		
		' Dispatches on the clicked item's Name. OpenFile has no case, so clicking it does nothing
		' here.
		cmd = CType(eventSender, System.Windows.Forms.ToolStripItem).Name
		Select Case cmd
			Case "Connect"
				' The toggle's Checked state decides the direction: unchecked disconnects and
				' checked connects.
				If Not CType(Toolbar1.Items(TOOL_Connect), System.Windows.Forms.ToolStripButton).Checked Then
					DisconnectDev()
				Else
					ConnectToPIC()
				End If
				
			Case "Write"
				Me.Cursor = System.Windows.Forms.Cursors.AppStarting
				' Timeouts are raised before the long erase and write steps.
				SetWaitTimeouts(5000)
				SetDisplayMode(MODE_WORKING)
				' Erases from ProgMemAddrL up to 0x400 below ProgMemAddrH; for the second chip
				' type that is 0x1000 to 0x153F8.
				i = PicComms.PICBootS.ProgMemAddrH - &H400s
				' -100 means aborted and 1 means success. Any other result stops before writing
				' and asks for a power cycle.
				Select Case EraseRangeDevMem(PicComms.PICBootS.ProgMemAddrL, i)
					Case - 100
						StatusBar1.Items(PANEL_STATUS).Text = STATUS_ABORT
						SetDisplayMode(MODE_DONE)
						Me.Cursor = System.Windows.Forms.Cursors.Default
						Exit Sub
						
					Case 1
						StatusBar1.Items(PANEL_STATUS).Text = STATUS_FINISHED
						
					Case Else
						StatusBar1.Items(PANEL_STATUS).Text = STATUS_WRITE_FAILURE
						Label1.Text="Please cycle power, and try again."
						SetDisplayMode(MODE_DONE)
						Me.Cursor = System.Windows.Forms.Cursors.Default
						Exit Sub
				End Select
				
				WriteFail = False
				
				' Writes hexArray in DeviceWrtBlock chunks, where -100 means aborted and -101
				' means a verify mismatch.
				Select Case WriteRangeDevMem(hexArray, PicComms.PICBootS.DeviceWrtBlock, PicComms.PicBootS.DevBytesPerAddr, CMD_WRITE)
					Case - 100
						StatusBar1.Items(PANEL_STATUS).Text = STATUS_ABORT
						SetDisplayMode(MODE_DONE)
						Me.Cursor = System.Windows.Forms.Cursors.Default
						WriteFail = True
					Case - 101
						StatusBar1.Items(PANEL_STATUS).Text = STATUS_VERIFY_ERROR
						SetDisplayMode(MODE_DONE)
						Me.Cursor = System.Windows.Forms.Cursors.Default
						WriteFail = True
					Case 1
						StatusBar1.Items(PANEL_STATUS).Text = STATUS_FINISHED
					Case Else
						StatusBar1.Items(PANEL_STATUS).Text = STATUS_WRITE_FAILURE
						WriteFail = True
				End Select
				
				' The verify-ok command is sent only after a fully successful write. On success
				' the device is set running and disconnected, and Exit Select skips the MODE_DONE
				' handling below.
				If Not WriteFail Then
					b(0) = CMD_VERIFY_OK
					Value = cpicBoot.SendGetPacket(b, 1, 255, 5)
					If Value < 0 Then
						StatusBar1.Items(PANEL_STATUS).Text = STATUS_VERIFYOK_ERROR
					Else
					    Label1.Text="Upgrade to '" & NewFirmwareFile & "' complete"
					    GotoRunMode
					    DisconnectDev()
					    Me.Cursor = System.Windows.Forms.Cursors.Default
                        Exit Select
					End If
				End If
				SetDisplayMode(MODE_DONE)
				Me.Cursor = System.Windows.Forms.Cursors.Default
				
			Case "Run"
				GotoRunMode()
				DisconnectDev()
				StatusBar1.Items(PANEL_STATUS).Text = STATUS_RUNMODE_SET
		End Select
	End Sub
	
	Private Sub DisconnectDev()
		' AbortFlag is cleared and pending UI events are processed before the port is closed, and
		' the status panels are then reset.
		AbortFlag = &H0s
		Application.DoEvents()
		cpicBoot.ClosePIC()
		CType(Toolbar1.Items(TOOL_Connect), System.Windows.Forms.ToolStripButton).Checked = False
		StatusBar1.Items(PANEL_STATUS).Text = STATUS_NOT_CON
		StatusBar1.Items(PANEL_FWVER).Text = " "
		StatusBar1.Items(PANEL_DEVICE).Text = " "
		SetDisplayMode(MODE_NOT_CONNECTED)
	End Sub
	
	''' <summary>
	''' Label2 is cleared on every call, and only the connected and working states set new text. In
	''' the connected state, Connect is disabled unless DeviceType is 2, and ConnectToPIC sets it to
	''' 2 before calling.
	''' </summary>
	Private Sub SetDisplayMode(ByRef DspMode As Short)
		Label2.Text = ""
		Select Case DspMode
            Case MODE_CONNECTED_IDLE
                Label2.Text = "If you want to proceed, then click 'Write Device'"
                Toolbar1.Items(TOOL_Write).Enabled = True
                Toolbar1.Items(TOOL_Run).Enabled = True
                CType(Toolbar1.Items(TOOL_Connect), System.Windows.Forms.ToolStripButton).Checked = True
                If PicComms.PICBootS.DeviceType <> 2 Then
                    Toolbar1.Items(TOOL_Connect).Enabled = False
                End If
            Case MODE_WORKING
                Label2.Text = "Please wait for programming to complete"
                Toolbar1.Items(TOOL_Connect).Enabled = False
                Toolbar1.Items(TOOL_Write).Enabled = False
                Toolbar1.Items(TOOL_Run).Enabled = False
                CType(Toolbar1.Items(TOOL_Connect), System.Windows.Forms.ToolStripButton).Checked = True
            Case MODE_DONE
                Toolbar1.Items(TOOL_Connect).Enabled = True
                Toolbar1.Items(TOOL_Write).Enabled = True
                Toolbar1.Items(TOOL_Run).Enabled = True
                CType(Toolbar1.Items(TOOL_Connect), System.Windows.Forms.ToolStripButton).Checked = True
            Case MODE_NOT_CONNECTED
                Toolbar1.Items(TOOL_Connect).Enabled = True
                Toolbar1.Items(TOOL_Write).Enabled = False
                Toolbar1.Items(TOOL_Run).Enabled = False
                CType(Toolbar1.Items(TOOL_Connect), System.Windows.Forms.ToolStripButton).Checked = False
                Me.Cursor = System.Windows.Forms.Cursors.Default
            Case Else
                Toolbar1.Items(TOOL_Connect).Enabled = True
                Toolbar1.Items(TOOL_Write).Enabled = True
                Toolbar1.Items(TOOL_Run).Enabled = True
                CType(Toolbar1.Items(TOOL_Connect), System.Windows.Forms.ToolStripButton).Checked = False
		End Select
	End Sub

	''' <summary>
	''' Program entry point, which runs this form on a single-threaded apartment thread as Windows
	''' Forms requires.
	''' </summary>
	<STAThread()> Public Shared Sub Main()
		Application.Run(My.Forms.frmBootload)
    End Sub
		
End Class
