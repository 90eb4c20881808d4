''' <summary>
''' A drawn label: ControlCapture.CaptureToBitmap copies its picture, gBg, for a control named
''' "ucGraphicalLabel". No screen creates one.
''' </summary>
Public Class GraphicalLabel
    Inherits System.Windows.Forms.UserControl
    Public ReadOnly Property gBg As New Bitmap(1, 1)
End Class
