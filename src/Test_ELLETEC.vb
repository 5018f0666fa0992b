Imports System.IO.Ports
Imports System.Math
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports System.Runtime.InteropServices.Marshal
Imports System.ComponentModel

Imports System.Data.Common
Imports System.Xml.Linq
Imports ILNumerics
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Security.Cryptography

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Test_ELLETEC
    Inherits System.Windows.Forms.Form

    'Form은 Dispose를 재정의하여 구성 요소 목록을 정리합니다.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes MyBase.Dispose run even if disposing the designer components throws,
        ' so the form's own resources are still released.
        Try
            ' Components are released only when disposing is True, meaning an explicit Dispose
            ' call; on the finalizer path managed objects are left alone. The IsNot Nothing check
            ' covers a form whose designer never created a components container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows Form 디자이너에 필요합니다.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TableLayoutPanel9 As TableLayoutPanel
    Friend WithEvents TableLayoutPanel4 As TableLayoutPanel
    Friend WithEvents Label4 As Label
    Friend WithEvents TextBox_VNA_name As TextBox
    Friend WithEvents Label6 As Label
    ''' <summary>
    ''' The NumericUpDown value is a Decimal, while the SampleNumber field is an Integer, so copying
    ''' one into the other needs a conversion.
    ''' </summary>
    Friend WithEvents SampleNumber_Setting As NumericUpDown
    Friend WithEvents Label7 As Label
    Friend WithEvents TextBox_Sample_Description As TextBox
    Friend WithEvents datapath As TextBox
    Friend WithEvents TEST_result As Button
    Friend WithEvents Button_Select_DataFile As Button
    Friend WithEvents TableLayoutPanel11 As TableLayoutPanel
    Friend WithEvents IFBW_TextBox As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents FilePath As Label
    Friend WithEvents Running_Status As Label
    Friend WithEvents Button_Select_Template As Button
    Friend WithEvents TemplatePath As Label
    Friend WithEvents TableLayoutPanel12 As TableLayoutPanel
    Friend WithEvents Label11 As Label
    Friend WithEvents CableLength_TextBox As TextBox
    Friend WithEvents Menu_Select_VNA As ComboBox


    ''' <summary>
    ''' These are independent fields, and nothing here ties NumberOfPoints to the start, stop and
    ''' step values. Code that changes one of them must update the others itself.
    ''' </summary>
    Dim X_start As Double
    Dim X_stop As Double
    Dim X_step As Double
    Dim NumberOfPoints As Integer


    Dim filename_test_report_template As String
    Dim saveDirectory_TestReport As String

    ''' <summary>
    ''' An array declared without bounds is Nothing until assigned, so reading its Length or an
    ''' element before then throws NullReferenceException. The same holds for VNA_list, PortList and
    ''' DeviceInfo.
    ''' </summary>
    Dim Xdata() As Double
    Dim Fmax_ILfit As Double
    Dim nth_OrderPolynomial As Integer
    Dim Zref As Double
    ''' <summary>
    ''' Declared as Integer, so only whole-number IF bandwidths can be stored here.
    ''' </summary>
    Dim IFBW As Integer

    Dim Assigned_VNA_SN As String

    ''' <summary>
    ''' Z0, ZDIF and ZCOM start at 0, like Zref. Dividing a Double by one of them before it is
    ''' assigned gives Infinity or NaN, not an exception, so a bad result can pass silently into
    ''' plots.
    ''' </summary>
    Dim Z0 As Double
    Dim startFreq As Double
    Dim stopFreq As Double
    Dim SweepType As String
    Dim ZDIF As Double
    Dim ZCOM As Double

    Dim risetime As Double

    Dim DeviceInfo() As String


    Dim risetime_mode As String

    Dim CableLength As Double


    ''' <summary>
    ''' Connection, GlobalConfig, vna and sParameter are references that stay Nothing until
    ''' assigned, so each must be set before any member is used.
    ''' </summary>
    Dim Connection As InstrumentClassLibrary.InstrumentConnection

    Dim GlobalConfig As XElement
    ''' <summary>
    ''' Declared As Object, so any member called on vna is bound at run time. A wrong member name or
    ''' argument type fails only when that call executes.
    ''' </summary>
    Dim vna As Object
    Dim VNAsweeptime_ms As Double

    ''' <summary>
    ''' This is an Integer, unlike the Decimal held by the SampleNumber_Setting control, so a
    ''' fractional control value would be converted on assignment.
    ''' </summary>
    Dim SampleNumber As Integer

End Class
