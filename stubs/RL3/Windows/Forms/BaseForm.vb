' Stand-in for the maker's RL3 library: BaseForm.
' AllowGradientがTrueのとき、クライアント領域の背景をGradientBeginからGradientEndへ
' GradientModeの向きのグラデーションで塗るフォーム。Falseなら通常の背景。
Imports System.Drawing.Drawing2D

Namespace Windows.Forms

    Public Class BaseForm
        Inherits Form

        Private _allowGradient As Boolean = False
        Private _gradientBegin As Color = SystemColors.Control
        Private _gradientEnd As Color = SystemColors.Control
        Private _gradientMode As LinearGradientMode = LinearGradientMode.Vertical

        Public Property AllowGradient As Boolean
            Get
                Return _allowGradient
            End Get
            Set(ByVal value As Boolean)
                _allowGradient = value
                Invalidate()
            End Set
        End Property

        Public Property GradientBegin As Color
            Get
                Return _gradientBegin
            End Get
            Set(ByVal value As Color)
                _gradientBegin = value
                Invalidate()
            End Set
        End Property

        Public Property GradientEnd As Color
            Get
                Return _gradientEnd
            End Get
            Set(ByVal value As Color)
                _gradientEnd = value
                Invalidate()
            End Set
        End Property

        Public Property GradientMode As LinearGradientMode
            Get
                Return _gradientMode
            End Get
            Set(ByVal value As LinearGradientMode)
                _gradientMode = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            Dim rect As Rectangle = ClientRectangle
            ' 最小化中などで幅か高さが0だとブラシが作れない
            If Not _allowGradient OrElse rect.Width <= 0 OrElse rect.Height <= 0 Then
                MyBase.OnPaintBackground(e)
                Return
            End If
            Using brush As New LinearGradientBrush(rect, _gradientBegin, _gradientEnd, _gradientMode)
                e.Graphics.FillRectangle(brush, rect)
            End Using
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            ' 大きさが変わったらグラデーション全体を描き直す
            If _allowGradient Then Invalidate()
        End Sub

    End Class

End Namespace
