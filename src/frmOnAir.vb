''' <summary>
''' Shows a draggable, resizable "on air" indicator whose position and size are read from the
''' registry at load and written back by saveOnAir. Callers light it through OnAir(True), which
''' turns it red and starts a countdown timer. Each further OnAir(True) while lit restarts that
''' countdown. When the countdown expires, tmrDelay_Tick returns the indicator to grey. The label
''' text can also blink while lit, if the registry setting asks for it. Dragging works the same
''' whether the mouse is pressed on the form or on the label.
''' </summary>
Public Class frmOnAir
    Private registry As New Registry

    Private frmX As Integer
    Private frmY As Integer
    Private frmWidth As Single
    Private frmHeight As Single

    ''' <summary>
    ''' Drag state shared by the form and label mouse handlers: MouseDownX/Y hold the press point in
    ''' the pressed control's own coordinates.
    ''' </summary>
    Private IsFormBeingDragged As Boolean = False
    Private MouseDownX As Integer
    Private MouseDownY As Integer

    ''' <summary>
    ''' True while the indicator is lit; it selects which branch OnAir takes and is cleared only by
    ''' tmrDelay_Tick.
    ''' </summary>
    Private myEnable As Boolean = False
    Private myBlink As Boolean = False

    Private Sub frmOnAir_Load(ByVal sender As Object, _
                             ByVal e As System.EventArgs) Handles MyBase.Load

        ' Passes 0, 0, 215 and 72 as the third argument for position and size.
        frmX = registry.ReadRegistry("Main", "OnAirPosX", 0)
        frmY = registry.ReadRegistry("Main", "OnAirPosY", 0)
        frmWidth = registry.ReadRegistry("Main", "OnAirWidth", 215)
        frmHeight = registry.ReadRegistry("Main", "OnAirHeight", 72)

        Me.Location = New Point(frmX, frmY)
        Me.Width = frmWidth
        Me.Height = frmHeight

        ' The label is sized to the whole form so that it catches most mouse presses for dragging.
        lblOnAir.Size = Me.Size
        lblOnAir.BackColor = Color.Transparent
        Me.BackColor = Color.LightGray
        lblOnAir.ForeColor = Color.DarkGray
        lblOnAir.Visible = True

        tmrBlink.Enabled = False
        myBlink = registry.ReadRegistry("Main", "OnAirBlink", False)

        ' The setting is in seconds and Timer.Interval is in milliseconds, so a stored 1 gives
        ' 1000 ms.
        tmrDelay.Interval = registry.ReadRegistry("Main", "OnAirDelay", 1) * 1000
        tmrDelay.Enabled = False

    End Sub

    Private Sub frmOnAir_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles Me.MouseDown
        If e.Button = MouseButtons.Left Then    ' enable dragging only when left mouse button is clicked
            IsFormBeingDragged = True
            MouseDownX = e.X
            MouseDownY = e.Y
        End If
    End Sub

    Private Sub frmOnAir_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles Me.MouseMove
        If IsFormBeingDragged Then
            Dim myPoint As Point
            myPoint = New Point()
            ' The form moves by the cursor's offset from the press point; pressing at (10,10) and
            ' moving to (15,12) shifts the form by (5,2), after which the press point again lies
            ' under the cursor.
            myPoint.X = Me.Location.X + (e.X - MouseDownX)
            myPoint.Y = Me.Location.Y + (e.Y - MouseDownY)
            Me.Location = myPoint
        End If
    End Sub

    Private Sub frmOnAir_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles Me.MouseUp
        If e.Button = MouseButtons.Left Then
            IsFormBeingDragged = False
        End If
    End Sub

    Private Sub frmOnAir_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize

        ' Scales the font with the form width: the 215-pixel default gives 215 * 0.17 = 36.55
        ' points.
        Dim newSize As Single = Me.Width * 0.17

        Dim newFont As New System.Drawing.Font("Tahoma", newSize, FontStyle.Bold)
        Dim oldFont As System.Drawing.Font = lblOnAir.Font

        lblOnAir.Font = newFont
        ' The old font is released only after the label holds the new one, so the label never
        ' refers to a disposed font.
        oldFont.Dispose()

    End Sub

    Private Sub lblOnAir_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles lblOnAir.MouseDown
        If e.Button = MouseButtons.Left Then    ' enable dragging only when left mouse button is clicked
            IsFormBeingDragged = True
            MouseDownX = e.X
            MouseDownY = e.Y
        End If
    End Sub

    Private Sub lblOnAir_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles lblOnAir.MouseMove
        If IsFormBeingDragged Then
            Dim myPoint As Point
            myPoint = New Point()
            myPoint.X = Me.Location.X + (e.X - MouseDownX)
            myPoint.Y = Me.Location.Y + (e.Y - MouseDownY)
            Me.Location = myPoint
        End If
    End Sub

    Private Sub lblOnAir_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles lblOnAir.MouseUp
        If e.Button = MouseButtons.Left Then
            IsFormBeingDragged = False
        End If
    End Sub

    Private Sub tmrBlink_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrBlink.Tick
        lblOnAir.Visible = Not lblOnAir.Visible
    End Sub

    Private Sub tmrDelay_Tick(sender As Object, e As System.EventArgs) Handles tmrDelay.Tick
        ' Stopped here, so the next OnAir(True) starts a full countdown.
        tmrDelay.Stop()
        tmrBlink.Stop()
        ' Restores the idle colours from Load, and forces the label visible because blinking may
        ' have left it hidden.
        BackColor = Color.LightGray
        lblOnAir.ForeColor = Color.DarkGray
        lblOnAir.Visible = True
        myEnable = False
    End Sub

    Public Sub OnAir(ByVal enable As Boolean)
        ' When the form is hidden, calls are ignored and no timer starts.
        If Not Me.Visible Then Exit Sub

        If enable Then
            If Not myEnable Then
                BackColor = Color.Red
                lblOnAir.ForeColor = Color.White
                If myBlink Then tmrBlink.Start()
                tmrDelay.Start()
                myEnable = True
            Else
                ' Stop then Start resets the countdown, so the indicator stays lit until a full
                ' delay passes with no OnAir(True) call.
                tmrDelay.Stop()
                tmrDelay.Start()
            End If
        End If
    End Sub

    Public Sub saveOnAir()
        If Me.Visible Then
            registry.WriteRegistry("Main", "OnAirPosX", Me.Location.X)
            registry.WriteRegistry("Main", "OnAirPosY", Me.Location.Y)
            registry.WriteRegistry("Main", "OnAirWidth", Me.Width)
            registry.WriteRegistry("Main", "OnAirHeight", Me.Height)
        End If
    End Sub


End Class
