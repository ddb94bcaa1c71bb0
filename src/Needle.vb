''' <summary>
''' Geometry of a meter needle: the line drawn for a value between min and max across the dial.
''' </summary>
Public Class Needle

    Public Structure dataNeedle
        Public x1 As Single
        Public y1 As Single
        Public x2 As Single
        Public y2 As Single
    End Structure

    Private _meterType As Integer
    Private _min As Double
    Private _max As Double
    Private _minAngle As Double
    Private _maxAngle As Double
    Private _angle As Double
    Private _cx As Single
    Private _cy As Single
    Private _length As Single

    ''' <summary>
    ''' Angles are in minutes of a clock face (6 degrees each) counted clockwise from the left
    ''' horizontal, so 6.25 to 23.75 is a 105 degree arc centred on the vertical. The needle turns
    ''' on cx, cy; angle is the radius of its tip and length the radius it starts from.
    ''' </summary>
    Public Sub New(ByVal meterType As Integer, ByVal min As Double, ByVal max As Double, _
                   ByVal minAngle As Double, ByVal maxAngle As Double, ByVal angle As Double, _
                   ByVal cx As Single, ByVal cy As Single, ByVal length As Single)
        _meterType = meterType
        _min = min
        _max = max
        _minAngle = minAngle
        _maxAngle = maxAngle
        _angle = angle
        _cx = cx
        _cy = cy
        _length = length
    End Sub

    Public Function drawNeedle(ByVal value As Double) As dataNeedle
        Dim line As dataNeedle
        ' A value off the scale rests the needle on the nearest end.
        value = Math.Max(_min, Math.Min(_max, value))
        Dim minutes As Double = _minAngle + (value - _min) / (_max - _min) * (_maxAngle - _minAngle)
        Dim rad As Double = minutes * 6 * Math.PI / 180
        line.x1 = CSng(_cx - _length * Math.Cos(rad))
        line.y1 = CSng(_cy - _length * Math.Sin(rad))
        line.x2 = CSng(_cx - _angle * Math.Cos(rad))
        line.y2 = CSng(_cy - _angle * Math.Sin(rad))
        Return line
    End Function

End Class
