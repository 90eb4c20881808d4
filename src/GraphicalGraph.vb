''' <summary>
''' A drawn graph: ControlCapture.CaptureToBitmap copies its picture, MyBM, for a control named
''' "ucGraphicalGraph". No screen creates one.
''' </summary>
Public Class GraphicalGraph
    Inherits System.Windows.Forms.UserControl
    Public ReadOnly Property MyBM As New Bitmap(1, 1)
End Class
