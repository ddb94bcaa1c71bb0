''' <summary>
''' Readings and configuration of the SWM unit, and the parsers of its replies. The layout of the
''' replies and of the data frames is written down at the top of stubs/SwmUnit/SwmUnit.vb.
''' </summary>
Namespace data

    ''' <summary>
    ''' One channel's readings as the panels show them. Powers are in W.
    ''' </summary>
    Public Structure chData
        Public wFwd As Single
        Public wRev As Single
        Public wFwdMax As Single
        Public wRevMax As Single
        Public swrValue As Single
        Public swrAlarm As Integer
        ' Watts per needle unit: the needles run 0 to 100, so x10 is a 1 kW scale.
        Public fattScalaWatt As Single
        ' Range of the channel: 0 automatic, 1 first scale, 2 second scale.
        Public fsScala As Integer
        Public scala As PwrBar.scaleType

        Public Sub setDefault()
            wFwd = 0
            wRev = 0
            wFwdMax = 0
            wRevMax = 0
            swrValue = 0
            swrAlarm = 0
            fattScalaWatt = 1
            fsScala = 0
            scala = PwrBar.scaleType.Scale_100
        End Sub
    End Structure

    ''' <summary>
    ''' Unit-wide parameters, as ":16" reports them and ":20" to ":29" set them.
    ''' </summary>
    Public Structure meterSetup
        Public wDelay1 As Integer
        Public wDelay2 As Integer
        Public nFwdMin As Integer
        Public scalaDelay As Integer

        Public Sub setDefault()
            wDelay1 = 32
            wDelay2 = 512
            nFwdMin = 25
            scalaDelay = 100
        End Sub
    End Structure

    ''' <summary>
    ''' Per channel parameters: the unit's (":16", ":17") and the local ones (settings).
    ''' </summary>
    Public Structure channelSetup
        Public channelDescription As String
        Public scala1Desc As String
        Public scala2Desc As String
        ' SWR times 100, so 300 is 1:3.
        Public maxSWR As Integer
        Public wScalaMin As Integer
        Public wScalaMax As Integer
        ' 512 expands the bar, 0 does not.
        Public scalaExp As Integer
        Public peakDelay As Single
        Public peakDown As Single

        Public Sub setDefault()
            channelDescription = ""
            scala1Desc = "100W"
            scala2Desc = "1KW"
            maxSWR = 300
            wScalaMin = 0
            wScalaMax = 1000
            scalaExp = 0
            peakDelay = 1
            peakDown = 0.5
        End Sub
    End Structure

    Public Module dataRead

        Public channelData As chData
        Public meterConfig As meterSetup
        Public channelConfig(1) As channelSetup

        ' Words of a data frame: six per channel, then the alarm bits.
        Private Const WORDS_CHANNEL As Integer = 6
        Private Const WORD_ALARM As Integer = 12

        ''' <summary>
        ''' The settings each channel keeps on this computer.
        ''' </summary>
        Public Sub readLocalConfig()
            Dim registry As New Registry
            Dim section() As String = {"ChA", "ChB"}
            Dim name() As String = {"Channel A", "Channel B"}
            For i As Integer = 0 To 1
                channelConfig(i).channelDescription = registry.ReadRegistry(section(i), "Name", name(i))
                channelConfig(i).peakDelay = CSng(registry.ReadRegistry(section(i), "PeakDelay", 1))
                ' Setup offers 1 to 15 tenths of a scale unit for each step of the fall.
                channelConfig(i).peakDown = CSng(registry.ReadRegistry(section(i), "PeakDown", 5)) / 10
            Next
        End Sub

        ''' <summary>
        ''' ":16" and twelve 5-digit fields: delay1, delay2, nFwdMin, scale delay, max SWR A and B,
        ''' scale min and max of A, of B (both times 10), expand bar A and B.
        ''' </summary>
        Public Sub readBridgeConfig(ByVal record As String)
            Dim f(11) As Integer
            For i As Integer = 0 To 11
                f(i) = CInt(Mid(record, 4 + i * 5, 5))
            Next
            meterConfig.wDelay1 = f(0)
            meterConfig.wDelay2 = f(1)
            meterConfig.nFwdMin = f(2)
            meterConfig.scalaDelay = f(3)
            For ch As Integer = 0 To 1
                channelConfig(ch).maxSWR = f(4 + ch)
                channelConfig(ch).wScalaMin = f(6 + ch * 2) \ 10
                channelConfig(ch).wScalaMax = f(7 + ch * 2) \ 10
                channelConfig(ch).scalaExp = f(10 + ch)
            Next
        End Sub

        ''' <summary>
        ''' ":17" and four scale codes (pwrScaleArray's second column): A first and second scale,
        ''' then B.
        ''' </summary>
        Public Sub readScaleMultiplier(ByVal record As String)
            For ch As Integer = 0 To 1
                channelConfig(ch).scala1Desc = pwrScaleArray(scaleRow(CInt(Mid(record, 4 + ch * 2, 1))), 0)
                channelConfig(ch).scala2Desc = pwrScaleArray(scaleRow(CInt(Mid(record, 5 + ch * 2, 1))), 0)
            Next
        End Sub

        ''' <summary>
        ''' One channel (0 is A) of a data frame. A frame without data, such as the sweep-off frame,
        ''' gives no power.
        ''' </summary>
        Public Function readMeter(ByVal frame() As Byte, ByVal channel As Integer) As chData
            Dim value As New chData
            value.setDefault()
            If frameWords(frame) <= WORD_ALARM Then
                Return value
            End If
            Dim w As Integer = channel * WORDS_CHANNEL
            value.wFwd = frameWord(frame, w) / 10
            value.wRev = frameWord(frame, w + 1) / 10
            value.wFwdMax = frameWord(frame, w + 2) / 10
            value.wRevMax = frameWord(frame, w + 3) / 10
            value.fsScala = frameWord(frame, w + 4)
            Dim row As Integer = scaleRow(frameWord(frame, w + 5))
            value.fattScalaWatt = pwrScaleArray(row, 2)
            value.scala = CType(pwrScaleArray(row, 1), PwrBar.scaleType)
            value.swrAlarm = (frameWord(frame, WORD_ALARM) >> channel) And 1
            value.swrValue = swr(value.wFwdMax, value.wRevMax)
            Return value
        End Function

        Public Function readSwrAlarm(ByVal frame() As Byte) As Boolean
            If frameWords(frame) <= WORD_ALARM Then
                Return False
            End If
            Return frameWord(frame, WORD_ALARM) <> 0
        End Function

        ''' <summary>
        ''' (1 + sqrt(Pr/Pf)) / (1 - sqrt(Pr/Pf)); 0 without forward power, 99 when all is
        ''' reflected.
        ''' </summary>
        Private Function swr(ByVal fwd As Single, ByVal rev As Single) As Single
            If fwd <= 0 Then
                Return 0
            End If
            Dim r As Double = Math.Sqrt(rev / fwd)
            If r >= 1 Then
                Return 99
            End If
            Return CSng((1 + r) / (1 - r))
        End Function

        ' Count of 16-bit words in bytes 2 (low) and 3 (high).
        Private Function frameWords(ByVal frame() As Byte) As Integer
            Return frame(2) + frame(3) * 256
        End Function

        ' Word n of the payload, little-endian, from byte 4 on.
        Private Function frameWord(ByVal frame() As Byte, ByVal n As Integer) As Integer
            Return frame(4 + n * 2) + frame(5 + n * 2) * 256
        End Function

        ' The row of pwrScaleArray whose second column holds the code.
        Private Function scaleRow(ByVal code As Integer) As Integer
            For i As Integer = 0 To pwrScaleArray.GetUpperBound(0)
                If pwrScaleArray(i, 1) = code Then
                    Return i
                End If
            Next
            Throw New ArgumentException("Unknown scale code [" & code.ToString & "].")
        End Function

    End Module

End Namespace
