Imports ILNumerics
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class Test_ELLETEC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the analysis settings, gets a four-port data set, and runs every step of the
    ''' analysis in one pass. The data comes either from the chosen file or from what sParameter
    ''' already holds. The steps are impedance renormalization, mixed-mode conversion,
    ''' insertion-loss fit, phase delay, time-domain transforms, charts and the Excel export.
    ''' Later blocks rely on values set by earlier ones: Xdata feeds the fit, delay and charts,
    ''' and TDT_Delay sets the window end of most time transforms. The order of the blocks must
    ''' therefore be kept.
    ''' </summary>
    Private Sub ELLETEC_Click(sender As Object, e As EventArgs) Handles ELLETEC.Click
        ' The text boxes are refreshed from the current field values, so the screen matches
        ' the settings this run uses; nothing is read back from these four boxes into the
        ' fields.
        Fmax_ILfit_TextBox.Text = Fmax_ILfit
        nth_order.Text = nth_OrderPolynomial
        Zref_TextBox.Text = Zref
        IFBW_TextBox.Text = IFBW

        ' Val returns 0 for text it cannot parse, so an empty or non-numeric box lands in this
        ' branch. The entry is taken in picoseconds and stored in seconds: "0.5" becomes the 5
        ' ps default, "20000" is capped at 10000 ps, and "35" gives 35e-12 s.
        If Val(Risetime_TextBox.Text) < 1 Then 'check risetime value
            risetime = 5 * 0.000000000001
            Risetime_TextBox.Text = "5"
        ElseIf Val(Risetime_TextBox.Text) > 10000 Then
            risetime = 10000 * 0.000000000001
            Risetime_TextBox.Text = "10000"
        Else
            risetime = Val(Risetime_TextBox.Text) * 0.000000000001
        End If

        ' risetime_mode is compared as a string later to pick the threshold pair (90/10 or
        ' 80/20) for the reflected time transforms, and it is written into the report.
        If Risetime_mode_CheckBox.Checked Then
            risetime_mode = "20-80"
        Else
            risetime_mode = "10-90" 'default mode
        End If

        ' A disabled button raises no Click, so a click handled during the DoEvents calls
        ' below cannot start a second run on the same shared fields. Every early exit, the
        ' catch handler and the normal end re-enable it.
        ELLETEC.Enabled = False
        ELLETEC.BackColor = Color.LightGray

        ' Lets the form repaint the corrected text boxes before the long calculation below
        ' blocks the UI thread.
        System.Windows.Forms.Application.DoEvents()

        ' Each measurement is kept in two forms. The *_dB waveforms hold log magnitude and
        ' degrees and feed the charts and the data sheet. The real-imaginary waveforms feed
        ' phase unwrapping, delay and the time-domain transforms.
        Dim outputFrequency As Double()
        Dim outputNumberOfPoints As Integer
        Dim S1_1_dB, S1_2_dB, S1_3_dB, S1_4_dB, S2_1_dB, S2_2_dB, S2_3_dB, S2_4_dB As New Waveform
        Dim S3_1_dB, S3_2_dB, S3_3_dB, S3_4_dB, S4_1_dB, S4_2_dB, S4_3_dB, S4_4_dB As New Waveform
        Dim SDD11_dB, SDD12_dB, SDD21_dB, SDD22_dB, SCC11_dB, SCC12_dB, SCC21_dB, SCC22_dB As New Waveform
        Dim SCD11_dB, SCD12_dB, SCD21_dB, SCD22_dB, SDC11_dB, SDC12_dB, SDC21_dB, SDC22_dB As New Waveform
        Dim SCD21_SDD21, ILD_dB As New Waveform
        Dim S1_1_RI, S1_2_RI, S1_3_RI, S1_4_RI, S2_1_RI, S2_2_RI, S2_3_RI, S2_4_RI As New Waveform
        Dim S3_1_RI, S3_2_RI, S3_3_RI, S3_4_RI, S4_1_RI, S4_2_RI, S4_3_RI, S4_4_RI As New Waveform
        Dim S11_Array As ILArray(Of Double) = New Double(0) {}
        Dim S12_Array As ILArray(Of Double) = New Double(0) {}
        Dim S13_Array As ILArray(Of Double) = New Double(0) {}
        Dim S14_Array As ILArray(Of Double) = New Double(0) {}
        Dim S21_Array As ILArray(Of Double) = New Double(0) {}
        Dim S22_Array As ILArray(Of Double) = New Double(0) {}
        Dim S23_Array As ILArray(Of Double) = New Double(0) {}
        Dim S24_Array As ILArray(Of Double) = New Double(0) {}
        Dim S31_Array As ILArray(Of Double) = New Double(0) {}
        Dim S32_Array As ILArray(Of Double) = New Double(0) {}
        Dim S33_Array As ILArray(Of Double) = New Double(0) {}
        Dim S34_Array As ILArray(Of Double) = New Double(0) {}
        Dim S41_Array As ILArray(Of Double) = New Double(0) {}
        Dim S42_Array As ILArray(Of Double) = New Double(0) {}
        Dim S43_Array As ILArray(Of Double) = New Double(0) {}
        Dim S44_Array As ILArray(Of Double) = New Double(0) {}
        Dim TimeData1, TimeData2, TimeData3, TimeData4, TimeData5 As New Waveform
        Dim TDD11, TDD21, TDD12, TDD22, TCC11, TCC21, TCC22 As New Waveform
        Dim T11, T22, T33, T44, T21, T43, T31, T42 As New Waveform
        Dim StepData1, StepData2, StepData3, StepData4, StepData5, StepData6 As New Waveform
        Dim T21_Step, T43_Step, T31_Step, T42_Step, TDD21_Step As New Waveform
        Dim Z11, Z22, Z33, Z44, ZDD11, ZDD22, ZCC11, ZCC22 As New Waveform
        Dim TimeWindow, TDT_Skew, TDT_Delay, GroupDelay As Double
        Dim SDD11, SDD12, SDD21, SDD22, SCD11, SCD12, SCD21, SCD22 As New Waveform
        Dim SDC11, SDC12, SDC21, SDC22, SCC11, SCC12, SCC21, SCC22 As New Waveform

        Dim lastSlash As Integer = 0
        Dim fileName As String = ""
        Dim filePathText As String = ""
        Dim dataImported As Boolean = False

        ' A non-empty path means import from file; an empty path means sParameter already
        ' holds data put there elsewhere, and that data is used as it is.
        If FilePath.Text <> "" Then
            ' Finds the last backslash or slash by searching the reversed path. For "C:\d\a.s4p" the
            ' reversed text has "\" at position 6, so Mid starts at 10 - 6 + 2 = 6, takes 5
            ' characters and gives "a.s4p".
            lastSlash = InStr(StrReverse(FilePath.Text.Replace("/", "\")), "\")
            fileName = Mid(FilePath.Text, Len(FilePath.Text) - lastSlash + 2, lastSlash - 1)
            ' Clearing before the import means a failed import leaves sParameter empty rather
            ' than holding an earlier data set.
            sParameter.Clear()
            ProgressBar1.Value = CInt((ProgressBar1.Maximum - ProgressBar1.Minimum) * 0.16666666666666666)
            ' ImportSnPFile fills sParameter and returns the frequency grid, the point count
            ' and the file's reference impedance through its arguments. Z0 is overwritten by
            ' the file's value and later drives the renormalization and the summary sheet.
            If ImportSnP.ImportSnPFile(FilePath.Text, sParameter, outputFrequency, outputNumberOfPoints, Z0) = WaveformErrors.NoError Then
                Z0_TextBox.Text = Z0
                ' Marks that sParameter was loaded by this run, so it is cleared again after a
                ' successful report. Data supplied without a file path is kept for the next
                ' run.
                dataImported = True
                Running_Status.Text = "Procsssing S4P data from selected S4P file... ..."
                Running_Status.ForeColor = Color.Blue
                System.Windows.Forms.Application.DoEvents()
            Else
                ' On a failed import the run stops with the button re-enabled and the progress
                ' bar reset to its start.
                MsgBox(" S4P data import ERROR!" & vbCrLf & vbCrLf & FilePath.Text, MsgBoxStyle.OkOnly)
                Running_Status.Text = "S4P data import ERROR!"
                Running_Status.ForeColor = Color.OrangeRed
                ProgressBar1.Value = CInt((ProgressBar1.Maximum - ProgressBar1.Minimum) * 0.0)
                ELLETEC.Enabled = True
                ELLETEC.BackColor = Color.SpringGreen
                Exit Sub
            End If
        Else
            ' Sixteen waveforms are needed, one for each element of the 4x4 matrix; any other
            ' count stops the run before any calculation.
            If Not (sParameter.Count = 16) Then
                Running_Status.Text = "no Sparameter available"
                Running_Status.ForeColor = Color.OrangeRed
                ProgressBar1.Value = CInt((ProgressBar1.Maximum - ProgressBar1.Minimum) * 0.0)
                ELLETEC.Enabled = True
                ELLETEC.BackColor = Color.SpringGreen
                Exit Sub
            End If
            ' Green status text marks that the data in memory is used; blue marks a file
            ' import.
            Running_Status.Text = "Processing S4P data from the VNA measured data ... ...  "
            Running_Status.ForeColor = Color.Green
            System.Windows.Forms.Application.DoEvents()
        End If

        System.Windows.Forms.Application.DoEvents()

        Dim fitPoints As Integer
        Dim ydata(,), xBasis(,) As Double
        Dim yMatrix, xMatrix, xMatrixFull, fitMatrix As Matrix_Calculation.Matrix
        Dim ILfit(), ILD() As Double
        Dim realPart, imagPart As ILArray(Of Double)
        Dim phaseList As List(Of Double)
        Dim previousPhase, phaseStep As Double
        Dim Delay_SDD21(), Delay_S21(), Delay_S43(), Delay_S31(), Delay_S42(), Delay_Skew() As Double
        Dim t_Min, t_Start, t_Max, delta_time, freqSkew, phaseP, phaseN, fLow, fHigh As Double
        Dim skewCount As Integer
        Dim seriesName As String
        Dim timeNs, axisMax, axisMin As Double
        Dim figureList As Object
        Dim reportName As String
        Dim xlApp As Excel.Application
        Dim xlWorkbook As Excel.Workbook
        Dim xlSheet As Excel.Worksheet

        ' renormalize the S-parameters from the system impedance to the reference impedance
        Dim gamma As Double
        Dim S_Matrix As ILArray(Of complex)
        Dim lastPoint, point As Integer
        Dim identity As ILArray(Of complex)
        Dim gammaComplex As complex
        Dim gammaS As ILArray(Of complex)
        Dim denominator As ILInArray(Of complex)
        Dim inverse, gammaIdentity, numerator, S_New As ILArray(Of complex)
        Dim col, col2 As Integer
        ' Renormalization runs only when the reference impedance differs from the system
        ' impedance. Each frequency point is converted with S' = (I - gS)^-1 (S - gI), where g
        ' = (Zref - Z0)/(Zref + Z0). For Z0 = 50 and Zref = 42.5, g = -7.5/92.5, about -0.081.
        If Not (Zref = Z0) Then
            gamma = (Zref - Z0) / (Zref + Z0)
            ' One 4x4 complex matrix is reused for all points, and every element is
            ' overwritten before each use.
            S_Matrix = New complex(4, 4)
            ' NumberPoints of the collection sets how many frequency points are converted; all
            ' sixteen waveforms are indexed with the same point number.
            lastPoint = sParameter.NumberPoints - 1
            For point = 0 To lastPoint
                For col = 0 To 3
                    ' sParameter is stored row by row, with element (row, col) at index 4*row
                    ' + col. primaryData is the real part and secondaryData the imaginary
                    ' part, and the four calls fill column col of all four rows.
                    S_Matrix.SetValue(New complex(sParameter(col).Y.primaryData(point), sParameter(col).Y.secondaryData(point)), 0, col)
                    S_Matrix.SetValue(New complex(sParameter(col + 4).Y.primaryData(point), sParameter(col + 4).Y.secondaryData(point)), 1, col)
                    S_Matrix.SetValue(New complex(sParameter(col + 8).Y.primaryData(point), sParameter(col + 8).Y.secondaryData(point)), 2, col)
                    S_Matrix.SetValue(New complex(sParameter(col + 12).Y.primaryData(point), sParameter(col + 12).Y.secondaryData(point)), 3, col)
                Next
                identity = ILMath.tocomplex(ILMath.eye(4, 4))
                gammaComplex = New complex(gamma, 0)
                gammaS = gammaComplex * S_Matrix
                denominator = identity - gammaS
                ' pinv returns the pseudo-inverse, which equals the ordinary inverse when I -
                ' gS is regular, so the usual renormalization formula results.
                inverse = ILMath.pinv(denominator)
                gammaIdentity = gammaComplex * identity
                numerator = S_Matrix - gammaIdentity
                ' The left multiplication by the inverse matches the order of the formula;
                ' matrix products do not commute, so swapping the operands would give a
                ' different matrix.
                S_New = ILMath.multiply(inverse, numerator)
                ' The results are written back into sParameter in place. Every later step,
                ' including the mixed-mode conversion, therefore works on Zref-referenced
                ' data.
                For col2 = 0 To 3
                    sParameter(col2).Y.primaryData(point) = S_New.GetValue(0, col2).real
                    sParameter(col2).Y.secondaryData(point) = S_New.GetValue(0, col2).imag
                    sParameter(col2 + 4).Y.primaryData(point) = S_New.GetValue(1, col2).real
                    sParameter(col2 + 4).Y.secondaryData(point) = S_New.GetValue(1, col2).imag
                    sParameter(col2 + 8).Y.primaryData(point) = S_New.GetValue(2, col2).real
                    sParameter(col2 + 8).Y.secondaryData(point) = S_New.GetValue(2, col2).imag
                    sParameter(col2 + 12).Y.primaryData(point) = S_New.GetValue(3, col2).real
                    sParameter(col2 + 12).Y.secondaryData(point) = S_New.GetValue(3, col2).imag
                Next
            Next
        End If

        ' The branches differ only in the port order passed to CalcBalancedData and in which
        ' single-ended terms are extracted. With PORT1234 the order is 1,2,3,4 and the
        ' single-ended pairs are S31/S42 and S32/S41. Otherwise the order is 1,3,2,4 and the
        ' pairs are S21/S43 and S23/S41.
        If PORT1234.Checked Then
            ' The log-magnitude results feed the charts and the S_data sheet. SDD12, SCC21 and
            ' the SDC terms are not computed in either branch.
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Sdd11, FrequencyReturnType.LogMagDegrees, "SDD11_", SDD11_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Sdd21, FrequencyReturnType.LogMagDegrees, "SDD21_", SDD21_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Sdd22, FrequencyReturnType.LogMagDegrees, "SDD22_", SDD22_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Scd11, FrequencyReturnType.LogMagDegrees, "SCD11_", SCD11_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Scd21, FrequencyReturnType.LogMagDegrees, "SCD21_", SCD21_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Scd22, FrequencyReturnType.LogMagDegrees, "SCD22_", SCD22_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Scc11, FrequencyReturnType.LogMagDegrees, "SCC11_", SCC11_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Scc22, FrequencyReturnType.LogMagDegrees, "SCC22_", SCC22_dB)
            ' The real-imaginary versions of SDD11, SDD22, SDD21, SCC11 and SCC22 are the
            ' inputs for phase unwrapping and the time-domain transforms.
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Sdd11, FrequencyReturnType.RealImag, "SDD11", SDD11)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Sdd22, FrequencyReturnType.RealImag, "SDD22", SDD22)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Sdd21, FrequencyReturnType.RealImag, "SDD21", SDD21)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Scc11, FrequencyReturnType.RealImag, "SCC11", SCC11)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 2, 3, 4}, BalMeasurement.Scc22, FrequencyReturnType.RealImag, "SCC22", SCC22)
            ' calcSxxRI and calcSxxdB take a waveform name from sParameter and a label. S31
            ' and S42 are produced in both forms; S32 and S41 only in real-imaginary form, for
            ' the frequency-based skew.
            wfCalculation.calcSxxRI(sParameter, "S3_1", "S31", S3_1_RI)
            wfCalculation.calcSxxRI(sParameter, "S4_2", "S42", S4_2_RI)
            wfCalculation.calcSxxdB(sParameter, "S3_1", "S31", S3_1_dB)
            wfCalculation.calcSxxdB(sParameter, "S4_2", "S42", S4_2_dB)
            wfCalculation.calcSxxRI(sParameter, "S3_2", "S32", S3_2_RI)
            wfCalculation.calcSxxRI(sParameter, "S4_1", "S41", S4_1_RI)
        Else
            ' Same set of conversions with the port order 1,3,2,4.
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Sdd11, FrequencyReturnType.LogMagDegrees, "SDD11_", SDD11_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Sdd21, FrequencyReturnType.LogMagDegrees, "SDD21_", SDD21_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Sdd22, FrequencyReturnType.LogMagDegrees, "SDD22_", SDD22_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Scd11, FrequencyReturnType.LogMagDegrees, "SCD11_", SCD11_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Scd21, FrequencyReturnType.LogMagDegrees, "SCD21_", SCD21_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Scd22, FrequencyReturnType.LogMagDegrees, "SCD22_", SCD22_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Scc11, FrequencyReturnType.LogMagDegrees, "SCC11_", SCC11_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Scc22, FrequencyReturnType.LogMagDegrees, "SCC22_", SCC22_dB)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Sdd11, FrequencyReturnType.RealImag, "SDD11", SDD11)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Sdd22, FrequencyReturnType.RealImag, "SDD22", SDD22)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Sdd21, FrequencyReturnType.RealImag, "SDD21", SDD21)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Scc11, FrequencyReturnType.RealImag, "SCC11", SCC11)
            WaveformSI.CalcBalancedData(sParameter, New Integer() {1, 3, 2, 4}, BalMeasurement.Scc22, FrequencyReturnType.RealImag, "SCC22", SCC22)
            ' S21 and S43 take the place of S31 and S42 in every later delay, skew, transform
            ' and export step of this branch.
            wfCalculation.calcSxxRI(sParameter, "S2_1", "S21", S2_1_RI)
            wfCalculation.calcSxxRI(sParameter, "S4_3", "S43", S4_3_RI)
            wfCalculation.calcSxxdB(sParameter, "S2_1", "S21", S2_1_dB)
            wfCalculation.calcSxxdB(sParameter, "S4_3", "S43", S4_3_dB)
            wfCalculation.calcSxxRI(sParameter, "S2_3", "S23", S2_3_RI)
            wfCalculation.calcSxxRI(sParameter, "S4_1", "S41", S4_1_RI)
        End If

        ' The frequency grid is taken from SDD21_dB and rebuilt as a uniform grid, Xdata(k) =
        ' X_start + k*X_step. With X_start = 0.01, X_step = 0.01 and 2000 points, X_stop =
        ' 0.01 + 1999*0.01 = 20. The report labels these values GHz.
        X_start = SDD21_dB.X.Start
        X_step = SDD21_dB.X.Delta
        NumberOfPoints = SDD21_dB.NumberPoints
        X_stop = X_start + (NumberOfPoints - 1) * X_step
        ' Subtracting dB values gives the ratio of SCD21 to SDD21; -40 dB minus -5 dB is -35
        ' dB.
        SCD21_SDD21 = SCD21_dB - SDD21_dB
        ' Xdata is a shared field that the fit, delay, skew, charts and export all index with
        ' the same k as the waveforms.
        Xdata = New Double(NumberOfPoints - 1) {}
        For k As Integer = 0 To NumberOfPoints - 1
            Xdata(k) = X_start + X_step * k
        Next

        ' insertion loss fit up to Fmax_ILfit
        fitPoints = CInt((Fmax_ILfit - X_start) / X_step + 1)
        ' fitPoints counts grid points from X_start up to Fmax_ILfit. With X_start = 0.01,
        ' X_step = 0.01 and Fmax_ILfit = 20, this is (20 - 0.01)/0.01 + 1 = 2000. A limit
        ' above the measured range is clamped to the full grid.
        If fitPoints > Xdata.Count Then fitPoints = Xdata.Count
        ' ydata is one row holding measured SDD21 in dB. xBasis has one row per term, and row
        ' n holds f^(n/2), so the fit is a polynomial in the square root of frequency. For
        ' nth_OrderPolynomial = 2 the rows are 1, sqrt(f) and f.
        ydata = New Double(0, NumberOfPoints - 1) {}
        xBasis = New Double(nth_OrderPolynomial, NumberOfPoints - 1) {}
        For k As Integer = 0 To NumberOfPoints - 1
            ydata(0, k) = SDD21_dB.Y.primaryData(k)
        Next
        For order As Integer = 0 To nth_OrderPolynomial
            For k As Integer = 0 To NumberOfPoints - 1
                xBasis(order, k) = Math.Sqrt(Xdata(k) ^ order)
            Next
        Next
        ' Both matrices are sized to fitPoints columns, so only the points up to Fmax_ILfit
        ' enter the fit.
        yMatrix = New Matrix_Calculation.Matrix(ydata, 1, fitPoints)
        xMatrix = New Matrix_Calculation.Matrix(xBasis, nth_OrderPolynomial + 1, fitPoints)
        Dim coefficients As Matrix_Calculation.Matrix = Nothing
        ' This is the least-squares solution from the normal equations. With X as terms by
        ' points and y as a row, the coefficient row is ((X X^T)^-1 X y^T)^T, one coefficient
        ' per term. X X^T is only (order+1) by (order+1), so the inverted matrix stays small
        ' however many points are fitted.
        coefficients = Matrix_Calculation.MatrixTranspose(Matrix_Calculation.MatrixProduct(Matrix_Calculation.MatrixProduct(Matrix_Calculation.MatrixInverse(Matrix_Calculation.MatrixProduct(xMatrix, Matrix_Calculation.MatrixTranspose(xMatrix))), xMatrix), Matrix_Calculation.MatrixTranspose(yMatrix)))
        ' The coefficients are applied to the full basis, so ILfit covers every frequency,
        ' including those above Fmax_ILfit where it extends the fitted curve.
        xMatrixFull = New Matrix_Calculation.Matrix(xBasis, nth_OrderPolynomial + 1, NumberOfPoints)
        fitMatrix = Nothing
        fitMatrix = Matrix_Calculation.MatrixProduct(coefficients, xMatrixFull)
        ILfit = New Double(NumberOfPoints - 1) {}
        ' The product has one row and one column per frequency point; that row becomes ILfit.
        For k As Integer = 0 To CInt(fitMatrix.Columns - 1)
            ILfit(k) = fitMatrix._Matrix(0, k)
        Next
        ' ILD is measured SDD21 minus the fit, both in dB. It is positive where the
        ' measurement lies above the fitted curve: -5.2 dB measured against -5.5 dB fitted
        ' gives +0.3 dB.
        ILD = New Double(NumberOfPoints - 1) {}
        For k As Integer = 0 To NumberOfPoints - 1
            ILD(k) = SDD21_dB.Y.primaryData(k) - ILfit(k)
        Next

        ' delay from the unwrapped phase
        realPart = New Double(0) {}
        ' The one-element arrays are placeholders; realPart and imagPart are pointed at the
        ' real and imaginary data of each waveform before use.
        imagPart = New Double(0) {}
        ' phaseList holds the accumulated phase in radians, one entry per frequency point. It
        ' is cleared and reused for each single-ended path below.
        phaseList = New List(Of Double)
        previousPhase = 0
        phaseStep = 0
        Delay_SDD21 = New Double(NumberOfPoints - 1) {}
        Delay_S21 = New Double(NumberOfPoints - 1) {}
        Delay_S43 = New Double(NumberOfPoints - 1) {}
        Delay_S31 = New Double(NumberOfPoints - 1) {}
        Delay_S42 = New Double(NumberOfPoints - 1) {}
        Delay_Skew = New Double(NumberOfPoints - 1) {}
        realPart = SDD21.Y.primaryData
        imagPart = SDD21.Y.secondaryData
        ' Atan2 returns values between -π and π. For steps within ±π, each entry is the
        ' previous accumulated value plus the step between consecutive raw phases, so a smooth
        ' phase keeps accumulating past ±π. A step beyond ±π is a wrap of the raw phase, so the
        ' two special branches take 2π off the step or add it.
        For k As Integer = 0 To realPart.Length - 1
            If k = 0 Then
                previousPhase = Math.Atan2(imagPart(0), realPart(0))
                phaseList.Add(previousPhase)
            Else
                Dim currentPhase As Double = Math.Atan2(imagPart(k), realPart(k))
                phaseStep = currentPhase - previousPhase
                If phaseStep > Math.PI Then
                    phaseList.Add(phaseList(k - 1) + (phaseStep - 2 * Math.PI))
                ElseIf phaseStep < -Math.PI Then
                    phaseList.Add(phaseList(k - 1) + (phaseStep + 2 * Math.PI))
                Else
                    phaseList.Add(phaseList(k - 1) + phaseStep)
                End If
                previousPhase = currentPhase
            End If
        Next
        ' Phase delay is -phase/(2πf). With f in GHz the result is in ns, as the export header
        ' states. An accumulated phase of -10π rad at 1 GHz gives 10π/(2π*1) = 5 ns.
        For k As Integer = 0 To Delay_SDD21.Length - 1
            Delay_SDD21(k) = -phaseList(k) / (2 * Math.PI * Xdata(k))
        Next

        ' The same unwrapping and delay formula is repeated for the two single-ended paths of
        ' the selected port order. The point-by-point difference of the two delays becomes
        ' Delay_Skew.
        If PORT1234.Checked Then
            phaseList.Clear()
            realPart = S3_1_RI.Y.primaryData
            imagPart = S3_1_RI.Y.secondaryData
            For k As Integer = 0 To realPart.Length - 1
                If k = 0 Then
                    previousPhase = Math.Atan2(imagPart(0), realPart(0))
                    phaseList.Add(previousPhase)
                Else
                    Dim currentPhase As Double = Math.Atan2(imagPart(k), realPart(k))
                    phaseStep = currentPhase - previousPhase
                    If phaseStep > Math.PI Then
                        phaseList.Add(phaseList(k - 1) + (phaseStep - 2 * Math.PI))
                    ElseIf phaseStep < -Math.PI Then
                        phaseList.Add(phaseList(k - 1) + (phaseStep + 2 * Math.PI))
                    Else
                        phaseList.Add(phaseList(k - 1) + phaseStep)
                    End If
                    previousPhase = currentPhase
                End If
            Next
            For k As Integer = 0 To Delay_S31.Length - 1
                Delay_S31(k) = -phaseList(k) / (2 * Math.PI * Xdata(k))
            Next
            phaseList.Clear()
            realPart = S4_2_RI.Y.primaryData
            imagPart = S4_2_RI.Y.secondaryData
            For k As Integer = 0 To realPart.Length - 1
                If k = 0 Then
                    previousPhase = Math.Atan2(imagPart(0), realPart(0))
                    phaseList.Add(previousPhase)
                Else
                    Dim currentPhase As Double = Math.Atan2(imagPart(k), realPart(k))
                    phaseStep = currentPhase - previousPhase
                    If phaseStep > Math.PI Then
                        phaseList.Add(phaseList(k - 1) + (phaseStep - 2 * Math.PI))
                    ElseIf phaseStep < -Math.PI Then
                        phaseList.Add(phaseList(k - 1) + (phaseStep + 2 * Math.PI))
                    Else
                        phaseList.Add(phaseList(k - 1) + phaseStep)
                    End If
                    previousPhase = currentPhase
                End If
            Next
            For k As Integer = 0 To Delay_S42.Length - 1
                Delay_S42(k) = -phaseList(k) / (2 * Math.PI * Xdata(k))
                ' Delay_Skew is the S31 delay minus the S42 delay in ns, so a positive value
                ' means the S31 path is the slower one. For example, 5.010 ns and 5.004 ns
                ' give 0.006 ns.
                Delay_Skew(k) = Delay_S31(k) - Delay_S42(k)
            Next
        Else
            phaseList.Clear()
            realPart = S2_1_RI.Y.primaryData
            imagPart = S2_1_RI.Y.secondaryData
            For k As Integer = 0 To realPart.Length - 1
                If k = 0 Then
                    previousPhase = Math.Atan2(imagPart(0), realPart(0))
                    phaseList.Add(previousPhase)
                Else
                    Dim currentPhase As Double = Math.Atan2(imagPart(k), realPart(k))
                    phaseStep = currentPhase - previousPhase
                    If phaseStep > Math.PI Then
                        phaseList.Add(phaseList(k - 1) + (phaseStep - 2 * Math.PI))
                    ElseIf phaseStep < -Math.PI Then
                        phaseList.Add(phaseList(k - 1) + (phaseStep + 2 * Math.PI))
                    Else
                        phaseList.Add(phaseList(k - 1) + phaseStep)
                    End If
                    previousPhase = currentPhase
                End If
            Next
            For k As Integer = 0 To Delay_S21.Length - 1
                Delay_S21(k) = -phaseList(k) / (2 * Math.PI * Xdata(k))
            Next
            phaseList.Clear()
            realPart = S4_3_RI.Y.primaryData
            imagPart = S4_3_RI.Y.secondaryData
            For k As Integer = 0 To realPart.Length - 1
                If k = 0 Then
                    previousPhase = Math.Atan2(imagPart(0), realPart(0))
                    phaseList.Add(previousPhase)
                Else
                    Dim currentPhase As Double = Math.Atan2(imagPart(k), realPart(k))
                    phaseStep = currentPhase - previousPhase
                    If phaseStep > Math.PI Then
                        phaseList.Add(phaseList(k - 1) + (phaseStep - 2 * Math.PI))
                    ElseIf phaseStep < -Math.PI Then
                        phaseList.Add(phaseList(k - 1) + (phaseStep + 2 * Math.PI))
                    Else
                        phaseList.Add(phaseList(k - 1) + phaseStep)
                    End If
                    previousPhase = currentPhase
                End If
            Next
            For k As Integer = 0 To Delay_S43.Length - 1
                Delay_S43(k) = -phaseList(k) / (2 * Math.PI * Xdata(k))
                ' Same difference for this port order: S21 delay minus S43 delay.
                Delay_Skew(k) = Delay_S21(k) - Delay_S43(k)
            Next
        End If

        ' The four single-ended return terms are needed in real-imaginary form for the
        ' single-ended impedance traces.
        wfCalculation.calcSxxRI(sParameter, "S1_1", "S11", S1_1_RI)
        wfCalculation.calcSxxRI(sParameter, "S2_2", "S22", S2_2_RI)
        wfCalculation.calcSxxRI(sParameter, "S3_3", "S33", S3_3_RI)
        wfCalculation.calcSxxRI(sParameter, "S4_4", "S44", S4_4_RI)

        ' time domain conversion
        t_Min = -0.000000002
        ' Times are in seconds. The transforms span -2 ns to 46 ns; charts and exported rows
        ' later keep only the part from 0 to 46 ns.
        t_Start = -0.000000002
        t_Max = 0.000000046
        ' With frequency in GHz, 1/X_step is the time span in ns set by the frequency spacing,
        ' and the factor converts it to seconds. X_step = 0.01 gives 100 ns. delta_time
        ' divides this span into 50000 steps, which is 2 ps in that example.
        TimeWindow = 1 / X_step * 0.000000001
        delta_time = TimeWindow / 50000
        WaveformSI.GroupDelayPoint(SDD21, GroupDelay)
        ' This first SDD21 transform only locates the 50% crossing of the transmitted step,
        ' stored in TDT_Delay. SDD21 is transformed again below with the final window end and
        ' the selected threshold pair.
        WaveformSI.SDomainToTimeReflected(SDD21, delta_time, risetime, t_Min, t_Max, t_Start, 0.000000046, TimeReturnType.Rho, "TDD21", 90, 10, TDD21, 100, 0)
        ' TDT_Delay must exist before the next calls, because their window-end argument is
        ' Max(2*TDT_Delay + t_Start, TimeWindow/2 + t_Start). For TDT_Delay = 5 ns and
        ' TimeWindow = 100 ns this is max(8, 48) ns, so 48 ns is used.
        WaveformSI.TDTPercentTime(TDD21, TDT_Delay, 50, True)
        ' The branches pass the threshold pair that matches the rise-time mode, 90/10 or
        ' 80/20. Every other argument is the same in both.
        If risetime_mode = "10-90" Then
            WaveformSI.SDomainToTimeReflected(SDD11, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "TDD11", 90, 10, TDD11, Zref, 0)
            WaveformSI.SDomainToTimeReflected(SDD22, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "TDD22", 90, 10, TDD22, Zref, 0)
            WaveformSI.SDomainToTimeReflected(SDD21, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "TDD21", 90, 10, TDD21, Zref, 0)
            WaveformSI.SDomainToTimeReflected(SCC11, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "TCC11", 90, 10, TCC11, Zref, 0)
            WaveformSI.SDomainToTimeReflected(SCC22, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "TCC22", 90, 10, TCC22, Zref, 0)
            WaveformSI.SDomainToTimeReflected(S1_1_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T11", 90, 10, T11, Zref, 0)
            WaveformSI.SDomainToTimeReflected(S2_2_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T22", 90, 10, T22, Zref, 0)
            WaveformSI.SDomainToTimeReflected(S3_3_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T33", 90, 10, T33, Zref, 0)
            WaveformSI.SDomainToTimeReflected(S4_4_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T44", 90, 10, T44, Zref, 0)
            ' Only the single-ended paths of the selected port order are transformed; the
            ' other pair of T waveforms stays empty and is neither charted nor exported.
            If PORT1234.Checked Then
                WaveformSI.SDomainToTimeReflected(S3_1_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T31", 90, 10, T31, Zref, 0)
                WaveformSI.SDomainToTimeReflected(S4_2_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T42", 90, 10, T42, Zref, 0)
            Else
                WaveformSI.SDomainToTimeReflected(S2_1_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T21", 90, 10, T21, Zref, 0)
                WaveformSI.SDomainToTimeReflected(S4_3_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T43", 90, 10, T43, Zref, 0)
            End If
        Else
            WaveformSI.SDomainToTimeReflected(SDD11, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "TDD11", 80, 20, TDD11, Zref, 0)
            WaveformSI.SDomainToTimeReflected(SDD22, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "TDD22", 80, 20, TDD22, Zref, 0)
            WaveformSI.SDomainToTimeReflected(SDD21, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "TDD21", 80, 20, TDD21, Zref, 0)
            WaveformSI.SDomainToTimeReflected(SCC11, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "TCC11", 80, 20, TCC11, Zref, 0)
            WaveformSI.SDomainToTimeReflected(SCC22, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "TCC22", 80, 20, TCC22, Zref, 0)
            WaveformSI.SDomainToTimeReflected(S1_1_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T11", 80, 20, T11, Zref, 0)
            WaveformSI.SDomainToTimeReflected(S2_2_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T22", 80, 20, T22, Zref, 0)
            WaveformSI.SDomainToTimeReflected(S3_3_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T33", 80, 20, T33, Zref, 0)
            WaveformSI.SDomainToTimeReflected(S4_4_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T44", 80, 20, T44, Zref, 0)
            If PORT1234.Checked Then
                WaveformSI.SDomainToTimeReflected(S3_1_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T31", 80, 20, T31, Zref, 0)
                WaveformSI.SDomainToTimeReflected(S4_2_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T42", 80, 20, T42, Zref, 0)
            Else
                WaveformSI.SDomainToTimeReflected(S2_1_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T21", 80, 20, T21, Zref, 0)
                WaveformSI.SDomainToTimeReflected(S4_3_RI, delta_time, risetime, t_Min, t_Max, t_Start, Math.Max(TDT_Delay * 2 + t_Start, TimeWindow / 2 + t_Start), TimeReturnType.Rho, "T43", 80, 20, T43, Zref, 0)
            End If
        End If

        ' CInt(1e-9/delta_time) is the number of samples in 1 ns, which is 500 at 2 ps
        ' spacing. The same count is passed to every NormalizeStep and volts_to_ohms call.
        WaveformSI.NormalizeStep(TDD21, CInt(0.000000001 / delta_time), TDD21_Step)
        If PORT1234.Checked Then
            WaveformSI.NormalizeStep(T31, CInt(0.000000001 / delta_time), T31_Step)
            ' The second path is multiplied by -1 before normalization; only its normalized
            ' copy is charted and exported.
            WaveformSI.NormalizeStep(T42 * -1, CInt(0.000000001 / delta_time), T42_Step)
            ' CalcTDTSkew receives the transforms themselves rather than the normalized
            ' copies. It is called with 50 and stores the result in seconds, which the summary
            ' converts to ps.
            WaveformSI.CalcTDTSkew(T31, T42, TDT_Skew, 50)
        Else
            WaveformSI.NormalizeStep(T21, CInt(0.000000001 / delta_time), T21_Step)
            WaveformSI.NormalizeStep(T43 * -1, CInt(0.000000001 / delta_time), T43_Step)
            WaveformSI.CalcTDTSkew(T21, T43, TDT_Skew, 50)
        End If

        ' frequency based intra-pair skew
        freqSkew = 0
        ' The frequency skew uses only grid points from 1 to 21 GHz. At each point it takes
        ' the phase in degrees of the first path minus its partner, divides that by the same
        ' difference for the second path and by f*0.36, and squares the result. The mean over
        ' the band is then square-rooted.
        fLow = 1
        fHigh = 21
        skewCount = 0
        If PORT1234.Checked Then
            For k As Integer = 0 To NumberOfPoints - 1
                If Xdata(k) >= fLow And Xdata(k) <= fHigh Then
                    phaseP = Math.Atan2(S3_1_RI.Y.secondaryData(k), S3_1_RI.Y.primaryData(k)) / Math.PI * 180 - Math.Atan2(S3_2_RI.Y.secondaryData(k), S3_2_RI.Y.primaryData(k)) / Math.PI * 180
                    phaseN = Math.Atan2(S4_2_RI.Y.secondaryData(k), S4_2_RI.Y.primaryData(k)) / Math.PI * 180 - Math.Atan2(S4_1_RI.Y.secondaryData(k), S4_1_RI.Y.primaryData(k)) / Math.PI * 180
                    phaseP = (phaseP / phaseN / (Xdata(k) * 0.36)) ^ 2
                    freqSkew += phaseP
                    skewCount += 1
                End If
            Next
            ' When no grid point lies between 1 and 21 GHz, skewCount stays 0, 0/0 gives NaN,
            ' and NaN is what the summary shows.
            freqSkew /= skewCount
            freqSkew = Math.Sqrt(freqSkew)
        Else
            For k As Integer = 0 To NumberOfPoints - 1
                If Xdata(k) >= fLow And Xdata(k) <= fHigh Then
                    phaseP = Math.Atan2(S2_1_RI.Y.secondaryData(k), S2_1_RI.Y.primaryData(k)) / Math.PI * 180 - Math.Atan2(S2_3_RI.Y.secondaryData(k), S2_3_RI.Y.primaryData(k)) / Math.PI * 180
                    phaseN = Math.Atan2(S4_3_RI.Y.secondaryData(k), S4_3_RI.Y.primaryData(k)) / Math.PI * 180 - Math.Atan2(S4_1_RI.Y.secondaryData(k), S4_1_RI.Y.primaryData(k)) / Math.PI * 180
                    phaseP = (phaseP / phaseN / (Xdata(k) * 0.36)) ^ 2
                    freqSkew += phaseP
                    skewCount += 1
                End If
            Next
            freqSkew /= skewCount
            freqSkew = Math.Sqrt(freqSkew)
        End If

        ' volts_to_ohms converts each reflected trace to impedance using the 1 ns sample count
        ' and a reference. The reference is Zref for single-ended, twice Zref for differential
        ' and half Zref for common mode; with Zref = 50 that is 50, 100 and 25 ohms.
        WaveformSI.volts_to_ohms(T11, CInt(0.000000001 / delta_time), Z11, 1, Zref, 0.9)
        WaveformSI.volts_to_ohms(T22, CInt(0.000000001 / delta_time), Z22, 1, Zref, 0.9)
        WaveformSI.volts_to_ohms(T33, CInt(0.000000001 / delta_time), Z33, 1, Zref, 0.9)
        WaveformSI.volts_to_ohms(T44, CInt(0.000000001 / delta_time), Z44, 1, Zref, 0.9)
        WaveformSI.volts_to_ohms(TDD11, CInt(0.000000001 / delta_time), ZDD11, 1, Zref * 2, 0.9)
        WaveformSI.volts_to_ohms(TDD22, CInt(0.000000001 / delta_time), ZDD22, 1, Zref * 2, 0.9)
        WaveformSI.volts_to_ohms(TCC11, CInt(0.000000001 / delta_time), ZCC11, 1, Zref / 2, 0.9)
        WaveformSI.volts_to_ohms(TCC22, CInt(0.000000001 / delta_time), ZCC22, 1, Zref / 2, 0.9)

        SetUpBasicCharts()

        ' frequency domain charts
        seriesName = ""
        ' Every chart uses the same pattern. It clears the points of an existing series with
        ' that name, or adds a new FastLine series, so repeated runs replace points instead of
        ' stacking them. It then plots against Xdata and fixes the X maximum at X_stop.
        seriesName = "SDD21"
        If Chart1.Series.Contains(Chart1.Series.FindByName(seriesName)) Then
            Chart1.Series(seriesName).Points.Clear()
        Else
            Chart1.Series.Add(seriesName)
            Chart1.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Integer = 0 To NumberOfPoints - 1
            Chart1.Series(seriesName).Points.AddXY(Xdata(k), SDD21_dB.Y.primaryData(k))
        Next
        Chart1.ChartAreas(0).AxisX.Maximum = X_stop

        seriesName = "SDD11"
        If Chart2.Series.Contains(Chart2.Series.FindByName(seriesName)) Then
            Chart2.Series(seriesName).Points.Clear()
        Else
            Chart2.Series.Add(seriesName)
            Chart2.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Integer = 0 To NumberOfPoints - 1
            Chart2.Series(seriesName).Points.AddXY(Xdata(k), SDD11_dB.Y.primaryData(k))
        Next
        Chart2.ChartAreas(0).AxisX.Maximum = X_stop

        seriesName = "SDD22"
        If Chart3.Series.Contains(Chart3.Series.FindByName(seriesName)) Then
            Chart3.Series(seriesName).Points.Clear()
        Else
            Chart3.Series.Add(seriesName)
            Chart3.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Integer = 0 To NumberOfPoints - 1
            Chart3.Series(seriesName).Points.AddXY(Xdata(k), SDD22_dB.Y.primaryData(k))
        Next
        Chart3.ChartAreas(0).AxisX.Maximum = X_stop

        seriesName = "SCD21"
        If Chart4.Series.Contains(Chart4.Series.FindByName(seriesName)) Then
            Chart4.Series(seriesName).Points.Clear()
        Else
            Chart4.Series.Add(seriesName)
            Chart4.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Integer = 0 To NumberOfPoints - 1
            Chart4.Series(seriesName).Points.AddXY(Xdata(k), SCD21_dB.Y.primaryData(k))
        Next
        Chart4.ChartAreas(0).AxisX.Maximum = X_stop

        seriesName = "SCD11"
        If Chart5.Series.Contains(Chart5.Series.FindByName(seriesName)) Then
            Chart5.Series(seriesName).Points.Clear()
        Else
            Chart5.Series.Add(seriesName)
            Chart5.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Integer = 0 To NumberOfPoints - 1
            Chart5.Series(seriesName).Points.AddXY(Xdata(k), SCD11_dB.Y.primaryData(k))
        Next
        Chart5.ChartAreas(0).AxisX.Maximum = X_stop

        seriesName = "SCD22"
        If Chart6.Series.Contains(Chart6.Series.FindByName(seriesName)) Then
            Chart6.Series(seriesName).Points.Clear()
        Else
            Chart6.Series.Add(seriesName)
            Chart6.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Integer = 0 To NumberOfPoints - 1
            Chart6.Series(seriesName).Points.AddXY(Xdata(k), SCD22_dB.Y.primaryData(k))
        Next
        Chart6.ChartAreas(0).AxisX.Maximum = X_stop

        seriesName = "SCC11"
        If Chart7.Series.Contains(Chart7.Series.FindByName(seriesName)) Then
            Chart7.Series(seriesName).Points.Clear()
        Else
            Chart7.Series.Add(seriesName)
            Chart7.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Integer = 0 To NumberOfPoints - 1
            Chart7.Series(seriesName).Points.AddXY(Xdata(k), SCC11_dB.Y.primaryData(k))
        Next
        Chart7.ChartAreas(0).AxisX.Maximum = X_stop

        seriesName = "SCC22"
        If Chart8.Series.Contains(Chart8.Series.FindByName(seriesName)) Then
            Chart8.Series(seriesName).Points.Clear()
        Else
            Chart8.Series.Add(seriesName)
            Chart8.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Integer = 0 To NumberOfPoints - 1
            Chart8.Series(seriesName).Points.AddXY(Xdata(k), SCC22_dB.Y.primaryData(k))
        Next
        Chart8.ChartAreas(0).AxisX.Maximum = X_stop

        seriesName = "SCD21-SDD21"
        If Chart9.Series.Contains(Chart9.Series.FindByName(seriesName)) Then
            Chart9.Series(seriesName).Points.Clear()
        Else
            Chart9.Series.Add(seriesName)
            Chart9.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Integer = 0 To NumberOfPoints - 1
            Chart9.Series(seriesName).Points.AddXY(Xdata(k), SCD21_SDD21.Y.primaryData(k))
        Next
        Chart9.ChartAreas(0).AxisX.Maximum = X_stop

        ' ILD is plotted from the plain array computed above, not from a Waveform.
        seriesName = "ILD"
        If Chart10.Series.Contains(Chart10.Series.FindByName(seriesName)) Then
            Chart10.Series(seriesName).Points.Clear()
        Else
            Chart10.Series.Add(seriesName)
            Chart10.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Integer = 0 To NumberOfPoints - 1
            Chart10.Series(seriesName).Points.AddXY(Xdata(k), ILD(k))
        Next
        Chart10.ChartAreas(0).AxisX.Maximum = X_stop

        ' Progress moves through fixed fractions of the bar's range: 1/6 after import, 1/3
        ' here, 2/3 after the time charts, 5/6 after the frequency sheet, and full at the end.
        ProgressBar1.Value = CInt((ProgressBar1.Maximum - ProgressBar1.Minimum) * 0.3333333333333333)
        System.Windows.Forms.Application.DoEvents()

        ' time domain charts
        axisMax = Math.Round(TDT_Delay * 1000000000.0 * 2 + 0.5, 0)
        ' The impedance charts span 0 to about twice TDT_Delay in ns; 5.2 ns gives
        ' Math.Round(10.4 + 0.5) = 11. The value is clamped to 1..46, and the major and minor
        ' grids are a tenth and a fiftieth of it (1.1 and 0.22).
        If axisMax > 46 Then axisMax = 46
        If axisMax < 1 Then axisMax = 1

        seriesName = "ZDD11"
        If Chart11.Series.Contains(Chart11.Series.FindByName(seriesName)) Then
            Chart11.Series(seriesName).Points.Clear()
        Else
            Chart11.Series.Add(seriesName)
            Chart11.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Long = 0 To ZDD11.NumberPoints - 1
            timeNs = (t_Start + k * delta_time) * 1000000000.0
            ' Sample k lies at t_Start + k*delta_time, converted to ns. Only samples strictly
            ' between 0 and 46 ns are plotted.
            If timeNs > 0 And timeNs < 46 Then Chart11.Series(seriesName).Points.AddXY(timeNs, ZDD11.Y.primaryData(k))
        Next
        Chart11.ChartAreas(0).AxisX.Maximum = axisMax
        Chart11.ChartAreas(0).AxisX.Interval = Math.Round(axisMax / 10, 2)
        Chart11.ChartAreas(0).AxisX.MinorGrid.Interval = Math.Round(axisMax / 50, 2)

        seriesName = "ZDD22"
        If Chart12.Series.Contains(Chart12.Series.FindByName(seriesName)) Then
            Chart12.Series(seriesName).Points.Clear()
        Else
            Chart12.Series.Add(seriesName)
            Chart12.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Long = 0 To ZDD22.NumberPoints - 1
            timeNs = (t_Start + k * delta_time) * 1000000000.0
            If timeNs > 0 And timeNs < 46 Then Chart12.Series(seriesName).Points.AddXY(timeNs, ZDD22.Y.primaryData(k))
        Next
        Chart12.ChartAreas(0).AxisX.Maximum = axisMax
        Chart12.ChartAreas(0).AxisX.Interval = Math.Round(axisMax / 10, 2)
        Chart12.ChartAreas(0).AxisX.MinorGrid.Interval = Math.Round(axisMax / 50, 2)

        seriesName = "ZCC11"
        If Chart13.Series.Contains(Chart13.Series.FindByName(seriesName)) Then
            Chart13.Series(seriesName).Points.Clear()
        Else
            Chart13.Series.Add(seriesName)
            Chart13.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Long = 0 To ZCC11.NumberPoints - 1
            timeNs = (t_Start + k * delta_time) * 1000000000.0
            If timeNs > 0 And timeNs < 46 Then Chart13.Series(seriesName).Points.AddXY(timeNs, ZCC11.Y.primaryData(k))
        Next
        Chart13.ChartAreas(0).AxisX.Maximum = axisMax
        Chart13.ChartAreas(0).AxisX.Interval = Math.Round(axisMax / 10, 2)
        Chart13.ChartAreas(0).AxisX.MinorGrid.Interval = Math.Round(axisMax / 50, 2)

        seriesName = "ZCC22"
        If Chart14.Series.Contains(Chart14.Series.FindByName(seriesName)) Then
            Chart14.Series(seriesName).Points.Clear()
        Else
            Chart14.Series.Add(seriesName)
            Chart14.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Long = 0 To ZCC22.NumberPoints - 1
            timeNs = (t_Start + k * delta_time) * 1000000000.0
            If timeNs > 0 And timeNs < 46 Then Chart14.Series(seriesName).Points.AddXY(timeNs, ZCC22.Y.primaryData(k))
        Next
        Chart14.ChartAreas(0).AxisX.Maximum = axisMax
        Chart14.ChartAreas(0).AxisX.Interval = Math.Round(axisMax / 10, 2)
        Chart14.ChartAreas(0).AxisX.MinorGrid.Interval = Math.Round(axisMax / 50, 2)

        seriesName = "Z11"
        If Chart15.Series.Contains(Chart15.Series.FindByName(seriesName)) Then
            Chart15.Series(seriesName).Points.Clear()
        Else
            Chart15.Series.Add(seriesName)
            Chart15.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Long = 0 To Z11.NumberPoints - 1
            timeNs = (t_Start + k * delta_time) * 1000000000.0
            If timeNs > 0 And timeNs < 46 Then Chart15.Series(seriesName).Points.AddXY(timeNs, Z11.Y.primaryData(k))
        Next
        Chart15.ChartAreas(0).AxisX.Maximum = axisMax
        Chart15.ChartAreas(0).AxisX.Interval = Math.Round(axisMax / 10, 2)
        Chart15.ChartAreas(0).AxisX.MinorGrid.Interval = Math.Round(axisMax / 50, 2)

        ' Z33 shares Chart15 with Z11 and uses the axis settings made for Z11.
        seriesName = "Z33"
        If Chart15.Series.Contains(Chart15.Series.FindByName(seriesName)) Then
            Chart15.Series(seriesName).Points.Clear()
        Else
            Chart15.Series.Add(seriesName)
            Chart15.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Long = 0 To Z33.NumberPoints - 1
            timeNs = (t_Start + k * delta_time) * 1000000000.0
            If timeNs > 0 And timeNs < 46 Then Chart15.Series(seriesName).Points.AddXY(timeNs, Z33.Y.primaryData(k))
        Next

        seriesName = "Z22"
        If Chart16.Series.Contains(Chart16.Series.FindByName(seriesName)) Then
            Chart16.Series(seriesName).Points.Clear()
        Else
            Chart16.Series.Add(seriesName)
            Chart16.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Long = 0 To Z22.NumberPoints - 1
            timeNs = (t_Start + k * delta_time) * 1000000000.0
            If timeNs > 0 And timeNs < 46 Then Chart16.Series(seriesName).Points.AddXY(timeNs, Z22.Y.primaryData(k))
        Next
        Chart16.ChartAreas(0).AxisX.Maximum = axisMax
        Chart16.ChartAreas(0).AxisX.Interval = Math.Round(axisMax / 10, 2)
        Chart16.ChartAreas(0).AxisX.MinorGrid.Interval = Math.Round(axisMax / 50, 2)

        ' Z44 likewise shares Chart16 with Z22.
        seriesName = "Z44"
        If Chart16.Series.Contains(Chart16.Series.FindByName(seriesName)) Then
            Chart16.Series(seriesName).Points.Clear()
        Else
            Chart16.Series.Add(seriesName)
            Chart16.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        For k As Long = 0 To Z44.NumberPoints - 1
            timeNs = (t_Start + k * delta_time) * 1000000000.0
            If timeNs > 0 And timeNs < 46 Then Chart16.Series(seriesName).Points.AddXY(timeNs, Z44.Y.primaryData(k))
        Next

        ' The delay charts zoom in around TDT_Delay. For 5.2 ns the upper bound is
        ' Math.Round(6.76 + 0.5) = 7 and the lower bound Math.Round(4.16 - 0.5) = 4. The upper
        ' bound is clamped to 1..46, and a lower bound above 46 or below 0 becomes 0.
        axisMax = Math.Round(TDT_Delay * 1000000000.0 * 1.3 + 0.5, 0)
        axisMin = Math.Round(TDT_Delay * 1000000000.0 * 0.8 - 0.5, 0)
        If axisMax > 46 Then axisMax = 46
        If axisMax < 1 Then axisMax = 1
        If axisMin > 46 Then axisMin = 0
        If axisMin < 0 Then axisMin = 0

        seriesName = "TDT delay"
        If Chart17.Series.Contains(Chart17.Series.FindByName(seriesName)) Then
            Chart17.Series(seriesName).Points.Clear()
        Else
            Chart17.Series.Add(seriesName)
            Chart17.Series(seriesName).ChartType = SeriesChartType.FastLine
        End If
        ' Chart17 shows the normalized SDD21 step within the zoomed window.
        For k As Long = 0 To TDD21_Step.NumberPoints - 1
            timeNs = (t_Start + k * delta_time) * 1000000000.0
            If timeNs > 0 And timeNs < 46 Then Chart17.Series(seriesName).Points.AddXY(timeNs, TDD21_Step.Y.primaryData(k))
        Next
        Chart17.ChartAreas(0).AxisX.Maximum = axisMax
        Chart17.ChartAreas(0).AxisX.Minimum = axisMin
        Chart17.ChartAreas(0).AxisX.Interval = Math.Round((axisMax - axisMin) / 10, 2)
        Chart17.ChartAreas(0).AxisX.MinorGrid.Interval = Math.Round((axisMax - axisMin) / 50, 2)

        If PORT1234.Checked Then
            seriesName = "T31"
            ' The first two existing series are renamed before the lookup, so the name search
            ' finds them and they are refilled instead of new series being added.
            Chart18.Series(0).Name = seriesName
            If Chart18.Series.Contains(Chart18.Series.FindByName(seriesName)) Then
                Chart18.Series(seriesName).Points.Clear()
            Else
                Chart18.Series.Add(seriesName)
                Chart18.Series(seriesName).ChartType = SeriesChartType.FastLine
            End If
            For k As Long = 0 To T31_Step.NumberPoints - 1
                timeNs = (t_Start + k * delta_time) * 1000000000.0
                If timeNs > 0 And timeNs < 46 Then Chart18.Series(seriesName).Points.AddXY(timeNs, T31_Step.Y.primaryData(k))
            Next
            seriesName = "T42"
            Chart18.Series(1).Name = seriesName
            If Chart18.Series.Contains(Chart18.Series.FindByName(seriesName)) Then
                Chart18.Series(seriesName).Points.Clear()
            Else
                Chart18.Series.Add(seriesName)
                Chart18.Series(seriesName).ChartType = SeriesChartType.FastLine
            End If
            For k As Long = 0 To T42_Step.NumberPoints - 1
                timeNs = (t_Start + k * delta_time) * 1000000000.0
                If timeNs > 0 And timeNs < 46 Then Chart18.Series(seriesName).Points.AddXY(timeNs, T42_Step.Y.primaryData(k))
            Next
            Chart18.ChartAreas(0).AxisX.Maximum = axisMax
            Chart18.ChartAreas(0).AxisX.Minimum = axisMin
            Chart18.ChartAreas(0).AxisX.Interval = Math.Round((axisMax - axisMin) / 10, 2)
            Chart18.ChartAreas(0).AxisX.MinorGrid.Interval = Math.Round((axisMax - axisMin) / 50, 2)
        Else
            ' In this branch the series are looked up by name only, so T21 and T43 are added
            ' the first time this branch runs.
            seriesName = "T21"
            If Chart18.Series.Contains(Chart18.Series.FindByName(seriesName)) Then
                Chart18.Series(seriesName).Points.Clear()
            Else
                Chart18.Series.Add(seriesName)
                Chart18.Series(seriesName).ChartType = SeriesChartType.FastLine
            End If
            For k As Long = 0 To T21_Step.NumberPoints - 1
                timeNs = (t_Start + k * delta_time) * 1000000000.0
                If timeNs > 0 And timeNs < 46 Then Chart18.Series(seriesName).Points.AddXY(timeNs, T21_Step.Y.primaryData(k))
            Next
            seriesName = "T43"
            If Chart18.Series.Contains(Chart18.Series.FindByName(seriesName)) Then
                Chart18.Series(seriesName).Points.Clear()
            Else
                Chart18.Series.Add(seriesName)
                Chart18.Series(seriesName).ChartType = SeriesChartType.FastLine
            End If
            For k As Long = 0 To T43_Step.NumberPoints - 1
                timeNs = (t_Start + k * delta_time) * 1000000000.0
                If timeNs > 0 And timeNs < 46 Then Chart18.Series(seriesName).Points.AddXY(timeNs, T43_Step.Y.primaryData(k))
            Next
            Chart18.ChartAreas(0).AxisX.Maximum = axisMax
            Chart18.ChartAreas(0).AxisX.Minimum = axisMin
            Chart18.ChartAreas(0).AxisX.Interval = Math.Round((axisMax - axisMin) / 10, 2)
            Chart18.ChartAreas(0).AxisX.MinorGrid.Interval = Math.Round((axisMax - axisMin) / 50, 2)
        End If

        ' All calculations and charts are finished at this point; only the file output
        ' follows.
        Running_Status.Text = "S4P data loading completed!"
        ProgressBar1.Value = CInt((ProgressBar1.Maximum - ProgressBar1.Minimum) * 0.6666666666666666)
        Running_Status.ForeColor = Color.Blue
        System.Windows.Forms.Application.DoEvents()

        ' test report
        figureList = ""
        ' The report goes into the test data folder. A trailing separator is added so file
        ' names can be appended directly.
        saveDirectory_TestReport = saveDirectory_TestData
        If saveDirectory_TestReport.Substring(saveDirectory_TestReport.Length - 1) <> IO.Path.DirectorySeparatorChar Then saveDirectory_TestReport += IO.Path.DirectorySeparatorChar
        ' If the folder cannot be created, the run ends here with the button re-enabled and
        ' the charts already drawn left in place.
        If Not System.IO.Directory.Exists(saveDirectory_TestReport) Then
            Try
                System.IO.Directory.CreateDirectory(saveDirectory_TestReport)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Information)
                Running_Status.Text = "test report folder " & saveDirectory_TestReport & " could not be created."
                Running_Status.ForeColor = Color.OrangeRed
                ELLETEC.Enabled = True
                ELLETEC.BackColor = Color.SpringGreen
                Exit Sub
            End Try
        End If

        ' Only .xls or .xlsx templates are accepted, compared without regard to case. The
        ' empty Then branch lets a valid template fall through; any other path ends the run.
        If System.IO.Path.GetExtension(TemplatePath.Text).ToUpper() = ".XLS" Or System.IO.Path.GetExtension(TemplatePath.Text).ToUpper() = ".XLSX" Then
        Else
            Running_Status.Text = "test report template file not selected"
            Running_Status.ForeColor = Color.OrangeRed
            ELLETEC.Enabled = True
            ELLETEC.BackColor = Color.SpringGreen
            Exit Sub
        End If

        Running_Status.Text = "saving test figures"
        Running_Status.ForeColor = Color.Blue
        System.Windows.Forms.Application.DoEvents()

        Dim chartName As String
        Dim foundControls As Control()
        ' Find with True searches the whole control tree, so charts inside containers are
        ' found, and numbers with no matching chart are skipped. Each chart found is passed
        ' through the shared Chart_X field to SaveFigure, together with the report folder.
        For chartIndex As Integer = 1 To 30
            chartName = "Chart" & chartIndex.ToString()
            foundControls = Me.Controls.Find(chartName, True)
            If foundControls.Length > 0 AndAlso TypeOf foundControls(0) Is Chart Then
                Chart_X = CType(foundControls(0), Chart)
                SaveFigure(Chart_X, False, saveDirectory_TestReport, figureList)
            End If
        Next

        filename_test_report_template = TemplatePath.Text
        ' The timestamp, to the second, keeps reports of the same sample from overwriting each
        ' other.
        reportName = "Test_Report_" & Sample_Description & separator & SampleNumber & separator & Format(DateTime.Now, "yyyyMMdd_HHmmss ")
        ' A new Excel instance is started for each report. Everything after it runs inside the
        ' Try, so an Excel failure ends in a message box instead of an unhandled exception.
        xlApp = New Excel.Application

        Try
            ' The template file itself is not written: the filled workbook is saved under the
            ' new report name and then closed without saving.
            xlWorkbook = xlApp.Workbooks.Open(filename_test_report_template)

            Dim sheetFound As Boolean = False
            Dim sheetName As String = "TestReport"
            ' Sheets are matched by exact name, and a missing one is added after the last
            ' sheet, so a template without the expected sheets still produces a report. The
            ' same lookup is repeated for S_data and T_data.
            For Each sheet As Excel.Worksheet In xlWorkbook.Sheets
                If sheet.Name = sheetName Then
                    sheetFound = True
                    Exit For
                End If
            Next
            If Not sheetFound Then
                Dim newSheet As Excel.Worksheet = CType(xlWorkbook.Sheets.Add(After:=xlWorkbook.Sheets(xlWorkbook.Sheets.Count)), Excel.Worksheet)
                newSheet.Name = sheetName
            End If
            xlSheet = CType(xlWorkbook.Worksheets(sheetName), Excel.Worksheet)
            ' ClearContents empties A1:K11 but keeps the template's formatting. The data
            ' sheets use Cells.Clear, which removes formats as well.
            xlSheet.Range("A1", "K11").ClearContents()
            xlSheet.Cells(2, 2) = "Sample Description"
            xlSheet.Cells(2, 3) = Sample_Description
            xlSheet.Cells(3, 2) = "Sample#"
            xlSheet.Cells(3, 3) = SampleNumber

            ' The summary uses label column B with values in C, and a second label column E
            ' with values in F, starting at row 4 below the sample lines.
            Dim firstRow As Integer = 4
            Dim labelColumn As Integer = 2
            Dim labelColumn2 As Integer = 5
            xlSheet.Cells(firstRow + 0, labelColumn) = "Start Frequency"
            xlSheet.Cells(firstRow + 1, labelColumn) = "Stop Frequency"
            xlSheet.Cells(firstRow + 2, labelColumn) = "Number Of Points"
            xlSheet.Cells(firstRow + 3, labelColumn) = "IFBW"
            xlSheet.Cells(firstRow + 4, labelColumn) = "TDT Delay"
            xlSheet.Cells(firstRow + 5, labelColumn) = "TDT Intra-pair Skew"
            xlSheet.Cells(firstRow + 6, labelColumn) = "Frequency based Intra-pair Skew"
            ' The frequency limits are written as shown in Xdata's units, with " GHz" appended
            ' as text, so these cells hold strings rather than numbers.
            xlSheet.Cells(firstRow + 0, labelColumn + 1) = X_start & " GHz"
            xlSheet.Cells(firstRow + 1, labelColumn + 1) = X_stop & " GHz"
            xlSheet.Cells(firstRow + 2, labelColumn + 1) = NumberOfPoints
            xlSheet.Cells(firstRow + 3, labelColumn + 1) = IFBW & " Hz"
            ' TDT_Delay and TDT_Skew are held in seconds and scaled here to ns and ps.
            ' freqSkew is written without scaling.
            xlSheet.Cells(firstRow + 4, labelColumn + 1) = Math.Round(TDT_Delay * 1000000000.0, 4) & " ns"
            xlSheet.Cells(firstRow + 5, labelColumn + 1) = Math.Round(TDT_Skew * 1000000000000.0, 2) & " ps"
            xlSheet.Cells(firstRow + 6, labelColumn + 1) = Math.Round(freqSkew, 2) & " ps"
            xlSheet.Cells(firstRow + 0, labelColumn2) = "System Z0"
            xlSheet.Cells(firstRow + 0, labelColumn2 + 1) = Z0 & " Ohms"
            xlSheet.Cells(firstRow + 1, labelColumn2) = "Zref"
            xlSheet.Cells(firstRow + 1, labelColumn2 + 1) = Zref & " Ohms"
            xlSheet.Cells(firstRow + 2, labelColumn2) = "Risetime"
            ' risetime is shown in ps with one decimal; 35e-12 s appears as "35.0 ps".
            xlSheet.Cells(firstRow + 2, labelColumn2 + 1) = Format(risetime * 1000000000000.0, "F1") & " ps"
            xlSheet.Cells(firstRow + 3, labelColumn2) = "Risetime Mode"
            ' The leading apostrophe makes Excel store "10-90" or "20-80" as text instead of
            ' converting it.
            xlSheet.Cells(firstRow + 3, labelColumn2 + 1) = "'" & risetime_mode
            xlSheet.Cells(firstRow + 4, labelColumn2) = "Cable Length"
            xlSheet.Cells(firstRow + 4, labelColumn2 + 1) = CableLength & " m"

            Dim startRow As Integer = 22
            Dim column As Integer = 1
            Dim endColumn As Integer = 11
            Dim rowStep As Integer = 6
            Dim offsetX As Short = 0
            Dim offsetY As Short = 0

            ' frequency domain data sheet
            sheetFound = False
            sheetName = "S_data"
            For Each sheet As Excel.Worksheet In xlWorkbook.Sheets
                If sheet.Name = sheetName Then
                    sheetFound = True
                    Exit For
                End If
            Next
            If Not sheetFound Then
                Dim newSheet As Excel.Worksheet = CType(xlWorkbook.Sheets.Add(After:=xlWorkbook.Sheets(xlWorkbook.Sheets.Count)), Excel.Worksheet)
                newSheet.Name = sheetName
            End If
            xlSheet = CType(xlWorkbook.Worksheets(sheetName), Excel.Worksheet)
            xlSheet.Cells.Clear()

            ' The header list sets the column count of the data array. Its order must match
            ' the dataColumn indices filled below: 18 columns for either port order.
            Dim headers() As String
            If PORT1234.Checked Then
                headers = New String() {"Frequency (GHz)", "SDD21(dB)", "SDD11(dB)", "SDD22(dB)", "SCD21(dB)", "SCD11(dB)", "SCD22(dB)", "SCC11(dB)", "SCC22(dB)", "SCD21-SDD21(dB)", "ILD(dB)", "ILFit(dB)", "Delay_SDD21(ns)", "Delay_S31(ns)", "Delay_S42(ns)", "S31(dB)", "S42(dB)", "Delay_skew(ns)"}
            Else
                headers = New String() {"Frequency (GHz)", "SDD21(dB)", "SDD11(dB)", "SDD22(dB)", "SCD21(dB)", "SCD11(dB)", "SCD22(dB)", "SCC11(dB)", "SCC22(dB)", "SCD21-SDD21(dB)", "ILD(dB)", "ILFit(dB)", "Delay_SDD21(ns)", "Delay_S21(ns)", "Delay_S43(ns)", "S21(dB)", "S43(dB)", "Delay_skew(ns)"}
            End If
            ' All values are gathered in one array and written with a single Range assignment,
            ' which avoids one COM call per cell.
            Dim dataArray(,) As Double = New Double(NumberOfPoints - 1, headers.Length - 1) {}
            Dim dataColumn As Integer

            dataColumn = 0
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = Xdata(k)
            Next
            dataColumn = 1
            For k As Integer = 0 To NumberOfPoints - 1
                ' Format "F5" followed by CDbl rounds each value to five decimals; -3.1234567
                ' becomes -3.12346.
                dataArray(k, dataColumn) = CDbl(Format(SDD21_dB.Y.primaryData(k), "F5"))
            Next
            dataColumn = 2
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = CDbl(Format(SDD11_dB.Y.primaryData(k), "F5"))
            Next
            dataColumn = 3
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = CDbl(Format(SDD22_dB.Y.primaryData(k), "F5"))
            Next
            dataColumn = 4
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = CDbl(Format(SCD21_dB.Y.primaryData(k), "F5"))
            Next
            dataColumn = 5
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = CDbl(Format(SCD11_dB.Y.primaryData(k), "F5"))
            Next
            dataColumn = 6
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = CDbl(Format(SCD22_dB.Y.primaryData(k), "F5"))
            Next
            dataColumn = 7
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = CDbl(Format(SCC11_dB.Y.primaryData(k), "F5"))
            Next
            dataColumn = 8
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = CDbl(Format(SCC22_dB.Y.primaryData(k), "F5"))
            Next
            dataColumn = 9
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = CDbl(Format(SCD21_SDD21.Y.primaryData(k), "F5"))
            Next
            dataColumn = 10
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = CDbl(Format(ILD(k), "F5"))
            Next
            dataColumn = 11
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = CDbl(Format(ILfit(k), "F5"))
            Next
            dataColumn = 12
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = CDbl(Format(Delay_SDD21(k), "F5"))
            Next
            ' Columns 13 to 16 take the delays and magnitudes of whichever single-ended pair
            ' the port order selected, matching the header chosen above.
            If PORT1234.Checked Then
                dataColumn = 13
                For k As Integer = 0 To NumberOfPoints - 1
                    dataArray(k, dataColumn) = CDbl(Format(Delay_S31(k), "F5"))
                Next
                dataColumn = 14
                For k As Integer = 0 To NumberOfPoints - 1
                    dataArray(k, dataColumn) = CDbl(Format(Delay_S42(k), "F5"))
                Next
                dataColumn = 15
                For k As Integer = 0 To NumberOfPoints - 1
                    dataArray(k, dataColumn) = CDbl(Format(S3_1_dB(k), "F5"))
                Next
                dataColumn = 16
                For k As Integer = 0 To NumberOfPoints - 1
                    dataArray(k, dataColumn) = CDbl(Format(S4_2_dB(k), "F5"))
                Next
            Else
                dataColumn = 13
                For k As Integer = 0 To NumberOfPoints - 1
                    dataArray(k, dataColumn) = CDbl(Format(Delay_S21(k), "F5"))
                Next
                dataColumn = 14
                For k As Integer = 0 To NumberOfPoints - 1
                    dataArray(k, dataColumn) = CDbl(Format(Delay_S43(k), "F5"))
                Next
                dataColumn = 15
                For k As Integer = 0 To NumberOfPoints - 1
                    dataArray(k, dataColumn) = CDbl(Format(S2_1_dB(k), "F5"))
                Next
                dataColumn = 16
                For k As Integer = 0 To NumberOfPoints - 1
                    dataArray(k, dataColumn) = CDbl(Format(S4_3_dB(k), "F5"))
                Next
            End If
            dataColumn = 17
            For k As Integer = 0 To NumberOfPoints - 1
                dataArray(k, dataColumn) = CDbl(Format(Delay_Skew(k), "F5"))
            Next

            For column = 0 To headers.Length - 1
                xlSheet.Cells(1, column + 1) = headers(column)
            Next
            Dim startCell As Excel.Range = CType(xlSheet.Cells(2, 1), Excel.Range)
            ' The target range starts below the header row and spans NumberOfPoints rows by
            ' the header count, the same shape as dataArray.
            Dim endCell As Excel.Range = CType(xlSheet.Cells(NumberOfPoints + 1, headers.Length), Excel.Range)
            Dim dataRange As Excel.Range = xlSheet.Range(startCell, endCell)
            dataRange.Value = dataArray

            Running_Status.Text = "export test report data"
            ProgressBar1.Value = CInt((ProgressBar1.Maximum - ProgressBar1.Minimum) * 0.8333333333333334)
            Running_Status.ForeColor = Color.Blue
            System.Windows.Forms.Application.DoEvents()

            ' time domain data sheet
            sheetFound = False
            sheetName = "T_data"
            For Each sheet As Excel.Worksheet In xlWorkbook.Sheets
                If sheet.Name = sheetName Then
                    sheetFound = True
                    Exit For
                End If
            Next
            If Not sheetFound Then
                Dim newSheet As Excel.Worksheet = CType(xlWorkbook.Sheets.Add(After:=xlWorkbook.Sheets(xlWorkbook.Sheets.Count)), Excel.Worksheet)
                newSheet.Name = sheetName
            End If
            xlSheet = CType(xlWorkbook.Worksheets(sheetName), Excel.Worksheet)
            xlSheet.Cells.Clear()

            Dim timeHeaders() As String
            If PORT1234.Checked Then
                timeHeaders = New String() {"Time (S)", "ZDD11(Ohm)", "ZDD22(Ohm)", "ZCC11(Ohm)", "ZCC22(Ohm)", "Z11(Ohm)", "Z33(Ohm)", "Z22(Ohm)", "Z44(Ohm)", "TDD21(V)", "T31(V)", "T42(V)"}
            Else
                timeHeaders = New String() {"Time (S)", "ZDD11(Ohm)", "ZDD22(Ohm)", "ZCC11(Ohm)", "ZCC22(Ohm)", "Z11(Ohm)", "Z33(Ohm)", "Z22(Ohm)", "Z44(Ohm)", "TDD21(V)", "T21(V)", "T43(V)"}
            End If
            Dim firstIndex, lastIndex, timeCount As Long
            ' Exported rows run from t = 0 to 46 ns. With t_Start = -2 ns and 2 ps steps,
            ' firstIndex is 1000 and lastIndex is 24000, giving 23000 rows; at least 2 rows
            ' are always written.
            firstIndex = CLng(-t_Start / delta_time)
            If firstIndex < 0 Then firstIndex = 0
            lastIndex = CLng((0.000000046 - t_Start) / delta_time)
            timeCount = lastIndex - firstIndex
            If timeCount < 2 Then timeCount = 2
            Dim timeArray(,) As Double = New Double(CInt(timeCount - 1), timeHeaders.Length - 1) {}

            dataColumn = 0
            For k As Integer = 0 To CInt(timeCount - 1)
                ' The time column counts from 0 in seconds, as the header "Time (S)" states,
                ' while the values come from the waveform sample at the same time.
                timeArray(k, dataColumn) = k * delta_time
            Next
            dataColumn = 1
            For k As Integer = 0 To CInt(timeCount - 1)
                ' timeIndex is the position of t = 0 in the waveform plus k; a negative
                ' position is raised to 0, so the first sample is used.
                Dim timeIndex As Object = -t_Start / delta_time + k
                If timeIndex < 0 Then timeIndex = 0
                ' Impedances are rounded to three decimals, using the same format-and-parse
                ' step as the frequency data.
                timeArray(k, dataColumn) = CDbl(Format(ZDD11(timeIndex), "F3"))
            Next
            dataColumn = 2
            For k As Integer = 0 To CInt(timeCount - 1)
                Dim timeIndex As Object = -t_Start / delta_time + k
                If timeIndex < 0 Then timeIndex = 0
                timeArray(k, dataColumn) = CDbl(Format(ZDD22(timeIndex), "F3"))
            Next
            dataColumn = 3
            For k As Integer = 0 To CInt(timeCount - 1)
                Dim timeIndex As Object = -t_Start / delta_time + k
                If timeIndex < 0 Then timeIndex = 0
                timeArray(k, dataColumn) = CDbl(Format(ZCC11(timeIndex), "F3"))
            Next
            dataColumn = 4
            For k As Integer = 0 To CInt(timeCount - 1)
                Dim timeIndex As Object = -t_Start / delta_time + k
                If timeIndex < 0 Then timeIndex = 0
                timeArray(k, dataColumn) = CDbl(Format(ZCC22(timeIndex), "F3"))
            Next
            dataColumn = 5
            For k As Integer = 0 To CInt(timeCount - 1)
                Dim timeIndex As Object = -t_Start / delta_time + k
                If timeIndex < 0 Then timeIndex = 0
                timeArray(k, dataColumn) = CDbl(Format(Z11(timeIndex), "F3"))
            Next
            dataColumn = 6
            For k As Integer = 0 To CInt(timeCount - 1)
                Dim timeIndex As Object = -t_Start / delta_time + k
                If timeIndex < 0 Then timeIndex = 0
                timeArray(k, dataColumn) = CDbl(Format(Z33(timeIndex), "F3"))
            Next
            dataColumn = 7
            For k As Integer = 0 To CInt(timeCount - 1)
                Dim timeIndex As Object = -t_Start / delta_time + k
                If timeIndex < 0 Then timeIndex = 0
                timeArray(k, dataColumn) = CDbl(Format(Z22(timeIndex), "F3"))
            Next
            dataColumn = 8
            For k As Integer = 0 To CInt(timeCount - 1)
                Dim timeIndex As Object = -t_Start / delta_time + k
                If timeIndex < 0 Then timeIndex = 0
                timeArray(k, dataColumn) = CDbl(Format(Z44(timeIndex), "F3"))
            Next
            dataColumn = 9
            For k As Integer = 0 To CInt(timeCount - 1)
                Dim timeIndex As Object = -t_Start / delta_time + k
                If timeIndex < 0 Then timeIndex = 0
                ' The transmitted columns take the normalized step copies, the same traces
                ' shown in the delay charts.
                timeArray(k, dataColumn) = CDbl(Format(TDD21_Step(timeIndex), "F3"))
            Next
            If PORT1234.Checked Then
                dataColumn = 10
                For k As Integer = 0 To CInt(timeCount - 1)
                    Dim timeIndex As Object = -t_Start / delta_time + k
                    If timeIndex < 0 Then timeIndex = 0
                    timeArray(k, dataColumn) = CDbl(Format(T31_Step(timeIndex), "F3"))
                Next
                dataColumn = 11
                For k As Integer = 0 To CInt(timeCount - 1)
                    Dim timeIndex As Object = -t_Start / delta_time + k
                    If timeIndex < 0 Then timeIndex = 0
                    timeArray(k, dataColumn) = CDbl(Format(T42_Step(timeIndex), "F3"))
                Next
            Else
                dataColumn = 10
                For k As Integer = 0 To CInt(timeCount - 1)
                    Dim timeIndex As Object = -t_Start / delta_time + k
                    If timeIndex < 0 Then timeIndex = 0
                    timeArray(k, dataColumn) = CDbl(Format(T21_Step(timeIndex), "F3"))
                Next
                dataColumn = 11
                For k As Integer = 0 To CInt(timeCount - 1)
                    Dim timeIndex As Object = -t_Start / delta_time + k
                    If timeIndex < 0 Then timeIndex = 0
                    timeArray(k, dataColumn) = CDbl(Format(T43_Step(timeIndex), "F3"))
                Next
            End If

            For column = 0 To timeHeaders.Length - 1
                xlSheet.Cells(1, column + 1) = timeHeaders(column)
            Next
            startCell = CType(xlSheet.Cells(2, 1), Excel.Range)
            ' The same single-write approach as the frequency sheet, sized timeCount rows by
            ' the header count.
            endCell = CType(xlSheet.Cells(timeCount + 1, timeHeaders.Length), Excel.Range)
            dataRange = xlSheet.Range(startCell, endCell)
            dataRange.Value = timeArray

            ' The report is saved as .xlsx in the report folder, using the timestamped name
            ' built above.
            xlWorkbook.SaveAs(saveDirectory_TestReport & reportName & ".xlsx", FileFormat:=Excel.XlFileFormat.xlOpenXMLWorkbook, AccessMode:=Excel.XlSaveAsAccessMode.xlNoChange)
            xlWorkbook.Close(False)
            ' Excel is quit before its COM references are passed to ReleaseObject, from the
            ' sheet up to the application.
            xlApp.Quit()
            ReleaseObject(xlSheet)
            ReleaseObject(xlWorkbook)
            ReleaseObject(xlApp)

            ' A successful run fills the progress bar, re-enables the button and shows the
            ' green completion status.
            ProgressBar1.Value = CInt((ProgressBar1.Maximum - ProgressBar1.Minimum) * 1.0)
            ELLETEC.Enabled = True
            ELLETEC.BackColor = Color.SpringGreen
            Running_Status.Text = "Test Report Generated."
            Running_Status.ForeColor = Color.Green
            System.Windows.Forms.Application.DoEvents()
            ' Only data loaded from a file by this run is cleared; data that was present
            ' before the click stays for the next run.
            If dataImported Then sParameter.Clear()
        Catch ex As Exception
            ' Any error in the Excel stage lands here. The message is shown, the progress bar
            ' returns to 2/3 and the button is re-enabled so a new run can start.
            MsgBox(ex.Message, MsgBoxStyle.Information)
            ProgressBar1.Value = CInt((ProgressBar1.Maximum - ProgressBar1.Minimum) * 0.6666666666666666)
            ELLETEC.Enabled = True
            ELLETEC.BackColor = Color.SpringGreen
            Running_Status.Text = "error."
            Running_Status.ForeColor = Color.OrangeRed
            System.Windows.Forms.Application.DoEvents()
        End Try
    End Sub
End Class
