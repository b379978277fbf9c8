' Declares commands that can print and draw a line with a pen.
#Region "Print Commands"
Namespace A
Public Interface IPrintCommand
    Sub Print()
    Sub Draw(ByVal pen As Pen, ByVal startPoint As PointF, ByVal endPoint As PointF)
End Interface
End Namespace
#End Region
