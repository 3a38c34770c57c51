' Stand-in for System.Web.DataVisualization, whose chart renderer cannot run under Mono: a plain renderer of titles, legend, one chart area with its axes, and the series as steps, columns or points.
Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace System.Web.UI.DataVisualization.Charting

    Friend Module ChartRenderer
        Private ReadOnly oPalette As Color() = {Color.RoyalBlue, Color.OrangeRed, Color.SeaGreen, Color.Goldenrod, Color.MediumOrchid, Color.Teal, Color.Sienna, Color.SlateGray}
        Private Const GAP As Integer = 4

        ''' <summary>
        ''' The range an axis shows and the places of its labels.
        ''' </summary>
        Private Class Scale
            Public Min As Double
            Public Max As Double
            Public Ticks As New List(Of Double)
        End Class

        Public Sub Draw(oChart As Chart, g As Graphics, rBounds As Rectangle)
            If oChart.AntiAliasing = AntiAliasingStyles.All Then
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            End If
            ' The chart's BackHatchStyle is ignored here, where the library lays the hatch pattern
            ' over the back.
            FillBack(g, rBounds, oChart.BackColor, oChart.BackSecondaryColor, oChart.BackGradientStyle)
            Dim iTop As Integer = rBounds.Top + GAP

            For Each oTitle As Title In oChart.Titles
                If oTitle.Text = "" Then Continue For
                Dim szText As SizeF = g.MeasureString(oTitle.Text, oTitle.Font)
                Dim rText As New RectangleF(rBounds.Left + GAP, iTop, rBounds.Width - 2 * GAP, szText.Height)
                Using oBrush As New SolidBrush(oTitle.ForeColor), oFormat As New StringFormat With {.Alignment = Horizontal(oTitle.Alignment)}
                    g.DrawString(oTitle.Text, oTitle.Font, oBrush, rText, oFormat)
                End Using
                iTop += CInt(Math.Ceiling(szText.Height)) + GAP
            Next

            ' The legend is always laid out as rows under the titles, and Docking,
            ' IsDockedInsideChartArea, DockedToChartArea, Alignment and TextWrapThreshold are
            ' ignored, where the library places and wraps the legend by them.
            iTop = DrawLegend(oChart, g, rBounds, iTop)

            If oChart.ChartAreas.Count > 0 Then
                ' Only the first chart area is drawn, and every series goes into it; the library
                ' draws each chart area with the series assigned to it.
                DrawArea(oChart, oChart.ChartAreas(0), g, Rectangle.FromLTRB(rBounds.Left + GAP, iTop, rBounds.Right - GAP, rBounds.Bottom - GAP))
            End If

            If oChart.BorderWidth > 0 Then
                Using oPen As New Pen(oChart.BorderColor, oChart.BorderWidth)
                    g.DrawRectangle(oPen, rBounds.Left, rBounds.Top, rBounds.Width - 1, rBounds.Height - 1)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' One row of entries, swatch and series name, for each series whose legend is enabled;
        ''' rows wrap at the chart's width. Returns the top of what follows.
        ''' </summary>
        Private Function DrawLegend(oChart As Chart, g As Graphics, rBounds As Rectangle, iTop As Integer) As Integer
            Dim oFont As New Font(FontFamily.GenericSansSerif, 8)
            Dim x As Single = rBounds.Left + GAP
            Dim fRowHeight As Single = 0
            For i As Integer = 0 To oChart.Series.Count - 1
                Dim oSeries As Series = oChart.Series(i)
                Dim oLegend As Legend = oChart.Legends.FindByName(oSeries.Legend)
                If oLegend Is Nothing OrElse Not oLegend.Enabled Then Continue For
                Dim szText As SizeF = g.MeasureString(oSeries.Name, oFont)
                Dim fWidth As Single = szText.Height + GAP + szText.Width + 3 * GAP
                If x > rBounds.Left + GAP AndAlso x + fWidth > rBounds.Right - GAP Then
                    x = rBounds.Left + GAP
                    iTop += CInt(Math.Ceiling(fRowHeight)) + 2
                End If
                fRowHeight = szText.Height
                If oLegend.BackColor.A > 0 Then
                    Using oBrush As New SolidBrush(oLegend.BackColor)
                        g.FillRectangle(oBrush, x, iTop, fWidth, szText.Height)
                    End Using
                End If
                Using oBrush As New SolidBrush(SeriesColor(oSeries, i))
                    g.FillRectangle(oBrush, x + 2, iTop + 2, szText.Height - 4, szText.Height - 4)
                End Using
                Using oBrush As New SolidBrush(oLegend.ForeColor)
                    g.DrawString(oSeries.Name, oFont, oBrush, x + szText.Height + GAP, iTop)
                End Using
                x += fWidth
            Next
            If fRowHeight > 0 Then iTop += CInt(Math.Ceiling(fRowHeight)) + GAP
            oFont.Dispose()
            Return iTop
        End Function

        Private Sub DrawArea(oChart As Chart, oArea As ChartArea, g As Graphics, rArea As Rectangle)
            Dim bDates As Boolean = False
            Dim bY2 As Boolean = False
            Dim oX As New List(Of Double), oY As New List(Of Double), oY2 As New List(Of Double)
            For Each oSeries As Series In oChart.Series
                If oSeries.XValueType = ChartValueType.DateTime Then bDates = True
                If oSeries.YAxisType = AxisType.Secondary Then bY2 = True
                For Each oPoint As DataPoint In oSeries.Points
                    oX.Add(oPoint.XValue)
                    If oPoint.YValues IsNot Nothing AndAlso oPoint.YValues.Length > 0 Then
                        If oSeries.YAxisType = AxisType.Secondary Then oY2.Add(oPoint.YValues(0)) Else oY.Add(oPoint.YValues(0))
                    End If
                Next
            Next
            Dim sxScale As Scale = MakeScale(oArea.AxisX, oX, False, False)
            Dim syScale As Scale = MakeScale(oArea.AxisY, oY, oChart.Series.Any(Function(s) s.ChartType = SeriesChartType.Column), True)
            Dim sy2Scale As Scale = MakeScale(oArea.AxisY2, oY2, False, True)

            ' Room for the labels and titles around the plot.
            Dim fLabelHeight As Single = g.MeasureString("0", oArea.AxisX.LabelStyle.Font).Height
            Dim iLeft As Integer = rArea.Left + LabelWidth(g, oArea.AxisY, syScale, False) + GAP + TitleRoom(g, oArea.AxisY)
            Dim iRight As Integer = rArea.Right - If(bY2, LabelWidth(g, oArea.AxisY2, sy2Scale, False) + GAP + TitleRoom(g, oArea.AxisY2), 2 * GAP)
            Dim iBottom As Integer = rArea.Bottom - CInt(fLabelHeight) - GAP - TitleRoom(g, oArea.AxisX)
            Dim rPlot As Rectangle = Rectangle.FromLTRB(iLeft, rArea.Top + CInt(fLabelHeight / 2), Math.Max(iRight, iLeft + 10), Math.Max(iBottom, rArea.Top + 10))

            ' The area's ShadowOffset is ignored here, where the library draws a shadow that many
            ' pixels wide.
            FillBack(g, rPlot, oArea.BackColor, oArea.BackSecondaryColor, oArea.BackGradientStyle)
            Dim sLabelFormat As String = oArea.AxisX.LabelStyle.Format
            ' As many x labels as fit side by side.
            Dim fXLabel As Single = g.MeasureString(AxisText(sxScale.Max, sLabelFormat, bDates), oArea.AxisX.LabelStyle.Font).Width + 2 * GAP
            ' The x ticks are spread evenly by how many labels fit, ignoring the axis' Interval,
            ' IntervalType and IntervalAutoMode, which the library follows.
            Dim iXCount As Integer = Math.Max(1, CInt(Math.Floor(rPlot.Width / fXLabel)))
            sxScale.Ticks.Clear()
            For i As Integer = 0 To iXCount
                sxScale.Ticks.Add(sxScale.Min + (sxScale.Max - sxScale.Min) * i / iXCount)
            Next

            ' Grids, axis lines, tick marks and labels.
            Dim fnX As Func(Of Double, Single) = Function(v) CSng(rPlot.Left + (v - sxScale.Min) / (sxScale.Max - sxScale.Min) * rPlot.Width)
            Dim fnY As Func(Of Double, Single) = Function(v) CSng(rPlot.Bottom - (v - syScale.Min) / (syScale.Max - syScale.Min) * rPlot.Height)
            Dim fnY2 As Func(Of Double, Single) = Function(v) CSng(rPlot.Bottom - (v - sy2Scale.Min) / (sy2Scale.Max - sy2Scale.Min) * rPlot.Height)
            Using oLabelBrush As New SolidBrush(oArea.AxisX.LabelStyle.ForeColor), oCenter As New StringFormat With {.Alignment = StringAlignment.Center}
                For Each v As Double In sxScale.Ticks
                    Dim x As Single = fnX(v)
                    GridLine(g, oArea.AxisX, x, rPlot.Top, x, rPlot.Bottom, x, rPlot.Bottom, x, rPlot.Bottom + GAP)
                    g.DrawString(AxisText(v, sLabelFormat, bDates), oArea.AxisX.LabelStyle.Font, oLabelBrush, x, rPlot.Bottom + GAP, oCenter)
                Next
            End Using
            DrawYAxis(g, oArea.AxisY, syScale, fnY, rPlot, False)
            If bY2 Then DrawYAxis(g, oArea.AxisY2, sy2Scale, fnY2, rPlot, True)
            Using oPen As New Pen(oArea.AxisX.LineColor)
                g.DrawLine(oPen, rPlot.Left, rPlot.Bottom, rPlot.Right, rPlot.Bottom)
            End Using
            Using oPen As New Pen(oArea.BorderColor) With {.DashStyle = Dash(oArea.BorderDashStyle)}
                g.DrawRectangle(oPen, rPlot)
            End Using
            If oArea.AxisX.Title <> "" Then
                Using oBrush As New SolidBrush(oArea.AxisX.TitleForeColor), oFormat As New StringFormat With {.Alignment = oArea.AxisX.TitleAlignment}
                    g.DrawString(oArea.AxisX.Title, oArea.AxisX.TitleFont, oBrush, New RectangleF(rPlot.Left, rPlot.Bottom + GAP + fLabelHeight, rPlot.Width, rArea.Bottom - rPlot.Bottom), oFormat)
                End Using
            End If

            ' The series, clipped to the plot with its right and bottom edges, where the last and the
            ' lowest points lie.
            Dim oClip As Region = g.Clip
            g.SetClip(New Rectangle(rPlot.X, rPlot.Y, rPlot.Width + 1, rPlot.Height + 1))
            Dim oColumns As List(Of Series) = oChart.Series.Where(Function(s) s.ChartType = SeriesChartType.Column).ToList
            Dim fColumn As Single = ColumnWidth(oColumns, fnX)
            For i As Integer = 0 To oChart.Series.Count - 1
                Dim oSeries As Series = oChart.Series(i)
                Dim fnThisY As Func(Of Double, Single) = If(oSeries.YAxisType = AxisType.Secondary, fnY2, fnY)
                Dim oPoints As List(Of PointF) = oSeries.Points.Where(Function(p) p.YValues IsNot Nothing AndAlso p.YValues.Length > 0).Select(Function(p) New PointF(fnX(p.XValue), fnThisY(p.YValues(0)))).ToList
                Dim cColor As Color = SeriesColor(oSeries, i)
                Select Case oSeries.ChartType
                    Case SeriesChartType.Column
                        Dim fBase As Single = fnThisY(Math.Max(If(oSeries.YAxisType = AxisType.Secondary, sy2Scale, syScale).Min, 0))
                        Dim fOffset As Single = fColumn * (oColumns.IndexOf(oSeries) - oColumns.Count / 2.0F)
                        ' Bars are filled flat: the series' BackGradientStyle and
                        ' BackSecondaryColor are ignored, where the library shades the bars with
                        ' them.
                        Using oBrush As New SolidBrush(cColor), oPen As New Pen(If(oSeries.BorderColor.IsEmpty, cColor, oSeries.BorderColor), oSeries.BorderWidth)
                            For Each p As PointF In oPoints
                                Dim rBar As RectangleF = RectangleF.FromLTRB(p.X + fOffset, Math.Min(p.Y, fBase), p.X + fOffset + fColumn, Math.Max(p.Y, fBase))
                                g.FillRectangle(oBrush, rBar)
                                If oSeries.BorderWidth > 0 Then g.DrawRectangle(oPen, rBar.X, rBar.Y, rBar.Width, rBar.Height)
                            Next
                        End Using
                    Case SeriesChartType.StepLine
                        If oPoints.Count > 1 Then
                            Dim oSteps As New List(Of PointF) From {oPoints(0)}
                            For j As Integer = 1 To oPoints.Count - 1
                                oSteps.Add(New PointF(oPoints(j).X, oPoints(j - 1).Y))
                                oSteps.Add(oPoints(j))
                            Next
                            Using oPen As New Pen(cColor, Math.Max(1, oSeries.BorderWidth)) With {.DashStyle = Dash(oSeries.BorderDashStyle)}
                                g.DrawLines(oPen, oSteps.ToArray)
                            End Using
                        End If
                    Case Else
                        Using oBrush As New SolidBrush(cColor)
                            For Each p As PointF In oPoints
                                g.FillEllipse(oBrush, p.X - 3, p.Y - 3, 7, 7)
                            Next
                        End Using
                End Select
            Next
            g.Clip = oClip
        End Sub

        Private Sub DrawYAxis(g As Graphics, oAxis As Axis, sScale As Scale, fnY As Func(Of Double, Single), rPlot As Rectangle, bRight As Boolean)
            Dim x As Integer = If(bRight, rPlot.Right, rPlot.Left)
            Dim iOut As Integer = If(bRight, GAP, -GAP)
            Using oBrush As New SolidBrush(oAxis.LabelStyle.ForeColor), oFormat As New StringFormat With {.Alignment = If(bRight, StringAlignment.Near, StringAlignment.Far), .LineAlignment = StringAlignment.Center}
                For Each v As Double In sScale.Ticks
                    Dim y As Single = fnY(v)
                    GridLine(g, oAxis, rPlot.Left, y, rPlot.Right, y, x, y, x + iOut, y)
                    g.DrawString(AxisText(v, oAxis.LabelStyle.Format, False), oAxis.LabelStyle.Font, oBrush, x + iOut * 1.5F, y, oFormat)
                Next
            End Using
            Using oPen As New Pen(oAxis.LineColor)
                g.DrawLine(oPen, x, rPlot.Top, x, rPlot.Bottom)
            End Using
            If oAxis.Title <> "" Then
                Dim fLabels As Single = LabelWidth(g, oAxis, sScale, False) + GAP
                Dim szTitle As SizeF = g.MeasureString(oAxis.Title, oAxis.TitleFont)
                Dim oState As GraphicsState = g.Save
                g.TranslateTransform(If(bRight, x + fLabels, x - fLabels - szTitle.Height), rPlot.Bottom)
                g.RotateTransform(If(bRight, 90, -90))
                Using oBrush As New SolidBrush(oAxis.TitleForeColor), oFormat As New StringFormat With {.Alignment = oAxis.TitleAlignment}
                    If bRight Then
                        g.DrawString(oAxis.Title, oAxis.TitleFont, oBrush, New RectangleF(-rPlot.Height, -szTitle.Height, rPlot.Height, szTitle.Height), oFormat)
                    Else
                        g.DrawString(oAxis.Title, oAxis.TitleFont, oBrush, New RectangleF(0, 0, rPlot.Height, szTitle.Height), oFormat)
                    End If
                End Using
                g.Restore(oState)
            End If
        End Sub

        ''' <summary>
        ''' The major grid line across the plot and the major tick mark outside it, each when enabled.
        ''' </summary>
        Private Sub GridLine(g As Graphics, oAxis As Axis, x1 As Single, y1 As Single, x2 As Single, y2 As Single, tx1 As Single, ty1 As Single, tx2 As Single, ty2 As Single)
            ' Minor grid lines and minor tick marks are never drawn, even when enabled, unlike the
            ' library.
            If oAxis.MajorGrid.Enabled Then
                Using oPen As New Pen(oAxis.MajorGrid.LineColor)
                    g.DrawLine(oPen, x1, y1, x2, y2)
                End Using
            End If
            If oAxis.MajorTickMark.Enabled Then
                Using oPen As New Pen(oAxis.MajorTickMark.LineColor)
                    g.DrawLine(oPen, tx1, ty1, tx2, ty2)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' The axis' own Minimum and Maximum where set, else the data's range, widened to round
        ''' steps when bRound (and to zero for columns); about five labels.
        ''' </summary>
        Private Function MakeScale(oAxis As Axis, oValues As List(Of Double), bFromZero As Boolean, bRound As Boolean) As Scale
            Dim sScale As New Scale
            Dim fMin As Double = If(oValues.Count > 0, oValues.Min, 0)
            Dim fMax As Double = If(oValues.Count > 0, oValues.Max, 1)
            If bFromZero Then
                fMin = Math.Min(fMin, 0)
                fMax = Math.Max(fMax, 0)
            End If
            If Not Double.IsNaN(oAxis.Minimum) Then fMin = oAxis.Minimum
            If Not Double.IsNaN(oAxis.Maximum) Then fMax = oAxis.Maximum
            If fMax <= fMin Then
                Dim fPad As Double = If(fMin = 0, 1, Math.Abs(fMin) * 0.1)
                If Double.IsNaN(oAxis.Minimum) Then fMin -= fPad
                If Double.IsNaN(oAxis.Maximum) OrElse fMax <= fMin Then fMax = fMin + 2 * fPad
            End If
            ' A set Interval is not used as the step here, as it is in the library; the step is
            ' always 1, 2, 5 or 10 times a power of ten.
            Dim fRaw As Double = (fMax - fMin) / 5
            Dim fMagnitude As Double = Math.Pow(10, Math.Floor(Math.Log10(fRaw)))
            Dim fStep As Double = fMagnitude * If(fRaw / fMagnitude > 5, 10, If(fRaw / fMagnitude > 2, 5, If(fRaw / fMagnitude > 1, 2, 1)))
            If bRound AndAlso Double.IsNaN(oAxis.Minimum) Then fMin = Math.Floor(fMin / fStep) * fStep
            If bRound AndAlso Double.IsNaN(oAxis.Maximum) Then fMax = Math.Ceiling(fMax / fStep) * fStep
            sScale.Min = fMin
            sScale.Max = fMax
            Dim v As Double = Math.Ceiling(fMin / fStep) * fStep
            While v <= fMax + fStep / 1000
                sScale.Ticks.Add(v)
                v += fStep
            End While
            Return sScale
        End Function

        Private Function AxisText(v As Double, sFormat As String, bDate As Boolean) As String
            If bDate Then
                If v < -657435 OrElse v > 2958465 Then Return ""
                Return Date.FromOADate(v).ToString(If(sFormat = "", "g", sFormat))
            End If
            Return Math.Round(v, 10).ToString(If(sFormat = "", "G6", sFormat))
        End Function

        Private Function LabelWidth(g As Graphics, oAxis As Axis, sScale As Scale, bDate As Boolean) As Integer
            Dim fWidth As Single = 0
            For Each v As Double In sScale.Ticks
                fWidth = Math.Max(fWidth, g.MeasureString(AxisText(v, oAxis.LabelStyle.Format, bDate), oAxis.LabelStyle.Font).Width)
            Next
            Return CInt(Math.Ceiling(fWidth)) + GAP
        End Function

        Private Function TitleRoom(g As Graphics, oAxis As Axis) As Integer
            If oAxis.Title = "" Then Return 0
            Return CInt(Math.Ceiling(g.MeasureString(oAxis.Title, oAxis.TitleFont).Height)) + GAP
        End Function

        ''' <summary>
        ''' Columns side by side fill 80% of the narrowest gap between two x values.
        ''' </summary>
        Private Function ColumnWidth(oColumns As List(Of Series), fnX As Func(Of Double, Single)) As Single
            If oColumns.Count = 0 Then Return 0
            Dim oXs As List(Of Single) = oColumns.SelectMany(Function(s) s.Points).Select(Function(p) fnX(p.XValue)).Distinct.OrderBy(Function(x) x).ToList
            Dim fGap As Single = 20
            For i As Integer = 1 To oXs.Count - 1
                fGap = Math.Min(fGap, oXs(i) - oXs(i - 1))
            Next
            Return Math.Max(1, fGap * 0.8F / oColumns.Count)
        End Function

        Private Function SeriesColor(oSeries As Series, iIndex As Integer) As Color
            If Not oSeries.Color.IsEmpty Then Return oSeries.Color
            Return oPalette(iIndex Mod oPalette.Length)
        End Function

        Private Sub FillBack(g As Graphics, rFill As Rectangle, cBack As Color, cSecondary As Color, eGradient As GradientStyle)
            If cBack.IsEmpty OrElse rFill.Width <= 0 OrElse rFill.Height <= 0 Then Return
            If eGradient = GradientStyle.TopBottom AndAlso Not cSecondary.IsEmpty Then
                Using oBrush As New LinearGradientBrush(rFill, cBack, cSecondary, LinearGradientMode.Vertical)
                    g.FillRectangle(oBrush, rFill)
                End Using
            Else
                Using oBrush As New SolidBrush(cBack)
                    g.FillRectangle(oBrush, rFill)
                End Using
            End If
        End Sub

        Private Function Dash(eStyle As ChartDashStyle) As DashStyle
            Return If(eStyle = ChartDashStyle.Dash, DashStyle.Dash, DashStyle.Solid)
        End Function

        Private Function Horizontal(eAlignment As ContentAlignment) As StringAlignment
            Select Case eAlignment
                Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                    Return StringAlignment.Near
                Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                    Return StringAlignment.Far
            End Select
            Return StringAlignment.Center
        End Function
    End Module

End Namespace
