Namespace ProgressBarSample

    ''' <summary>
    ''' A ProgressBar that paints itself: the done part in ProgressColor and, over it, the text that
    ''' VisualMode names, in TextFont and TextColor.
    ''' </summary>
    Public Class TextProgressBar
        Inherits ProgressBar

        ''' <summary>
        ''' Backing field for CustomText, so that its setter can call Invalidate and the bar
        ''' repaints with the new text.
        ''' </summary>
        Private _customText As String = ""
        Private _visualMode As ProgressBarDisplayMode = ProgressBarDisplayMode.CurrProgress

        ''' <summary>
        ''' ProgressColor, TextColor and TextFont are plain auto-properties, so setting them does
        ''' not call Invalidate. A change shows only at the next repaint.
        ''' </summary>
        Public Property ProgressColor As Color = Color.LightGreen
        Public Property TextColor As Color = Color.Black
        Public Property TextFont As Font = New Font(FontFamily.GenericSerif, 11, FontStyle.Bold Or FontStyle.Italic)

        Public Property CustomText As String
            Get
                Return _customText
            End Get
            Set(value As String)
                _customText = value
                Invalidate()
            End Set
        End Property

        Public Property VisualMode As ProgressBarDisplayMode
            Get
                Return _visualMode
            End Get
            Set(value As ProgressBarDisplayMode)
                _visualMode = value
                Invalidate()
            End Set
        End Property

        Public Sub New()
            ' UserPaint sends all drawing to OnPaint instead of the native progress bar.
            ' AllPaintingInWmPaint with OptimizedDoubleBuffer skips the separate background erase
            ' and draws off-screen, which avoids flicker.
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        ''' <summary>The text the bar shows for its VisualMode.</summary>
        Private ReadOnly Property DisplayText As String
            Get
                ' Multiplies by 100 before the integer division, so the result truncates: Minimum
                ' 0, Maximum 3, Value 1 gives 100 \ 3 = 33%. An empty range shows 0% instead of
                ' dividing by zero.
                Dim percent As String = $"{If(Maximum = Minimum, 0, (Value - Minimum) * 100 \ (Maximum - Minimum))}%"
                ' Not offset by Minimum: with Minimum 10, Maximum 20 and Value 15 this shows
                ' "15/20" while the percent is 50%.
                Dim progress As String = $"{Value}/{Maximum}"
                Select Case VisualMode
                    Case ProgressBarDisplayMode.Percentage : Return percent
                    Case ProgressBarDisplayMode.CurrProgress : Return progress
                    Case ProgressBarDisplayMode.CustomText : Return CustomText
                    Case ProgressBarDisplayMode.TextAndPercentage : Return $"{CustomText}: {percent}"
                    Case ProgressBarDisplayMode.TextAndCurrProgress : Return $"{CustomText}: {progress}"
                    ' Any other mode gives empty text, which OnPaint then skips drawing.
                    Case Else : Return ""
                End Select
            End Get
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Dim rect As Rectangle = ClientRectangle
            ' With AllPaintingInWmPaint set there is no separate erase, so the whole client area
            ' is cleared here first.
            g.Clear(BackColor)
            ControlPaint.DrawBorder(g, rect, SystemColors.ControlDark, ButtonBorderStyle.Solid)
            ' Shrinks by one pixel on each side so the fill stays inside the border just drawn.
            rect.Inflate(-1, -1)
            ' Nothing is filled at or below Minimum, or for an empty or inverted range, which also
            ' keeps the division below from hitting zero.
            If Value > Minimum AndAlso Maximum > Minimum Then
                ' Floating division, then CInt rounds: inner width 98, range 0 to 3, Value 1 gives
                ' 32.67, so 33 pixels.
                Dim done As New Rectangle(rect.X, rect.Y, CInt(rect.Width * (Value - Minimum) / (Maximum - Minimum)), rect.Height)
                Using brush As New SolidBrush(ProgressColor)
                    g.FillRectangle(brush, done)
                End Using
            End If
            Dim text As String = DisplayText
            If text <> "" Then
                Dim size As SizeF = g.MeasureString(text, TextFont)
                ' Centred on the whole control rather than the inner rectangle. Text wider than
                ' the control gets a negative offset and is clipped on both sides.
                Dim location As New PointF((Width - size.Width) / 2, (Height - size.Height) / 2)
                Using brush As New SolidBrush(TextColor)
                    g.DrawString(text, TextFont, brush, location)
                End Using
            End If
        End Sub
    End Class
End Namespace
