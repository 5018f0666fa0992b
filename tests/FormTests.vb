Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Windows.Forms.DataVisualization.Charting
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel
Imports Xunit

''' <summary>
''' The program's window driven as a user drives it, with the settings of tests/App.config: each test
''' starts it in a fresh working folder (the licence check's first start there); message boxes and
''' the file dialog are answered by a timer on the test thread.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own FormTests instance in xUnit, so each run uses a new random temp
    ''' folder. Relative paths such as License.config and TestData resolve inside it once the
    ''' constructor makes it the working directory.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Field initializers run before the constructor body, so this holds the working directory from
    ''' before the switch to folder. Dispose restores it.
    ''' </summary>
    Private ReadOnly startFolder As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' Every window that Start created, so Dispose can close the ones a test left open.
    ''' </summary>
    Private ReadOnly windows As New List(Of Test_ELLETEC)

    Sub New()
        Directory.CreateDirectory(folder)
        ' This runs before any window starts, so the licence check finds no License.config and
        ' takes its first-start path.
        Directory.SetCurrentDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Windows a test already closed are skipped. Closing asks whether to exit, so the
        ' remaining windows are closed with "Yes" answered.
        For Each window In windows.Where(Function(w) Not w.IsDisposed)
            Answering("Yes", AddressOf window.Close)
        Next
        ' The original directory is restored first, so the folder is no longer the working
        ' directory when it is deleted.
        Directory.SetCurrentDirectory(startFolder)
        ' The recursive delete also removes License.config, TestData and every file the test
        ' wrote.
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Starts the window (its settings are those of the tests' configuration file), answering its
    ''' message boxes with OK; gives the messages.
    ''' </summary>
    Private Function Start(Optional ByRef messages As List(Of String) = Nothing) As Test_ELLETEC
        ' A new window is made on every call, so two calls in one test give two independent
        ' windows sharing the same License.config.
        Dim window As New Test_ELLETEC()
        windows.Add(window)
        ' Show is called inside Answering, so message boxes raised while the window loads are
        ' dismissed with OK. Their texts come back through the ByRef argument.
        messages = Answering("OK", AddressOf window.Show)
        Return window
    End Function

    ''' <summary>The stand-in VNA as that model, listening where the configuration file names the VNA.</summary>
    Private Shared Function ConfiguredVna(model As String) As VnaStandInProcess
        ' The third field of the "::"-separated VNA_Name setting is parsed as an integer and
        ' passed to the process. For example, a::b::7000::c gives 7000. A value with fewer than
        ' three separators fails here.
        Return New VnaStandInProcess(model, CInt(ConfigurationManager.AppSettings("VNA_Name").Split({"::"}, StringSplitOptions.None)(2)))
    End Function

    ''' <summary>
    ''' Runs the action while a timer on this thread answers each message box by its button of that
    ''' text, and each file dialog by typing the file name and pressing Open; gives the messages.
    ''' </summary>
    Private Shared Function Answering(answer As String, action As Action) As List(Of String)
        ' Texts are stored in the order the boxes appeared.
        Dim messages As New List(Of String)
        ' A tick only queues the click, so the same box can still be open at the next tick. This
        ' set keeps a message box from being recorded or clicked twice.
        Dim answered As New HashSet(Of Form)
        ' This is the Windows Forms timer, whose ticks run on this thread's message loop. It
        ' therefore keeps firing while a modal box's own loop runs inside action().
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    ' The last modal form in OpenForms is taken as the one waiting for an answer.
                    Dim box = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
                    If box Is Nothing OrElse answered.Contains(box) Then Return
                    ' A modal form holding an editable (DropDown-style) combo box is treated as
                    ' the file dialog. Any other modal form is treated as a message box.
                    Dim fileName = box.Controls.OfType(Of ComboBox)().FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                    If fileName Is Nothing Then
                        answered.Add(box)
                        ' The box's text is read from its msgbox_text member by reflection.
                        messages.Add(CStr(Member(box, "msgbox_text")))
                    End If
                    Dim buttons = box.Controls.OfType(Of Button)()
                    ' The button whose text matches is pressed: the answer for a message box, or
                    ' "Open" for the file dialog. If none matches, the first button is pressed, so
                    ' a box with only OK is still dismissed when "Yes" is given.
                    Dim button = If(buttons.FirstOrDefault(Function(b) b.Text = If(fileName Is Nothing, answer, "Open")), buttons.First())
                    ' The work is queued, so it runs after this tick handler returns and from the
                    ' dialog's own message loop.
                    box.BeginInvoke(Sub()
                                        If fileName IsNot Nothing Then
                                            ' The control with text "Personal" is searched for
                                            ' among the dialog's children's children and is
                                            ' clicked before the file name is typed in.
                                            Click(box.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.Cast(Of Control)()).First(Function(c) c.Text = "Personal"))
                                            fileName.Text = answer
                                        End If
                                        button.PerformClick()
                                    End Sub)
                End Sub
            timer.Start()
            ' Ticks happen only while action() runs. Disposing the timer afterwards keeps it from
            ' answering boxes raised by later calls.
            action()
        End Using
        ' The list is empty when no message box appeared.
        Return messages
    End Function

    ''' <summary>A field or property of an object, public or not (the form's controls and fields are not public).</summary>
    Private Shared Function Member(target As Object, name As String) As Object
        ' Public and non-public instance members are both searched, because the form's controls
        ' and fields are not public.
        Dim flags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim p = target.GetType().GetProperty(name, flags)
        ' A property is preferred over a field. If neither exists, GetField returns Nothing and
        ' the GetValue call throws.
        Return If(p IsNot Nothing, p.GetValue(target), target.GetType().GetField(name, flags).GetValue(target))
    End Function

    Private Shared Function Text(window As Test_ELLETEC, control As String) As String
        Return CType(Member(window, control), Control).Text
    End Function

    ''' <summary>Presses the window's button that opens the file dialog and chooses that file in it.</summary>
    Private Shared Sub Choose(window As Test_ELLETEC, button As String, file As String)
        ' The file path is passed as the answer, so Answering types it into the dialog's name box
        ' before pressing Open.
        Answering(file, AddressOf CType(Member(window, button), Button).PerformClick)
    End Sub

    ''' <summary>Clicks a control that has no PerformClick, such as a chart or a label.</summary>
    Private Shared Sub Click(control As Object)
        ' OnClick is protected on Control. Invoking it raises the control's Click event as a user
        ' click would.
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(control, {EventArgs.Empty})
    End Sub

    Private Shared Function Analyse(window As Test_ELLETEC) As List(Of String)
        ' This presses the analysis button and dismisses every box with OK. The returned texts let
        ' tests assert that a run raised no boxes.
        Return Answering("OK", AddressOf CType(Member(window, "ELLETEC"), Button).PerformClick)
    End Function

    <Fact>
    Public Sub StartIdentifiesTheVnaAndALaterStartChecksTheLicence()
        ' The VNA process must be listening before Start so the window can identify it at startup.
        ' The Using block ends the process after the test.
        Using sim = ConfiguredVna("ZNB")
            Dim messages As List(Of String) = Nothing
            Dim window = Start(messages)
            ' No message box appears when a VNA is found.
            Assert.Empty(messages)
            Assert.Equal(sim.Resource, Text(window, "TextBox_VNA_name"))
            Assert.Equal("TestData", Text(window, "datapath"))
            Assert.Equal("ZNB -- StandIn -- 100001 -- 1.0" & vbLf, Text(window, "Running_Status"))
            Assert.IsType(Of ZNB)(Member(window, "vna"))
            ' The first start in this folder writes a non-empty licence file.
            Assert.NotEmpty(File.ReadAllText("License.config"))
            ' Replacing the file's content makes the next start fail the licence check. That
            ' failure leaves vna Nothing and shows only a status line, not a box.
            File.WriteAllText("License.config", "another id")
            Dim later = Start(messages)
            Assert.Empty(messages)
            Assert.Equal("License Error!", Text(later, "Running_Status"))
            Assert.Null(Member(later, "vna"))
        End Using
    End Sub

    <Fact>
    Public Sub WithNoVnaTheStartAndTheMenuSaySo()
        Dim messages As List(Of String) = Nothing
        Dim window = Start(messages)
        ' Exactly one box is shown at startup when nothing is listening.
        Assert.Equal({"No VNA connected!"}, messages)
        Assert.StartsWith("no VNA connected, please reconnect VNA", Text(window, "Running_Status"))
        ' The licence file is written even when no VNA answers.
        Assert.True(File.Exists("License.config"))
        Assert.Null(Member(window, "vna"))
        ' Setting SelectedItem raises the menu's selection handler before the setter returns. Its
        ' box is then caught by Answering.
        Assert.Equal({"No 'VNA' found!"}, Answering("OK", Sub() CType(Member(window, "Menu_Select_VNA"), ComboBox).SelectedItem = "ZNA"))
        Assert.Null(Member(window, "vna"))
    End Sub

    <Fact>
    Public Sub ChoosingAModelInTheMenuConnectsItsDriver()
        Using sim = ConfiguredVna("ZNB")
            Dim window = Start()
            ' The driver created at startup is kept so the next asserts can compare against it.
            Dim atStart = Member(window, "vna")
            Assert.Empty(Answering("OK", Sub() CType(Member(window, "Menu_Select_VNA"), ComboBox).SelectedItem = "ZNB"))
            Assert.IsType(Of ZNB)(Member(window, "vna"))
            ' Choosing the model that is already connected still replaces the driver with a new
            ' object.
            Assert.NotSame(atStart, Member(window, "vna"))
            Assert.Equal("Instrument Model ZNB Connected. Please Setup Test Parameter and Perform Calibration Before Testing", Text(window, "Running_Status"))
        End Using
    End Sub

    <Fact>
    Public Sub FileChoicesKeepOnlyS4pFilesAndExcelTemplates()
        Dim window = Start()
        ' Each tuple holds the button, the member holding the chosen path, the file name, and the
        ' expected status. "line.S4P" shows that the upper-case extension is accepted.
        For Each c In {("Button_Select_DataFile", "FilePath", "line.S4P", "Data File selected."),
                       ("Button_Select_DataFile", "FilePath", "line.s2p", "the file selected is not a S4P."),
                       ("Button_Select_Template", "TemplatePath", "report.xlsx", "Test Report Template File selected."),
                       ("Button_Select_Template", "TemplatePath", "report.csv", "the file selected is not a xls or xlsx.")}
            Dim file = Path.Combine(folder, c.Item3)
            ' The files are empty, so the outcome depends only on the extension.
            IO.File.WriteAllText(file, "")
            Choose(window, c.Item1, file)
            Assert.Equal(c.Item4, Text(window, "Running_Status"))
            ' On acceptance the path box holds the full chosen path. On rejection it is cleared.
            Assert.Equal(If(c.Item4.EndsWith("selected."), file, ""), Text(window, c.Item2))
        Next
    End Sub

    ''' <summary>On a system whose decimal mark is a comma; the boxes take a dot.</summary>
    <Fact>
    Public Sub SettingsFieldsKeepTheirRules()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE uses a comma as decimal mark. The cases with dotted values, such as "42.5" giving
        ' 42.5, check that the boxes parse with a dot regardless of the thread culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            SettingsRules()
        Finally
            ' The culture is restored in Finally, so a failing assert cannot leave de-DE on the
            ' test thread.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    Private Sub SettingsRules()
        Dim window = Start()
        ' Each tuple holds the box, the typed text, the text the box shows afterwards, the member
        ' name, and that member's value. Unwanted characters are dropped, and an empty box falls
        ' back to its default (32, 4, 50, 1000, 30.00, 1.000). Out-of-range numbers are clamped:
        ' nth_order 12 becomes 8 and 0 becomes 1; IFBW 900000 becomes 500000 and 0 becomes 1. Rise
        ' time is stored in seconds, so 35 becomes 35e-12. The sample description loses ":", "/"
        ' and "?", while the data path keeps "/".
        For Each c In {("Fmax_ILfit_TextBox", "0x2.5.0", "25.0", "Fmax_ILfit", CObj(25.0)),
                       ("Fmax_ILfit_TextBox", "", "32", "Fmax_ILfit", CObj(32.0)),
                       ("nth_order", "3x", "3", "nth_OrderPolynomial", CObj(3)),
                       ("nth_order", "12", "8", "nth_OrderPolynomial", CObj(8)),
                       ("nth_order", "0", "1", "nth_OrderPolynomial", CObj(1)),
                       ("nth_order", "", "4", "nth_OrderPolynomial", CObj(4)),
                       ("Zref_TextBox", "42.5", "42.5", "Zref", CObj(42.5)),
                       ("Zref_TextBox", "", "50", "Zref", CObj(50.0)),
                       ("IFBW_TextBox", "1a2", "12", "IFBW", CObj(12)),
                       ("IFBW_TextBox", "900000", "500000", "IFBW", CObj(500000)),
                       ("IFBW_TextBox", "0", "1", "IFBW", CObj(1)),
                       ("IFBW_TextBox", "", "1000", "IFBW", CObj(1000)),
                       ("Risetime_TextBox", "3a5", "35", "risetime", CObj(35 * 0.000000000001)),
                       ("Risetime_TextBox", "", "30.00", "risetime", CObj(30 * 0.000000000001)),
                       ("Risetime_TextBox", "35.5", "35.5", "risetime", CObj(35.5 * 0.000000000001)),
                       ("CableLength_TextBox", "2.5x", "2.5", "CableLength", CObj(2.5)),
                       ("CableLength_TextBox", "", "1.000", "CableLength", CObj(1.0)),
                       ("TextBox_Sample_Description", "Cable:A/1?", "CableA1", "Sample_Description", CObj("CableA1")),
                       ("datapath", "Da*ta?/x<y>", "Data/xy", "saveDirectory_TestData", CObj("Data/xy"))}
            ' The asserts expect the box's handler to have rewritten both the text and the member
            ' by the time the setter returns.
            CType(Member(window, c.Item1), TextBox).Text = c.Item2
            Assert.Equal(c.Item3, Text(window, c.Item1))
            Assert.Equal(c.Item5, Member(window, c.Item4))
        Next
        Dim mode = CType(Member(window, "Risetime_mode_CheckBox"), CheckBox)
        mode.Checked = True
        ' Checking the box switches the stored mode to 20-80. Unchecking restores 10-90.
        Assert.Equal(("            20-80", "20-80"), (mode.Text, CStr(Member(window, "risetime_mode"))))
        mode.Checked = False
        Assert.Equal(("default 10-90", "10-90"), (mode.Text, CStr(Member(window, "risetime_mode"))))
        ' With no data file the run stops early, and the last typed rise time of 35.5 ps survives
        ' it.
        Analyse(window)
        Assert.Equal(35.5 * 0.000000000001, Member(window, "risetime"))
    End Sub

    ''' <summary>
    ''' Analyses the s4p file with that port order and Zref and a template: the shipped .xlsx one, or
    ''' an .xls one with one cell, A13, filled; gives the window and the report.
    ''' </summary>
    Private Function AnalyseToReport(s4p As String, port1234 As Boolean, zref As String, xlsTemplate As Boolean, ByRef report As IWorkbook) As Test_ELLETEC
        ' This is the shipped template copied next to the test assembly.
        Dim template = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dependencies", "TestReportTemplate.xlsx")
        If xlsTemplate Then
            template = Path.Combine(folder, "template.xls")
            Using book As New HSSFWorkbook(), stream = File.Create(template)
                ' NPOI rows and columns are zero-based, so row 12 and cell 0 are A13. The later
                ' assert reads that cell back from the report.
                book.CreateSheet("TestReport").CreateRow(12).CreateCell(0).SetCellValue("Checked by")
                book.Write(stream)
            End Using
        End If
        Dim window = Start()
        Choose(window, "Button_Select_DataFile", s4p)
        Choose(window, "Button_Select_Template", template)
        ' The PORT1234 box selects the port pairing and must match how the synthetic file was
        ' written.
        CType(Member(window, "PORT1234"), CheckBox).Checked = port1234
        CType(Member(window, "Zref_TextBox"), TextBox).Text = zref
        ' A click while the file is imported (here when its Z0 is shown) starts no second run.
        Dim clicked = False
        ' The extra click is queued through BeginInvoke, so it arrives from the message loop while
        ' the first run is still importing. The clicked flag limits it to one.
        AddHandler CType(Member(window, "Z0_TextBox"), TextBox).TextChanged,
            Sub()
                If Not clicked Then window.BeginInvoke(New Action(AddressOf CType(Member(window, "ELLETEC"), Button).PerformClick))
                clicked = True
            End Sub
        ' No box may appear, either from the run or from the extra click.
        Assert.Empty(Analyse(window))
        Assert.Equal("Test Report Generated.", Text(window, "Running_Status"))
        ' Single fails if zero or two reports exist, so a second run started by the extra click
        ' would fail here. The report is always an .xlsx file, even from an .xls template.
        Using stream = File.OpenRead(Directory.GetFiles("TestData", "Test_Report_*.xlsx").Single())
            report = New XSSFWorkbook(stream)
        End Using
        Return window
    End Function

    Private Shared Function Cell(sheet As ISheet, address As String) As ICell
        Dim reference As New CellReference(address)
        ' CellReference converts to zero-based indexes, so "A501" gives row 500, column 0. NPOI's
        ' GetRow returns Nothing for a row that was never written, and the GetCell call then
        ' throws.
        Return sheet.GetRow(reference.Row).GetCell(reference.Col)
    End Function

    Private Shared Function CellText(sheet As ISheet, address As String) As String
        ' DataFormatter returns the text that the cell's number format displays, so units such as
        ' " GHz" are part of the compared string.
        Return New DataFormatter().FormatCellValue(Cell(sheet, address))
    End Function

    <Theory>
    <InlineData(False, "50", False)>
    <InlineData(True, "42.5", True)>
    Public Sub AnalysisDrawsTheChartsAndWritesFiguresAndReport(port1234 As Boolean, zref As String, xlsTemplate As Boolean)
        Dim s4p = Path.Combine(folder, "line.s4p")
        ' 500 points at a 5 MHz step run from 0.005 GHz to 2.5 GHz, which the summary's C4 to C6
        ' show. crossed writes the lines to match the chosen port order.
        SyntheticS4p.Write(s4p, "RI", points:=500, stepHz:=5000000.0, crossed:=port1234)
        Dim book As IWorkbook = Nothing
        Dim window = AnalyseToReport(s4p, port1234, zref, xlsTemplate, book)
        ' The last chart's series names follow the port order.
        Dim pairs = If(port1234, "T31 T42", "T21 T43")
        ' For each of Chart1 to Chart18, the series names are joined by spaces and compared in
        ' chart order.
        Assert.Equal({"SDD21", "SDD11", "SDD22", "SCD21", "SCD11", "SCD22", "SCC11", "SCC22", "SCD21-SDD21", "ILD", "ZDD11", "ZDD22", "ZCC11", "ZCC22", "Z11 Z33", "Z22 Z44", "TDT delay", pairs},
                     Enumerable.Range(1, 18).Select(Function(i) String.Join(" ", CType(Member(window, "Chart" & i), Chart).Series.Select(Function(s) s.Name))))
        For i = 1 To 18
            For Each series In CType(Member(window, "Chart" & i), Chart).Series
                ' The point count is read through the collection's non-public Values member.
                Dim count = CType(Member(series.Points, "Values"), ICollection).Count
                ' Charts 1 to 10 hold one point per frequency (500). Charts 11 to 18 hold more
                ' than 10000 points.
                If i <= 10 Then Assert.Equal(500, count) Else Assert.True(count > 10000, series.Name & " has " & count & " points")
            Next
        Next
        ' One figure is written per chart, giving 18.
        Assert.Equal(18, Directory.GetFiles("TestData", "Test_Figure_*.png").Length)
        Dim summary = book.GetSheet("TestReport")
        Assert.Equal({"0.005 GHz", "2.5 GHz", "500", "1000 Hz"}, {"C4", "C5", "C6", "C7"}.Select(Function(a) CellText(summary, a)))
        ' The two lines' delays are 1 ns and 1.01 ns, so the reported delay lies between them. The
        ' skew in C9 is about 1 − 1.01 ns = −10 ps.
        Assert.InRange(CDbl(CellText(summary, "C8").Replace(" ns", "")), 1.0, 1.01)
        Assert.InRange(CDbl(CellText(summary, "C9").Replace(" ps", "")), -12, -8)
        ' These cells echo the settings: 50 Ohms, the typed Zref, 30.0 ps, 10-90 and 1 m.
        Assert.Equal({"50 Ohms", zref & " Ohms", "30.0 ps", "10-90", "1 m"}, {"F4", "F5", "F6", "F7", "F8"}.Select(Function(a) CellText(summary, a)))
        If xlsTemplate Then Assert.Equal("Checked by", CellText(summary, "A13"))
        Dim frequency = book.GetSheet("S_data")
        Assert.Equal(If(port1234, "Delay_S31(ns)", "Delay_S21(ns)"), CellText(frequency, "N1"))
        ' LastRowNum is zero-based, so 500 means a header row plus 500 data rows. A501 then holds
        ' the last frequency, 2.5 GHz.
        Assert.Equal(500, frequency.LastRowNum)
        Assert.Equal(2.5, Cell(frequency, "A501").NumericCellValue, 9)
        Assert.InRange(Cell(frequency, "M501").NumericCellValue, 1.0, 1.01)
        Dim time = book.GetSheet("T_data")
        Assert.Equal(If(port1234, "T31(V)", "T21(V)"), CellText(time, "K1"))
        ' This finds the first time-domain row at or after 1 ns, checked against the ranges in
        ' columns B and F.
        Dim nanosecond = Enumerable.Range(1, time.LastRowNum).Select(Function(r) time.GetRow(r)).First(Function(row) row.GetCell(0).NumericCellValue >= 0.000000001)
        Assert.InRange(nanosecond.GetCell(1).NumericCellValue, 98, 102)
        Assert.InRange(nanosecond.GetCell(5).NumericCellValue, 49, 51)
    End Sub

    <Fact>
    Public Sub PhaseDelaysAndTheirSkewFollowTheLinesAtEveryFrequency()
        Dim s4p = Path.Combine(folder, "line.s4p")
        ' 400 points at 50 MHz stretch the check up to 20 GHz.
        SyntheticS4p.Write(s4p, "RI", points:=400, stepHz:=50000000.0)
        Dim book As IWorkbook = Nothing
        AnalyseToReport(s4p, False, "50", False, book)
        Dim frequency = book.GetSheet("S_data")
        For r = 1 To 400
            Dim row = frequency.GetRow(r)
            ' Zero-based columns 12, 13, 14 and 17 are M, N, O and R. Rounded to four places, each
            ' row must give the mean delay 1.005, the two line delays 1.0 and 1.01, and the skew
            ' 1.0 − 1.01 = −0.01.
            Assert.Equal({1.005, 1.0, 1.01, -0.01}, {12, 13, 14, 17}.Select(Function(c) Math.Round(row.GetCell(c).NumericCellValue, 4)))
        Next
    End Sub

    <Fact>
    Public Sub AnalysisStopsWithoutDataOrTemplate()
        Dim window = Start()
        ' With no data chosen, the run stops with a status line and no box.
        Assert.Empty(Analyse(window))
        Assert.Equal("no Sparameter available", Text(window, "Running_Status"))
        Dim s4p = Path.Combine(folder, "bad.s4p")
        ' The non-numeric value "x" makes the import fail. The box names the chosen path.
        File.WriteAllText(s4p, "# GHz S RI R 50" & vbLf & "0.01 1 x" & vbLf)
        Choose(window, "Button_Select_DataFile", s4p)
        Assert.Equal({" S4P data import ERROR!" & vbCrLf & vbCrLf & s4p}, Analyse(window))
        Assert.Equal("S4P data import ERROR!", Text(window, "Running_Status"))
        ' The same path is rewritten as a valid MA file, so the next stop comes from the missing
        ' template.
        SyntheticS4p.Write(s4p, "MA", points:=500, stepHz:=5000000.0)
        Choose(window, "Button_Select_DataFile", s4p)
        Assert.Empty(Analyse(window))
        Assert.Equal("test report template file not selected", Text(window, "Running_Status"))
        ' None of the three stopped runs wrote a file.
        Assert.Empty(Directory.GetFiles("TestData"))
    End Sub

    <Fact>
    Public Sub SaveFigureSavesTheChartClickedLast()
        Dim window = Start()
        Click(Member(window, "Chart1"))
        ' Only the last clicked chart counts. Chart3's series is SDD22, which appears in the
        ' expected file name.
        Click(Member(window, "Chart3"))
        Dim messages = Answering("OK", Sub() Click(Member(window, "Label_Save_Figure")))
        Dim figure = Directory.GetFiles("TestData").Single()
        ' The name carries an 8-digit and a 6-digit stamp.
        Assert.Matches("^TestData/Test_Figure_SDD22__#1__\d{8}_\d{6}\.png$", figure)
        ' The box shows the saved path after two carriage returns.
        Assert.Equal({"Figure Saved:" & vbCr & vbCr & figure}, messages)
        Using image As New System.Drawing.Bitmap(figure)
            Assert.True(image.Width > 100 AndAlso image.Height > 100)
        End Using
    End Sub

    <Fact>
    Public Sub OpenFolderCreatesItAndShowsAMessage()
        Dim window = Start()
        ' The button must create TestData, since nothing else in this test writes to it.
        Dim messages = Answering("OK", AddressOf CType(Member(window, "Open_Folder"), Button).PerformClick)
        Assert.True(Directory.Exists("TestData"))
        Assert.Single(messages)
    End Sub

    <Fact>
    Public Sub ClosingAsksAndNoKeepsTheWindowOpen()
        Dim window = Start()
        ' Answering "No" keeps the window visible. The same question asked again with "Yes"
        ' disposes it, so Dispose later skips it.
        Assert.Equal({"Do You Want to Exit the Test Program?"}, Answering("No", AddressOf window.Close))
        Assert.True(window.Visible)
        Assert.Equal({"Do You Want to Exit the Test Program?"}, Answering("Yes", AddressOf window.Close))
        Assert.True(window.IsDisposed)
    End Sub

End Class
