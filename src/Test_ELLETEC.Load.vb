Imports ILNumerics
Imports System.Configuration.ConfigurationManager
Imports System.IO
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Configuration

Partial Public Class Test_ELLETEC
    Inherits System.Windows.Forms.Form

    'Global variables
    Private Xmin_1 As Double = 0, Xmax_1 As Double = 80, Xrange_1 As Double = (Xmax_1 - Xmin_1) * (1.5)
    Private Xinterval_1 As Double = 2
    Private Ymin_1 As Double = -60, Ymax_1 As Double = 0, Yinterval_1 As Double = 2
    Private XAxisTitle_1 As String = "GHz"
    Private YAxisTitle_1 As String = "dB"
    Private GraphTitle_1 As String = "Differential"
    ''' <summary>
    ''' Xrange_2 is set once, when the field is initialized from the values declared before it: (80
    ''' - 0) * 1.5 = 120. Changing Xmin_2 or Xmax_2 later does not update it.
    ''' </summary>
    Private Xmin_2 As Double = 0, Xmax_2 As Double = 80, Xrange_2 As Double = (Xmax_2 - Xmin_2) * (1.5)
    Private Xinterval_2 As Double = 2
    Private Ymin_2 As Double = -60, Ymax_2 As Double = 0, Yinterval_2 As Double = 2
    Private XAxisTitle_2 As String = "GHz"
    Private YAxisTitle_2 As String = "dB"
    Private GraphTitle_2 As String = "Differential"
    Private Xunit As String = ""
    Private YprimaryUnit As String = ""
    Private YSecondaryUnit As String = ""
    Private Chart_X As Chart = New Chart
    ''' <summary>
    ''' Holds Environment.TickCount, the milliseconds since system start, taken when the form
    ''' instance is created.
    ''' </summary>
    Private tk As Integer = Environment.TickCount
    Private SelectedVNA As String = ""
    Private InstrumentName As String = ""
    ''' <summary>
    ''' The order matters: GUI_Load tests each entry against the instrument ID and then picks a
    ''' driver by index 0 to 6, so the ElseIf chain there must stay in step with this array.
    ''' </summary>
    Private VNA_list As String() = {"ZNA", "N5227B", "N5224A", "E5071", "N5230", "ZNB", "C3672"}
    Private PortList As Integer() = {1, 2, 3, 4}
    Private OutputPower As Double = -10
    Private Averaging As String = "OFF"
    Private Smoothing As String = "OFF"
    Private saveDirectory_TestData As String = ""
    Private sParameter As WaveformCollection = New WaveformCollection
    Private Sample_Description As String = ""
    Private separator As String = "_"

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Sizes and shows the form, builds the charts and reads the App.config settings. It then
    ''' queries the instrument, runs the license check and creates the driver. Any Exit Sub leaves
    ''' vna unassigned.
    ''' </summary>
    Private Sub GUI_Load() Handles Me.Load
        ' to setup the default form size and location correctly, according to the size of the current screen in use.
        Me.Width = 1400
        Me.Height = 900
        Me.CenterToScreen()
        ' set the form size and location, then show the Form
        Dim dw As Integer = Screen.PrimaryScreen.WorkingArea.Width
        Dim dh As Integer = Screen.PrimaryScreen.WorkingArea.Height
        ' The height is capped at 900 or the working-area height, whichever is smaller, and the
        ' width stays 1400. For a 1920 x 1040 area, the form is placed at ((1920-1400)/2,
        ' (1040-900)/2) = (260, 70).
        Me.Height = dh
        If dh > 900 Then Me.Height = 900
        Me.Location = New System.Drawing.Point((dw - Me.Width) / 2, (dh - Me.Height) / 2)
        Me.Show()
        Call SetUpBasicCharts()
        ' Lets the form paint before the instrument query blocks the UI thread.
        Application.DoEvents()

        ' set the default VNA as name indicated in the App.config file.
        InstrumentName = ConfigurationManager.AppSettings("VNA_Name")
        TextBox_VNA_name.Text = InstrumentName

        '' set the default folder to save the measured test data as indicated in the App.config file.
        saveDirectory_TestData = ConfigurationManager.AppSettings("Directory_TestData")
        datapath.Text = saveDirectory_TestData

        SampleNumber = Convert.ToInt32(Me.SampleNumber_Setting.Value)

        ' connect VNA(s)
        Dim VNA_Supplier As String = ""
        Dim VNA_Name As String = ""
        Dim VNA_SerialNumber As String = ""
        Dim VNA_Firmware As String = ""
        Running_Status.Text = "Getting VNA info ..."
        Running_Status.ForeColor = Color.Blue
        Application.DoEvents()
        ' Also fills DeviceInfo, which the loop below reads. It returns an empty string when the
        ' instrument cannot be initialized.
        Dim connectedVNAid As String = getInstrumentInfo()
        ' populate Menu_Select_VNA list
        Menu_Select_VNA.Items.Clear()
        For i1 As Integer = 0 To VNA_list.Length - 1
            Menu_Select_VNA.Items.Add(VNA_list(i1))
            ' The ID is upper-cased and the entries are upper-case, so case does not matter. Every
            ' entry is still added to the menu. The loop never exits early, so when several
            ' entries match, the last one sets SelectedVNA.
            If connectedVNAid.ToUpper.IndexOf(VNA_list(i1)) < 0 Then
                Continue For
            Else
                SelectedVNA = VNA_list(i1)
                ' Each DeviceInfo field is read only if it exists, so a short status reply leaves
                ' the later strings empty.
                If DeviceInfo.Length > 0 Then
                    VNA_Supplier = DeviceInfo(0)
                    If DeviceInfo.Length > 1 Then
                        VNA_Name = DeviceInfo(1)
                        If DeviceInfo.Length > 2 Then
                            VNA_SerialNumber = DeviceInfo(2)
                            If DeviceInfo.Length > 3 Then VNA_Firmware = DeviceInfo(3)
                        End If
                    End If
                    Running_Status.Text = VNA_Name & " -- " & VNA_Supplier & " -- " & VNA_SerialNumber & " -- " & VNA_Firmware
                    Running_Status.BackColor = Color.LightGreen
                    Running_Status.ForeColor = Color.Blue
                End If
            End If
        Next

        ''获取CUP ID
        Dim pc As String = "."
        ' Queries WMI on the local machine (".") for its processors and joins each ProcessorId
        ' with ", ".
        Dim objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & pc & "\root\cimv2")
        Dim items = objWMIService.ExecQuery("Select * from Win32_Processor")
        Dim cpuId As String = ""
        For Each item In items
            cpuId = cpuId & ", " & item.ProcessorId
        Next
        ' Drops the leading ", " added before the first ID. With no processors, the string stays
        ' empty.
        If cpuId.Length > 0 Then cpuId = cpuId.Substring(2)
        Dim tn As Object = "<LICENSE_SALT>"
        Dim t1 As String = Encryption.Encrypt(cpuId & tn, tn)
        ' These steps drop the last two characters, then the character at index 3, then the one at
        ' index 9 of the shortened text. The encrypted string therefore needs at least 13
        ' characters, or Remove throws.
        t1 = t1.Remove(t1.Length - 2)
        t1 = t1.Remove(3, 1).Remove(9, 1)

        ''创建license
        Dim licenseFileName As String = Directory.GetCurrentDirectory() & "\License.config"

        ' The first trimmed line of the file must equal t1. On a mismatch, the file is overwritten
        ' with the raw cpuId and loading stops before a driver is made. A missing or empty file
        ' gets cpuId written and loading continues. If ImportTXT returns False, nothing is
        ' written.
        If System.IO.File.Exists(licenseFileName) Then
            Dim congfigLine As String()
            If ImportTXT_data.ImportTXT(licenseFileName, congfigLine) Then
                If congfigLine.Length > 0 Then
                    Dim t2 = congfigLine(0).Trim
                    If (t1 = t2) Then
                    Else
                        System.IO.File.WriteAllText(licenseFileName, cpuId)
                        Running_Status.Text = "License Error!"
                        Running_Status.ForeColor = Color.OrangeRed
                        Exit Sub
                    End If
                Else
                    System.IO.File.WriteAllText(licenseFileName, cpuId)
                End If
            End If
        Else
            System.IO.File.WriteAllText(licenseFileName, cpuId)
        End If

        If connectedVNAid = "" Then
            MsgBox("No VNA connected!")
            Running_Status.Text = "no VNA connected, please reconnect VNA, name it with NI-MAX(trade mark) as '" & InstrumentName & "' and try again! "
            Running_Status.ForeColor = Color.OrangeRed
            Exit Sub
        ElseIf SelectedVNA = VNA_list(0) Then
            ' Indexes 1 and 2 share the N522X driver. E5071 is built with 120 where the others get
            ' 180.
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
        Else
            MsgBox("the VNA connected VNA model Is Not supported, please reconnect and start again! ")
            Running_Status.Text = "the VNA model connected Is Not suppoted "
            Running_Status.ForeColor = Color.OrangeRed
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Setting obj to Nothing clears only this ByVal parameter, not the caller's reference. When
    ''' the release throws, a full garbage collection is forced instead.
    ''' </summary>
    Private Sub ReleaseObject(ByVal obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' A linear search with an exact, case-sensitive name match, where the first match wins. When
    ''' no name matches, it returns False and Sdata is left as it was.
    ''' </summary>
    Private Function SelectWaveform(SnPWFC As WaveformCollection, dataname As String, ByRef Sdata As Waveform) As Boolean
        SelectWaveform = False
        For i As Integer = 0 To SnPWFC.WaveformNames.Length - 1
            If SnPWFC.WaveformNames(i) = dataname Then
                Sdata = SnPWFC(i)
                SelectWaveform = True
                Exit For
            End If
        Next
    End Function

End Class
