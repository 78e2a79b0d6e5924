Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' Runs a program in a Windows pseudo console, so that it writes its progress as it would to a
''' console window, and hands on what it writes.
''' </summary>
Public Class ConPty
    Implements IDisposable

    ''' <summary>
    ''' Attribute number passed to UpdateProcThreadAttribute in Start to attach the pseudo console
    ''' to the new process.
    ''' </summary>
    Private Const PROC_THREAD_ATTRIBUTE_PSEUDOCONSOLE As Integer = &H20016
    ''' <summary>
    ''' Creation flag that tells CreateProcess the startup info is the extended form, so it reads
    ''' lpAttributeList and finds the pseudo console there.
    ''' </summary>
    Private Const EXTENDED_STARTUPINFO_PRESENT As Integer = &H80000
    ''' <summary>
    ''' WaitForSingleObject returns 0 when the handle is signaled, and a process handle becomes
    ''' signaled once the process ends.
    ''' </summary>
    Private Const WAIT_OBJECT_0 As Integer = 0

    <StructLayout(LayoutKind.Sequential)>
    Private Structure COORD
        Public X As Short
        Public Y As Short
    End Structure

    ''' <summary>
    ''' Unicode marshalling matches the wide-character CreateProcess that the Unicode DllImport
    ''' below binds to, so the string fields are passed as UTF-16.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure STARTUPINFO
        Public cb As Integer
        Public lpReserved As String
        Public lpDesktop As String
        Public lpTitle As String
        Public dwX As Integer
        Public dwY As Integer
        Public dwXSize As Integer
        Public dwYSize As Integer
        Public dwXCountChars As Integer
        Public dwYCountChars As Integer
        Public dwFillAttribute As Integer
        Public dwFlags As Integer
        Public wShowWindow As Short
        Public cbReserved2 As Short
        Public lpReserved2 As IntPtr
        Public hStdInput As IntPtr
        Public hStdOutput As IntPtr
        Public hStdError As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure STARTUPINFOEX
        Public StartupInfo As STARTUPINFO
        Public lpAttributeList As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure PROCESS_INFORMATION
        Public hProcess As IntPtr
        Public hThread As IntPtr
        Public dwProcessId As Integer
        Public dwThreadId As Integer
    End Structure

    ''' <summary>
    ''' The pipe attributes are zero, so the pipe handles are not inheritable; CreateProcess is also
    ''' called with bInheritHandles False, and the child reaches the pipes only through the pseudo
    ''' console.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CreatePipe(ByRef hReadPipe As SafeFileHandle, ByRef hWritePipe As SafeFileHandle, lpPipeAttributes As IntPtr, nSize As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Returns an HRESULT rather than a Boolean; zero means success, and Start throws on any other
    ''' value.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CreatePseudoConsole(size As COORD, hInput As SafeFileHandle, hOutput As SafeFileHandle, dwFlags As Integer, ByRef phPC As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Sub ClosePseudoConsole(hPC As IntPtr)
    End Sub

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function InitializeProcThreadAttributeList(lpAttributeList As IntPtr, dwAttributeCount As Integer, dwFlags As Integer, ByRef lpSize As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function UpdateProcThreadAttribute(lpAttributeList As IntPtr, dwFlags As Integer, attribute As IntPtr, lpValue As IntPtr, cbSize As IntPtr, lpPreviousValue As IntPtr, lpReturnSize As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Sub DeleteProcThreadAttributeList(lpAttributeList As IntPtr)
    End Sub

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function CreateProcess(lpApplicationName As String, lpCommandLine As StringBuilder, lpProcessAttributes As IntPtr, lpThreadAttributes As IntPtr, bInheritHandles As Boolean, dwCreationFlags As Integer, lpEnvironment As IntPtr, lpCurrentDirectory As String, ByRef lpStartupInfo As STARTUPINFOEX, ByRef lpProcessInformation As PROCESS_INFORMATION) As Boolean
    End Function

    ''' <summary>
    ''' With no buffer, this only reports how many bytes wait in the pipe and consumes none, so Read
    ''' can ask for exactly that many without blocking.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function PeekNamedPipe(hNamedPipe As SafeFileHandle, lpBuffer As IntPtr, nBufferSize As Integer, lpBytesRead As IntPtr, ByRef lpTotalBytesAvail As Integer, lpBytesLeftThisMessage As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function WaitForSingleObject(hHandle As IntPtr, dwMilliseconds As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(hObject As IntPtr) As Boolean
    End Function

    Private pseudoConsole As IntPtr
    Private inputRead, inputWrite, outputRead, outputWrite As SafeFileHandle
    Private outputStream As FileStream
    ''' <summary>
    ''' A Decoder keeps state between calls, so a UTF-8 character split across two Read calls is
    ''' completed on the second call instead of being decoded in halves.
    ''' </summary>
    Private ReadOnly decoder As Decoder = New UTF8Encoding(False).GetDecoder()
    Private attributeList As IntPtr
    Private processInfo As PROCESS_INFORMATION

    ''' <summary>
    ''' Starts the program with its arguments in a new pseudo console of 120 by 30 characters.
    ''' </summary>
    Public Sub Start(program As String, arguments As String)
        ' The pseudo console reads the child's input from inputRead and writes its output to
        ' outputWrite. OrElse means the output pipe is created only after the input pipe succeeds.
        If Not CreatePipe(inputRead, inputWrite, IntPtr.Zero, 0) OrElse Not CreatePipe(outputRead, outputWrite, IntPtr.Zero, 0) Then Throw New Win32Exception()
        ' The console is 120 columns by 30 rows. pseudoConsole receives the handle that the
        ' attribute list and Dispose use.
        Dim hr = CreatePseudoConsole(New COORD With {.X = 120, .Y = 30}, inputRead, outputWrite, 0, pseudoConsole)
        If hr <> 0 Then Throw New Win32Exception(hr)
        outputStream = New FileStream(outputRead, FileAccess.Read)

        ' The first call passes no list and fails by design. It only fills size with the bytes the
        ' one-attribute list needs, so its result is ignored.
        Dim size = IntPtr.Zero
        InitializeProcThreadAttributeList(IntPtr.Zero, 1, 0, size)
        attributeList = Marshal.AllocHGlobal(size)
        ' The attribute value is the pseudo console handle itself, so its size is IntPtr.Size. The
        ' list must outlive CreateProcess and is freed only in Dispose.
        If Not InitializeProcThreadAttributeList(attributeList, 1, 0, size) OrElse
           Not UpdateProcThreadAttribute(attributeList, 0, New IntPtr(PROC_THREAD_ATTRIBUTE_PSEUDOCONSOLE), pseudoConsole, New IntPtr(IntPtr.Size), IntPtr.Zero, IntPtr.Zero) Then
            Throw New Win32Exception()
        End If

        Dim startupInfo As New STARTUPINFOEX With {.lpAttributeList = attributeList}
        ' cb must be the size of the whole extended structure, not of the inner STARTUPINFO;
        ' otherwise the attribute list is not read.
        startupInfo.StartupInfo.cb = Marshal.SizeOf(GetType(STARTUPINFOEX))
        ' No application name is given, so the first token of the joined command line names the
        ' program, and a program path with spaces must already be quoted in program. A
        ' StringBuilder is passed because this call may write into the command-line buffer.
        If Not CreateProcess(Nothing, New StringBuilder($"{program} {arguments}"), IntPtr.Zero, IntPtr.Zero, False, EXTENDED_STARTUPINFO_PRESENT, IntPtr.Zero, Nothing, startupInfo, processInfo) Then
            Throw New Win32Exception()
        End If
    End Sub

    ''' <summary>
    ''' True once the program has ended.
    ''' </summary>
    Public ReadOnly Property HasExited As Boolean
        Get
            ' A zero timeout polls without blocking.
            Return WaitForSingleObject(processInfo.hProcess, 0) = WAIT_OBJECT_0
        End Get
    End Property

    ''' <summary>
    ''' What the program wrote since the last call, without waiting; "" when nothing waits.
    ''' </summary>
    Public Function Read() As String
        Dim available As Integer
        ' Before Start, outputStream is Nothing. If the peek fails or nothing is waiting, "" is
        ' returned rather than letting the stream read block.
        If outputStream Is Nothing OrElse Not PeekNamedPipe(outputRead, IntPtr.Zero, 0, IntPtr.Zero, available, IntPtr.Zero) OrElse available = 0 Then Return ""
        Dim buffer(available - 1) As Byte
        Dim count = outputStream.Read(buffer, 0, available)
        ' Only count bytes are decoded, because the read may return fewer than available. The
        ' decoder sizes the array, so an incomplete trailing sequence adds no chars yet; a 3-byte
        ' character arriving as 2 bytes then 1 yields nothing for it, then the whole character.
        Dim chars(decoder.GetCharCount(buffer, 0, count) - 1) As Char
        decoder.GetChars(buffer, 0, count, chars, 0)
        Return New String(chars)
    End Function

    ''' <summary>
    ''' Each handle is zeroed after it is released, so calling Dispose twice does not release it
    ''' again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If pseudoConsole <> IntPtr.Zero Then ClosePseudoConsole(pseudoConsole)
        pseudoConsole = IntPtr.Zero
        If attributeList <> IntPtr.Zero Then
            DeleteProcThreadAttributeList(attributeList)
            Marshal.FreeHGlobal(attributeList)
            attributeList = IntPtr.Zero
        End If
        If processInfo.hProcess <> IntPtr.Zero Then CloseHandle(processInfo.hProcess)
        If processInfo.hThread <> IntPtr.Zero Then CloseHandle(processInfo.hThread)
        ' Resetting the structure zeroes both process handles, so HasExited and a later Dispose
        ' see no handle.
        processInfo = Nothing
        outputStream?.Dispose()
        ' Null-conditional disposal covers pipes never created when Start failed early.
        For Each handle In {inputRead, inputWrite, outputRead, outputWrite}
            handle?.Dispose()
        Next
    End Sub
End Class
