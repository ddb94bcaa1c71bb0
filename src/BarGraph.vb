''' <summary>
''' Draws a horizontal bar meter with a row of evenly spaced filled bars from Minimum up to Value, a
''' red outline at ValueMax, and numeric labels along a bottom strip. Every property setter only
''' stores its field and calls Invalidate, and a resize does the same. All drawing therefore happens
''' in OnPaint, which reads the shared range, step and value fields. Scale loads a preset range with
''' its label and bar steps, while Scale_AUTO leaves the range set through Minimum and Maximum in
''' place.
''' </summary>
Public Class BarGraph

    Public Enum scaleType
        Scale_50 = 0
        Scale_100 = 1
        Scale_200 = 2
        Scale_500 = 3
        Scale_1000 = 4
        Scale_2000 = 5
        Scale_AUTO = 6
        Scale_250 = 7
        Scale_1500 = 8
    End Enum

    Private _Minimun As Integer = 0
    Private _Maximun As Integer = 100
    Private _Value As Integer = 50
    ''' <summary>
    ''' Position of the red outline, in the same units as _Value; its setter only floors it at 0, so
    ''' it is not held inside the range.
    ''' </summary>
    Private _ValueMax As Integer = 90

    ''' <summary>
    ''' Units between scale labels, used as the label loop's step.
    ''' </summary>
    Private _StepScaleText As Integer = 5
    ''' <summary>
    ''' Units between bar segments, used as the bar loop's step and to size each bar.
    ''' </summary>
    Private _StepScale As Integer = 1


    Private _Scale As scaleType

    Private _barColor As Color = Color.Black


    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim r As New Rectangle(0, 0, Size.Width, Size.Height)  '  size of current control
        Dim g As Graphics = e.Graphics
        Dim fnt As Font
        Dim pos As Point
        Dim i As Integer

        r.Width -= 28  ' 28 is for sides margins

        ' Pixels per unit, by floating division: a 142 px control leaves 114 px, so a 0 to 100
        ' range gives 1.14 px per unit. A range with Maximum equal to Minimum counts as one unit.
        Dim factor As Single = r.Width / Math.Max(_Maximun - _Minimun, 1)

        ' This only catches an exact zero, as on a 28 px wide control; each unit then takes one
        ' pixel.
        If factor = 0 Then factor = 1

        fnt = New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))

        pos = New Point(r.X, r.Y + r.Height - 19)  ' 20 is higth for text area

        ' Labels fall every _StepScaleText units from Minimum at the left edge; with Scale_100 they
        ' read 0, 25, 50, 75 and 100.
        For i = _Minimun To _Maximun Step _StepScaleText

            ' Each label's left edge sits at its tick, so the text extends to the right of the
            ' position it marks.
            g.DrawString(i.ToString(), fnt, Brushes.Black, pos.X + factor * (i - _Minimun), pos.Y)

        Next

        ' Labels the right end with the maximum, which the loop misses when the span is not a
        ' multiple of _StepScaleText.
        g.DrawString(_Maximun.ToString(), fnt, Brushes.Black, pos.X + factor * (_Maximun - _Minimun), pos.Y)
        ' The font is created on every paint and released here once the labels are drawn.
        fnt.Dispose()

        ' Each bar is 60 percent of one bar step in pixels, rounded: Scale_100 on a 142 px control
        ' gives 5 × 1.14 × 0.6 = 3.42, so 3 px bars spaced 5.7 px apart.
        r.Width = CInt(_StepScale * factor * 0.6)

        Dim barBrush As New SolidBrush(_barColor)
        ' One bar for every _StepScale units from Minimum through Value inclusive: Value 50 with
        ' step 5 draws 11 bars, at 0, 5, … 50; a Value below Minimum draws none. Bars stop 20 px
        ' above the bottom, clear of the label row.
        For i = _Minimun To _Value Step _StepScale

            g.FillRectangle(barBrush, r.X + factor * (i - _Minimun), r.Y, r.Width, r.Height - 20)
        Next
        barBrush.Dispose()

        ' The outline is one bar wide and is drawn after the fills, so it stays visible over them.
        g.DrawRectangle(Pens.Red, r.X + factor * (_ValueMax - _Minimun), r.Y, r.Width, r.Height - 20)

    End Sub

    Public Property Scale() As scaleType
        Get
            Return _Scale
        End Get

        Set(ByVal Value As scaleType)
            _Scale = Value
            ' Each preset sets the range and both steps together; Value and ValueMax keep their
            ' stored numbers.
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
                ' Scale_AUTO keeps whatever range and steps were last in effect.
                Case scaleType.Scale_AUTO
                    '  nothing 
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
            Invalidate()
        End Set
    End Property

    Public Property Minimum() As Integer


        Get
            Return _Minimun
        End Get
        Set(ByVal Value As Integer)


            ' Negative minimums become 0; the setter does not compare against Maximum.
            If Value < 0 Then
                _Minimun = 0
            Else
                _Minimun = Value
            End If
            Invalidate()
        End Set

    End Property

    Public Property Maximum() As Integer
        Get
            Return _Maximun
        End Get
        Set(ByVal Value As Integer)

            ' Lowering Maximum below Minimum pulls Minimum down with it, and Value is capped: with
            ' Minimum 10 and Value 50, setting 5 gives Minimum 5, Maximum 5, Value 5.
            If Value < _Minimun Then _Minimun = Value
            _Maximun = Value

            If _Value > _Maximun Then _Value = _Maximun
            Invalidate()
        End Set
    End Property

    Public Property Value() As Integer
        Get
            Return _Value
        End Get
        Set(ByVal Value As Integer)
            ' Value is only floored at 0; a number above Maximum is stored as given.
            If Value < 0 Then
                _Value = 0
            Else

                _Value = Value


            End If
            Invalidate()
        End Set
    End Property

    Public Property ValueMax() As Integer
        Get
            Return _ValueMax
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then
                _ValueMax = 0
            Else
                _ValueMax = Value
            End If
            Invalidate()
        End Set
    End Property


#Region "Rectangular"

    Public Property ProgressBarColor() As Color
        Get
            Return _barColor
        End Get
        Set(ByVal Value As Color)
            _barColor = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gives a sunken look, with dark gray top and left edges and white bottom and right edges.
    ''' Width and Height serve as the right and bottom coordinates, so the lines follow the
    ''' rectangle's edges only when it starts at the origin.
    ''' </summary>
    Private Sub Draw3DBorder(ByVal g As Graphics, ByVal usableRect As Rectangle)
        Dim borderWid As Integer = CInt(Pens.White.Width)
        g.DrawLine(Pens.DarkGray, New Point(usableRect.Left, usableRect.Top), New Point(usableRect.Width - borderWid, usableRect.Top))
        g.DrawLine(Pens.DarkGray, New Point(usableRect.Left, usableRect.Top), New Point(usableRect.Left, usableRect.Height - borderWid))
        g.DrawLine(Pens.White, New Point(usableRect.Left, usableRect.Height - borderWid), New Point(usableRect.Width - borderWid, usableRect.Height - borderWid))
        g.DrawLine(Pens.White, New Point(usableRect.Width - borderWid, usableRect.Top), New Point(usableRect.Width - borderWid, usableRect.Height - borderWid))

    End Sub

#End Region

End Class
