Imports System.IO
Imports System

Public Class ProblemLogger

    ''' <summary>
    ''' Appends one line per call to a CSV file under the working directory's Dependencies folder.
    ''' An empty file is created first if none exists.
    ''' </summary>
    Public Sub OutputLog(ByVal SerialNumber As String, ByVal PairName As String, ByVal FailureReason As String)
        Dim ProblemLogPath As String = ".\Dependencies\ProblemLog.csv"

        Dim tmp As String
        Dim writer As StreamWriter

        If Not File.Exists(ProblemLogPath) Then
            Using fs As FileStream = File.Create(ProblemLogPath)
                fs.Close()

            End Using
        End If

        ' The timestamp uses the culture's full month name and contains a comma, so it fills two
        ' columns.
        tmp = String.Format("{0:MMMM dd, yyyy HH:mm:ss}", DateTime.Now)
        ' Fields are joined without quoting, so a comma inside any argument adds columns.
        tmp = SerialNumber + "," + PairName + "," + FailureReason + "," + tmp
        writer = File.AppendText(ProblemLogPath)
        writer.WriteLine(tmp)
        writer.Flush()
        writer.Close()

    End Sub

End Class
