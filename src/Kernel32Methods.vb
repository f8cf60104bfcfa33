Imports System.Runtime.InteropServices

''' <summary>
''' The Windows calls the program makes itself (kernel32). Path arguments are UTF-16 (the W entry
''' points). Off Windows the library is the stand-in built from stubs/native/kernel32.c.
''' </summary>
Friend NotInheritable Class Kernel32Methods

    ''' <summary>
    ''' What a failed CreateFile or FindFirstFile returns.
    ''' </summary>
    Friend Shared ReadOnly InvalidHandleValue As New IntPtr(-1)

    <Flags()>
    Friend Enum ErrorMode As UInteger
        FailCriticalErrors = &H1UI
    End Enum

    ''' <summary>
    ''' The kind of medium an image or device is read from.
    ''' </summary>
    Friend Enum MediaKind
        Unknown = 0
        Fixed = 1
        Usb = 2
        NTFS = 3
    End Enum

    ''' <summary>
    ''' WIN32_FIND_DATAW. The size is stored high part first, so FileLength puts the two halves together.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Friend Structure FindData
        Friend dwFileAttributes As UInteger
        Friend ftCreationTime As ComTypes.FILETIME
        Friend ftLastAccessTime As ComTypes.FILETIME
        Friend ftLastWriteTime As ComTypes.FILETIME
        Friend nFileSizeHigh As UInteger
        Friend nFileSizeLow As UInteger
        Friend dwReserved0 As UInteger
        Friend dwReserved1 As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Friend cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)>
        Friend cAlternateFileName As String

        Friend ReadOnly Property FileLength As Long
            Get
                Return (CLng(nFileSizeHigh) << 32) Or CLng(nFileSizeLow)
            End Get
        End Property
    End Structure

    <DllImport("kernel32", EntryPoint:="SetErrorMode")>
    Friend Shared Function SetErrorMode(ByVal mode As ErrorMode) As ErrorMode
    End Function

    <DllImport("kernel32", EntryPoint:="SetProcessDEPPolicy")>
    Friend Shared Function SetProcessDEPPolicy(ByVal flags As UInteger) As Boolean
    End Function

    <DllImport("kernel32", EntryPoint:="CreateDirectoryW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Shared Function CreateDirectory(ByVal path As String, ByVal securityAttributes As IntPtr) As Integer
    End Function

    <DllImport("kernel32", EntryPoint:="GetFileAttributesW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Shared Function GetFileAttributes(ByVal path As String) As UInteger
    End Function

    <DllImport("kernel32", EntryPoint:="FindFirstFileW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Shared Function FindFirstFile(ByVal fileName As String, ByRef data As FindData) As IntPtr
    End Function

    <DllImport("kernel32", EntryPoint:="FindNextFileW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Shared Function FindNextFile(ByVal findHandle As IntPtr, ByRef data As FindData) As Boolean
    End Function

    <DllImport("kernel32", EntryPoint:="FindClose", SetLastError:=True)>
    Friend Shared Function FindClose(ByVal findHandle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32", EntryPoint:="CreateFileW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Shared Function CreateFile(ByVal fileName As String, ByVal desiredAccess As UInteger, ByVal shareMode As UInteger, ByVal securityAttributes As IntPtr, ByVal creationDisposition As UInteger, ByVal flagsAndAttributes As UInteger, ByVal templateFile As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32", EntryPoint:="CloseHandle", SetLastError:=True)>
    Friend Shared Function CloseHandle(ByVal handle As IntPtr) As Boolean
    End Function

End Class
