' Stand-in for FileIO, the wrapper of kernel32's CreateFile that SerialHID uses to open HID devices;
' kernel32 does not exist here. It keeps only what SerialHID calls. CreateFile really opens the path
' (a HID line is a pseudo-terminal named in SWM_HID_LINES) through Mono's own file layer, so the
' handle works with FileStream, and it remembers which path each handle was opened on, because Hid
' learns the device behind a handle from the file beside that path.
' Being a module of the program's own namespace, FileIO.CreateFile in SerialHID finds this module
' before the imported Microsoft.VisualBasic.FileIO namespace.
Imports System.IO
Imports Microsoft.Win32.SafeHandles

Public Module FileIO

    Public Const FILE_SHARE_READ As Int32 = 1
    Public Const FILE_SHARE_WRITE As Int32 = 2
    Public Const GENERIC_READ As Int32 = &H80000000
    Public Const GENERIC_WRITE As Int32 = &H40000000
    Public Const OPEN_EXISTING As Int32 = 3

    ' Path each open handle was created from, by handle value.
    Private handlePaths As New Dictionary(Of IntPtr, String)

    ''' <summary>
    ''' Opens an existing file. Access 0 (query only) opens it for reading. A missing or empty path,
    ''' or one that cannot be opened, gives an invalid handle instead of an exception.
    ''' </summary>
    Public Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As SafeFileHandle
        Dim access As FileAccess = FileAccess.Read
        If (dwDesiredAccess And GENERIC_WRITE) <> 0 Then
            access = If((dwDesiredAccess And GENERIC_READ) <> 0, FileAccess.ReadWrite, FileAccess.Write)
        End If
        Dim share As FileShare = FileShare.None
        If (dwShareMode And FILE_SHARE_READ) <> 0 Then share = share Or FileShare.Read
        If (dwShareMode And FILE_SHARE_WRITE) <> 0 Then share = share Or FileShare.Write

        If String.IsNullOrEmpty(lpFileName) Then Return New SafeFileHandle(New IntPtr(-1), True)
        Try
            ' Only OPEN_EXISTING is used. The stream opens the file; its handle is taken over by
            ' a SafeFileHandle that owns it, and the stream itself is never finalized, so the file
            ' is closed exactly when the caller closes the returned handle.
            Dim opener As New FileStream(lpFileName, FileMode.Open, access, share, 1)
            GC.SuppressFinalize(opener)
            Dim handle As New SafeFileHandle(opener.SafeFileHandle.DangerousGetHandle(), True)
            SyncLock handlePaths
                handlePaths(handle.DangerousGetHandle()) = lpFileName
            End SyncLock
            Return handle
        Catch ex As Exception
            Return New SafeFileHandle(New IntPtr(-1), True)
        End Try
    End Function

    ''' <summary>
    ''' The path an open handle was created from, or Nothing.
    ''' </summary>
    Friend Function PathOfHandle(ByVal handle As SafeFileHandle) As String
        If handle Is Nothing OrElse handle.IsInvalid OrElse handle.IsClosed Then Return Nothing
        Dim path As String = Nothing
        SyncLock handlePaths
            handlePaths.TryGetValue(handle.DangerousGetHandle(), path)
        End SyncLock
        Return path
    End Function

End Module
