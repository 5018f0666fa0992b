Option Strict Off

Imports ILNumerics
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.DataVisualization.Charting


Partial Public Class Test_ELLETEC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Resets and lays out the result charts before any measurement is plotted. It first walks the
    ''' controls named Chart1 to Chart30 anywhere in the form's control tree, empties every series
    ''' and trims each chart down to its first series. Eighteen With blocks then give Chart1 to
    ''' Chart18 a bold title, linear axes with fixed ranges, major and minor grids, series names and
    ''' hover tooltips. Charts 1 to 10 share a frequency layout in GHz and dB, charts 11 to 16 a
    ''' time layout in ns and Ohms, and charts 17 and 18 a time layout against Rho. Charts 15, 16
    ''' and 18 then get a second orange series, which relies on the trimming pass having run earlier
    ''' in the same call, and every block ends by seeding Series(0) with two points.
    ''' </summary>
    Sub SetUpBasicCharts()
        ' Holds the name of the second series that is looked up or added in Chart15, Chart16 and
        ' Chart18. It is declared Object, so each use relies on Option Strict Off to pass it where
        ' a series name is expected.
        Dim secondSeriesName As Object
        ' Checks the names Chart1 to Chart30, which is more than the eighteen charts set up below,
        ' so any further charts with such names are also emptied and trimmed. A name with no
        ' matching control is skipped.
        For chartIndex = 1 To 30

            Dim chartName = "Chart" & chartIndex
            ' Passing True makes Find search nested containers too, so charts placed inside panels
            ' or tab pages are found. It returns an empty array, not Nothing, when no control has
            ' the name.
            Dim foundControls = Me.Controls.Find(chartName, True)

            ' AndAlso stops before foundControls(0) is read on an empty result. The type test
            ' skips a control that has a matching name but is not a Chart, which DirectCast would
            ' otherwise reject with an exception.
            If foundControls.Length > 0 AndAlso TypeOf foundControls(0) Is Chart Then

                Dim ch = DirectCast(foundControls(0), Chart)
                ' Every series is emptied first, including the ones about to be removed, so
                ' Series(0) starts with no points before the blocks below seed it.
                For iC = 0 To ch.Series.Count - 1
                    ch.Series(iC).Points.Clear()
                Next

                ' The upper bound is evaluated once when the loop starts. A chart with four series
                ' runs iC from 1 to 3 and removes the last series three times, leaving only
                ' Series(0); a chart with one series skips the loop. Series(0) must survive,
                ' because every block below indexes it and assumes it exists on Chart1 to Chart18.
                For iC = 1 To ch.Series.Count - 1
                    ch.Series.RemoveAt(ch.Series.Count - 1)
                Next
            End If

        Next

        '---------------------  
        With Chart1
            ' The chart is hidden while its title, axes and series are rebuilt, and shown again
            ' once the layout is set.
            .Visible = False
            ' Clearing first makes the title added next Titles(0), so repeated calls do not stack
            ' titles.
            .Titles.Clear()

            .Titles.Add("Insertion Loss")

            ' The same bold 12 point font is used for the chart title and both axis titles in
            ' every block.
            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            ' Keeps the label font size equal across the axes when the chart auto-fits its labels.
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            ' Only the primary Y axis is used, so the secondary Y axis is switched off.
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            ' FastLine draws a plain connected line. Blue is the color of the main trace on every
            ' chart.
            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            ' Both axes are linear, so each 5 GHz step takes the same width on X and each 5 dB
            ' step the same height on Y.
            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            ' A fixed X range of 0 to 80 GHz with a major step of 5 gives 17 labelled gridlines:
            ' 0, 5, 10 and so on up to 80. Fixed limits stop the axis from rescaling to whatever
            ' data is plotted later.
            .ChartAreas(0).AxisX.Maximum = 80
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 5

            ' Y spans -60 dB at the bottom to 0 dB at the top. With the step of 5 set below, that
            ' gives 13 labels.
            .ChartAreas(0).AxisY.Maximum = 0
            .ChartAreas(0).AxisY.Minimum = -60

            ' The axis is not reversed, so values grow upward and 0 dB is the top edge.
            .ChartAreas(0).AxisY.IsReversed = False

            .ChartAreas(0).AxisY.Interval = 5

            ' Minor gridlines every 1 GHz give four light green lines between each pair of 5 GHz
            ' major lines, for example at 1, 2, 3 and 4.
            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1 '1GHz
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            ' Likewise, minor lines every 1 dB on Y give four lines between each pair of major
            ' lines.
            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            ' Renaming Series(0), rather than adding a new series, reuses the one series kept by
            ' the trimming pass.
            .Series(0).Name = "SDD21"

            .ChartAreas(0).AxisX.Title = "Frequency(GHz)"
            .ChartAreas(0).AxisY.Title = "dB"

            .Visible = True

            ' Runs over every series the chart has at this point, so each one gets the same hover
            ' text. #VALX{0.00} and #VALY{0.00} print the point's X and Y with two decimals: a
            ' point at X=12.345 and Y=-3.2 shows 12.35GHz and -3.20dB.
            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.00}GHz,     #VALY{0.00}dB "
            Next

            ' Seeds Series(0) with two points at 1 and 10 GHz, both at Y=10 dB, which lies above
            ' the 0 dB axis maximum set earlier.
            .Series(0).Points.AddXY(1, 10)
            .Series(0).Points.AddXY(10, 10)

        End With

        '-----------
        With Chart2
            ' This return loss chart for SDD11 matches Chart1 setting for setting. A layout change
            ' made in one block must be repeated in each of the others to keep the charts alike.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Return Loss")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 80
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 5

            .ChartAreas(0).AxisY.Maximum = 0
            .ChartAreas(0).AxisY.Minimum = -60

            .ChartAreas(0).AxisY.IsReversed = False

            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1 '1GHz
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            ' Only the title and this series name differ from Chart1.
            .Series(0).Name = "SDD11"
            .ChartAreas(0).AxisX.Title = "Frequency(GHz)"
            .ChartAreas(0).AxisY.Title = "dB"

            .Visible = True

            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.00}GHz,     #VALY{0.00}dB "
            Next

            ' These are the same two seed points as on Chart1, at Y=10 above the 0 dB top of the
            ' axis.
            .Series(0).Points.AddXY(1, 10)
            .Series(0).Points.AddXY(10, 10)

        End With

        '-----------
        With Chart3
            ' This second return loss chart is identical to Chart2, except that Series(0) is named
            ' SDD22.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Return Loss")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 80
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 5

            .ChartAreas(0).AxisY.Maximum = 0
            .ChartAreas(0).AxisY.Minimum = -60

            .ChartAreas(0).AxisY.IsReversed = False

            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1 '1GHz
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "SDD22"
            .ChartAreas(0).AxisX.Title = "Frequency(GHz)"
            .ChartAreas(0).AxisY.Title = "dB"

            .Visible = True

            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.00}GHz,     #VALY{0.00}dB "
            Next

            .Series(0).Points.AddXY(1, 10)
            .Series(0).Points.AddXY(10, 10)

        End With

        '-------------

        With Chart4
            .Visible = False
            .Titles.Clear()

            ' This mode conversion chart for SCD21 uses the same frequency and dB layout as
            ' Chart1.
            .Titles.Add("Mode Conversion")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 80
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 5

            .ChartAreas(0).AxisY.Maximum = 0
            .ChartAreas(0).AxisY.Minimum = -60

            .ChartAreas(0).AxisY.IsReversed = False

            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1 '1GHz
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "SCD21"
            .ChartAreas(0).AxisX.Title = "Frequency(GHz)"
            .ChartAreas(0).AxisY.Title = "dB"

            .Visible = True

            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.00}GHz,     #VALY{0.00}dB "
            Next

            ' As on the charts before it, the seed points sit at 1 and 10 GHz with Y=10, above the
            ' top of the axis.
            .Series(0).Points.AddXY(1, 10)
            .Series(0).Points.AddXY(10, 10)

        End With

        '-----------
        With Chart5
            ' Mode conversion return loss for SCD11; Chart6 repeats this block with SCD22.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Mode Conversion Return Loss")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 80
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 5

            .ChartAreas(0).AxisY.Maximum = 0
            .ChartAreas(0).AxisY.Minimum = -60

            .ChartAreas(0).AxisY.IsReversed = False

            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1 '1GHz
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "SCD11"
            .ChartAreas(0).AxisX.Title = "Frequency(GHz)"
            .ChartAreas(0).AxisY.Title = "dB"

            .Visible = True

            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.00}GHz,     #VALY{0.00}dB "
            Next

            .Series(0).Points.AddXY(1, 10)
            .Series(0).Points.AddXY(10, 10)

        End With

        '-----------
        With Chart6
            ' This block is the same as Chart5 except for the series name, SCD22.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Mode Conversion Return Loss")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 80
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 5

            .ChartAreas(0).AxisY.Maximum = 0
            .ChartAreas(0).AxisY.Minimum = -60

            .ChartAreas(0).AxisY.IsReversed = False

            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1 '1GHz
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "SCD22"
            .ChartAreas(0).AxisX.Title = "Frequency(GHz)"
            .ChartAreas(0).AxisY.Title = "dB"

            .Visible = True

            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.00}GHz,     #VALY{0.00}dB "
            Next

            .Series(0).Points.AddXY(1, 10)
            .Series(0).Points.AddXY(10, 10)

        End With

        '-----------
        With Chart7
            ' Common mode return loss for SCC11, with a shallower Y range than the charts before
            ' it.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Common Mode Return Loss")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 80
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 5

            ' Y runs from -40 to 0 dB here instead of -60. With the step of 5 that gives 9 labels,
            ' and each 1 dB minor step gets half again as much height as on the -60 dB charts.
            .ChartAreas(0).AxisY.Maximum = 0
            .ChartAreas(0).AxisY.Minimum = -40

            .ChartAreas(0).AxisY.IsReversed = False

            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1 '1GHz
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "SCC11"
            .ChartAreas(0).AxisX.Title = "Frequency(GHz)"
            .ChartAreas(0).AxisY.Title = "dB"

            .Visible = True

            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.00}GHz,     #VALY{0.00}dB "
            Next

            .Series(0).Points.AddXY(1, 10)
            .Series(0).Points.AddXY(10, 10)

        End With

        '-----------
        With Chart8
            ' This block has the same layout as Chart7, with the series named SCC22 and the same
            ' -40 to 0 dB range.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Common Mode Return Loss")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 80
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 5

            .ChartAreas(0).AxisY.Maximum = 0
            .ChartAreas(0).AxisY.Minimum = -40

            .ChartAreas(0).AxisY.IsReversed = False

            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1 '1GHz
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "SCC22"
            .ChartAreas(0).AxisX.Title = "Frequency(GHz)"
            .ChartAreas(0).AxisY.Title = "dB"

            .Visible = True

            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.00}GHz,     #VALY{0.00}dB "
            Next

            .Series(0).Points.AddXY(1, 10)
            .Series(0).Points.AddXY(10, 10)

        End With

        '-----------
        With Chart9
            ' Plots the trace named SCD21-SDD21 on the same -60 to 0 dB layout as Chart1. The name
            ' only labels the trace; no subtraction happens in this method.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Mode Conversion IL Minus Differential IL")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 80
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 5

            .ChartAreas(0).AxisY.Maximum = 0
            .ChartAreas(0).AxisY.Minimum = -60

            .ChartAreas(0).AxisY.IsReversed = False

            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1 '1GHz
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "SCD21-SDD21"
            .ChartAreas(0).AxisX.Title = "Frequency(GHz)"
            .ChartAreas(0).AxisY.Title = "dB"

            .Visible = True

            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.00}GHz,     #VALY{0.00}dB "
            Next

            .Series(0).Points.AddXY(1, 10)
            .Series(0).Points.AddXY(10, 10)
        End With

        '-----------
        With Chart10
            ' Insertion loss deviation is the only frequency chart whose Y axis is centred on
            ' zero.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Insertion Loss Deviation")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 80
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 5

            ' Y spans -20 to +20 dB, so deviations of either sign fit. With the step of 5 that
            ' gives 9 labels: -20, -15 and so on up to 20.
            .ChartAreas(0).AxisY.Maximum = 20
            .ChartAreas(0).AxisY.Minimum = -20

            .ChartAreas(0).AxisY.IsReversed = False

            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1 '1GHz
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "ILD"
            .ChartAreas(0).AxisX.Title = "Frequency(GHz)"
            .ChartAreas(0).AxisY.Title = "dB"

            .Visible = True

            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.00}GHz,     #VALY{0.00}dB "
            Next

            ' The seed points sit at Y=100 dB, far above the 20 dB top of this axis.
            .Series(0).Points.AddXY(1, 100)
            .Series(0).Points.AddXY(10, 100)
        End With

        '-------------
        With Chart11
            ' This is the first of the time-domain charts: X is time in ns and Y is impedance in
            ' Ohms.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Differential Impedance")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            ' X runs from 0 to 20 ns with major lines every 2 ns, which gives 11 labels. The minor
            ' lines every 1 ns set below put one line between each pair.
            .ChartAreas(0).AxisX.Maximum = 20
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 2

            ' Y spans 50 to 130 Ohms in steps of 5, which gives 17 labels. IsReversed is not set
            ' in this block, so it keeps whatever value the chart already had.
            .ChartAreas(0).AxisY.Maximum = 130
            .ChartAreas(0).AxisY.Minimum = 50
            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "ZDD11"
            .ChartAreas(0).AxisX.Title = "Time(ns)"
            .ChartAreas(0).AxisY.Title = "Ohms"
            .Visible = True

            For iC = 0 To .Series.Count - 1
                ' Three decimals on X resolve time to the picosecond, so X=1.23456 shows as
                ' 1.235ns. Y keeps two decimals with the Ohms suffix.
                .Series(iC).ToolTip = " #VALX{0.000}ns,     #VALY{0.00}Ohms "
            Next

            ' The seed points at Y=0 Ohms lie below the 50 Ohm axis minimum.
            .Series(0).Points.AddXY(1, 0)
            .Series(0).Points.AddXY(10, 0)
        End With

        '-------------
        With Chart12
            ' This block is the same as Chart11, with the series named ZDD22.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Differential Impedance")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 20
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 2

            .ChartAreas(0).AxisY.Maximum = 130
            .ChartAreas(0).AxisY.Minimum = 50
            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "ZDD22"
            .ChartAreas(0).AxisX.Title = "Time(ns)"
            .ChartAreas(0).AxisY.Title = "Ohms"
            .Visible = True

            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.000}ns,     #VALY{0.00}Ohms "
            Next

            .Series(0).Points.AddXY(1, 0)
            .Series(0).Points.AddXY(10, 0)
        End With

        '-------------
        With Chart13
            ' Common mode impedance for ZCC11, using the same 0 to 20 ns time axis as Chart11.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Common Mode Impedance")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 20
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 2

            ' Y spans 10 to 50 Ohms, lower than the differential range, with 9 labels at steps of
            ' 5.
            .ChartAreas(0).AxisY.Maximum = 50
            .ChartAreas(0).AxisY.Minimum = 10
            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "ZCC11"
            .ChartAreas(0).AxisX.Title = "Time(ns)"
            .ChartAreas(0).AxisY.Title = "Ohms"
            .Visible = True

            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.000}ns,     #VALY{0.00}Ohms "
            Next

            ' The seed points at Y=0 lie below the 10 Ohm minimum of this axis.
            .Series(0).Points.AddXY(1, 0)
            .Series(0).Points.AddXY(10, 0)
        End With
        '-----------
        With Chart14
            ' This block is the same as Chart13, with the series named ZCC22.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Common Mode Impedance")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 20
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 2

            .ChartAreas(0).AxisY.Maximum = 50
            .ChartAreas(0).AxisY.Minimum = 10
            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "ZCC22"
            .ChartAreas(0).AxisX.Title = "Time(ns)"
            .ChartAreas(0).AxisY.Title = "Ohms"
            .Visible = True

            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.000}ns,     #VALY{0.00}Ohms "
            Next

            .Series(0).Points.AddXY(1, 0)
            .Series(0).Points.AddXY(10, 0)
        End With

        '-------------
        With Chart15
            ' Single-ended impedance is the first chart with two traces: Z11 on Series(0) and Z33
            ' on a second series.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Single-End Impedance")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 20
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 2

            ' Y spans 30 to 80 Ohms in steps of 5, which gives 11 labels.
            .ChartAreas(0).AxisY.Maximum = 80
            .ChartAreas(0).AxisY.Minimum = 30
            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "Z11"
            ' The second trace is found or created by name, so the code works whether or not the
            ' chart already has that series.
            secondSeriesName = "Z33"
            ' FindByName returns Nothing when no series has the name, and Contains(Nothing) is
            ' then False. After the trimming pass at the top, only Series(0) remains and it is now
            ' named Z11, so on this path the Else branch runs and adds Z33.
            If .Series.Contains(.Series.FindByName(secondSeriesName)) Then
                ' If the series is already there, only its points are emptied; its type and color
                ' are left as they are.
                .Series.Item(secondSeriesName).Points.Clear()
            Else
                ' The added series uses FastLine and orange, so the second trace stands apart from
                ' the blue Series(0).
                .Series.Add(secondSeriesName)
                .Series.Item(secondSeriesName).ChartType = SeriesChartType.FastLine
                .Series.Item(secondSeriesName).Color = Color.Orange
            End If

            .ChartAreas(0).AxisX.Title = "Time(ns)"
            .ChartAreas(0).AxisY.Title = "Ohms"
            .Visible = True

            ' This loop runs after the second series is added, so Z33 also gets the tooltip.
            ' Adding it after the loop would leave it with none.
            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.000}ns,     #VALY{0.00}Ohms "
            Next

            ' Only Series(0) is seeded, so Z33 starts with no points.
            .Series(0).Points.AddXY(1, 0)
            .Series(0).Points.AddXY(10, 0)
        End With

        '-----------
        With Chart16
            ' This block is the same as Chart15, with Z22 on Series(0) and Z44 as the orange
            ' second trace.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Single-End Impedance")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 20
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 2

            .ChartAreas(0).AxisY.Maximum = 80
            .ChartAreas(0).AxisY.Minimum = 30
            .ChartAreas(0).AxisY.Interval = 5

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 1
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "Z22"
            ' Found or created the same way as Z33 on Chart15; after the trimming pass the Else
            ' branch adds it.
            secondSeriesName = "Z44"
            If .Series.Contains(.Series.FindByName(secondSeriesName)) Then
                .Series.Item(secondSeriesName).Points.Clear()
            Else
                .Series.Add(secondSeriesName)
                .Series.Item(secondSeriesName).ChartType = SeriesChartType.FastLine
                .Series.Item(secondSeriesName).Color = Color.Orange
            End If
            .ChartAreas(0).AxisX.Title = "Time(ns)"
            .ChartAreas(0).AxisY.Title = "Ohms"
            .Visible = True

            ' Covers both Z22 and Z44, since Z44 was added above.
            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.000}ns,     #VALY{0.00}Ohms "
            Next

            .Series(0).Points.AddXY(1, 0)
            .Series(0).Points.AddXY(10, 0)
        End With


        '-----------
        With Chart17
            ' Transmission delay for the differential pair, with a 0 to 20 ns time axis and a Y
            ' axis titled Rho.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Time Domain Transmission Delay_Differential")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 20
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 2

            ' Y spans -0.2 to 1.2 with major steps of 0.2, which gives 8 labels. The minor step of
            ' 0.04 set below splits each major step into five.
            .ChartAreas(0).AxisY.Maximum = 1.2
            .ChartAreas(0).AxisY.Minimum = -0.2
            .ChartAreas(0).AxisY.Interval = 0.2

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 0.04
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "TDT delay"
            .ChartAreas(0).AxisX.Title = "Time(ns)"
            .ChartAreas(0).AxisY.Title = "Rho"
            .Visible = True

            For iC = 0 To .Series.Count - 1
                ' Y is shown with two decimals and the suffix V, and X with three decimals in ns.
                .Series(iC).ToolTip = " #VALX{0.000}ns,     #VALY{0.00}V "
            Next

            ' The seed points at Y=10 lie above the 1.2 top of this axis.
            .Series(0).Points.AddXY(1, 10)
            .Series(0).Points.AddXY(10, 10)

        End With

        '-----------
        With Chart18
            ' Single-ended transmission delay with two traces: T21 on Series(0) and T43 as a
            ' second orange series.
            .Visible = False
            .Titles.Clear()

            .Titles.Add("Time Domain Transmission Delay_Single End")

            .Titles(0).Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).IsSameFontSizeForAllAxes = True

            .ChartAreas(0).AxisX.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY.TitleFont = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)
            .ChartAreas(0).AxisY2.Enabled = AxisEnabled.False

            .Series(0).ChartType = SeriesChartType.FastLine
            .Series(0).Color = Color.Blue

            .ChartAreas(0).AxisX.IsLogarithmic = False
            .ChartAreas(0).AxisY.IsLogarithmic = False

            .ChartAreas(0).AxisX.Maximum = 20
            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Interval = 2

            ' Y is symmetric, from -1.2 to 1.2 in steps of 0.2, which gives 13 labels. The minor
            ' step of 0.02 gives ten minor intervals per major step.
            .ChartAreas(0).AxisY.Maximum = 1.2
            .ChartAreas(0).AxisY.Minimum = -1.2
            .ChartAreas(0).AxisY.Interval = 0.2

            .ChartAreas(0).AxisX.MinorGrid.Enabled = True
            .ChartAreas(0).AxisX.MinorGrid.Interval = 1
            .ChartAreas(0).AxisX.MinorGrid.LineColor = Color.LightGreen

            .ChartAreas(0).AxisY.MinorGrid.Interval = 0.02
            .ChartAreas(0).AxisY.MinorGrid.Enabled = True
            .ChartAreas(0).AxisY.MinorGrid.LineColor = Color.LightGreen

            .Series(0).Name = "T21"
            ' Found or created the same way as Z33 on Chart15; after the trimming pass the Else
            ' branch adds T43.
            secondSeriesName = "T43"
            If .Series.Contains(.Series.FindByName(secondSeriesName)) Then
                .Series.Item(secondSeriesName).Points.Clear()
            Else
                .Series.Add(secondSeriesName)
                .Series.Item(secondSeriesName).ChartType = SeriesChartType.FastLine
                .Series.Item(secondSeriesName).Color = Color.Orange
            End If

            .ChartAreas(0).AxisX.Title = "Time(ns)"
            .ChartAreas(0).AxisY.Title = "Rho"
            .Visible = True

            ' Runs after T43 is added, so both traces share the same hover text.
            For iC = 0 To .Series.Count - 1
                .Series(iC).ToolTip = " #VALX{0.000}ns,     #VALY{0.00}V "
            Next

            ' Only T21 on Series(0) is seeded, at Y=10 above the 1.2 top of the axis; T43 stays
            ' empty.
            .Series(0).Points.AddXY(1, 10)
            .Series(0).Points.AddXY(10, 10)
        End With
    End Sub


End Class
