''' <summary>
''' A debug log window that restores its saved screen position, lists the numeric value of each log
''' message type, and writes system details and the port list to the log when it loads. Other
''' threads pass messages to MyMarshalToForm, which invokes displayMsg on the form's thread.
''' displayMsg drops each message while the button reads "Start"; otherwise SetDisplayText may
''' expand a command code through findCMD and then appends the line to the list box. Closing the
''' form stores its position through saveLog.
''' </summary>
Public Class frmLog
    Public Shared lockFile As New Object()
    ''' <summary>
    ''' Built up in frmLog_Load. Because it is a field, it keeps its text between calls.
    ''' </summary>
    Dim msg As String
    Dim portList As New ArrayList
    Dim registry As New Registry
    ''' <summary>
    ''' Filled in frmLog_Load. findCMD looks up three-character codes in it, so it must not be used
    ''' before the form loads.
    ''' </summary>
    Dim CMDtable As Hashtable
    Dim frmX As Integer
    Dim frmY As Integer
    Dim frameW As New DetectFramework

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Any failure while reading the saved position is swallowed, and the form keeps the
        ' designer's location.
        Try
            frmX = registry.ReadRegistry("Main", "DebugPosX", 0)
            frmY = registry.ReadRegistry("Main", "DebugPosY", 0)
            Me.Location = New Point(frmX, frmY)
        Catch
        End Try

    End Sub

    Private Sub frmLog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim fieldInfos As System.Reflection.FieldInfo()
        Dim fi As System.Reflection.FieldInfo

        ' Applies the stored coordinates again at load, so the position read in the constructor is
        ' used when the form is shown.
        Me.Location = New Point(frmX, frmY)
        Me.Text = "Debug Log " & STR_ID_0
        CMDtable = CommonFunctions.GetCMDTable()

        fieldInfos = GetType(Log.MessageType).GetFields()

        ' loop through the fields of the ProcessType type, and get the name and value
        For Each fi In fieldInfos
            ' GetFields on an enum also returns its instance value field. The IsLiteral test keeps
            ' only the named constants, so a member Info with value 2 would add the line "2:
            ' Info".
            If fi.IsLiteral Then
                msg &= CType(fi.GetValue(Nothing), Integer) & ": " & fi.Name & vbCrLf
            End If
        Next
        tbMessageType.Text = msg

        ' Defaults to True when no value is stored.
        CommonFunctions.flagAliveMsg = registry.ReadRegistry("Main", "DebugAliveMsg", True)
        chbMsgAlive.Checked = CommonFunctions.flagAliveMsg

        ' start
        lblLogFile.Text = "Logging to: [" & Log.debugLogFileName & "]."
        Dim osVer As String = My.Computer.Info.OSFullName
        ' The bitness of the OS, not of this process.
        If Environment.Is64BitOperatingSystem Then
            osVer &= " x64"
        Else
            osVer &= "x32"
        End If

        Log.logTitle("-----")
        Log.logTitle("System")
        Log.logMsg(Log.MessageType.Info, "LOG: Running on [" & osVer & " v" & _
                                        My.Computer.Info.OSVersion & "].")
        Log.logMsg(Log.MessageType.Info, "LOG: Stopwacth high resolution [" & Stopwatch.IsHighResolution.ToString & "].")
        Log.logMsg(Log.MessageType.Info, "LOG: " & lblLogFile.Text)
        Log.logMsg(Log.MessageType.Info, "LOG: Windows path [" & DetectFramework.WindowsPath & "].")
        Log.logMsg(Log.MessageType.Info, "LOG: .Net Framework [" & DetectFramework.FrameworkVersion & "].")
        Dim strFileName As String
        strFileName = System.IO.Path.GetFileName(Application.ExecutablePath)
        Log.logMsg(Log.MessageType.Info, "LOG: S/W [" & strFileName & "] vers. [" & CURRENT_SW & "].")

        updatePortList(frmConnect.readPortList())
        Log.logMsg(Log.MessageType.Info, "LOG: Logging alive messages [" & CommonFunctions.flagAliveMsg.ToString & "]")
    End Sub

    Private Sub frmLog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        saveLog()
        Log.logTitle("Log window closed")
    End Sub

    Private Delegate Sub MarshalToForm(ByVal text As String, ByVal textType As Integer)

    Private Sub displayMsg(ByVal msg As String, ByVal messageType As Integer)

        'Update form only if Log Window Update started
        If (btnStartStop.Text = "Start") Then
            Exit Sub
        End If

        ' InvokeRequired required compares the thread ID of the calling thread to the thread ID of the creating thread. 
        ' If these threads are different, it returns true. 
        If lbHex.InvokeRequired Then
            ' If the invoke fails, the only sign is two beeps, and the message is lost.
            Try
                Dim outD As New ChangeTextControlDelegate(AddressOf SetDisplayText)
                lbHex.Invoke(outD, New Object() {msg, messageType})
            Catch ex As Exception
                Beep()
                Beep()
            End Try
        Else
            SetDisplayText(msg, messageType)
        End If

    End Sub

    Delegate Sub ChangeTextControlDelegate(ByVal newText As String, ByVal messageType As Integer)

    ''' <summary>
    ''' The text is expected to begin with an 11-character prefix, which Mid(newText, 12) removes
    ''' before display. In verbose mode, findCMD also needs the text to be at least 23 characters
    ''' long.
    ''' </summary>
    Private Sub SetDisplayText(ByVal newText As String, ByVal messageType As Integer)


        ' A Fatal message turns the whole list red for the rest of the session. MsgBox blocks this
        ' thread until the user dismisses it.
        If (messageType = Log.MessageType.Fatal) Then
            lbHex.ForeColor = Color.Red
            MsgBox(newText, MsgBoxStyle.OkOnly, "FATAL ERROR")
        End If

        If (chbMsgVerbose.Checked) Then
            newText = findCMD(newText)
        End If

        ' kivágja a szálszámot, mert nemkell. 1.02.07
        newText = Mid(newText, 12)

        ' Now we can change our control due
        ' to the fact that we are on the
        ' Control's encapsulated thread
        lbHex.Items().Add(newText)
        ' Selecting the last item scrolls the list so the newest line stays visible.
        lbHex.SelectedIndex = lbHex.Items.Count - 1
    End Sub

    Public Sub updatePortList(ByVal portList As ArrayList)
        Dim s As String = ""
        lbPort.Items.Clear()

        For Each port As String In portList
            lbPort.Items.Add(port)
            s &= port & " "
        Next
        Log.logMsg(Log.MessageType.Info, "LOG: Port list [" & s & "].")
    End Sub

    Private Sub btnStartStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartStop.Click
        If (btnStartStop.Text = "Stop") Then
            Log.logMsg(Log.MessageType.Info, "LOG: Log window update stopped.")
            btnStartStop.Text = "Start"
        Else
            btnStartStop.Text = "Stop"
            Log.logMsg(Log.MessageType.Info, "LOG: Log window update restarted.")
        End If
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        lbHex.Items.Clear()
        Log.logMsg(Log.MessageType.Info, "LOG: Log window cleared.")
    End Sub

    ''' <summary>
    ''' Updates the shared flag and stores it, so the choice is kept for the next session.
    ''' </summary>
    Private Sub chbAliveMsg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chbMsgAlive.Click
        CommonFunctions.flagAliveMsg = chbMsgAlive.Checked
        registry.WriteRegistry("Main", "DebugAliveMsg", CommonFunctions.flagAliveMsg)
        Log.logMsg(Log.MessageType.Info, "LOG: Logging alive messages [" & CommonFunctions.flagAliveMsg.ToString & "]")
    End Sub

    Private Function findCMD(ByVal newText As String) As String
        Dim cmd As Integer = 0
        Dim db As Integer = 0
        ' Colon searches start at offset 23 of the message, so text before that offset is never
        ' matched.
        Dim s As String = newText.Substring(23)

        Do
            db = s.IndexOf(":", db)
            If (db <> -1) Then
                cmd += 1
                db += 1
                ' db is one past the colon's zero-based index, and Mid is one-based, so the key
                ' includes the colon. For s = "x:AB", IndexOf gives 1, db becomes 2, and the key
                ' is ":AB".
                Dim parmCMD As String = Mid(s, db, 3)
                If (CMDtable.ContainsKey(parmCMD)) Then
                    Try
                        ' db + 22 equals 23 plus the colon's index, so the prefix ends just before
                        ' the colon. The table text and "]." replace everything after that point.
                        ' When no key matches, the search resumes after the colon, and the
                        ' original text is returned at the end.
                        s = newText.Substring(0, db + 22) + CMDtable(parmCMD) + "]."
                        Return s
                    Catch ex As Exception
                    End Try
                End If
            End If
        Loop While (db <> -1)
        Return newText
    End Function

    Public Sub saveLog()
        ' A minimized window reports off-screen coordinates, so the position is stored only when
        ' the form is not minimized.
        If (Me.WindowState <> FormWindowState.Minimized) Then
            registry.WriteRegistry("Main", "DebugPosX", Me.Location.X)
            registry.WriteRegistry("Main", "DebugPosY", Me.Location.Y)
        End If
    End Sub

    Public Sub MyMarshalToForm(ByVal message As String, ByVal messageType As Integer)
        Dim args() As Object = {message, messageType}

        Try
            Dim m As New MarshalToForm(AddressOf displayMsg)
            ' Invoke blocks the calling thread until displayMsg finishes. Any exception, such as
            ' from a form that has no handle, is swallowed so the caller keeps running.
            Invoke(m, args)
        Catch ex As Exception
        End Try
    End Sub
End Class
