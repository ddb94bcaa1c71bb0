''' <summary>
''' Channel B meter window.
''' </summary>
Public Class frmChB
    Inherits frmChannel

    ''' <summary>
    ''' Channel 1 makes the base read and write the ChB settings.
    ''' </summary>
    Public Sub New()
        MyBase.New(1)
    End Sub

    Public ReadOnly Property panelChB() As panelBaseClass
        Get
            Return panel
        End Get
    End Property

    Public Sub saveChB()
        save()
    End Sub

    ''' <summary>
    ''' Routes the panel's minimize to frmMain's channel B click handler, with this window as sender
    ''' and no event arguments.
    ''' </summary>
    Protected Overrides Sub panelMinimize(ByVal sender As Object, ByVal parameter As Integer)
        frmMain.btnChB_Click(Me, Nothing)
    End Sub

End Class
