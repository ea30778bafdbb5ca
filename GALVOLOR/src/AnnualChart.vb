' Builds a 52-week annual chart from integer totals, styles it, saves it as a JPEG and returns an
' HTML table cell that shows that image. PopulateAnnual scales the totals by 100, chooses a chart
' type from words in the label, and labels selected peaks and troughs. The shared counter
' gAnnualModulo switches the image name between two files on each call. The returned tag and the
' saved file use the same suffix.
Option Explicit On 

Imports System.Windows.Forms.DataVisualization.Charting

Public Class AnnualChart
    ''' <summary>
    ''' Returns an HTML "&lt;td&gt;&lt;img ...&gt;&lt;/td&gt;" fragment, or "" if anything throws;
    ''' the chart image is written to disk as a side effect.
    ''' </summary>
    Public Function PopulateAnnual(ByVal sLabel As String, ByVal iMax As Integer, ByVal iChartMin As Integer, ByVal isum() As Integer) As String
        Dim i As Integer, j As Short, k As Integer
        Dim ix As Integer
        Dim iChartMaxPercent As Short
        Dim iChartMaxValue As Integer
        Dim dPercent() As Double
        Dim dtOne As Date
        Dim bBackGround As Boolean
        Dim iUpDown As Integer
        Dim GetMyImage As String


        Try


            ' iDimm is the last index of isum; the loops stop at iDimm - 1, so the last element's
            ' own value is never plotted.
            Dim iDimm As Short = isum.Length - 1

            Dim sMonths() As String = {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}
            ReDim dPercent(iDimm)
            Dim intX(iDimm) As Short

            i = 2060
            For j = 0 To iDimm - 1
                intX(j) = j
                ' Each raw total is divided by 100 for display, e.g. 1234 becomes 12.34.
                dPercent(j) = isum(j) / 100
                If isum(j) > iChartMaxValue Then iChartMaxValue = isum(j)
            Next j

            iChartMaxPercent = 0
            ' Decimal places shrink as iMax grows: iMax 7 keeps 3, 42 keeps 2, 850 keeps 1, and
            ' 1000 or more keeps 0 (e.g. iMax 850 rounds 12.34 to 12.3).
            If iMax < 10000 Then
                If iMax < 1000 Then
                    If iMax < 100 Then
                        If iMax < 10 Then
                            iChartMaxPercent = 3
                        Else
                            iChartMaxPercent = 2
                        End If
                    Else
                        iChartMaxPercent = 1
                    End If
                Else
                    iChartMaxPercent = 0
                End If
            End If

            For j = 0 To iDimm - 1
                dPercent(j) = Math.Round(dPercent(j), iChartMaxPercent)
            Next j
            ' The final point copies the one before it, so the plotted line or columns run on to
            ' the end of the axis.
            dPercent(iDimm) = dPercent(iDimm - 1)
            intX(iDimm) = iDimm

            ' Labels containing any of these words are drawn as gradient columns; all others are
            ' drawn as a plain line.
            bBackGround = InStr(sLabel, "ON") > 0 Or InStr(sLabel, "Cumulative") > 0 Or InStr(sLabel, "Water") > 0 Or InStr(sLabel, "Meter") > 0

            With Chart1.Series("Default")
                ' Binding must happen before the labelling loop, which addresses points by index
                ' through Points.Item(j).
                .Points.DataBindXY(intX, dPercent)
                'populate chart
                If bBackGround Then
                    .ChartType = DataVisualization.Charting.SeriesChartType.Column
                    .BackSecondaryColor = Color.MidnightBlue
                    .BackGradientStyle = GradientStyle.TopBottom
                Else
                    .ChartType = DataVisualization.Charting.SeriesChartType.Line
                    .BackSecondaryColor = Color.WhiteSmoke
                    .BackGradientStyle = GradientStyle.None
                End If
                .Color = Color.WhiteSmoke
                .BorderColor = Color.Black
                .BorderWidth = 1
                .BorderDashStyle = ChartDashStyle.Solid
                .EmptyPointStyle.BorderWidth = 0
                .EmptyPointStyle.MarkerStyle = DataVisualization.Charting.MarkerStyle.None
                .SmartLabelStyle.Enabled = True
                .SmartLabelStyle.AllowOutsidePlotArea = LabelOutsidePlotAreaStyle.No

            End With

            With Chart1.ChartAreas("Default")
                .BackColor = Color.RoyalBlue
                .BackSecondaryColor = Color.MidnightBlue
                .BackGradientStyle = GradientStyle.TopBottom
                .BorderColor = Color.RoyalBlue
                .BorderDashStyle = ChartDashStyle.Solid
                .BorderWidth = 1
                .ShadowOffset = 0
                .AxisX.Interval = 1
                .AxisX.IntervalType = DateTimeIntervalType.Weeks
                .AxisX.IntervalAutoMode = DataVisualization.Charting.IntervalAutoMode.VariableCount
                .AxisX.LabelStyle.Format = "MMM"
                ' X-axis labels are hidden by making them transparent; the month names come from
                ' the fixed AxisX.Title string instead.
                .AxisX.LabelStyle.ForeColor = Color.Transparent
                .AxisX.LabelStyle.Font = New Font("Verdana", 8, FontStyle.Regular)
                .AxisX.IntervalOffset = 2
                .AxisX.IntervalOffsetType = DateTimeIntervalType.Weeks
                .AxisX.Enabled = AxisEnabled.Auto
                .AxisX.MinorGrid.Enabled = False
                .AxisX.MajorGrid.Enabled = False
                .AxisX.MinorTickMark.Enabled = False
                .AxisX.MajorTickMark.Enabled = False
                .AxisX.Title = "Jan   Feb   Mar   Apr   May   Jun   Jul   Aug   Sep   Oct   Nov   Dec"
                .AxisX.TitleAlignment = StringAlignment.Near
                .AxisX.TitleFont = New Font("Verdana", 8, FontStyle.Regular)
                .AxisX.TitleForeColor = Color.WhiteSmoke
                .AxisY.Enabled = AxisEnabled.Auto
                .AxisY.MinorGrid.Enabled = False
                .AxisY.MajorGrid.Enabled = True
                .AxisY.MinorTickMark.Enabled = True
                .AxisY.MajorTickMark.Enabled = True
                ' NaN lets the chart choose its own Y range from the bound data.
                .AxisY.Minimum = Double.NaN
                .AxisY.Maximum = Double.NaN
                .AxisY.Title = sLabel
                .AxisY.TitleFont = New Font("Verdana", 9, FontStyle.Regular)
                .AxisY.TitleForeColor = Color.WhiteSmoke
                .AxisY.LabelStyle.ForeColor = Color.WhiteSmoke
                .AxisY.LabelStyle.Font = New Font("Verdana", 9, FontStyle.Regular)
            End With


            i = 1810
            Dim sHtml As New FastString
            i = 1820
            i = 1830
            i = 1840
            'OK at this point we are ready to plot values
            i = 1860
            sHtml.Add("<td>")
            ' The counter alternates 0, 1, 0, ... across calls, and the same value names the file
            ' saved at the end.
            gAnnualModulo = (gAnnualModulo + 1) Mod 2
            sHtml.Add("<img src='/dalraTo/annual" & gAnnualModulo & ".jpg'>")

            i = 1930
            sHtml.Add("</td>")
            i = 2030



            'check if we write label - make sure at least ?%vertical ticks away
            iUpDown = (iMax - iChartMin) / 30
            i = 2040
            ' k holds the last labelled raw value and ix its week. The seeds -iMax and -5 make j -
            ' ix > 1 true for every j, so the first turning point found is always labelled.
            k = -iMax
            i = 2050
            ix = -5
            dtOne = New Date(2000, 1, 1, 0, 0, 0)
            Dim iStart As Short = 0
            i = 2061
            ' Weeks 0 to 51 are checked and isum(j + 1) is read, so isum needs at least 53
            ' elements; week 0 is skipped because it has no predecessor.
            For j = 0 To 51
                i = 2070
                If j > 0 Then
                    i = 2080
                    ' And binds tighter than Or, so troughs (below the previous week, not above
                    ' the next) count only for line charts. Peaks (above the previous week, not
                    ' below the next) count for both chart types.
                    If (Not bBackGround) And ((isum(j) < isum(j - 1)) And (isum(j) <= isum(j + 1))) Or ((isum(j) > isum(j - 1)) And (isum(j) >= isum(j + 1))) Then
                        i = 2090
                        ' Points whose raw total equals iChartMin are never labelled.
                        If Not isum(j) = iChartMin Then
                            i = 2100
                            ' The threshold iUpDown is one thirtieth of the iMax - iChartMin
                            ' range. With iMax 3000 and iChartMin 0 it is 100, so a turning point
                            ' in the week right after the last label is shown only if its raw
                            ' value differs by more than 100.
                            If (Math.Abs(k - isum(j)) > iUpDown) Or (j - ix > 1) Then

                                Chart1.Series("Default").Points.Item(j).LabelForeColor = Color.WhiteSmoke
                                Chart1.Series("Default").Points.Item(j).Font = New Font("Tahoma", 8)
                                ' The label shows the point's scaled Y value, while the spacing
                                ' tests above use raw isum values.
                                Chart1.Series("Default").Points.Item(j).IsValueShownAsLabel = True


                                i = 2110
                                ' Remembering this point makes the next candidate compare against
                                ' it.
                                k = isum(j)
                                ix = j
                                i = 2120
                                i = 2130
                                i = 2140
                            End If
                            i = 2150
                        End If
                        i = 2160
                    End If
                    i = 2170
                End If
                i = 2220

            Next j

            i = 2640

            i = 2650
            ' The HTML is taken before the image is saved, but its file name already matches the
            ' suffix used below.
            GetMyImage = sHtml.Value
            i = 2660
            sHtml = Nothing

            With Chart1
                .BackColor = Color.MidnightBlue
                .BackSecondaryColor = Color.MidnightBlue
                .BackHatchStyle = ChartHatchStyle.None
                .BackGradientStyle = GradientStyle.None
                .BorderColor = Color.SlateBlue
                .BorderDashStyle = ChartDashStyle.Solid
                .BorderWidth = 1
                .Size = New System.Drawing.Size(480, 330)


                ' The JPEG goes under gDataPath\HTML\dalraTo with the same 0/1 suffix as the img
                ' tag.
                .SaveImage(gDataPath & "\HTML\dalraTo\annual" & gAnnualModulo & ".jpg", ChartImageFormat.Jpeg)
            End With


            Return GetMyImage


        Catch ex As Exception
            i = 2700
            ' Any failure is logged under "dalraTo" and the caller gets an empty string; the image
            ' may not have been saved.
            hsWritelogEx("dalraTo", "PopulateAnnual", ex.Message)
            Return ""
        End Try

    End Function
End Class
