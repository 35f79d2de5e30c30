' Draws a volume slider as a wedge-shaped path whose level, 0 to 100, is shown as a percentage and
' as a green fill clipped at the level's x position. Mouse drags inside the shape, arrow keys and
' the Level property all change the level. CommonValueChange clamps the level, mutes at zero and
' raises ValueChanged only when the level differs from its last value. A picture box toggles mute
' through CommonMuteChange, which swaps the icon and can raise MuteChanged.
Option Explicit On
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class VolumeControl

    ''' <summary>
    ''' Level 0 to 100, which also serves directly as the x pixel of the fill edge.
    ''' </summary>
    Private _Value1 As Integer
    ''' <summary>
    ''' Set only by a press inside the shape, so drags that start outside do nothing.
    ''' </summary>
    Private _MouseDown As Boolean
    Private _GraphicsPath As Drawing2D.GraphicsPath
    Private _Font As Font
    Private _Mute As Boolean


    Public Event ValueChanged(ByVal Value As Integer)

    Public Event MuteChanged(ByVal Value As Boolean)
    Private Sub VolumeControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        _Font = New Font("Microsoft Sans Serif", 9, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        _GraphicsPath = New GraphicsPath
        ' Uses the size at load time and is not rebuilt on resize, tracing a wedge that rises from
        ' a thin left tip to a taller rounded right end.
        _GraphicsPath.AddArc(Width - 7, 9, 6, 6, 250, 130)
        _GraphicsPath.AddLine(Width - 1, 14, Width - 1, Height - 7)
        _GraphicsPath.AddArc(Width - 9, Height - 9, 8, 8, 340, 130)
        _GraphicsPath.AddLine(4, Height - 1, Width - 7, Height - 1)
        _GraphicsPath.AddArc(0, Height - 5, 4, 4, 80, 180)
        _GraphicsPath.AddLine(3, Height - 5, Width - 6, 9)
        _GraphicsPath.CloseAllFigures()
        PictureBox1.Image = My.Resources.MuteOff16
    End Sub

    Private Sub VolumeControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Keeps the width fixed so pixel x positions map onto levels 0 to 100.
        Width = 102
    End Sub

    Private Sub VolumeControl_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

        If Not _Font Is Nothing Then _Font.Dispose()
        If Not _GraphicsPath Is Nothing Then _GraphicsPath.Dispose()


    End Sub

    Private Sub VolumeControl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        If _GraphicsPath.IsVisible(e.X, e.Y) Then _MouseDown = True

    End Sub

    Private Sub VolumeControl_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        If _GraphicsPath.IsVisible(e.X, e.Y) OrElse _MouseDown Then _MouseDown = False

    End Sub

    Private Sub VolumeControl_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        ' Moves outside the shape are ignored, but the drag stays armed until mouse up.
        If _GraphicsPath.IsVisible(e.X, e.Y) AndAlso _MouseDown Then
            _Value1 = e.X
            CommonValueChange(True, True)
        End If

    End Sub

    Private Sub VolumeControl_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint


        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.FillPath(Brushes.WhiteSmoke, _GraphicsPath)
        e.Graphics.DrawPath(Pens.Gray, _GraphicsPath)
        e.Graphics.DrawString(_Value1.ToString & "%", _Font, Brushes.DimGray, New Point(26, -2))
        ' At level 40 the clip is 42 pixels wide, so the green fill covers x 0 through 41.
        e.Graphics.Clip = New Region(New Rectangle(0, 0, _Value1 + 2, Height))
        e.Graphics.FillPath(Brushes.LimeGreen, _GraphicsPath)

    End Sub

    Protected Overrides Function IsInputKey(ByVal key As System.Windows.Forms.Keys) As Boolean

        ' Steps the level by 2 on each arrow key and returns True so the control receives the
        ' arrows instead of losing focus to navigation.
        Select Case key
            Case Keys.Right, Keys.Up
                _Value1 += 2
                CommonValueChange(True, False)
                Return True
            Case Keys.Left, Keys.Down
                _Value1 -= 2
                CommonValueChange(True, False)
                Return True
            Case Else
                Return False
        End Select

    End Function

    Private Sub CommonValueChange(ByVal ChangeMute As Boolean, ByVal FromMouse As Boolean)

        ' Persists between calls and starts at 0, so a first level of 0 raises no ValueChanged.
        Static PrevValue As Integer
        Dim PrevMute As Boolean = _Mute

        ' Mouse input snaps to the ends, so x 3 becomes 0 and mutes and x 97 becomes 100, while
        ' keys and Level only clamp outside 0 to 100.
        If _Value1 < If(FromMouse, 5, 0) Then
            _Value1 = 0
            _Mute = True
        ElseIf _Value1 > If(FromMouse, 95, 100) Then
            _Value1 = 100
            _Mute = False
        Else
            _Mute = False
        End If
        If PrevValue <> _Value1 Then
            Invalidate()
            RaiseEvent ValueChanged(_Value1)
        End If
        PrevValue = _Value1

        ' With ChangeMute False, _Mute may change without the icon or MuteChanged following.
        If PrevMute <> _Mute Then If ChangeMute Then CommonMuteChange(True)

    End Sub

    Private Sub CommonMuteChange(ByVal [RaiseEvent] As Boolean)

        If Not _Mute Then
            PictureBox1.Image = My.Resources.MuteOff16
            If [RaiseEvent] Then RaiseEvent MuteChanged(False)
        Else
            PictureBox1.Image = My.Resources.MuteOn16
            If [RaiseEvent] Then RaiseEvent MuteChanged(True)
        End If

    End Sub

    Private Sub PictureBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.Click

        ' Toggles mute without touching the level.
        _Mute = Not _Mute
        CommonMuteChange(True)

    End Sub

    Private Sub PictureBox1_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.MouseHover

        PictureBox1.BorderStyle = BorderStyle.FixedSingle

    End Sub

    Private Sub PictureBox1_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.MouseLeave

        PictureBox1.BorderStyle = BorderStyle.None

    End Sub


    Public Property Level() As Integer
        Get
            Return _Value1
        End Get
        Set(ByVal Value As Integer)
            _Value1 = Value
            ' Passes False, so setting Level can raise ValueChanged but never MuteChanged.
            CommonValueChange(False, False)
        End Set
    End Property

    Public Property Mute() As Boolean
        Get
            Return _Mute
        End Get
        Set(ByVal Value As Boolean)
            _Mute = Value
            ' Updates the icon without raising MuteChanged.
            CommonMuteChange(False)
        End Set
    End Property


    
End Class
