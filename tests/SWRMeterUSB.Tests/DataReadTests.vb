''' <summary>
''' The unit's replies and data frames, as dataRead turns them into readings and configuration.
''' </summary>
Public Class DataReadTests

    ' A data frame in the unit's layout: ':', &HF, word count, words little-endian, CR.
    Friend Shared Function Frame(ByVal ParamArray words() As Integer) As Byte()
        ' The upper bound 2n + 4 makes 2n + 5 bytes: four header bytes, two per word and the CR.
        ' Frame() gives 5 bytes.
        Dim f(words.Length * 2 + 4) As Byte
        f(0) = Asc(":")
        f(1) = &HF
        ' The word count is little-endian as well.
        f(2) = words.Length Mod 256
        f(3) = words.Length \ 256
        For i As Integer = 0 To words.Length - 1
            ' Low byte first: 1000 gives 232 then 3. A word outside 0 to 65535 overflows the Byte
            ' assignment and throws.
            f(4 + i * 2) = words(i) Mod 256
            f(5 + i * 2) = words(i) \ 256
        Next
        f(f.Length - 1) = 13
        Return f
    End Function

    <Fact>
    Public Sub ReadMeterTakesEachChannelFromItsWords()
        ' A: 100 W forward, 11 W reflected on the 1 kW scale; B: 30.5 W on the 50 W scale, alarm on B.
        Dim f() As Byte = Frame(1000, 110, 1000, 110, 0, 4, 305, 0, 305, 0, 1, 0, 2)
        Dim a As chData = dataRead.readMeter(f, 0)
        Dim b As chData = dataRead.readMeter(f, 1)
        Assert.Equal(100.0F, a.wFwdMax)
        Assert.Equal(11.0F, a.wRev)
        Assert.Equal(10.0F, a.fattScalaWatt)
        Assert.Equal(PwrBar.scaleType.Scale_1000, a.scala)
        Assert.Equal("2.0", Format(a.swrValue, "0.0"))
        Assert.Equal(0, a.swrAlarm)
        Assert.Equal(30.5F, b.wFwd)
        Assert.Equal(0.5F, b.fattScalaWatt)
        Assert.Equal(1, b.fsScala)
        Assert.Equal(1, b.swrAlarm)
        Assert.True(dataRead.readSwrAlarm(f))
    End Sub

    <Fact>
    Public Sub SwrIsHighWhenAllIsReflectedAndNoneWithoutPower()
        Dim f() As Byte = Frame(500, 500, 500, 500, 0, 1, 0, 0, 0, 0, 0, 1, 0)
        Assert.True(dataRead.readMeter(f, 0).swrValue >= 5)
        ' Channel B has no power and must give an SWR of 0, not a division by zero.
        Assert.Equal(0.0F, dataRead.readMeter(f, 1).swrValue)
        Assert.False(dataRead.readSwrAlarm(f))
    End Sub

    <Fact>
    Public Sub SweepOffFrameGivesNoPowerAndNoAlarm()
        ' No words: just header, zero count and CR.
        Dim f() As Byte = Frame()
        Assert.Equal(5, f.Length)
        Assert.Equal(0.0F, dataRead.readMeter(f, 0).wFwd)
        Assert.False(dataRead.readSwrAlarm(f))
    End Sub

    <Fact>
    Public Sub UnknownScaleCodeIsAnError()
        ' Scale code 6 in channel A's slot throws, while 4 and 1 in the tests above are accepted.
        Assert.Throws(Of ArgumentException)(Function() dataRead.readMeter(Frame(1, 1, 1, 1, 0, 6, 0, 0, 0, 0, 0, 1, 0), 0))
    End Sub

    <Fact>
    Public Sub BridgeConfigAndScaleMultiplierFillTheConfiguration()
        ' Twelve five-digit decimal fields follow ":16". Going by the checks below, 00100 and
        ' 05000 come out as 10 and 500 for channel A, and 15000 as 1500 for B.
        dataRead.readBridgeConfig(":16" & "00016" & "00256" & "00030" & "00200" & "00250" & "00400" & _
                                  "00100" & "05000" & "00000" & "15000" & "00512" & "00000")
        ' Both calls fill the shared meterConfig and channelConfig, and the scale descriptions are
        ' checked only after both have run. The tests share this state, so the harness runs them
        ' one at a time.
        dataRead.readScaleMultiplier(":1778" & "04")
        Assert.Equal(16, dataRead.meterConfig.wDelay1)
        Assert.Equal(256, dataRead.meterConfig.wDelay2)
        Assert.Equal(30, dataRead.meterConfig.nFwdMin)
        Assert.Equal(200, dataRead.meterConfig.scalaDelay)
        Assert.Equal(250, dataRead.channelConfig(0).maxSWR)
        Assert.Equal(400, dataRead.channelConfig(1).maxSWR)
        Assert.Equal(10, dataRead.channelConfig(0).wScalaMin)
        Assert.Equal(500, dataRead.channelConfig(0).wScalaMax)
        Assert.Equal(1500, dataRead.channelConfig(1).wScalaMax)
        Assert.Equal(512, dataRead.channelConfig(0).scalaExp)
        Assert.Equal(0, dataRead.channelConfig(1).scalaExp)
        Assert.Equal("250W", dataRead.channelConfig(0).scala1Desc)
        Assert.Equal("1.5KW", dataRead.channelConfig(0).scala2Desc)
        Assert.Equal("50W", dataRead.channelConfig(1).scala1Desc)
        Assert.Equal("1KW", dataRead.channelConfig(1).scala2Desc)
    End Sub

End Class
