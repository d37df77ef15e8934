' Declarations for handle-based I/O through kernel32: CreateFile opens a path and returns a
' SafeFileHandle, which ReadFile, WriteFile, SetCommTimeouts and CancelIo then take. CreateEvent
' and WaitForSingleObject provide an event to wait on with a timeout.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Module FileIOApiDeclarations

       ' different functions within kernel32.dll
       <DllImport("kernel32.dll")>
       Public Function CancelIo(ByVal hFile As SafeFileHandle) As Integer
       End Function

       Public Declare Auto Function CreateEvent Lib "kernel32.dll" Alias "CreateEvent" (ByVal SecurityAttributes As IntPtr, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, ByVal lpName As String) As IntPtr
       ''' <summary>
       ''' Declare Auto lets the runtime pick the ANSI or Unicode entry point. Because it returns a
       ''' SafeFileHandle, a failed open shows up through IsInvalid on the handle.
       ''' </summary>
       Public Declare Auto Function CreateFile Lib "kernel32.dll" Alias "CreateFile" (ByVal lpFileName As String, ByVal dwDesiredAccess As UInt32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As Int32) As SafeFileHandle

       ''' <summary>
       ''' SetLastError keeps the Win32 error code for Marshal.GetLastWin32Error after a False
       ''' return. The count actually read comes back through the ByRef argument.
       ''' </summary>
       <DllImport("kernel32.dll", SetLastError:=True)>
       Public Function ReadFile(ByVal hFile As SafeFileHandle, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Int32, ByRef lpNumberOfBytesRead As Int32, ByVal lpOverlapped As IntPtr) As Boolean
       End Function

       ''' <summary>
       ''' COMMTIMEOUTS is passed ByRef, so the native call receives a pointer to the structure.
       ''' </summary>
       <DllImport("kernel32.dll")>
       Public Function SetCommTimeouts(ByVal hFile As SafeFileHandle, ByRef lpCommTimeouts As FileIOApiDeclarations.COMMTIMEOUTS) As Integer
       End Function

       <DllImport("kernel32.dll")>
       Public Function WaitForSingleObject(ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
       End Function

       <DllImport("kernel32.dll", SetLastError:=True)>
       Public Function WriteFile(ByVal hFile As SafeFileHandle, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToWrite As Int32, ByRef lpNumberOfBytesWritten As Int32, ByVal lpOverlapped As IntPtr) As Boolean
       End Function


       ''' <summary>
       ''' The five fields follow the native structure's order, and VB lays structure fields out
       ''' sequentially, so reordering them would break SetCommTimeouts.
       ''' </summary>
       Public Structure COMMTIMEOUTS
           Dim ReadIntervalTimeout As Integer
           Dim ReadTotalTimeoutMultiplier As Integer
           Dim ReadTotalTimeoutConstant As Integer
           Dim WriteTotalTimeoutMultiplier As Integer
           Dim WriteTotalTimeoutConstant As Integer
       End Structure
       'SECURITY_ATTRIBUTES Structure

       Public Structure SECURITY_ATTRIBUTES
           Dim nLength As Integer
           Dim lpSecurityDescriptor As Integer
           Dim bInheritHandle As Integer
       End Structure

       ' I/O constants
       Public Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
       Public Const FILE_SHARE_READ As Integer = &H1
       Public Const FILE_SHARE_WRITE As Integer = &H2
       ''' <summary>
       ''' The UI suffix is needed because &amp;H80000000 as an Integer literal is negative, and
       ''' Option Strict forbids converting it to UInt32.
       ''' </summary>
       Public Const GENERIC_READ As UInt32 = &H80000000UI
       Public Const GENERIC_WRITE As UInt32 = &H40000000
       Public Const INVALID_HANDLE_VALUE As Integer = -1
       Public Const OPEN_EXISTING As Integer = 3
       ''' <summary>
       ''' WaitForSingleObject returns WAIT_OBJECT_0 when the object is signalled and WAIT_TIMEOUT
       ''' when the wait time runs out first.
       ''' </summary>
       Public Const WAIT_TIMEOUT As Integer = &H102
       Public Const WAIT_OBJECT_0 As Integer = 0
   End Module
