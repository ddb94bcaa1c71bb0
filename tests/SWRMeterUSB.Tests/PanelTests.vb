Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' The meter panels: the channel title on the dial and the live needle's fall.
''' </summary>
Public Class PanelTests

    <Fact>
    Public Sub NewChannelTitleReplacesTheOldOneOnTheDial()
        OnForm(Sub(f)
                   dataRead.channelConfig(0).channelDescription = "Channel A"
                   dataRead.channelConfig(1).channelDescription = "Mast"
                   ' There is one factory per panel kind, and each takes a channel number. This
                   ' lets the same retitle check run on all four kinds.
                   Dim makers() As Func(Of Integer, panelBaseClass) = {
                       Function(ch) New Panel1Meter(2, ch), Function(ch) New Panel2Meter(0, ch),
                       Function(ch) New PanelCrossNeedles(1, ch), Function(ch) New PanelDigital(ch)}
                   For Each make As Func(Of Integer, panelBaseClass) In makers
                       ' moved starts on channel 0 with the "Channel A" title. fresh is built on
                       ' channel 1 with the "Mast" title.
                       Dim moved As panelBaseClass = make(0)
                       Dim fresh As panelBaseClass = make(1)
                       f.Controls.Add(moved)
                       f.Controls.Add(fresh)
                       ' moved is set to 0 first, its current channel, and then to 1.
                       moved.channelNumber = 0
                       moved.channelNumber = 1
                       fresh.channelNumber = 1
                       ' Its dial must match fresh's pixel for pixel, so no trace of the old title
                       ' may remain. The type name tells which panel kind failed.
                       Assert.True(Same(moved.BackgroundImage, fresh.BackgroundImage), moved.GetType().Name)
                   Next
               End Sub)
    End Sub

    <Fact>
    Public Sub LiveNeedleFollowsFallingPowerWithPeakDownZero()
        OnForm(Sub(f)
                   dataRead.channelConfig(0).setDefault()
                   ' With peakDown at 0 there is no hold on the peak, so the needle should drop as
                   ' soon as power falls.
                   dataRead.channelConfig(0).peakDown = 0
                   For Each p As panelBaseClass In {New Panel1Meter(2, 0), New Panel2Meter(0, 0)}
                       Dim panel As panelBaseClass = p
                       ' wFwdBlack is private, so it is read by reflection as the live needle's
                       ' value.
                       Dim black As FieldInfo = panel.GetType().GetField("wFwdBlack", BindingFlags.NonPublic Or BindingFlags.Instance)
                       f.Controls.Add(panel)
                       Dim d As chData
                       d.setDefault()
                       d.wFwd = 80
                       panel.meterData = d
                       ' The needle first rises to 80.
                       Assert.True(Ui.WaitFor(Function() CSng(black.GetValue(panel)) = 80, 5))
                       d.wFwd = 20
                       panel.meterData = d
                       ' After power falls to 20, the needle must settle at 20 and not stay at 80.
                       Assert.True(Ui.WaitFor(Function() CSng(black.GetValue(panel)) = 20, 5), panel.GetType().Name)
                   Next
               End Sub)
    End Sub

    ' Runs the action on the UI thread with a shown form for its panels; then stops their timers
    ' and puts the channel settings back.
    Private Shared Sub OnForm(ByVal action As Action(Of Form))
        Ui.Run(Sub()
                   ' A copy of the channel settings is taken before the action changes
                   ' descriptions or peakDown. It is put back in Finally, so later tests see the
                   ' old values even if an assertion fails.
                   Dim saved() As channelSetup = CType(dataRead.channelConfig.Clone(), channelSetup())
                   Dim f As New Form
                   f.Show()
                   Try
                       action(f)
                   Finally
                       ' The cleanup also runs when the action throws, so panels and the form
                       ' never outlive the test.
                       Ui.ResetForms()
                       f.Dispose()
                       dataRead.channelConfig = saved
                   End Try
               End Sub)
    End Sub

    ''' <summary>
    ''' Same walks every pixel of a, compares its ARGB value with b at the same place, and stops at
    ''' the first difference.
    ''' </summary>
    Private Shared Function Same(ByVal a As Bitmap, ByVal b As Bitmap) As Boolean
        For x As Integer = 0 To a.Width - 1
            For y As Integer = 0 To a.Height - 1
                If a.GetPixel(x, y).ToArgb() <> b.GetPixel(x, y).ToArgb() Then
                    Return False
                End If
            Next
        Next
        ' Reached only when every pixel compared equal.
        Return True
    End Function

End Class
