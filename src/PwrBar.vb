''' <summary>
''' Draws a segmented horizontal bar, a row of numeric labels and an outlined peak marker into a
''' supplied Graphics.
''' </summary>
Public Class PwrBar

    Private _Minimun As Integer
    Private _Maximun As Integer
    Private _Value As Integer
    Private _ValueMax As Integer
    Private _StepScaleText As Integer
    Private _StepScale As Integer

    Private _Scale As scaleType
    Dim usableRect As Rectangle
    Dim barBrush As SolidBrush
    Dim barColor As Color

    ''' <summary>
    ''' The bar draws inside the rectangle x, y, width, height; the bottom 20 px hold the labels.
    ''' </summary>
    Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        usableRect = New Rectangle(x, y, width, height)
        barBrush = New SolidBrush(Color.Black)
    End Sub

#Region "draw and show"

    Public Sub drawBar(ByVal g As Graphics, _
                         ByVal pwr As Integer, _
                         ByVal pwrMax As Integer)

        _Value = pwr
        _ValueMax = pwrMax

        ' Pixels per scale unit. For example, 300 px wide with a 0–100 scale gives 3.0; a scale
        ' with Maximum equal to Minimum counts as one unit. This becomes 0 only when
        ' usableRect.Width is 0, and then falls back to 1.
        Dim factor As Single = CType(usableRect.Width() / Math.Max(Me._Maximun - Me._Minimun, 1), Single)
        If factor = 0.0 Then
            factor = 1.0
        End If

        '-----------------------------------
        Dim i As Integer
        Dim spacing As Single

        'ecriture du texte
        Dim textFont As Font = New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        ' The labels sit in the bottom strip. The bar and marker heights below stop 20 px above
        ' the bottom so they do not overlap the text.
        Dim pt As New Point(usableRect.X, usableRect.Y + usableRect.Height - 19)
        ' X is the offset from _Minimun, so labels start at the left edge. _StepScaleText must be
        ' positive, because a Step of 0 never ends the loop.
        For i = _Minimun To _Maximun Step _StepScaleText
            g.DrawString(i.ToString, textFont, Brushes.Black, pt.X + factor * (i - _Minimun), pt.Y)
        Next
        textFont.Dispose()

        ' Each segment covers 60% of one step, leaving a gap. For example, step 5 with factor 3
        ' gives a 9 px segment every 15 px.
        spacing = CType(_StepScale * factor * 0.6, Single)
        ' Draws one segment per whole step up to pwr. For example, 23 with step 5 draws segments
        ' at 0, 5, 10, 15 and 20. _StepScale must be positive.
        For i = _Minimun To _Value Step _StepScale
            g.FillRectangle(Me.barBrush, usableRect.X + factor * (i - _Minimun), _
                        usableRect.Y, spacing, _
                        usableRect.Height - 20)
        Next

        ' The peak is an outline of the same width as a segment, placed at pwrMax, which is not
        ' clamped to the scale.
        g.DrawRectangle(System.Drawing.Pens.Red, usableRect.X + factor * (_ValueMax - _Minimun), _
                    usableRect.Y, spacing, _
                    usableRect.Height - 20)
    End Sub

#End Region

    'specifies the lookup scale to be used
    Public Property Scale() As scaleType
        Get
            Return _Scale
        End Get
        Set(ByVal value As scaleType)
            _Scale = value

            ' Scale_AUTO sets nothing, so the range and steps of the previous preset stay in
            ' effect.
            Select Case _Scale
                Case scaleType.Scale_50
                    _Minimun = 0
                    _Maximun = 50
                    _StepScaleText = 10
                    _StepScale = 5
                Case scaleType.Scale_100
                    _Minimun = 0
                    _Maximun = 100
                    _StepScaleText = 25
                    _StepScale = 5
                Case scaleType.Scale_200
                    _Minimun = 0
                    _Maximun = 200
                    _StepScaleText = 50
                    _StepScale = 10
                Case scaleType.Scale_500
                    _Minimun = 0
                    _Maximun = 500
                    _StepScaleText = 100
                    _StepScale = 20
                Case scaleType.Scale_1000
                    _Minimun = 0
                    _Maximun = 1000
                    _StepScaleText = 250
                    _StepScale = 50
                Case scaleType.Scale_2000
                    _Minimun = 0
                    _Maximun = 2000
                    _StepScaleText = 1000
                    _StepScale = 50
                    'amplitude should be calculated and auto-set
                Case scaleType.Scale_AUTO
                Case scaleType.Scale_250
                    _Minimun = 0
                    _Maximun = 250
                    _StepScaleText = 50
                    _StepScale = 10
                Case scaleType.Scale_1500
                    _Minimun = 0
                    _Maximun = 1500
                    _StepScaleText = 500
                    _StepScale = 50
            End Select
        End Set
    End Property

    'returns or sets the minimum Value of the ProgressBar
    Public Property Minimum() As Integer
        Get
            Return _Minimun
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then
                _Minimun = 0
                Exit Property
            End If
            _Minimun = value
        End Set
    End Property

    'returns or sets the maximum Value of the Progr essBar
    Public Property Maximum() As Integer
        Get
            Return _Maximun
        End Get
        Set(ByVal value As Integer)
            ' A maximum below the minimum pulls the minimum down to it. Value is clamped to the
            ' new maximum, but ValueMax is not.
            If value < _Minimun Then
                _Minimun = value
            End If
            _Maximun = value
            If _Value > _Maximun Then
                _Value = _Maximun
            End If
        End Set
    End Property

    'determine the step by which the scale is incremented in the
    'lookup scale
    Public Property StepScale() As Integer
        Get
            Return _StepScale
        End Get
        Set(ByVal value As Integer)
            _StepScale = value
        End Set
    End Property

    'returns or sets the step by which the value is incremented
    'or decremented
    Public Property StepScaleText() As Integer
        Get
            Return _StepScaleText
        End Get
        Set(ByVal value As Integer)
            _StepScaleText = value
        End Set
    End Property

    'returns or sets a value, which is a current position of the
    'progress bar
    Public Property Value() As Integer
        Get
            Return _Value
        End Get
        Set(ByVal value As Integer)
            ' Negative values are stored as 0. drawBar writes _Value directly and bypasses this
            ' clamp.
            If value < 0 Then
                _Value = 0
                Exit Property
            End If
            _Value = value
        End Set
    End Property

    Public Property ValueMax() As Integer
        Get
            Return _ValueMax
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then
                _ValueMax = 0
                Exit Property
            End If
            _ValueMax = value
        End Set
    End Property

    'determines the color of the progress-bar
    Public Property ProgressBarColor() As Color
        Get
            Return barBrush.Color
        End Get
        Set(ByVal value As Color)
            barBrush.Color = value
        End Set
    End Property

    'for 3d borders
    Private Sub Draw3DBorder(ByVal g As Graphics, ByVal usableRect As Rectangle)
        Dim offset As Integer = CType(Pens.White.Width, Integer)

        'for white border
        g.DrawLine(Pens.DarkGray, New Point(usableRect.Left, usableRect.Top), New Point(usableRect.Width - offset, usableRect.Top))
        g.DrawLine(Pens.DarkGray, New Point(usableRect.Left, usableRect.Top), New Point(usableRect.Left, usableRect.Height - offset))
        g.DrawLine(Pens.White, New Point(usableRect.Left, usableRect.Height - offset), New Point(usableRect.Width - offset, usableRect.Height - offset))
        g.DrawLine(Pens.White, New Point(usableRect.Width - offset, usableRect.Top), New Point(usableRect.Width - offset, usableRect.Height - offset))
    End Sub

    ''' <summary>
    ''' Members are numbered by position, so Scale_AUTO is 6 and Scale_250 is 7. Inserting a member
    ''' shifts every later value.
    ''' </summary>
    Public Enum scaleType
        Scale_50
        Scale_100
        Scale_200
        Scale_500
        Scale_1000
        Scale_2000
        Scale_AUTO
        Scale_250
        Scale_1500
    End Enum

End Class
