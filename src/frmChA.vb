''' <summary>
''' Channel A meter window.
''' </summary>
Public Class frmChA
    Inherits frmChannel

    ''' <summary>
    ''' Channel 0 makes the base read and write the ChA settings.
    ''' </summary>
    Public Sub New()
        MyBase.New(0)
    End Sub

    Public ReadOnly Property panelChA() As panelBaseClass
        Get
            Return panel
        End Get
    End Property

    Public Sub saveChA()
        save()
    End Sub

    ''' <summary>
    ''' Routes the panel's minimize to frmMain's channel A click handler, with this window as sender
    ''' and no event arguments.
    ''' </summary>
    Protected Overrides Sub panelMinimize(ByVal sender As Object, ByVal parameter As Integer)
        frmMain.btnChA_Click(Me, Nothing)
    End Sub

End Class
