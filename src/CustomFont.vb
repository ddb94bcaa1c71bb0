Imports System.Drawing.Text
Imports System.Runtime.InteropServices

Module CustomFont
    Private _pfc As PrivateFontCollection = Nothing

    Public ReadOnly Property GetInstance(ByVal Size As Single, ByVal style As FontStyle) As Font
        Get
            ' Loaded lazily on first use. _pfc is set before the font is added, so a failed load
            ' is never retried.
            If _pfc Is Nothing Then LoadFont()
            ' Each call returns a new Font owned by the caller. If loading failed, the collection
            ' is empty and Families(0) throws.
            Return New Font(_pfc.Families(0), Size, style)
        End Get
    End Property

    ''' <summary>
    ''' Any error is swallowed here and shows up only when GetInstance reads the first family.
    ''' </summary>
    Private Sub LoadFont()
        Try
            _pfc = New PrivateFontCollection

            'Get memory pointer to font
            Dim p As IntPtr = Marshal.AllocCoTaskMem(My.Resources.sellenia_c2.Length)
            'Copy the bytes to the unmanaged memory block
            Marshal.Copy(My.Resources.sellenia_c2, 0, p, My.Resources.sellenia_c2.Length)
            'Pass the font to the font collection
            _pfc.AddMemoryFont(p, My.Resources.sellenia_c2.Length)

            'The block is not released: the collection reads the font from it for as long as it lives

        Catch ex As Exception
        End Try
    End Sub

End Module
