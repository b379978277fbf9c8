' Declares a contract to clear a surface and draw pen lines between floating-point points.
Imports System.Drawing

Namespace PrintEngine.SELTANIA.RBarcode
    Public Interface GraphicsWrapper
        Sub Clear()
        Sub DrawLine(pen As Pen, point1 As PointF, point2 As PointF)
    End Interface
End Namespace
