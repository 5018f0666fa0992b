Imports System.IO

Public Class ImportTXT_data

    ''' <summary>
    ''' Reads every line of a text file into lines. Returns False, with lines empty, when the file
    ''' cannot be read.
    ''' </summary>
    Public Shared Function ImportTXT(ByVal path As String, ByRef lines() As String) As Boolean
        Try
            lines = File.ReadAllLines(path)
            Return True
        Catch ex As Exception
            lines = New String() {}
            Return False
        End Try
    End Function

End Class
