''' <summary>
''' Shows progress either as a panel whose width grows with the value, or as two pictures placed at
''' the same spot, where the empty picture's height shrinks as the value rises. SetImages picks the
''' mode: an empty first path selects the panel, anything else loads both bitmaps. The maximum
''' starts at 100, SetMax ignores values at or below zero, and SetVal clamps values above the
''' maximum. For example, with a maximum of 100 and a control width of 200, a value of 25 gives a
''' panel 50 wide. The constructor doubles the picture sizes when isPC is set.
''' </summary>
Public Class pelritoProgress
    Private _dMax As Double
    Private _dVal As Double
    Private _bUseImages As Boolean

    Private Sub pelritoProgress_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Click

    End Sub

    Public Sub SetMax(ByVal d As Double)
        If d <= 0 Then Exit Sub
        _dMax = d
    End Sub

    Public Sub SetVal(ByVal d As Double)
        If d > _dMax Then d = _dMax
        _dVal = d
        If Not _bUseImages Then
            panelProgress.Width = CInt(_dVal / _dMax * Me.Width)
        Else
            picEmpty.Height = CInt(picFull.Height - ((_dVal / _dMax) * picFull.Height))
        End If
    End Sub

    Public Sub SetImages(ByVal sEmpty As String, ByVal sFull As String)
        If sEmpty = "" Then
            panelProgress.Height = Me.Height
            panelProgress.Width = 0
            _bUseImages = False
        Else
            _bUseImages = True
            panelProgress.Visible = False
            picEmpty.Location = panelProgress.Location
            picFull.Location = panelProgress.Location
            picEmpty.Image = New Bitmap(IO.Path.GetFullPath(sEmpty))
            picFull.Image = New Bitmap(IO.Path.GetFullPath(sFull))
            picEmpty.Visible = True
            picFull.Visible = True
        End If
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        panelProgress.Top = 0
        panelProgress.Left = 0
        If pelritoUtils.isPC Then
            picEmpty.Width *= 2
            picEmpty.Height *= 2
            picFull.Width = picEmpty.Width
            picFull.Height = picEmpty.Height
        End If
        _dMax = 100
        SetImages("", "")
    End Sub
End Class
