Public Class PanelSetUpChannel

    ''' <summary>
    ''' InitializeComponent builds every control and fills both wattmeter scale lists.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub
End Class
