Imports System.Drawing
Imports System.Drawing.Imaging
Imports PrintEngine.SELTANIA.RBarcode

' Draws the barcode for the text in the first argument into a PNG at the path in the second.
Module Program
    Class BitmapTarget
        Implements GraphicsWrapper
        Private ReadOnly canvas As Graphics

        Public Sub New(bitmap As Bitmap)
            canvas = Graphics.FromImage(bitmap)
        End Sub

        Public Sub Clear() Implements GraphicsWrapper.Clear
            canvas.Clear(Color.White)
        End Sub

        Public Sub DrawLine(pen As Pen, point1 As PointF, point2 As PointF) Implements GraphicsWrapper.DrawLine
            canvas.DrawLine(pen, point1, point2)
        End Sub
    End Class

    Sub Main(args As String())
        Dim bitmap As New Bitmap(400, 200)
        Dim barcode As New A.Pdf417Barcode()
        barcode.Text = args(0)
        barcode.Render(New BitmapTarget(bitmap), True)
        bitmap.Save(args(1), ImageFormat.Png)
    End Sub
End Module
