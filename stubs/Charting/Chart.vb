' Replacement for System.Windows.Forms.DataVisualization.Charting, whose Mono assembly is an empty
' shell: the Chart control with the chart areas, axes, grids, series and titles the form uses,
' drawn through ZedGraph on screen and into SaveImage files.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text.RegularExpressions
Imports Zg = ZedGraph

Namespace System.Windows.Forms.DataVisualization.Charting

    Public Enum AxisEnabled
        Auto = 0
        [False] = 2
    End Enum

    Public Enum SeriesChartType
        FastLine = 6
    End Enum

    ''' <summary>
    ''' A chart control. Each paint builds a ZedGraph pane from the first chart area's axes, the
    ''' titles and the series, and draws it; SaveImage draws the same pane at the
    ''' control's size into a file. Hovering near a point shows the series' ToolTip with its
    ''' #VALX and #VALY keywords filled in.
    ''' </summary>
    Public Class Chart
        Inherits Control

        Private Shared ReadOnly Palette As Color() = {Color.FromArgb(65, 140, 240), Color.FromArgb(252, 180, 65),
            Color.FromArgb(224, 64, 10), Color.FromArgb(5, 100, 146), Color.FromArgb(191, 191, 191)}
        Private ReadOnly mToolTip As New ToolTip()
        Private mToolTipText As String = ""
        Private mPane As Zg.GraphPane
        Private mDirty As Boolean

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
            BackColor = Color.White
            ChartAreas = New ChartAreaCollection(Me)
            Series = New SeriesCollection(Me)
            Titles = New TitleCollection(Me)
        End Sub

        Public ReadOnly Property ChartAreas As ChartAreaCollection
        Public ReadOnly Property Series As SeriesCollection
        Public ReadOnly Property Titles As TitleCollection

        ''' <summary>
        ''' Writes the chart as drawn at its current size (300×300 before it is laid out).
        ''' </summary>
        Public Sub SaveImage(imageFileName As String, format As ImageFormat)
            Using picture As New Bitmap(Math.Max(Width, 1), Math.Max(Height, 1))
                Using g = Graphics.FromImage(picture)
                    Draw(g, New Rectangle(0, 0, picture.Width, picture.Height))
                End Using
                Using stream As New FileStream(imageFileName, FileMode.Create)
                    picture.Save(stream, format)
                End Using
            End Using
        End Sub

        Protected Overrides ReadOnly Property DefaultSize As Drawing.Size
            Get
                Return New Drawing.Size(300, 300)
            End Get
        End Property

        ''' <summary>
        ''' Called by the chart's parts when they change, so the control is painted again.
        ''' </summary>
        Friend Sub Changed()
            If Not mDirty Then
                mDirty = True
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            mDirty = False
            If Width > 1 AndAlso Height > 1 Then mPane = Draw(e.Graphics, ClientRectangle)
            MyBase.OnPaint(e)
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim text As String = ""
            Dim curve As Zg.CurveItem = Nothing
            Dim index As Integer
            If mPane IsNot Nothing AndAlso mPane.FindNearestPoint(e.Location, curve, index) Then
                Dim point = curve.Points(index)
                text = Regex.Replace(DirectCast(curve.Tag, Series).ToolTip, "#VAL([XY])(?:\{([^}]*)\})?",
                                     Function(m) If(m.Groups(1).Value = "X", point.X, point.Y).ToString(m.Groups(2).Value))
            End If
            If text <> mToolTipText Then
                mToolTipText = text
                If text = "" Then mToolTip.Hide(Me) Else mToolTip.Show(text, Me, e.X + 12, e.Y + 16)
            End If
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then mToolTip.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Private Function Draw(g As Graphics, bounds As Rectangle) As Zg.GraphPane
            Dim pane As New Zg.GraphPane(bounds, "", "", "")
            pane.IsFontsScaled = False
            pane.Border.IsVisible = False
            pane.Fill = New Zg.Fill(BackColor)
            pane.Chart.Fill = New Zg.Fill(Color.White)
            pane.Title.IsVisible = Titles.Count > 0
            If Titles.Count > 0 Then
                pane.Title.Text = String.Join(vbLf, Titles.Select(Function(t) t.Text))
                SetFont(pane.Title.FontSpec, Titles(0).Font)
            End If
            pane.Legend.IsVisible = False
            pane.Y2Axis.IsVisible = False
            If ChartAreas.Count = 0 Then
                ' With no chart area there is nothing to plot in: only the titles.
                pane.XAxis.IsVisible = False
                pane.YAxis.IsVisible = False
                pane.Chart.Border.IsVisible = False
                pane.Chart.Fill = New Zg.Fill(BackColor)
            Else
                ChartAreas(0).AxisX.Draw(pane.XAxis)
                ChartAreas(0).AxisY.Draw(pane.YAxis)
            End If
            For i = 0 To If(ChartAreas.Count = 0, -1, Series.Count - 1)
                Dim s = Series(i)
                Dim curve = pane.AddCurve(s.Name, s.Points.Values, If(s.Color.IsEmpty, Palette(i Mod Palette.Length), s.Color), Zg.SymbolType.None)
                curve.Tag = s
            Next
            pane.AxisChange(g)
            pane.Draw(g)
            Return pane
        End Function

        ''' <summary>
        ''' The chart's fonts default to Microsoft Sans Serif 8 pt, as the framework's do.
        ''' </summary>
        Friend Shared ReadOnly ChartFont As New Font("Microsoft Sans Serif", 8)

        ''' <summary>
        ''' Copies a font into a ZedGraph font spec. Unscaled ZedGraph fonts are sized in pixels,
        ''' so points are turned into pixels at 96 dpi.
        ''' </summary>
        Friend Shared Sub SetFont(spec As Zg.FontSpec, font As Font)
            spec.Family = font.FontFamily.Name
            spec.Size = font.SizeInPoints * 96 / 72
            spec.IsBold = font.Bold
            spec.IsItalic = font.Italic
            spec.Border.IsVisible = False
            spec.Fill.IsVisible = False
        End Sub
    End Class

    Public Class ChartArea
        Friend Owner As Chart

        Public Sub New()
            AxisX = New Axis(Me)
            AxisY = New Axis(Me)
            AxisY2 = New Axis(Me)
        End Sub

        Public ReadOnly Property AxisX As Axis
        Public ReadOnly Property AxisY As Axis
        Public ReadOnly Property AxisY2 As Axis

        ''' <summary>
        ''' The labels of all axes are drawn in one fixed font, so they always share one size.
        ''' </summary>
        Public Property IsSameFontSizeForAllAxes As Boolean
    End Class

    ''' <summary>
    ''' An axis: a fixed range where Minimum and Maximum are set (NaN leaves it automatic), labels
    ''' and major grid lines every Interval (0 for automatic), a title and a minor grid.
    ''' </summary>
    Public Class Axis
        Private ReadOnly mArea As ChartArea
        Private mMinimum As Double = Double.NaN
        Private mMaximum As Double = Double.NaN
        Private mInterval As Double
        Private mTitle As String = ""
        Private mTitleFont As Font = Chart.ChartFont
        Private mIsLogarithmic As Boolean
        Private mIsReversed As Boolean
        Private mEnabled As AxisEnabled

        Friend Sub New(area As ChartArea)
            mArea = area
            MinorGrid = New Grid(Me)
        End Sub

        Public ReadOnly Property MinorGrid As Grid

        Public Property Minimum As Double
            Get
                Return mMinimum
            End Get
            Set(value As Double)
                mMinimum = value
                Changed()
            End Set
        End Property

        Public Property Maximum As Double
            Get
                Return mMaximum
            End Get
            Set(value As Double)
                mMaximum = value
                Changed()
            End Set
        End Property

        Public Property Interval As Double
            Get
                Return mInterval
            End Get
            Set(value As Double)
                mInterval = value
                Changed()
            End Set
        End Property

        Public Property Title As String
            Get
                Return mTitle
            End Get
            Set(value As String)
                mTitle = value
                Changed()
            End Set
        End Property

        Public Property TitleFont As Font
            Get
                Return mTitleFont
            End Get
            Set(value As Font)
                mTitleFont = value
                Changed()
            End Set
        End Property

        Public Property IsLogarithmic As Boolean
            Get
                Return mIsLogarithmic
            End Get
            Set(value As Boolean)
                mIsLogarithmic = value
                Changed()
            End Set
        End Property

        Public Property IsReversed As Boolean
            Get
                Return mIsReversed
            End Get
            Set(value As Boolean)
                mIsReversed = value
                Changed()
            End Set
        End Property

        ''' <summary>
        ''' False hides the axis. The secondary Y axis is never drawn, as no series is put on it.
        ''' </summary>
        Public Property Enabled As AxisEnabled
            Get
                Return mEnabled
            End Get
            Set(value As AxisEnabled)
                mEnabled = value
                Changed()
            End Set
        End Property

        Friend Sub Changed()
            If mArea.Owner IsNot Nothing Then mArea.Owner.Changed()
        End Sub

        Friend Sub Draw(axis As Zg.Axis)
            axis.IsVisible = mEnabled <> AxisEnabled.False
            axis.Type = If(mIsLogarithmic, Zg.AxisType.Log, Zg.AxisType.Linear)
            axis.Title.Text = mTitle
            Chart.SetFont(axis.Title.FontSpec, mTitleFont)
            Chart.SetFont(axis.Scale.FontSpec, Chart.ChartFont)
            If Not Double.IsNaN(mMinimum) Then axis.Scale.Min = mMinimum
            If Not Double.IsNaN(mMaximum) Then axis.Scale.Max = mMaximum
            If mInterval > 0 Then axis.Scale.MajorStep = mInterval
            ' Labels start at a set minimum, as the framework's do, not at the interval's multiples.
            If mInterval > 0 AndAlso Not Double.IsNaN(mMinimum) Then axis.Scale.BaseTic = mMinimum
            axis.Scale.IsReverse = mIsReversed
            axis.Scale.MagAuto = False
            axis.MajorTic.IsInside = False
            axis.MajorTic.IsOpposite = False
            axis.MinorTic.IsAllTics = False
            axis.MajorGrid.IsVisible = True
            axis.MajorGrid.Color = Color.Black
            axis.MajorGrid.DashOff = 0
            axis.MajorGrid.IsZeroLine = False
            axis.MinorGrid.IsVisible = MinorGrid.Enabled
            axis.MinorGrid.Color = MinorGrid.LineColor
            axis.MinorGrid.DashOff = 0
            If MinorGrid.Interval > 0 Then axis.Scale.MinorStep = MinorGrid.Interval
        End Sub
    End Class

    ''' <summary>
    ''' The minor grid of an axis: lines every Interval (0 for automatic) in LineColor.
    ''' </summary>
    Public Class Grid
        Private ReadOnly mAxis As Axis
        Private mEnabled As Boolean
        Private mInterval As Double
        Private mLineColor As Color = Color.Black

        Friend Sub New(axis As Axis)
            mAxis = axis
        End Sub

        Public Property Enabled As Boolean
            Get
                Return mEnabled
            End Get
            Set(value As Boolean)
                mEnabled = value
                mAxis.Changed()
            End Set
        End Property

        Public Property Interval As Double
            Get
                Return mInterval
            End Get
            Set(value As Double)
                mInterval = value
                mAxis.Changed()
            End Set
        End Property

        Public Property LineColor As Color
            Get
                Return mLineColor
            End Get
            Set(value As Color)
                mLineColor = value
                mAxis.Changed()
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A series of points drawn as a line in Color (a palette colour while it is Color.Empty),
    ''' found by Name.
    ''' </summary>
    Public Class Series
        Friend Owner As Chart
        Private mName As String = ""
        Private mColor As Color = Color.Empty

        Public Sub New()
            Points = New DataPointCollection(Me)
        End Sub

        Friend Sub New(name As String)
            Me.New()
            mName = name
        End Sub

        Public ReadOnly Property Points As DataPointCollection
        Public Property ChartType As SeriesChartType = SeriesChartType.FastLine
        Public Property ToolTip As String = ""

        Public Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                mName = value
                Changed()
            End Set
        End Property

        Public Property Color As Color
            Get
                Return mColor
            End Get
            Set(value As Color)
                mColor = value
                Changed()
            End Set
        End Property

        Friend Sub Changed()
            If Owner IsNot Nothing Then Owner.Changed()
        End Sub
    End Class

    Public Class DataPointCollection
        Private ReadOnly mSeries As Series
        Friend ReadOnly Values As New Zg.PointPairList()

        Friend Sub New(series As Series)
            mSeries = series
        End Sub

        Public Sub AddXY(xValue As Double, yValue As Double)
            Values.Add(xValue, yValue)
            mSeries.Changed()
        End Sub

        Public Sub Clear()
            Values.Clear()
            mSeries.Changed()
        End Sub
    End Class

    Public Class Title
        Private ReadOnly mOwner As Chart
        Private mFont As Font = Chart.ChartFont

        Friend Sub New(owner As Chart, text As String)
            mOwner = owner
            Me.Text = text
        End Sub

        Friend ReadOnly Property Text As String

        Public Property Font As Font
            Get
                Return mFont
            End Get
            Set(value As Font)
                mFont = value
                mOwner.Changed()
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The collections tell their chart when they change; a series or chart area added is tied
    ''' to the chart.
    ''' </summary>
    Public Class ChartAreaCollection
        Inherits Collection(Of ChartArea)
        Private ReadOnly mOwner As Chart

        Friend Sub New(owner As Chart)
            mOwner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As ChartArea)
            item.Owner = mOwner
            MyBase.InsertItem(index, item)
            mOwner.Changed()
        End Sub
    End Class

    Public Class SeriesCollection
        Inherits Collection(Of Series)
        Private ReadOnly mOwner As Chart

        Friend Sub New(owner As Chart)
            mOwner = owner
        End Sub

        ''' <summary>
        ''' The series of that name; one that is missing throws an ArgumentException.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(name As String) As Series
            Get
                Dim found = FindByName(name)
                If found Is Nothing Then Throw New ArgumentException("A chart element with the name '" & name & "' could not be found in the 'SeriesCollection'.")
                Return found
            End Get
        End Property

        Public Overloads Function Add(name As String) As Series
            Dim added As New Series(name)
            Add(added)
            Return added
        End Function

        ''' <summary>
        ''' The series of that name, or Nothing.
        ''' </summary>
        Public Function FindByName(name As String) As Series
            Return Me.FirstOrDefault(Function(s) s.Name = name)
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As Series)
            item.Owner = mOwner
            MyBase.InsertItem(index, item)
            mOwner.Changed()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Owner = Nothing
            MyBase.RemoveItem(index)
            mOwner.Changed()
        End Sub
    End Class

    Public Class TitleCollection
        Inherits Collection(Of Title)
        Private ReadOnly mOwner As Chart

        Friend Sub New(owner As Chart)
            mOwner = owner
        End Sub

        Public Overloads Function Add(text As String) As Title
            Dim added As New Title(mOwner, text)
            Add(added)
            Return added
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As Title)
            MyBase.InsertItem(index, item)
            mOwner.Changed()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            mOwner.Changed()
        End Sub
    End Class

End Namespace
