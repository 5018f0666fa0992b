Imports System.Configuration
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Imports System.Windows.Forms.DataVisualization.Charting

Imports ILNumerics


Imports CybeRia.InstrumentClassLibrary


Partial Public Class Test_ELLETEC
    Inherits System.Windows.Forms.Form


    Private Sub Open_Folder_Click(sender As Object, e As EventArgs) Handles Open_Folder.Click

        ' Adds a trailing separator so the folder opened below is given as a directory path.
        If Not saveDirectory_TestData.Substring(saveDirectory_TestData.Length - 1) = Path.DirectorySeparatorChar Then
            saveDirectory_TestData = saveDirectory_TestData & Path.DirectorySeparatorChar
        End If

        ' Creates the folder on first use. If creation fails, the error is only shown, and
        ' Process.Start below still runs and reports its own error.
        If Not (Directory.Exists(saveDirectory_TestData)) Then
            Try
                Directory.CreateDirectory(saveDirectory_TestData)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Information)
            End Try
        End If

        Try
            ' Starting a process on a folder path opens it in Windows Explorer.
            Process.Start(saveDirectory_TestData)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information) ' Proceed whatever the error it is.
        End Try
    End Sub

    ''' <summary>
    ''' Saves the last clicked chart to the datapath folder and confirms with a message box. The
    ''' path produced is placed in FilePathOfTestFigure but is not used afterwards.
    ''' </summary>
    Private Sub Label_Save_Figure_Click(sender As Object, e As EventArgs) Handles Label_Save_Figure.Click
        Dim FilePathOfTestFigure As String = ""
        SaveFigure(Chart_X, True, "", FilePathOfTestFigure)
    End Sub


    ''' <summary>
    ''' Writes ChartX as a PNG whose name encodes the chart's measurement, the sample
    ''' description and number, and a timestamp. It returns "NoError" on success, or the
    ''' exception message if any step inside the Try fails. FilePathNameOfTestFigure receives
    ''' the full file path, or "" when nothing is saved. An empty SaveFigurePath saves into the
    ''' datapath folder; any other value is used as the target folder and is created if needed.
    ''' </summary>
    Private Function SaveFigure(ByVal ChartX As DataVisualization.Charting.Chart, ByVal ShowMessage As Boolean, ByVal SaveFigurePath As String, ByRef FilePathNameOfTestFigure As String) As String

        ' A chart with no name can't be mapped to a measurement label, so the save is skipped
        ' and the output path is cleared. Because Exit Function returns the default value, the
        ' result is Nothing, not "NoError".
        If ChartX.Name = "" Then
            FilePathNameOfTestFigure = ""
            Exit Function
        End If

        Dim FileNameOfPictureOfChart As String
        FileNameOfPictureOfChart = ""

        Try
            ' Maps the designer name of the chart, case-insensitively, to the S-parameter,
            ' impedance, delay or skew label used in the file name. Any other name leaves the
            ' label empty, giving "Test_Figure__...".
            If ChartX.Name.ToUpper = "CHART1" Then
                FileNameOfPictureOfChart = "SDD21"
            ElseIf ChartX.Name.ToUpper = "CHART2" Then
                FileNameOfPictureOfChart = "SDD11"
            ElseIf ChartX.Name.ToUpper = "CHART3" Then
                FileNameOfPictureOfChart = "SDD22"
            ElseIf ChartX.Name.ToUpper = "CHART4" Then
                FileNameOfPictureOfChart = "SCD21"
            ElseIf ChartX.Name.ToUpper = "CHART5" Then
                FileNameOfPictureOfChart = "SCD11"
            ElseIf ChartX.Name.ToUpper = "CHART6" Then
                FileNameOfPictureOfChart = "SCD22"
            ElseIf ChartX.Name.ToUpper = "CHART7" Then
                FileNameOfPictureOfChart = "SCC11"
            ElseIf ChartX.Name.ToUpper = "CHART8" Then
                FileNameOfPictureOfChart = "SCC22"
            ElseIf ChartX.Name.ToUpper = "CHART9" Then
                FileNameOfPictureOfChart = "SCD21-SDD21"
            ElseIf ChartX.Name.ToUpper = "CHART10" Then
                FileNameOfPictureOfChart = "ILD"
            ElseIf ChartX.Name.ToUpper = "CHART11" Then
                FileNameOfPictureOfChart = "ZDD11"
            ElseIf ChartX.Name.ToUpper = "CHART12" Then
                FileNameOfPictureOfChart = "ZDD22"
            ElseIf ChartX.Name.ToUpper = "CHART13" Then
                FileNameOfPictureOfChart = "ZCC11"
            ElseIf ChartX.Name.ToUpper = "CHART14" Then
                FileNameOfPictureOfChart = "ZCC22"
            ElseIf ChartX.Name.ToUpper = "CHART15" Then
                FileNameOfPictureOfChart = "Z11Z33"
            ElseIf ChartX.Name.ToUpper = "CHART16" Then
                FileNameOfPictureOfChart = "Z22Z44"
            ElseIf ChartX.Name.ToUpper = "CHART17" Then
                FileNameOfPictureOfChart = "Delay"
            ElseIf ChartX.Name.ToUpper = "CHART18" Then
                FileNameOfPictureOfChart = "Skew"
            End If

            Dim FileNameOfTestFigure As String
            ' Forbidden file-name characters are stripped from the name part only; the
            ' timestamp is added afterwards. The format string starts with "_", so the name
            ' contains a double underscore. For example, Chart1, description "CableA" and
            ' sample 3 give "Test_Figure_SDD21_CableA_#3__yyyyMMdd_HHmmss.png" with the
            ' current time filled in.
            FileNameOfTestFigure = ("Test_Figure_" + FileNameOfPictureOfChart + "_" + Sample_Description + "_#" + CStr(SampleNumber)).Replace(":", "").Replace("/", "").Replace("\", "").Replace("?", "").Replace("|", "").Replace("*", "").Replace("<", "").Replace(">", "").Replace("""", "") + "_" + Format(DateTime.Now, "_yyyyMMdd_HHmmss") + ".png"

            ' Reloads the folder from the text box so the save always uses what is currently
            ' shown, whatever was stored earlier.
            saveDirectory_TestData = datapath.Text

            If Not saveDirectory_TestData.Substring(saveDirectory_TestData.Length - 1) = Path.DirectorySeparatorChar Then
                saveDirectory_TestData = saveDirectory_TestData & Path.DirectorySeparatorChar
            End If

            ' A failed CreateDirectory is only reported. SaveImage then fails, and its
            ' exception is caught below and returned as the result.
            If Not (Directory.Exists(saveDirectory_TestData)) Then
                Try
                    Directory.CreateDirectory(saveDirectory_TestData)
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Information)
                End Try
            End If

            ' Default case: save into the datapath folder.
            If SaveFigurePath = "" Then
                FilePathNameOfTestFigure = saveDirectory_TestData + FileNameOfTestFigure

                ChartX.SaveImage(FilePathNameOfTestFigure, ImageFormat.Png)
            Else
                ' A caller-supplied folder gets the same normalisation and creation steps as
                ' the default folder.
                If Not SaveFigurePath.Substring(SaveFigurePath.Length - 1) = Path.DirectorySeparatorChar Then
                    SaveFigurePath = SaveFigurePath & Path.DirectorySeparatorChar
                End If

                If Not (Directory.Exists(SaveFigurePath)) Then
                    Try
                        Directory.CreateDirectory(SaveFigurePath)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Information)
                    End Try
                End If

                FilePathNameOfTestFigure = SaveFigurePath + FileNameOfTestFigure
                ChartX.SaveImage(SaveFigurePath + FileNameOfTestFigure, ImageFormat.Png)
            End If

            ' The confirmation shows the full path. Callers that save several charts in a row
            ' can pass False to avoid one dialog per chart.
            If ShowMessage Then
                MsgBox("Figure Saved:" & vbCr & vbCr & FilePathNameOfTestFigure)
            End If

        Catch ex As Exception
            ' Clears the ByRef path so a caller can't mistake a failed save for a written
            ' file.
            FilePathNameOfTestFigure = ""
            Return ex.Message
        End Try

        Return "NoError"

    End Function

    ''' <summary>
    ''' Each chart's click handler records that chart as the one to save, so the save action
    ''' always uses the chart clicked most recently.
    ''' </summary>
    Private Sub Chart1_Click(sender As Object, e As EventArgs) Handles Chart1.Click
        Chart_X = Chart1
    End Sub

    Private Sub Chart2_Click(sender As Object, e As EventArgs) Handles Chart2.Click
        Chart_X = Chart2
    End Sub

    Private Sub Chart3_Click(sender As Object, e As EventArgs) Handles Chart3.Click
        Chart_X = Chart3
    End Sub

    Private Sub Chart4_Click(sender As Object, e As EventArgs) Handles Chart4.Click
        Chart_X = Chart4
    End Sub

    Private Sub Chart5_Click(sender As Object, e As EventArgs) Handles Chart5.Click
        Chart_X = Chart5
    End Sub

    Private Sub Chart6_Click(sender As Object, e As EventArgs) Handles Chart6.Click
        Chart_X = Chart6
    End Sub

    Private Sub Chart7_Click(sender As Object, e As EventArgs) Handles Chart7.Click
        Chart_X = Chart7
    End Sub

    Private Sub Chart8_Click(sender As Object, e As EventArgs) Handles Chart8.Click
        Chart_X = Chart8
    End Sub

    Private Sub Chart9_Click(sender As Object, e As EventArgs) Handles Chart9.Click
        Chart_X = Chart9
    End Sub

    Private Sub Chart10_Click(sender As Object, e As EventArgs) Handles Chart10.Click
        Chart_X = Chart10
    End Sub

    Private Sub Chart11_Click(sender As Object, e As EventArgs) Handles Chart11.Click
        Chart_X = Chart11
    End Sub

    Private Sub Chart12_Click(sender As Object, e As EventArgs) Handles Chart12.Click
        Chart_X = Chart12
    End Sub

    Private Sub Chart13_Click(sender As Object, e As EventArgs) Handles Chart13.Click
        Chart_X = Chart13
    End Sub

    Private Sub Chart14_Click(sender As Object, e As EventArgs) Handles Chart14.Click
        Chart_X = Chart14
    End Sub

    Private Sub Chart15_Click(sender As Object, e As EventArgs) Handles Chart15.Click
        Chart_X = Chart15
    End Sub

    Private Sub Chart16_Click(sender As Object, e As EventArgs) Handles Chart16.Click
        Chart_X = Chart16
    End Sub

    Private Sub Chart17_Click(sender As Object, e As EventArgs) Handles Chart17.Click
        Chart_X = Chart17
    End Sub

    Private Sub Chart18_Click(sender As Object, e As EventArgs) Handles Chart18.Click
        Chart_X = Chart18
    End Sub

    ''' <summary>
    ''' Cleans the IF bandwidth box as the user types. Any non-digit is removed, the value is
    ''' clamped to 1..500000, and the cleaned text is written back. Writing Text fires this
    ''' handler again, so each pass removes one bad character until only digits remain.
    ''' </summary>
    Private Sub IFBW_TextBox_TextChanged(sender As Object, e As EventArgs) Handles IFBW_TextBox.TextChanged

        Dim IFBW_default As Integer = 1000

        ' IFBW is reset to the default before validation, so every early exit below leaves
        ' 1000 in effect unless a valid number is parsed.
        IFBW = IFBW_default

        Dim IFBW_min As Integer = 1
        Dim IFBW_max As Integer = 500000

        Dim varNumericValueDBL As Double
        Dim varStringToCheck As String
        Dim strNumericList As String
        strNumericList = "0123456789"

        Dim intStringLength As Integer
        Dim intStringToCheck As Integer

        varStringToCheck = IFBW_TextBox.Text

        intStringLength = varStringToCheck.Length

        If intStringLength > 0 Then

            ' Check each char in string to ensure it is in numeric list. 
            For intStringToCheck = 0 To intStringLength - 1
                Dim intIsNumber As Integer = 0
                ' Finds the first character that is not a digit. For example, "1a2" fails at
                ' index 1, and the text becomes "1" & Substring(2, (3 - 1) - 1) = "12". That
                ' new text then re-enters this handler and is parsed.
                If strNumericList.IndexOf(varStringToCheck(intStringToCheck)) < 0 Then
                    intIsNumber = intStringToCheck
                    ' A bad first character is simply dropped: "x50" becomes "50".
                    If intIsNumber = 0 Then
                        IFBW_TextBox.Text = varStringToCheck.Substring(1, varStringToCheck.Length - 1)
                    ElseIf intIsNumber > 0 Then
                        IFBW_TextBox.Text = varStringToCheck.Substring(0, intIsNumber) & _
                            varStringToCheck.Substring(intIsNumber + 1, (varStringToCheck.Length - varStringToCheck.Substring(0, intIsNumber).Length) - 1)
                    End If
                    ' Setting Text moves the caret, so it is put back at the end to let typing
                    ' continue where the user was.
                    IFBW_TextBox.Select(IFBW_TextBox.Text.Length + 1, 1)
                    Exit Sub
                End If
            Next

            Try
                ' After the digit check, the only way CInt can fail is an overflow, for
                ' example a dozen digits. In that case IFBW stays at 1000 and the box keeps
                ' the typed text.
                varNumericValueDBL = CInt(varStringToCheck)
            Catch ex As Exception
                IFBW = IFBW_default
                Exit Sub
            End Try

            ' Clamps to the allowed range: "0" becomes 1 and "900000" becomes 500000. The
            ' clamped value is written back below, so the box always shows the value actually
            ' stored.
            If varNumericValueDBL < IFBW_min Then
                varNumericValueDBL = IFBW_min
            ElseIf varNumericValueDBL > IFBW_max Then
                varNumericValueDBL = IFBW_max
            End If

            IFBW = Math.Round(varNumericValueDBL, 0)

            ' Writing the normalised number also drops leading zeros, so "007" is shown as
            ' "7".
            IFBW_TextBox.Text = IFBW
            IFBW_TextBox.ForeColor = Color.Blue
            IFBW_TextBox.Select(IFBW_TextBox.Text.Length + 1, 1)
        Else
            ' An empty box becomes 1000. The handler is raised again with that text and parses
            ' it normally.
            IFBW = IFBW_default
            IFBW_TextBox.Text = IFBW
        End If

    End Sub


    ''' <summary>
    ''' Cleans the rise-time box, which is in picoseconds. It keeps only digits and dots,
    ''' removes the first dot when more than one makes the text unparsable, and stores the value
    ''' in seconds. An empty box resets to 30 ps.
    ''' </summary>
    Private Sub Risetime_TextBox_TextChanged(sender As Object, e As EventArgs) Handles Risetime_TextBox.TextChanged

        Dim varNumericValueDBL As Double
        Dim varStringToCheck As String
        Dim strNumericList As String
        strNumericList = "0123456789."

        Dim intStringLength As Integer
        Dim intStringToCheck As Integer

        ' Used only as the value for an empty box.
        Dim Risetime_default As Double = 30

        ' Leading zeros are stripped on every pass. "0.5" becomes ".5", and a lone "0" becomes
        ' empty, which falls through to the 30 ps default. The write-back re-enters the
        ' handler with the trimmed text.
        Risetime_TextBox.Text = Risetime_TextBox.Text.TrimStart("0")
        varStringToCheck = Risetime_TextBox.Text

        intStringLength = varStringToCheck.Length

        If intStringLength > 0 Then

            Dim intIsCharacter As Integer
            ' Check each char in string to ensure it is in numeric list. 
            For intStringToCheck = 0 To intStringLength - 1
                intIsCharacter = 0
                ' Removes the first character that is neither a digit nor a dot, one character
                ' per pass, in the same way as the IFBW box.
                If strNumericList.IndexOf(varStringToCheck(intStringToCheck)) < 0 Then
                    intIsCharacter = intStringToCheck
                    If intIsCharacter = 0 Then
                        Risetime_TextBox.Text = varStringToCheck.Substring(1, varStringToCheck.Length - 1)
                    ElseIf intIsCharacter > 0 Then
                        Risetime_TextBox.Text = varStringToCheck.Substring(0, intIsCharacter) & _
                            varStringToCheck.Substring(intIsCharacter + 1, (varStringToCheck.Length - varStringToCheck.Substring(0, intIsCharacter).Length) - 1)
                    End If
                    Risetime_TextBox.Select(Risetime_TextBox.Text.Length + 1, 1)
                    Exit Sub
                End If
            Next


            Try
                ' Digits and dots can still fail to parse when two or more dots appear. The
                ' handler below removes the first dot, so "1.2.3" becomes "12.3" and is then
                ' parsed on the next pass.
                varNumericValueDBL = Double.Parse(varStringToCheck, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Dim intIsDot As Integer = 0
                intIsDot = varStringToCheck.IndexOf(".")

                ' A dot at index 0 is removed by taking everything after it.
                If intIsDot = 0 Then
                    Risetime_TextBox.Text = varStringToCheck.Substring(1, varStringToCheck.Length - 1)
                ElseIf intIsDot > 0 Then
                    Risetime_TextBox.Text = varStringToCheck.Substring(0, intIsDot) & _
                        varStringToCheck.Substring(intIsDot + 1, (varStringToCheck.Length - varStringToCheck.Substring(0, intIsDot).Length) - 1)
                End If
                Risetime_TextBox.Select(Risetime_TextBox.Text.Length + 1, 1)
                Exit Sub
            End Try

            ' Rounds to 0.01 ps before scaling to seconds. For example, "35.456" gives 35.46,
            ' stored as 3.546e-11 s.
            risetime = Math.Round(varNumericValueDBL, 2) * 0.000000000001
            Risetime_TextBox.ForeColor = Color.Blue
            Risetime_TextBox.Select(Risetime_TextBox.Text.Length + 1, 1)

        Else
            ' With the box empty, the rise time becomes 30 ps and the box shows "30.00". That
            ' text re-enters the handler and parses to the same value.
            risetime = Risetime_default * 0.000000000001

            Risetime_TextBox.Text = (risetime * 1000000000000.0).ToString("F2", Globalization.CultureInfo.InvariantCulture)
        End If

    End Sub

    ''' <summary>
    ''' The previous selection is cleared before the dialog opens. Cancelling or choosing the
    ''' wrong type therefore leaves no data file selected, and anything that reads FilePath.Text
    ''' sees an empty string.
    ''' </summary>
    Private Sub Button_Select_DataFile_Click(sender As Object, e As EventArgs) Handles Button_Select_DataFile.Click

        FilePath.Text = ""
        FilePath.BackColor = SystemColors.Control

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            ' Only Touchstone four-port files are accepted. The extension test ignores case,
            ' so ".s4p" and ".S4P" both pass.
            If Path.GetExtension(OpenFileDialog1.FileName).ToUpper = ".S4P" Then
                FilePath.Text = OpenFileDialog1.FileName
                FilePath.BackColor = SystemColors.ActiveCaption

                Running_Status.Text = "Data File selected."
                Running_Status.ForeColor = Color.Blue
            Else
                Running_Status.Text = "the file selected is not a S4P."
                Running_Status.ForeColor = Color.OrangeRed
            End If
        End If

    End Sub

    ''' <summary>
    ''' Works like the data-file picker: the old template path is cleared first, and only an
    ''' Excel file is kept.
    ''' </summary>
    Private Sub Button_Select_Template_Click(sender As Object, e As EventArgs) Handles Button_Select_Template.Click
        TemplatePath.Text = ""
        TemplatePath.BackColor = SystemColors.Control

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            ' Both the older .xls and the newer .xlsx extensions are accepted, with case
            ' ignored.
            If Path.GetExtension(OpenFileDialog1.FileName).ToUpper = ".XLS" Or Path.GetExtension(OpenFileDialog1.FileName).ToUpper = ".XLSX" Then
                TemplatePath.Text = OpenFileDialog1.FileName
                TemplatePath.BackColor = SystemColors.ActiveCaption

                Running_Status.Text = "Test Report Template File selected."
                Running_Status.ForeColor = Color.Blue
            Else
                Running_Status.Text = "the file selected is not a xls or xlsx."
                Running_Status.ForeColor = Color.OrangeRed
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches between the two rise-time conventions. The label text changes with the mode,
    ''' and the stored string is what risetime_mode holds afterwards.
    ''' </summary>
    Private Sub Risetime_mode_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles Risetime_mode_CheckBox.CheckedChanged
        If Risetime_mode_CheckBox.Checked Then
            Risetime_mode_CheckBox.Text = "            20-80"
            risetime_mode = "20-80"
        Else
            Risetime_mode_CheckBox.Text = "default 10-90"
            risetime_mode = "10-90"
        End If
    End Sub

    Private Sub SampleNumber_Setting_ValueChanged(sender As Object, e As EventArgs) Handles SampleNumber_Setting.ValueChanged
        ' NumericUpDown.Value is Decimal, so it is converted for use in file names as
        ' "#<number>".
        SampleNumber = Convert.ToInt32(SampleNumber_Setting.Value)
    End Sub

    Private Sub TextBox_Sample_Description_TextChanged(sender As Object, e As EventArgs) Handles TextBox_Sample_Description.TextChanged

        ' Removes characters that Windows forbids in file names, because the description
        ' becomes part of the figure name. Writing it back re-enters this handler once, and
        ' that pass finds nothing left to remove.
        Sample_Description = TextBox_Sample_Description.Text.Replace(":", "").Replace("/", "").Replace("\", "").Replace("?", "").Replace("|", "").Replace("*", "").Replace("<", "").Replace(">", "").Replace("""", "")
        TextBox_Sample_Description.Text = Sample_Description
    End Sub

    Private Sub datapath_TextChanged(sender As Object, e As EventArgs) Handles datapath.TextChanged
        ' Strips only the wildcard and redirect characters. Colons and both slashes are kept
        ' because a folder path needs them, as in "C:\data".
        saveDirectory_TestData = datapath.Text.Replace("?", "").Replace("|", "").Replace("*", "").Replace("<", "").Replace(">", "")
        datapath.Text = saveDirectory_TestData
    End Sub

    ''' <summary>
    ''' Validates the cable length in the same way as the rise time: only digits and dots, one
    ''' extra dot removed per pass. Values are rounded to three decimals but not clamped. An
    ''' empty box resets to 1.000.
    ''' </summary>
    Private Sub CableLength_TextBox_TextChanged(sender As Object, e As EventArgs) Handles CableLength_TextBox.TextChanged

        Dim CableLength_default As Double = 1.0#

        Dim varNumericValueDBL As Double
        Dim varStringToCheck As String
        Dim strNumericList As String
        strNumericList = "0123456789."

        Dim intStringLength As Integer
        Dim intStringToCheck As Integer


        varStringToCheck = CableLength_TextBox.Text

        intStringLength = varStringToCheck.Length

        If intStringLength > 0 Then

            Dim intIsCharacter As Integer
            ' Check each char in string to ensure it is in numeric list. 
            For intStringToCheck = 0 To intStringLength - 1
                intIsCharacter = 0
                If strNumericList.IndexOf(varStringToCheck(intStringToCheck)) < 0 Then
                    intIsCharacter = intStringToCheck
                    If intIsCharacter = 0 Then
                        CableLength_TextBox.Text = varStringToCheck.Substring(1, varStringToCheck.Length - 1)
                    ElseIf intIsCharacter > 0 Then
                        CableLength_TextBox.Text = varStringToCheck.Substring(0, intIsCharacter) & _
                            varStringToCheck.Substring(intIsCharacter + 1, (varStringToCheck.Length - varStringToCheck.Substring(0, intIsCharacter).Length) - 1)
                    End If
                    CableLength_TextBox.Select(CableLength_TextBox.Text.Length + 1, 1)
                    Exit Sub
                End If
            Next

            Try
                ' As in the rise-time box, two or more dots make this fail, and the catch
                ' block removes the first dot before the next pass.
                varNumericValueDBL = Double.Parse(varStringToCheck, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Dim intIsDot As Integer = 0
                intIsDot = varStringToCheck.IndexOf(".")

                If intIsDot = 0 Then
                    CableLength_TextBox.Text = varStringToCheck.Substring(1, varStringToCheck.Length - 1)
                ElseIf intIsDot > 0 Then
                    CableLength_TextBox.Text = varStringToCheck.Substring(0, intIsDot) & _
                        varStringToCheck.Substring(intIsDot + 1, (varStringToCheck.Length - varStringToCheck.Substring(0, intIsDot).Length) - 1)
                End If
                CableLength_TextBox.Select(CableLength_TextBox.Text.Length + 1, 1)
                Exit Sub
            End Try

            ' For example, "2.34567" is stored as 2.346. The box keeps the text as typed, not
            ' the rounded value.
            CableLength = Math.Round(varNumericValueDBL, 3)
            CableLength_TextBox.ForeColor = Color.Blue
            CableLength_TextBox.Select(CableLength_TextBox.Text.Length + 1, 1)
        Else
            ' Only an empty box gives 1.000. Values typed below that, such as "0.5", are kept
            ' unchanged.
            CableLength = CableLength_default

            CableLength_TextBox.Text = CableLength.ToString("F3", Globalization.CultureInfo.InvariantCulture)


        End If

    End Sub


    ''' <summary>
    ''' Connects to the analyzer chosen in the menu. It opens the instrument session, creates
    ''' the matching driver class, reads the identification fields, and accepts the instrument
    ''' only when the serial number matches Assigned_VNA_SN.
    ''' </summary>
    Private Sub Menu_Select_VNA_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Menu_Select_VNA.SelectedIndexChanged
        SelectedVNA = Menu_Select_VNA.SelectedItem

        Running_Status.ForeColor = Color.Red
        Running_Status.Text = ""
        ' Forces a repaint so the cleared status is visible before the connection attempt,
        ' which can take some time.
        Me.Refresh()

        ' Starts as an empty array, so if get_ID is never reached the length check below
        ' reports that no identification was found.
        Dim InstIDNString As String() = {}

        Dim VNASupplier As String = ""
        Dim VNAModel As String = ""
        Dim VNASerialNumber As String = ""
        Dim VNAFirmwareNumber As String = ""

        Try
            Connection = New InstrumentClassLibrary.InstrumentConnection


            ' A result of 0 from Initialize is treated as success. The timeout comes from the
            ' InstrumentVisaTimeOut setting in the application configuration file.
            If Connection.Initialize(InstrumentName, CType(ConfigurationManager.AppSettings("InstrumentVisaTimeOut"), Integer)) = 0 Then

                ' Picks the driver class by the menu text's position in VNA_list. Two entries
                ' share N522X, and the E5071 is created with a different second argument from
                ' the others.
                If SelectedVNA = VNA_list(0) Then
                    vna = New ZNA(InstrumentName, 180)
                ElseIf SelectedVNA = VNA_list(1) Then
                    vna = New N522X(InstrumentName, 180)
                ElseIf SelectedVNA = VNA_list(2) Then
                    vna = New N522X(InstrumentName, 180)
                ElseIf SelectedVNA = VNA_list(3) Then
                    vna = New E5071(InstrumentName, 120)
                ElseIf SelectedVNA = VNA_list(4) Then
                    vna = New N5230(InstrumentName, 180)
                ElseIf SelectedVNA = VNA_list(5) Then
                    vna = New ZNB(InstrumentName, 180)
                ElseIf SelectedVNA = VNA_list(6) Then
                    vna = New C3672(InstrumentName, 180)
                End If


                ' Late-bound call on whichever class was created; it is expected to fill
                ' InstIDNString with the identification fields.
                vna.get_ID(InstIDNString)

            Else
                MsgBox("No 'VNA' found!")
                Running_Status.Text = "no VNA connected, please reconnect VNA, name it with NI-MAX(trade mark) as 'VNA' and try again! "
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try

        ' Reads the fields by position: supplier, model, serial number and firmware. Each
        ' field is read only when the array is long enough for it.
        If InstIDNString.Length > 0 Then
            VNASupplier = InstIDNString(0)
            If InstIDNString.Length > 1 Then
                VNAModel = InstIDNString(1)
                If InstIDNString.Length > 2 Then
                    VNASerialNumber = InstIDNString(2)
                    Assigned_VNA_SN = VNASerialNumber
                Else
                    ' this program required the VNA SN. 
                End If

                If InstIDNString.Length > 3 Then
                    VNAFirmwareNumber = InstIDNString(3)
                End If
            End If
        Else
            MsgBox("ERROR !!　no identification information found for the VNA")
            Running_Status.Text = "ERROR !!　no identification information found for the VNA"
            Exit Sub
        End If

        ' Compares the serial number just read with Assigned_VNA_SN. With fewer than three
        ' fields returned, the read serial stays "".
        If Not VNASerialNumber = Assigned_VNA_SN Then
            MsgBox("the VNA Serial Number not match with the assigned Serial Number! ")
            Running_Status.Text = "the Serial Number of the Instrument not match with the software, please use the VNA with the correct SN !  "
        Else

            ' The green background marks a good connection. Earlier steps set the foreground
            ' to red but never reset the background.
            Running_Status.BackColor = Color.LightGreen
            Running_Status.ForeColor = Color.Blue
            Running_Status.Text = "Instrument Model " & VNAModel & " Connected. Please Setup Test Parameter and Perform Calibration Before Testing"
            ' Lets the form repaint the new status right away, without waiting for the handler
            ' to return.
            Application.DoEvents()

        End If
    End Sub

    Private Sub Form_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Asks for confirmation on every close, however the close was started.
        Dim result As MsgBoxResult = MsgBox("Do You Want to Exit the Test Program?", MsgBoxStyle.YesNo, "Confirm Exit")

        Select Case result
            ' Yes lets the close continue; No cancels it by setting e.Cancel, which keeps the
            ' form open.
            Case vbYes
            Case vbNo
                e.Cancel = True
                Exit Sub
        End Select

    End Sub


End Class
