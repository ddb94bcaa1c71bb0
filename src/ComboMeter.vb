''' <summary>
''' A drop-down list that lets the user pick a meter style by picture. The constructor turns each
''' resource image into a 70 × 25 thumbnail stored in an ImageList under its caption. It then loads
''' those captions as the items in the same order, so an item's index is also its image index. The
''' owner-draw handlers paint each entry as the thumbnail followed by its caption.
''' </summary>
Public Class ComboMeter
    Inherits ComboBox

    ''' <summary>
    ''' Thumbnails share this list's 70 × 25 size, which also sets item height and control width.
    ''' </summary>
    Private ImageList1 As New ImageList

    Sub New()

        ImageList1.ImageSize = New Size(70, 25)

        addToImageList("2M Ambra", My.Resources._2Meter_Ambra)
        addToImageList("2M Classic", My.Resources._2Meter_Classic)
        addToImageList("1M Ambra", My.Resources._1Meter_Ambra)
        addToImageList("1M Classic", My.Resources._1Meter_Classic)
        addToImageList("Digital Ambra", My.Resources.Pannello_Digitale)

        ' Items come from the image keys, so captions and images always pair up by index.
        Dim Items(ImageList1.Images.Count - 1) As String

        For i As Integer = 0 To ImageList1.Images.Count - 1
            Items(i) = ImageList1.Images.Keys(i).ToString
        Next
        Me.Items.AddRange(Items)

        Me.DropDownStyle = ComboBoxStyle.DropDownList
        Me.DrawMode = Windows.Forms.DrawMode.OwnerDrawVariable

        Me.ItemHeight = ImageList1.ImageSize.Height

        ' 70 px of image plus 90 px for the caption, giving a 160 px wide box.
        Me.Width = ImageList1.ImageSize.Width + 90
        Me.MaxDropDownItems = ImageList1.Images.Count

    End Sub

    ' centra immagine in una bitmap
    Private Sub addToImageList(ByVal text As String, ByVal img As Image)
        Dim bmp As Bitmap = New Bitmap(img)
        Dim g As Graphics

        ' The image is scaled to the 25 px height with its aspect kept: a 140 × 50 image gives w =
        ' 70 and is drawn from x = 0.
        Dim w As Single = bmp.Width * ImageList1.ImageSize.Height / bmp.Height

        Dim btm As Bitmap = New Bitmap(ImageList1.ImageSize.Width, ImageList1.ImageSize.Height)
        g = Graphics.FromImage(btm)
        g.DrawImage(bmp, (ImageList1.ImageSize.Width - w) / 2, 0, w + 1, btm.Height + 1)
        ImageList1.Images.Add(text, btm)
        g.Dispose()
        bmp.Dispose()
    End Sub

    Private Sub ComboMeter_DrawItem(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles Me.DrawItem

        e.DrawBackground()
        ' Index is -1 when there is no item to draw; only the background is painted then.
        If e.Index <> -1 Then

            e.Graphics.DrawImage(ImageList1.Images(e.Index), e.Bounds.Left, e.Bounds.Top)
            ' The caption starts at x = 70, just right of the thumbnail, with a leading space as
            ' padding.
            e.Graphics.DrawString(" " + Me.Items(e.Index).ToString, Me.Font, Brushes.Black, New RectangleF(ImageList1.ImageSize.Width, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height))
            e.DrawFocusRectangle()
        End If

    End Sub


    Private Sub ComboMeter_MeasureItem(ByVal sender As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs) Handles Me.MeasureItem

        e.ItemHeight = ImageList1.ImageSize.Height
        e.ItemWidth = ImageList1.ImageSize.Width


    End Sub


End Class
