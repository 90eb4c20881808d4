''' <summary>
''' A MenuButton without a sprite sheet: it shows its caption as text over the backdrop.
''' </summary>
Public Class ImageButton
    Inherits MenuButton

    Public Sub New(ByVal pos As Point, ByVal sz As Size)
        MyBase.New(pos, sz, ButtonStyle.Graphic, 0)
    End Sub

    ''' <summary>Takes the parent's picture as the background.</summary>
    Public Sub DrawOnto(ByVal backImage As Image)
        SetBackdrop(backImage)
    End Sub
End Class
