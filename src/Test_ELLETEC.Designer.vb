Partial Class Test_ELLETEC
    Inherits System.Windows.Forms.Form

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents ELLETEC As Button
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents Label14 As Label
    Friend WithEvents ZoomPan As Timer
    Friend WithEvents TableLayoutPanel7 As TableLayoutPanel
    Friend WithEvents TableLayoutPanel8 As TableLayoutPanel
    Friend WithEvents Zref_TextBox As TextBox
    Friend WithEvents Label17 As Label
    Friend WithEvents Z0_TextBox As TextBox
    Friend WithEvents TableLayoutPanel5 As TableLayoutPanel
    Friend WithEvents Label15 As Label
    Friend WithEvents Risetime_mode_CheckBox As CheckBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Risetime_TextBox As TextBox
    Friend WithEvents PORT1234 As CheckBox
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents Chart1 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents Chart2 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents Chart3 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage4 As TabPage
    Friend WithEvents Chart4 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage5 As TabPage
    Friend WithEvents Chart5 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage6 As TabPage
    Friend WithEvents Chart6 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage7 As TabPage
    Friend WithEvents Chart7 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage8 As TabPage
    Friend WithEvents Chart8 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage9 As TabPage
    Friend WithEvents Chart9 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage10 As TabPage
    Friend WithEvents Chart10 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage11 As TabPage
    Friend WithEvents Chart11 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage12 As TabPage
    Friend WithEvents TabPage13 As TabPage
    Friend WithEvents TabPage14 As TabPage
    Friend WithEvents TabPage15 As TabPage
    Friend WithEvents TabPage16 As TabPage
    Friend WithEvents Chart12 As DataVisualization.Charting.Chart
    Friend WithEvents Chart13 As DataVisualization.Charting.Chart
    Friend WithEvents Chart14 As DataVisualization.Charting.Chart
    Friend WithEvents Chart15 As DataVisualization.Charting.Chart
    Friend WithEvents Chart16 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage17 As TabPage
    Friend WithEvents Chart17 As DataVisualization.Charting.Chart
    Friend WithEvents TabPage18 As TabPage
    Friend WithEvents Chart18 As DataVisualization.Charting.Chart
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents Label1 As Label
    Friend WithEvents Fmax_ILfit_TextBox As TextBox
    Friend WithEvents TableLayoutPanel6 As TableLayoutPanel
    Friend WithEvents nth_order As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents TableLayoutPanel10 As TableLayoutPanel
    Friend WithEvents Open_Folder As Button
    Friend WithEvents Label_Save_Figure As Label

    ''' <summary>
    ''' Creates the controls: the settings grid on top, the 18 chart pages in the middle, and the
    ''' run button, progress bar and status line at the bottom. Each chart gets one chart area and one
    ''' series, which SetUpBasicCharts styles at start.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        OpenFileDialog1 = New OpenFileDialog()
        TableLayoutPanel1 = New TableLayoutPanel()
        TableLayoutPanel2 = New TableLayoutPanel()
        TableLayoutPanel9 = New TableLayoutPanel()
        TabControl1 = New TabControl()
        TabPage1 = New TabPage()
        Chart1 = New DataVisualization.Charting.Chart()
        TabPage2 = New TabPage()
        Chart2 = New DataVisualization.Charting.Chart()
        TabPage3 = New TabPage()
        Chart3 = New DataVisualization.Charting.Chart()
        TabPage4 = New TabPage()
        Chart4 = New DataVisualization.Charting.Chart()
        TabPage5 = New TabPage()
        Chart5 = New DataVisualization.Charting.Chart()
        TabPage6 = New TabPage()
        Chart6 = New DataVisualization.Charting.Chart()
        TabPage7 = New TabPage()
        Chart7 = New DataVisualization.Charting.Chart()
        TabPage8 = New TabPage()
        Chart8 = New DataVisualization.Charting.Chart()
        TabPage9 = New TabPage()
        Chart9 = New DataVisualization.Charting.Chart()
        TabPage10 = New TabPage()
        Chart10 = New DataVisualization.Charting.Chart()
        TabPage11 = New TabPage()
        Chart11 = New DataVisualization.Charting.Chart()
        TabPage12 = New TabPage()
        Chart12 = New DataVisualization.Charting.Chart()
        TabPage13 = New TabPage()
        Chart13 = New DataVisualization.Charting.Chart()
        TabPage14 = New TabPage()
        Chart14 = New DataVisualization.Charting.Chart()
        TabPage15 = New TabPage()
        Chart15 = New DataVisualization.Charting.Chart()
        TabPage16 = New TabPage()
        Chart16 = New DataVisualization.Charting.Chart()
        TabPage17 = New TabPage()
        Chart17 = New DataVisualization.Charting.Chart()
        TabPage18 = New TabPage()
        Chart18 = New DataVisualization.Charting.Chart()
        Button_Select_DataFile = New Button()
        FilePath = New Label()
        Button_Select_Template = New Button()
        TemplatePath = New Label()
        Label4 = New Label()
        TextBox_VNA_name = New TextBox()
        Menu_Select_VNA = New ComboBox()
        Label5 = New Label()
        datapath = New TextBox()
        Open_Folder = New Button()
        Label6 = New Label()
        SampleNumber_Setting = New NumericUpDown()
        Label7 = New Label()
        TextBox_Sample_Description = New TextBox()
        PORT1234 = New CheckBox()
        Label1 = New Label()
        Fmax_ILfit_TextBox = New TextBox()
        Label2 = New Label()
        nth_order = New TextBox()
        Label14 = New Label()
        Zref_TextBox = New TextBox()
        Label17 = New Label()
        Z0_TextBox = New TextBox()
        Label8 = New Label()
        IFBW_TextBox = New TextBox()
        Label3 = New Label()
        Risetime_TextBox = New TextBox()
        Label15 = New Label()
        Risetime_mode_CheckBox = New CheckBox()
        Label11 = New Label()
        CableLength_TextBox = New TextBox()
        ELLETEC = New Button()
        Label_Save_Figure = New Label()
        ProgressBar1 = New ProgressBar()
        Running_Status = New Label()

        Label4.Text = "VNA"
        Label5.Text = "Data folder"
        Label6.Text = "Sample No."
        Label7.Text = "Description"
        Label1.Text = "Fmax IL fit (GHz)"
        Label2.Text = "Fit order"
        Label14.Text = "Zref (Ohm)"
        Label17.Text = "Z0 (Ohm)"
        Label8.Text = "IFBW (Hz)"
        Label3.Text = "Rise time (ps)"
        Label15.Text = "Rise time mode"
        Label11.Text = "Cable length (m)"
        Button_Select_DataFile.Text = "Select S4P file"
        Button_Select_Template.Text = "Select report template"
        Open_Folder.Text = "Open folder"
        PORT1234.Text = "Port order 1,2,3,4"
        Risetime_mode_CheckBox.Text = "default 10-90"
        ELLETEC.Text = "Analyse"
        ELLETEC.BackColor = Color.SpringGreen
        Label_Save_Figure.Text = "Save clicked chart"
        Label_Save_Figure.BorderStyle = BorderStyle.FixedSingle
        Label_Save_Figure.TextAlign = ContentAlignment.MiddleCenter
        Label_Save_Figure.Cursor = Cursors.Hand
        FilePath.BorderStyle = BorderStyle.FixedSingle
        TemplatePath.BorderStyle = BorderStyle.FixedSingle
        Menu_Select_VNA.DropDownStyle = ComboBoxStyle.DropDownList
        SampleNumber_Setting.Maximum = 9999
        SampleNumber_Setting.Value = 1
        Z0_TextBox.ReadOnly = True
        Fmax_ILfit_TextBox.Text = "32"
        nth_order.Text = "4"
        Zref_TextBox.Text = "50"
        IFBW_TextBox.Text = "1000"
        Risetime_TextBox.Text = "30.00"
        CableLength_TextBox.Text = "1.000"

        ' settings grid: eight equal columns of caption and field pairs
        TableLayoutPanel2.ColumnCount = 8
        For i As Integer = 1 To 8
            TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12.5F))
        Next
        TableLayoutPanel2.Dock = DockStyle.Fill
        TableLayoutPanel2.AutoSize = True
        Dim grid As Control(,) = {
            {Button_Select_DataFile, FilePath, Nothing, Nothing, Button_Select_Template, TemplatePath, Nothing, Nothing},
            {Label4, TextBox_VNA_name, Nothing, Menu_Select_VNA, Label5, datapath, Nothing, Open_Folder},
            {Label6, SampleNumber_Setting, Label7, TextBox_Sample_Description, Nothing, Nothing, PORT1234, Nothing},
            {Label1, Fmax_ILfit_TextBox, Label2, nth_order, Label14, Zref_TextBox, Label17, Z0_TextBox},
            {Label8, IFBW_TextBox, Label3, Risetime_TextBox, Label15, Risetime_mode_CheckBox, Label11, CableLength_TextBox}}
        TableLayoutPanel2.RowCount = 5
        For r As Integer = 0 To 4
            TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            For c As Integer = 0 To 7
                If grid(r, c) Is Nothing Then Continue For
                grid(r, c).Dock = DockStyle.Fill
                If TypeOf grid(r, c) Is Label Then CType(grid(r, c), Label).TextAlign = ContentAlignment.MiddleLeft
                TableLayoutPanel2.Controls.Add(grid(r, c), c, r)
                ' a field followed by empty cells spreads over them
                Dim span As Integer = 1
                While c + span < 8 AndAlso grid(r, c + span) Is Nothing
                    span += 1
                End While
                TableLayoutPanel2.SetColumnSpan(grid(r, c), span)
            Next
        Next

        ' one page per chart, each chart with one chart area and one series
        Dim pages As TabPage() = {TabPage1, TabPage2, TabPage3, TabPage4, TabPage5, TabPage6, TabPage7, TabPage8, TabPage9,
            TabPage10, TabPage11, TabPage12, TabPage13, TabPage14, TabPage15, TabPage16, TabPage17, TabPage18}
        Dim charts As DataVisualization.Charting.Chart() = {Chart1, Chart2, Chart3, Chart4, Chart5, Chart6, Chart7, Chart8, Chart9,
            Chart10, Chart11, Chart12, Chart13, Chart14, Chart15, Chart16, Chart17, Chart18}
        Dim pageNames As String() = {"SDD21", "SDD11", "SDD22", "SCD21", "SCD11", "SCD22", "SCC11", "SCC22", "SCD21-SDD21", "ILD", "ZDD11", "ZDD22", "ZCC11", "ZCC22", "Z11 Z33", "Z22 Z44", "Delay", "Skew"}
        TabControl1.Dock = DockStyle.Fill
        For i As Integer = 0 To 17
            charts(i).Name = "Chart" & (i + 1)
            charts(i).Dock = DockStyle.Fill
            charts(i).ChartAreas.Add(New DataVisualization.Charting.ChartArea())
            charts(i).Series.Add("Series1")
            pages(i).Text = pageNames(i)
            pages(i).Controls.Add(charts(i))
            TabControl1.TabPages.Add(pages(i))
        Next

        ' bottom row: run, save the clicked chart, progress and status line
        TableLayoutPanel9.ColumnCount = 4
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140))
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 200))
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        TableLayoutPanel9.Dock = DockStyle.Fill
        TableLayoutPanel9.AutoSize = True
        ELLETEC.Dock = DockStyle.Fill
        Label_Save_Figure.Dock = DockStyle.Fill
        ProgressBar1.Dock = DockStyle.Fill
        Running_Status.Dock = DockStyle.Fill
        Running_Status.TextAlign = ContentAlignment.MiddleLeft
        TableLayoutPanel9.Controls.Add(ELLETEC, 0, 0)
        TableLayoutPanel9.Controls.Add(Label_Save_Figure, 1, 0)
        TableLayoutPanel9.Controls.Add(ProgressBar1, 2, 0)
        TableLayoutPanel9.Controls.Add(Running_Status, 3, 0)

        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.ColumnCount = 1
        TableLayoutPanel1.RowCount = 3
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        TableLayoutPanel1.Controls.Add(TableLayoutPanel2, 0, 0)
        TableLayoutPanel1.Controls.Add(TabControl1, 0, 1)
        TableLayoutPanel1.Controls.Add(TableLayoutPanel9, 0, 2)

        Text = "CybeRia"
        ClientSize = New Size(1400, 900)
        Controls.Add(TableLayoutPanel1)
    End Sub
End Class
