Imports System.Drawing

''' <summary>
''' The needles of the dials and the bar of the digital panel.
''' </summary>
Public Class DrawingTests

    <Fact>
    Public Sub NeedleSweepsTheDialAndRestsAtItsEnds()
        ' The one-needle dial: pivot 149, 178, tip on radius 165.
        Dim n As New Needle(3, 0, 100, 6.25, 23.75, 165, 149, 178, 28)
        Dim middle As Needle.dataNeedle = n.drawNeedle(50)
        Assert.Equal(149.0F, middle.x2, 3)
        Assert.Equal(13.0F, middle.y2, 3)
        Assert.Equal(150.0F, middle.y1, 3)
        Dim low As Needle.dataNeedle = n.drawNeedle(0)
        Dim high As Needle.dataNeedle = n.drawNeedle(100)
        Assert.True(low.x2 < 149 AndAlso high.x2 > 149)
        Assert.Equal(low.y2, high.y2, 3)
        Assert.Equal(high, n.drawNeedle(250))
        Assert.Equal(low, n.drawNeedle(-5))
    End Sub

    <Fact>
    Public Sub BarFillsUpToTheValueOnItsScale()
        Using bmp As New Bitmap(200, 60)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                Dim bar As New PwrBar(13, 13, 154, 34)
                bar.Scale = PwrBar.scaleType.Scale_100
                bar.drawBar(g, 50, 80)
            End Using
            ' 1.54 px a watt: the segment at 45 W starts at x 82, none past 55 W below the peak.
            Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(83, 20).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(110, 20).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(136, 13).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub BarWithMaximumAtItsMinimumDrawsTheSegmentAtIt()
        Using bmp As New Bitmap(200, 60)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                Dim bar As New PwrBar(13, 13, 154, 34)
                bar.Scale = PwrBar.scaleType.Scale_100
                bar.Maximum = 0
                bar.drawBar(g, 0, 0)
            End Using
            Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(14, 20).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub BarGraphFillsInItsColourFromItsMinimum()
        Using graph As New BarGraph(), bmp As New Bitmap(142, 40)
            graph.Scale = BarGraph.scaleType.Scale_100
            graph.ProgressBarColor = Color.Blue
            graph.Maximum = 200
            graph.Minimum = 100
            graph.Value = 150
            graph.ValueMax = 150
            graph.DrawToBitmap(bmp, New Rectangle(0, 0, 142, 40))
            ' 1.14 px a watt from 100 W at the left edge: 3 px blocks, none past 150 W (x 60).
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(1, 5).ToArgb())
            Assert.NotEqual(Color.Blue.ToArgb(), bmp.GetPixel(115, 5).ToArgb())
            ' Maximum equal to Minimum: one block at the left edge.
            graph.Maximum = 100
            graph.DrawToBitmap(bmp, New Rectangle(0, 0, 142, 40))
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(1, 5).ToArgb())
        End Using
    End Sub

End Class
