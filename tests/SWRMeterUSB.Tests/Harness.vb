Imports System.Diagnostics
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs test code on one thread with a message loop, as the program's forms need; Mono's Windows
''' Forms keeps all windows on one thread.
''' </summary>
Friend Module Ui

    Private host As Form

    Public Sub Run(ByVal action As Action)
        If host Is Nothing Then
            Dim ready As New ManualResetEvent(False)
            Dim t As New Thread(Sub()
                                    host = New Form
                                    Dim h As IntPtr = host.Handle
                                    ready.Set()
                                    Application.Run()
                                End Sub)
            t.IsBackground = True
            t.Name = "UI host"
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            ready.WaitOne()
        End If
        Dim err As Exception = Nothing
        ' A hung UI thread fails the test instead of holding the whole run.
        Dim done As IAsyncResult = host.BeginInvoke(New MethodInvoker(Sub()
                                                                         Try
                                                                             action()
                                                                         Catch ex As Exception
                                                                             err = ex
                                                                         End Try
                                                                     End Sub))
        If Not done.AsyncWaitHandle.WaitOne(TimeSpan.FromMinutes(2)) Then
            Throw New TimeoutException("The UI thread did not finish within 2 minutes.")
        End If
        If err IsNot Nothing Then
            ExceptionDispatchInfo.Capture(err).Throw()
        End If
    End Sub

    ''' <summary>
    ''' Pumps messages until the condition holds; False when the time runs out.
    ''' </summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Double) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If sw.Elapsed.TotalSeconds > seconds Then
                Return False
            End If
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Clicks a dialog's button once the dialog shows, from a timer on the same thread.
    ''' </summary>
    Public Sub ClickWhen(ByVal condition As Func(Of Boolean), ByVal button As Button)
        Dim t As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               If condition() Then
                                   t.Stop()
                                   button.PerformClick()
                               End If
                           End Sub
        t.Start()
    End Sub

    ''' <summary>
    ''' Drops the program's default form instances, so the next test starts them anew.
    ''' </summary>
    Public Sub ResetForms()
        ' The meter panels' timers outlive their windows, so they are stopped first.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            StopTimers(f)
        Next
        With Global.SWR_Meter_USB.My.MyProject.Forms
            .frmMain = Nothing
            .frmConnect = Nothing
            .frmChA = Nothing
            .frmChB = Nothing
            .frmOnAir = Nothing
            .frmCommand = Nothing
            .frmLog = Nothing
        End With
    End Sub

    Private Sub StopTimers(ByVal c As Control)
        For Each fi As Reflection.FieldInfo In c.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
            Dim t As System.Windows.Forms.Timer = TryCast(fi.GetValue(c), System.Windows.Forms.Timer)
            If t IsNot Nothing Then
                t.Stop()
            End If
        Next
        For Each child As Control In c.Controls
            StopTimers(child)
        Next
    End Sub

End Module

''' <summary>
''' Receives the connection's events on the thread of its handle, as the main window does.
''' </summary>
Friend Class EventSink
    Inherits Control

    Public ReadOnly Frames As New List(Of Byte())
    Public Lost As String = Nothing

    Public Sub New(ByVal con As frmConnect)
        CreateHandle()
        AddHandler con.dataPower, AddressOf onData
        AddHandler con.connectionLost, AddressOf onLost
    End Sub

    Private Sub onData(ByVal sender As Object, ByVal bufferRX() As Byte)
        Frames.Add(bufferRX)
    End Sub

    Private Sub onLost(ByVal sender As Object, ByVal status As Object)
        Lost = status.ToString()
    End Sub

End Class

''' <summary>
''' The stand-in unit (stubs/SwmUnit) on a pseudo-terminal made by socat, for one test.
''' </summary>
Friend Class StandInUnit
    Implements IDisposable

    Public ReadOnly Folder As String
    Public ReadOnly Line As String
    Private ReadOnly logFile As String
    Private socat As Process

    Public Sub New(ByVal lineName As String)
        Folder = Path.Combine(Path.GetTempPath(), "swm-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Line = Path.Combine(Folder, lineName)
        logFile = Path.Combine(Folder, "unit.log")
    End Sub

    Public Function Start(ByVal ParamArray args() As String) As StandInUnit
        Dim exe As String = Path.Combine(RepoRoot(), "stubs", "SwmUnit", "bin", "Debug", "net48", "SwmUnit.exe")
        Dim unitArgs As String = String.Join(" ", {"--log", logFile}.Concat(args))
        socat = Process.Start(New ProcessStartInfo("socat", "PTY,link=" & Line & ",raw,echo=0 EXEC:'mono " & exe & " " & unitArgs & "'") With {.UseShellExecute = False})
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until File.Exists(Line) AndAlso (Not args.Contains("--hid") OrElse File.Exists(Line & ".hid")) OrElse sw.Elapsed.TotalSeconds > 20
            Thread.Sleep(50)
        Loop
        Return Me
    End Function

    ''' <summary>
    ''' The commands the unit has received, one a line without the CR.
    ''' </summary>
    Public Function Received() As String()
        If Not File.Exists(logFile) Then
            Return New String() {}
        End If
        Using r As New StreamReader(New FileStream(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return r.ReadToEnd().Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    Public Sub [Stop]()
        If socat IsNot Nothing AndAlso Not socat.HasExited Then
            socat.Kill()
            socat.WaitForExit()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Public Shared Function RepoRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(d, "stubs", "SwmUnit"))
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return d
    End Function

End Class
