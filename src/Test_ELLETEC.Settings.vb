Imports System.ComponentModel
Imports System.Globalization
Imports System.Net
Imports System.Security.Principal
Imports System.Configuration
Partial Public Class Test_ELLETEC
    Inherits System.Windows.Forms.Form

#Region "Instance Variables"

#End Region


    ''' <summary>
    ''' Cleans the text one step at a time: each time Text is assigned, TextChanged is raised again,
    ''' so the handler reruns on the corrected text until only digits and dots remain.
    ''' </summary>
    Private Sub Fmax_ILfit_TextBox_TextChanged(sender As Object, e As EventArgs) Handles Fmax_ILfit_TextBox.TextChanged

        Dim default_value As Double = 32
        Dim number As Double
        Dim accept As String = "0123456789."
        Dim Str As String
        ' Leading zeros are stripped first, so typing a lone "0" leaves an empty box and the
        ' default of 32 is written back.
        Fmax_ILfit_TextBox.Text = Fmax_ILfit_TextBox.Text.TrimStart("0"c)
        Str = Fmax_ILfit_TextBox.Text

        If Str.Length > 0 Then
            For i As Integer = 0 To Str.Length - 1
                Dim pos As Integer = 0
                ' Only the first character that is not a digit or dot is removed on this pass, and
                ' the rerun removes the next one.
                If accept.IndexOf(Str(i)) < 0 Then
                    pos = i
                    If pos = 0 Then
                        Fmax_ILfit_TextBox.Text = Str.Substring(1, Str.Length - 1)
                    ElseIf pos > 0 Then
                        ' This joins the text before and after the bad character; the second
                        ' length is Length - pos - 1, so "12a3" with pos 2 becomes "12" & "3" =
                        ' "123".
                        Fmax_ILfit_TextBox.Text = Str.Substring(0, pos) & _
                            Str.Substring(pos + 1, _
                            Str.Length - Str.Substring(0, pos).Length - 1)
                    End If
                    ' Moves the caret to the end of the text so the operator keeps typing after
                    ' the corrected text.
                    Fmax_ILfit_TextBox.Select(Fmax_ILfit_TextBox.Text.Length + 1, 1)
                    Return
                End If
            Next i
            Try
                number = Double.Parse(Str, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Dim pos As Integer = 0
                ' If conversion fails, for example on "1.2.3", the first dot is removed, giving
                ' "12.3", and the rerun parses that.
                pos = Str.IndexOf(".")
                If pos = 0 Then
                    Fmax_ILfit_TextBox.Text = Str.Substring(1, Str.Length - 1)
                ElseIf pos > 0 Then
                    Fmax_ILfit_TextBox.Text = Str.Substring(0, pos) & _
                        Str.Substring(pos + 1, _
                        Str.Length - Str.Substring(0, pos).Length - 1)
                End If
                Fmax_ILfit_TextBox.Select(Fmax_ILfit_TextBox.Text.Length + 1, 1)
                Return
            End Try
            ' The box text is not rewritten here, so what the operator typed stays as it is while
            ' the stored value is rounded.
            Fmax_ILfit = Math.Round(number, 6)
            Fmax_ILfit_TextBox.ForeColor = Color.Blue
            Fmax_ILfit_TextBox.Select(Fmax_ILfit_TextBox.Text.Length + 1, 1)
        Else
            Fmax_ILfit = default_value
            ' Writing "32" raises TextChanged again, and that pass parses it as a normal value.
            Fmax_ILfit_TextBox.Text = CStr(Fmax_ILfit)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other two boxes, dots are rejected and leading zeros are kept, so "07" parses to
    ''' 7.
    ''' </summary>
    Private Sub nth_order_TextChanged(sender As Object, e As EventArgs) Handles nth_order.TextChanged

        Dim default_value As Integer = 4
        ' Set before any check, so an early return leaves 4 until the rerun on the corrected text
        ' stores the real value.
        nth_OrderPolynomial = default_value

        Dim Min As Integer = 1
        Dim Max As Integer = 8
        Dim number As Double
        Dim Str As String
        Str = nth_order.Text
        Dim accept As String = "0123456789"
        If Str.Length > 0 Then
            For i As Integer = 0 To Str.Length - 1
                Dim pos As Integer = 0
                If accept.IndexOf(Str(i)) < 0 Then
                    pos = i
                    If pos = 0 Then
                        nth_order.Text = Str.Substring(1, Str.Length - 1)
                    ElseIf pos > 0 Then
                        nth_order.Text = Str.Substring(0, pos) & _
                            Str.Substring(pos + 1, _
                            Str.Length - Str.Substring(0, pos).Length - 1)
                    End If
                    nth_order.Select(nth_order.Text.Length + 1, 1)
                    Return
                End If
            Next i
            Try
                ' Digit strings too large for Integer throw and fall back to 4, and the box text
                ' is left unchanged.
                number = CInt(Str)
            Catch ex As Exception
                nth_OrderPolynomial = default_value
                Return
            End Try
            ' Out-of-range orders are clamped: "0" becomes 1 and "12" becomes 8, and the clamped
            ' value is written back into the box.
            If number < Min Then
                number = Min
            ElseIf number > Max Then
                number = Max
            End If
            nth_OrderPolynomial = CInt(Math.Round(number, 0))
            nth_order.Text = CStr(nth_OrderPolynomial)
            nth_order.ForeColor = Color.Blue
            nth_order.Select(nth_order.Text.Length + 1, 1)
        Else
            nth_OrderPolynomial = default_value
            nth_order.Text = CStr(nth_OrderPolynomial)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same cleaning and rerun steps as the Fmax handler, with a default of 50.
    ''' </summary>
    Private Sub Zref_TextBox_TextChanged(sender As Object, e As EventArgs) Handles Zref_TextBox.TextChanged
        Dim default_value As Double = 50
        Dim number As Double
        Dim accept As String = "0123456789."
        Dim Str As String
        Zref_TextBox.Text = Zref_TextBox.Text.TrimStart("0"c)
        Str = Zref_TextBox.Text

        If Str.Length > 0 Then
            For i As Integer = 0 To Str.Length - 1
                Dim pos As Integer = 0
                If accept.IndexOf(Str(i)) < 0 Then
                    pos = i
                    If pos = 0 Then
                        Zref_TextBox.Text = Str.Substring(1, Str.Length - 1)
                    ElseIf pos > 0 Then
                        Zref_TextBox.Text = Str.Substring(0, pos) & _
                            Str.Substring(pos + 1, _
                            Str.Length - Str.Substring(0, pos).Length - 1)
                    End If
                    Zref_TextBox.Select(Zref_TextBox.Text.Length + 1, 1)
                    Return
                End If
            Next i
            Try
                number = Double.Parse(Str, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Dim pos As Integer = 0
                pos = Str.IndexOf(".")
                If pos = 0 Then
                    Zref_TextBox.Text = Str.Substring(1, Str.Length - 1)
                ElseIf pos > 0 Then
                    Zref_TextBox.Text = Str.Substring(0, pos) & _
                        Str.Substring(pos + 1, _
                        Str.Length - Str.Substring(0, pos).Length - 1)
                End If
                Zref_TextBox.Select(Zref_TextBox.Text.Length + 1, 1)
                Return
            End Try
            ' Rounded to two decimals, so typing 50.456 stores 50.46.
            Zref = Math.Round(number, 2)
            Zref_TextBox.ForeColor = Color.Blue
            Zref_TextBox.Select(Zref_TextBox.Text.Length + 1, 1)
        Else
            ' Writing "50" back raises TextChanged again, and the rerun stores it as a parsed
            ' value.
            Zref = 50
            Zref_TextBox.Text = CStr(Zref)
        End If
    End Sub

    Public Sub ChangeLocale()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Test_ELLETEC))
        Dim globalizedRes As System.Globalization.CultureInfo = New CultureInfo("en")
    End Sub
    ''' <summary>
    ''' Returns the local host name from the DNS class.
    ''' </summary>
    Public Function GetComputerName() As String
        Return Dns.GetHostName
    End Function
    Public Function GetUserName() As String
        If TypeOf My.User.CurrentPrincipal Is WindowsPrincipal Then 'if under Authentication
            Dim parts() As String = Split(My.User.Name, "\")
            Return parts(1)
        Else 'Not under Authentication
            Return My.User.Name
        End If
    End Function

    ''' <summary>
    ''' Returns the second comma-separated field of the instrument status. For example, "A,B,C"
    ''' gives "B". It returns an empty string when initialization does not return 0 or when reading
    ''' the status fails.
    ''' </summary>
    Public Function getInstrumentInfo() As String
        Dim info As String = ""
        Dim errorCode As Integer = 0

        Connection = New InstrumentClassLibrary.InstrumentConnection()

        ' The timeout comes from the InstrumentVisaTimeOut app setting, and a return value of 0
        ' from Initialize is treated as success.
        If Connection.Initialize(InstrumentName, CInt(ConfigurationManager.AppSettings("InstrumentVisaTimeOut"))) = 0 Then
            Try
                DeviceInfo = Connection.Status.Split(","c)
                info = DeviceInfo(1)
            Catch ex As Exception
                errorCode = -1
            End Try
        End If

        Return info
    End Function

End Class
