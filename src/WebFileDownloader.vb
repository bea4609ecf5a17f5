Imports System.IO
Imports System.Net

''' <summary>
''' Downloads a file over HTTP: raises its size first, then the running total of the bytes
''' written; a failure throws.
''' </summary>
Public Class WebFileDownloader
    Public Event FileDownloadSizeObtained(ByVal iFileSize As Long)
    Public Event AmountDownloadedChanged(ByVal iNewProgress As Long)

    Public Sub DownloadFileWithProgress(ByVal URL As String, ByVal Location As String)
        Using response As WebResponse = WebRequest.Create(URL).GetResponse()
            RaiseEvent FileDownloadSizeObtained(response.ContentLength)
            Using inStream As Stream = response.GetResponseStream(), outStream As New FileStream(Location, FileMode.Create)
                Dim buffer(65535) As Byte
                Dim bytesRead As Integer
                Dim total As Long = 0
                Do
                    bytesRead = inStream.Read(buffer, 0, buffer.Length)
                    If bytesRead <= 0 Then Exit Do
                    outStream.Write(buffer, 0, bytesRead)
                    total += bytesRead
                    RaiseEvent AmountDownloadedChanged(total)
                Loop
            End Using
        End Using
    End Sub

    ' Turns a byte count into a readable size, e.g. "512 bytes", "1.50 KB", "2.25 MB".
    Public Shared Function FormatFileSize(ByVal Size As Long) As String
        Dim units() As String = {"bytes", "KB", "MB", "GB"}
        Dim value As Double = Size
        Dim unit As Integer = 0
        While value >= 1024 AndAlso unit < units.Length - 1
            value /= 1024
            unit += 1
        End While
        If unit = 0 Then Return Size & " bytes"
        Return value.ToString("0.00") & " " & units(unit)
    End Function
End Class
