''' <summary>
''' A MenuButton without a sprite sheet: it shows its caption as text over the backdrop. fxo and
''' Clicked are its clicks, fxm tells that the cursor came onto it, both with the caption.
''' </summary>
Public Class ImageButton
    Inherits MenuButton

    Public Event fxo As ButtonEventHandler
    Public Event fxm As ButtonEventHandler

    Public Sub New(ByVal pos As Point, ByVal sz As Size)
        MyBase.New(pos, sz, ButtonStyle.Graphic, 0)
    End Sub

    ''' <summary>Takes the parent's picture as the background.</summary>
    Public Sub DrawOnto(ByVal backImage As Image)
        SetBackdrop(backImage)
    End Sub
    Public Sub yb(ByVal backImage As Image)
        DrawOnto(backImage)
    End Sub

    Public Property fxc() As String
        Get
            Return Caption
        End Get
        Set(ByVal value As String)
            Caption = value
        End Set
    End Property

    Public Property fxe() As Integer
        Get
            Return FontSize
        End Get
        Set(ByVal value As Integer)
            FontSize = value
        End Set
    End Property

    ''' <summary>False greys the caption and stops clicks.</summary>
    Public Property fxi() As Boolean
        Get
            Return Enabled
        End Get
        Set(ByVal value As Boolean)
            Enabled = value
        End Set
    End Property

    Private Sub ImageButton_ButtonClick(ByVal caption As String) Handles Me.ButtonClick
        RaiseEvent fxo(caption)
    End Sub

    Private Sub ImageButton_HoverStarted(ByVal caption As String) Handles Me.HoverStarted
        RaiseEvent fxm(caption)
    End Sub
End Class
