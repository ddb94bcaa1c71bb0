Imports System.Windows.Forms

''' <summary>
''' The debug log: its file and the Debug Log window.
''' </summary>
Public Class LogTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance, so each test has its own log file path in the temp folder.
    ''' </summary>
    Private ReadOnly file As String = Path.Combine(Path.GetTempPath(), "swm-" & Guid.NewGuid().ToString("N") & ".log")

    ''' <summary>
    ''' This runs after every test: it turns debug logging off and resets the UI forms, so a later
    ''' test does not inherit a log window or logging.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Log.flagDebug = False
        Ui.Run(AddressOf Ui.ResetForms)
    End Sub

    <Fact>
    Public Sub DebugOffWritesNoLog()
        Log.flagDebug = False
        Log.debugLogFileName = file
        Log.logMsg(Log.MessageType.Info, "CON: exit")
        Log.logTitle("Start Connection")
        ' With debug off, neither logMsg nor logTitle may even create the file.
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub DebugLinesGoToTheFileAndTheWindowWhichNamesCommands()
        Log.flagDebug = True
        Log.debugLogFileName = file
        Ui.Run(Sub()
                   Dim window As New frmLog
                   window.Show()
                   ' Verbose is checked before any message is logged, so the Sent line below
                   ' reaches the window's list.
                   window.chbMsgVerbose.Checked = True
                   Log.logMsg(Log.MessageType.Sent, "CON: SendACK [:95" & vbCr & "].")
                   Dim shown As String = window.lbHex.Items(window.lbHex.Items.Count - 1).ToString()
                   ' The window drops the thread number and shows the time, then the message.
                   Assert.Matches("^\d\d:\d\d:\d\d\.\d\d CON: SendACK \[CMD_TakeControl\]\.$", shown)
                   ' Start/Stop pauses only the window's list, and the count must stay the same.
                   ' The file still gets "CON: paused", as the last assertion shows.
                   CType(window.Controls.Find("btnStartStop", True)(0), Button).PerformClick()
                   Dim count As Integer = window.lbHex.Items.Count
                   Log.logMsg(Log.MessageType.Info, "CON: paused")
                   Assert.Equal(count, window.lbHex.Items.Count)
                   CType(window.Controls.Find("btnClear", True)(0), Button).PerformClick()
                   ' Clear empties the list.
                   Assert.Equal(0, window.lbHex.Items.Count)
                   window.Close()
               End Sub)
        Dim lines() As String = IO.File.ReadAllLines(file)
        ' Besides the messages, the file holds a line naming the .NET Framework.
        Assert.Contains(lines, Function(l) l.Contains("LOG: .Net Framework ["))
        ' Mid is 1-based, so the text from position 24 on must be exactly the message, after a
        ' 23-character prefix.
        Assert.Contains(lines, Function(l) Mid(l, 24) = "CON: paused")
    End Sub

End Class
