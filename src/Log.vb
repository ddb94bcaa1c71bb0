Imports System.IO
Imports System.Threading

''' <summary>
''' Debug log. While flagDebug is set every line goes to debugLogFileName and, when the Debug Log
''' window is open, to that window too.
''' </summary>
Public Module Log

    ''' <summary>
    ''' The numbers the callers pass; frmLog lists the names as its legend and turns red on Fatal.
    ''' </summary>
    Public Enum MessageType
        Info = 0
        Received = 1
        Sent = 2
        Warning = 3
        [Error] = 4
        Fatal = 5
    End Enum

    Public flagDebug As Boolean = False
    Public debugLogFileName As String = DEBUG_LOG_FILENAME
    ' Serialises writes to the debug log and to the data log; the lock the Debug Log window holds.
    Public ReadOnly lockFile As Object = frmLog.lockFile

    Public Sub logMsg(ByVal msgType As Integer, ByVal text As String)
        If Not flagDebug Then
            Exit Sub
        End If
        ' frmLog cuts the first 11 characters (thread number) and findCMD reads the message from
        ' character 23 on, so the thread number takes 11 and the time 12 characters.
        Dim line As String = Thread.CurrentThread.ManagedThreadId.ToString("0000000000") & " " & _
                             DateTime.Now.ToString("HH:mm:ss.ff") & " " & text
        SyncLock lockFile
            Try
                File.AppendAllText(debugLogFileName, line & vbCrLf)
            Catch
            End Try
        End SyncLock
        ' Outside the lock: the window marshals to the UI thread, which may itself be waiting for
        ' the lock.
        Try
            For Each f As Form In Application.OpenForms
                If TypeOf f Is frmLog Then
                    CType(f, frmLog).MyMarshalToForm(line, msgType)
                End If
            Next
        Catch
        End Try
    End Sub

    Public Sub logTitle(ByVal text As String)
        logMsg(MessageType.Info, "===== " & text & " =====")
    End Sub

End Module
