Option Strict Off
Option Explicit On
Module FileAccess
	
	'+++++++++++++++++++ File Access Utilities ++++++++++++++++++
	Private Declare Function GetPrivateProfileString Lib "kernel32"  Alias "GetPrivateProfileStringA"(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
	Private Declare Function WritePrivateProfileString Lib "kernel32"  Alias "WritePrivateProfileStringA"(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
	
	Public Structure HEXDATA
		Dim address As Integer
		Dim datLen As Short
		Dim data As String
	End Structure
	
	Public hexArray() As HEXDATA
	Public hexArrayInt() As HEXDATA
	
	Public Const LOWER_BYTE_MASK As Short = &HFFS
	Public Const LOWER_WORD_MASK As Integer = &HFFFF
	Public Const FULL_ADDRESS_MASK As Integer = &H1FFFFFF
	Public Const UPPER_BYTE_MASK As Integer = &HFF0000
	Public Const ROW_START_MASK As Integer = &HFFFF00
	Public Const HEX_LINE_MASK As Integer = &HFFFFF0
	Public Const UPPER_BYTE_MASK2 As Integer = &H1FF0000
	
	''' <summary>
	''' Only lines starting with ":" are parsed. A leading space, tab, CR or LF skips the line
	''' without checks. Scanning stops after the first type 01 record, so nothing after it is
	''' checked.
	''' </summary>
	Public Function ValidateHEXFile(ByRef InHEXFile As String) As Short
		' Check for errors in the hex file including a checksum
		'
		' Return values:
		'  1 - file checks OK
		' -1 - empty file
		' -3 - invalid file checksum
		' -4 - invalid file format
		' -5 - end of file reached before end of file record
		' -6 - error during read
		
        On Error GoTo ErrHandler

        Dim recordType As Short
		Dim phyAddr As Integer
		Dim pData As String
		Dim cs, dataLen As Short
		Dim datI, inputHEXFile As Object
		Dim fs As Object
        Dim firstChar As Short

		'Create the file system object
		fs = CreateObject("Scripting.FileSystemObject")
        ' Relative paths resolve against the application folder. Arguments 1, False, 0 open the
        ' file for reading, without creating it, as ASCII.
        ChDir(My.Application.Info.DirectoryPath)
        inputHEXFile = fs.OpenTextFile(InHEXFile, 1, False, 0)
		
		' Check for an empty file
        If inputHEXFile.AtEndOfStream = True Then
			ValidateHEXFile = -1
			inputHEXFile.Close()
			Exit Function
		End If

		' While data left to toss away
        Do While inputHEXFile.AtEndOfStream <> True
            ' Read a row of data from the hex file
            pData = inputHEXFile.ReadLine
            recordType = 0
            ' An empty line counts as a space
            If Mid(pData, 1, 1) = "" Then
                ' Asc fails on an empty string, so a blank line takes the space code and is
                ' skipped.
                firstChar = 32
            Else
                firstChar = Asc(Mid(pData, 1, 1))
            End If
            Select Case firstChar
                ' Characters 8 and 9 hold the record type. Type 01 ends the scan once its checksum
                ' passes.
                Case 58 ' ":"
                    ' We must find the end of file record ":00000001" somewhere in the file before errors begin
                    recordType = Val("&H" & Mid(pData, 8, 2))
                    ' Convert the rest of the hex line to decimal values
                    dataLen = Val("&H" & (Mid(pData, 2, 2)))
                    phyAddr = Val("&H" & (Mid(pData, 4, 4))) And LOWER_WORD_MASK
                    cs = 0
                    ' Calculate the checksum
                    For datI = 0 To dataLen + 4
                        cs = cs + Val("&H" & Mid(pData, 2 * datI + 2, 2))
                    Next datI
                    ' Check that checksum is good (lower byte must be 0 when added to checksum)
                    If (cs And LOWER_BYTE_MASK) Then
                        ValidateHEXFile = -3
                        inputHEXFile.Close()
                        Exit Function
                    End If

                Case 32, 9 'Allow spaces and tabs at beginning of line
                Case 13, 10 ' Allow end of line characters
                Case Else
                    ValidateHEXFile = -4
                    inputHEXFile.Close()
                    Exit Function
            End Select
            If recordType = 1 Then Exit Do ' Exit loop if end of file record is found
            If inputHEXFile.AtEndOfStream = True Then
                ValidateHEXFile = -5
                inputHEXFile.Close()
                Exit Function
            End If
		Loop 
		
		' Are we prematurely at the end of file?
        If ValidateHEXFile <> -2 Then ValidateHEXFile = 1

		inputHEXFile.Close()
        Exit Function
		
' Any runtime error, including a missing file, returns -6.
ErrHandler: 
        ' THIS CATCHES ERRORS THROUGHOUT THE ROUTINE
        Err.Clear()
        ValidateHEXFile = -6
		If Not inputHEXFile Is Nothing Then inputHEXFile.Close()
	End Function
	
    
    Public Function ConvertHEX(ByRef InHEXFile As String, ByRef OutHEXFile As String) As Short

		' Loops through all the rows and columns of HEX data in file
		Dim recordType, datLen As Short
		Dim phyAddrLo, upperAddr As Integer
		Dim j As Object
		Dim data, pData As String
		Dim fs As Object
		Dim inputHEXFile As Object
		Dim outputHEXFile As Object
		Dim arrHEX(256) As Byte
		
		'Create the file system object
		fs = CreateObject("Scripting.FileSystemObject")
        ChDir(My.Application.Info.DirectoryPath)
        inputHEXFile = fs.OpenTextFile(InHEXFile, 1, False, 0)
		outputHEXFile = fs.CreateTextFile(OutHEXFile, True)
		
		' While data left to toss away
		Do While inputHEXFile.AtEndOfStream <> True
			
			' Read a row of data from the HEX file
			pData = inputHEXFile.ReadLine
			If Mid(pData, 1, 1) = ":" Then
				datLen = Val("&H" & Mid(pData, 2, 2))
				recordType = Val("&H" & Mid(pData, 8, 2))
				phyAddrLo = Val("&H" & Mid(pData, 4, 4)) And LOWER_WORD_MASK
				data = Mid(pData, 10, datLen * 2)
				
				Select Case recordType
					Case 0 'data row
						    For j = 0 To datLen - 1
							    arrHEX(j) = CByte(Val("&H" & (Mid(data, j * 2 + 1, 2))))
						    Next j
						
					Case 1
						' Reached end of file
						Exit Do

					Case 2
					Case 3
					Case 4 ' Extended Linear Address Record
						upperAddr = Val("&H" & data)
				End Select
            End If
		Loop
		
		' Close the file handles
        inputHEXFile.Close()
        outputHEXFile.Close()
    End Function
		
	''' <summary>
	''' Returns the ValidateHEXFile code. On a negative code the code is shown and mHexArray is left
	''' unchanged. On success mHexArray holds only the data records, sorted by absolute address.
	''' </summary>
	Public Function ImportP24HEXFile(ByRef InHEXFile As String, ByRef mHexArray() As HEXDATA) As Short
		' Import the HEX file for a P24 device.
		'
		' Function reads a hex file into strings for fast processing. The source
		' file contents is all read into a single string and the strings are
		' divided into separate lines in an array of strings for easy decoding.
		' The sorted data is then collected into blocks of 256 bytes.
		'
		'See Also: QuickSortHEX
		'************************************************************************************************************
		
		Dim i, count As Short
		Dim upperAddr, phyAddrLo As Integer
		Dim recordType, dataLen As Byte
		Dim data As String
		Dim byteAddr As Integer
		Dim fileData() As String
		Dim fs, inputHEXFile As Object
		Dim rowStartAddr As Integer
		Dim rowOffset As Short
		Dim rowLen As Short
		
		Dim rowData(255) As Byte
		Dim j As Short
		Dim contData As Byte
		Dim contBytes() As Byte
		Dim rowBlank As Boolean
		Dim tempLine As String
		
		tempLine = ""
		
		ReDim contBytes(16)
		
		' If the file is valid then proceed to read it
		
		ImportP24HEXFile = ValidateHEXFile(InHEXFile)
		If ImportP24HEXFile < 0 Then
			MsgBox(ImportP24HEXFile)
			Exit Function
		End If
		
		'Create the file system object
		fs = CreateObject("Scripting.FileSystemObject")
		inputHEXFile = fs.OpenTextFile(InHEXFile, 1, False, 0)
		
		' The text is split on CRLF after dropping its last two characters, so a final CRLF gives
		' no empty last line. Lines must be CRLF separated.
		data = inputHEXFile.ReadAll
		
		'Close handle to original file
		fileData = Split(Left(data, Len(data) - 2), vbCrLf)
		inputHEXFile.Close()
		
		' The line count is an upper bound; the array is trimmed to the number of data records
		' below.
		ReDim mHexArray(UBound(fileData))
		
		count = 0
		For i = 0 To UBound(fileData)
			System.Windows.Forms.Application.DoEvents()
			
			dataLen = Val("&H" & (Mid(fileData(i), 2, 2)))
			' The trailing "&" makes Val return a Long, so "FFFF" gives 65535 instead of -1.
			phyAddrLo = Val("&H" & (Mid(fileData(i), 4, 4) & "&")) And LOWER_WORD_MASK
			recordType = Val("&H" & (Mid(fileData(i), 8, 2)))
			
			Select Case recordType
				Case 1 ' end of file record
					Exit For
				Case 0 ' data record
					' The absolute address is the upper word from the last type 04 record times
					' 65536 plus the 16-bit offset. With upper word 1 and offset &H2000 it is
					' &H12000.
					mHexArray(count).address = upperAddr * 65536 + (phyAddrLo And LOWER_WORD_MASK)
					mHexArray(count).data = Mid(fileData(i), 10, dataLen * 2)
					mHexArray(count).datLen = dataLen
					count = count + 1
				Case 4
					' resets for subsequent data rows
					upperAddr = Val("&H" & (Mid(fileData(i), 10, 4) & "&")) And LOWER_WORD_MASK
				Case 2
					' THIS SHOULD NEVER HAPPEN!!
			End Select   'End of physical addr high case
		Next   'End of loop through file
		
		ReDim Preserve mHexArray(count - 1)
		If count = 0 Then Exit Function
		
		'Sort HEX
		
		QuickSortHex(mHexArray, LBound(mHexArray), UBound(mHexArray))
		
		'Slow Mode Blocking.....loop through hex data and programming by blocks of 256 bytes
		For j = 0 To 256 - 1
			' Empty row positions hold FF, except every fourth byte, which holds 00.
			If ((j + 1) Mod 4 = 0) Then
				rowData(j) = &H0S
			Else
				rowData(j) = &HFFS
			End If
		Next j
		
		count = 0
		rowStartAddr = mHexArray(0).address And ROW_START_MASK
		rowBlank = True
		
		For count = 0 To UBound(mHexArray)
			System.Windows.Forms.Application.DoEvents()
			' Bits 16 to 24 of the address. Only values 0 to 253 are gathered into rows; higher
			' ones are skipped.
			upperAddr = (mHexArray(count).address And UPPER_BYTE_MASK2) / 2 ^ 16
			
			Select Case upperAddr
				Case 0 To 253
					' A record more than 255 bytes past the row start ends the current row. That
					' row is formatted only if rowBlank is False.
					If (mHexArray(count).address - rowStartAddr) > 255 Then
						byteAddr = rowStartAddr
						
						'Check to see if previous block had any useful data
						If (rowBlank = False) Then
							For j = 0 To 255
								If (j Mod 16 = 0) Then
									tempLine = Dec2Hex(byteAddr, 6) & " "
								End If
								tempLine = tempLine & Dec2Hex(rowData(j), 2) & " "
								byteAddr = byteAddr + 1
							Next 
							
							rowBlank = True
						End If
					
						'Start a new block
						rowStartAddr = mHexArray(count).address And ROW_START_MASK
						For j = 0 To 255
							If ((j + 1) Mod 4 = 0) Then
								rowData(j) = &H0S
							Else
								rowData(j) = &HFFS
							End If
						Next j
					
						'First, check to see if a continuing data exists from the previous address
						For j = 0 To contData - 1
							' Bytes carried over from the split record fill the start of the new
							' row.
							rowData(j) = contBytes(j)
							'Check to see of any real data exists in contBytes - if so, we must still write this block out
							If ((j + 1) Mod 4 <> 0) Then
								If contBytes(j) <> &HFFS Then rowBlank = False
							End If
						Next j
					
						contData = 0
					End If
					
					'Record any data that runs past the end of this block
					rowLen = mHexArray(count).datLen
					If (mHexArray(count).address + mHexArray(count).datLen - rowStartAddr) > 255 Then
						' A record crossing the end of the 256-byte row is split. For address
						' &H1F8 with 16 bytes, contData = &HF8 + 16 - 256 = 8, so 8 bytes go in
						' this row and the last 8 wait in contBytes for the next row.
						contData = (LOWER_BYTE_MASK And mHexArray(count).address) + mHexArray(count).datLen - 256
						rowLen = mHexArray(count).datLen - contData
						For j = 0 To contData - 1
							contBytes(j) = Val("&H" & Mid(mHexArray(count).data, j * 2 + 1 + rowLen * 2, 2))
						Next j
					End If
					
					'Copy the data of this line into the block
					rowOffset = mHexArray(count).address And LOWER_BYTE_MASK
					For j = 0 To rowLen - 1
						rowData(rowOffset) = Val("&H" & Mid(mHexArray(count).data, j * 2 + 1, 2))
						rowOffset = rowOffset + 1
						' Every fourth byte is left out of this test, so a row counts as holding
						' data only when one of the other bytes is not FF.
						If ((j + 1) Mod 4 <> 0) Then
							If Val("&H" & Mid(mHexArray(count).data, j * 2 + 1, 2)) <> 255 Then rowBlank = False
						End If
					Next j
			
				Case 254 To 255
					'Nothing here
				Case 496
					'Nothing here
				Case Else
			End Select
		Next count
		
		byteAddr = rowStartAddr
		
		'Check to see if previous block had any useful data
		If (rowBlank = False) Then
			For j = 0 To 255
				If (j Mod 16 = 0) Then
					tempLine = Dec2Hex(byteAddr, 6) & " "
				End If
				tempLine = tempLine & Dec2Hex(rowData(j), 2) & " "
				byteAddr = byteAddr + 1
			Next 
		End If
	End Function
	
	' Sort the hex data
	Public Sub QuickSortHex(ByRef mHexArray() As HEXDATA, ByRef inLow As Integer, ByRef inHi As Integer)
		
		Dim pivot As String
		Dim tmpLow, tmpHi As Integer
		Dim hexDataTmp As HEXDATA
		
		tmpLow = inLow
		tmpHi = inHi
		
		' The middle element is the pivot. The array is sorted in place, ascending by address, and
		' records with equal addresses may change order.
		pivot = mHexArray((inLow + inHi) \ 2).address
		
		' Divide into two lists
		Do While tmpLow <= tmpHi
			'Check for end of list
			Do While (mHexArray(tmpLow).address < pivot And tmpLow < inHi)
				tmpLow = tmpLow + 1
			Loop 
			Do While (pivot < mHexArray(tmpHi).address And tmpHi > inLow)
				tmpHi = tmpHi - 1
			Loop 
			
			'Found list - exchange elements - HEXDATA type
			If tmpLow <= tmpHi Then
				hexDataTmp = mHexArray(tmpLow)
				mHexArray(tmpLow) = mHexArray(tmpHi)
				mHexArray(tmpHi) = hexDataTmp
				tmpLow = tmpLow + 1
				tmpHi = tmpHi - 1
			End If
			
		Loop 
		
		' Recursively call sub to sort two smaller lists
		If inLow < tmpHi Then QuickSortHex(mHexArray, inLow, tmpHi)
		If tmpLow < inHi Then QuickSortHex(mHexArray, tmpLow, inHi)
	End Sub

End Module
