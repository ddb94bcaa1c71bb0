''' <summary>
''' Defines a form holding one integer field and an empty load handler.
''' </summary>
Public Class Form2
    Dim value As Integer = 0
    ''' <summary>
    ''' Runs when the form loads; the body does nothing.
    ''' </summary>
    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
