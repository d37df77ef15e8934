' The instrument in run mode, reached through cpicBoot's packets: it tells its firmware version
' word and, when asked, restarts in its bootloader.
Module RPC
	Public Const RPC_READ_VERSION As Byte = &H20
	Public Const RPC_RUN_BOOTLOADER As Byte = &H21

	' Bit 15: the bootloader flag; low 12 bits: 2000 + the version in hundredths. 0 when nothing
	' answered.
	Public m_firmwareversion As Integer
	Public m_Portnum As Integer

	' Finds the instrument and reads its firmware version word; its port stays open.
	Public Sub RPCConnect()
		Dim data(2) As Byte
		data(0) = RPC_READ_VERSION
		m_Portnum = cpicBoot.FindPort(data, 1)
		If m_Portnum = 0 Then m_firmwareversion = 0 Else m_firmwareversion = data(1) + data(2) * 256
	End Sub

	' True when the instrument agreed to restart in its bootloader.
	Public Function RunBootLoader() As Boolean
		Dim data() As Byte = {RPC_RUN_BOOTLOADER}
		Return cpicBoot.SendGetPacket(data, 1, 255, PicBootS.MaxRetry) > 0
	End Function

	Public Sub CloseRPC()
		cpicBoot.ClosePIC()
	End Sub
End Module
