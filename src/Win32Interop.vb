' The kernel32 functions that LongFilePathIO calls. The library is named "kernel32", as in
' CCommon's Declare lines; CharSet.Unicode passes the paths as UTF-16.
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
Structure WIN32_FIND_DATAW
    ''' <summary>
    ''' Field order and types follow the native WIN32_FIND_DATAW layout, because Sequential layout
    ''' places each field at its native offset; reordering them would misread every field after the
    ''' change.
    ''' </summary>
    Public dwFileAttributes As UInt32
    Public ftCreationTime As ComTypes.FILETIME
    Public ftLastAccessTime As ComTypes.FILETIME
    Public ftLastWriteTime As ComTypes.FILETIME
    ''' <summary>
    ''' The size comes in two 32-bit halves, so the full size is high times 2^32 plus low; for
    ''' example, high 1 and low 5 give 4294967301 bytes.
    ''' </summary>
    Public nFileSizeHigh As UInt32
    Public nFileSizeLow As UInt32
    Public dwReserved0 As UInt32
    Public dwReserved1 As UInt32
    ''' <summary>
    ''' ByValTStr with SizeConst inlines fixed UTF-16 buffers of 260 and 14 characters in the
    ''' structure, instead of pointers to strings.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public cFileName As String
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternateFileName As String
End Structure

''' <summary>
''' Each import sets SetLastError, so the Win32 error code of a failed call is kept for the caller
''' to read.
''' </summary>
Class Win32Interop
    <DllImport("kernel32", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Shared Function FindFirstFileW(ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATAW) As IntPtr
    End Function

    <DllImport("kernel32", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Shared Function FindClose(ByVal hFindFile As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' A handle it returns must be released with CloseHandle, and failure is reported as
    ''' INVALID_HANDLE_VALUE (-1), not zero.
    ''' </summary>
    <DllImport("kernel32", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Shared Function CreateFileW(ByVal lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr,
                                ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' With bFailIfExists False an existing target is overwritten; with True the copy fails
    ''' instead.
    ''' </summary>
    <DllImport("kernel32", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Shared Function CopyFileW(ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal bFailIfExists As Boolean) As Boolean
    End Function

    <DllImport("kernel32", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Shared Function GetLastError() As Int32
    End Function

    <DllImport("kernel32", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Shared Function DeleteFileW(ByVal lpFileName As String) As Boolean
    End Function

    ''' <summary>
    ''' It works on an open handle rather than a path, and writes the 64-bit size through the ByRef
    ''' argument.
    ''' </summary>
    <DllImport("kernel32", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Shared Function GetFileSizeEx(ByVal hFile As IntPtr, ByRef lpFileSize As Int64) As Boolean
    End Function
End Class
