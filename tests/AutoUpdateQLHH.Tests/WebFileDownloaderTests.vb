Imports System.IO
Imports System.Net
Imports System.Threading.Tasks
Imports AutoUpdateQLHH
Imports Xunit

Public Class WebFileDownloaderTests
    <Fact>
    Public Sub DownloadsWithSizeThenRunningTotalAndThrowsOnAMissingAddress()
        ' 200000 bytes from a fixed seed give the same content each run, far more than one
        ' 65536-byte read.
        Dim data(199999) As Byte
        Call New Random(1).NextBytes(data)
        ' Any port from 20000 to 59999, one per run.
        Dim url As String = "http://127.0.0.1:" & New Random().Next(20000, 60000) & "/"
        Dim listener As New HttpListener
        listener.Prefixes.Add(url)
        listener.Start()
        ' Answers exactly two requests, the good download then the missing one. ContentLength64 is
        ' what reaches the downloader as its first event.
        Dim serving As Task = Task.Run(Sub()
                                           For i As Integer = 1 To 2
                                               Dim context As HttpListenerContext = listener.GetContext()
                                               If context.Request.Url.AbsolutePath = "/update.zip" Then
                                                   context.Response.ContentLength64 = data.Length
                                                   context.Response.OutputStream.Write(data, 0, data.Length)
                                               Else
                                                   context.Response.StatusCode = 404
                                               End If
                                               context.Response.Close()
                                           Next
                                       End Sub)
        Dim target As String = Path.GetTempFileName()
        Try
            Dim events As New List(Of String)
            Dim downloader As New WebFileDownloader
            AddHandler downloader.FileDownloadSizeObtained, Sub(size) events.Add("size " & size)
            AddHandler downloader.AmountDownloadedChanged, Sub(total) events.Add("total " & total)

            downloader.DownloadFileWithProgress(url & "update.zip", target)
            ' The size event comes before any progress, and the running total ends at the full
            ' length: e.g. reads of 65536, 65536, 65536 and 3392 give totals ending at 200000.
            Assert.Equal("size 200000", events.First())
            Assert.Equal("total 200000", events.Last())
            Assert.Equal(data, File.ReadAllBytes(target))

            ' The 404 makes the request throw a WebException out of DownloadFileWithProgress
            ' rather than writing a file.
            Assert.Throws(Of WebException)(Sub() downloader.DownloadFileWithProgress(url & "missing.zip", target))
            ' The task ends only after both requests were served, so this checks that both reached
            ' the listener.
            Assert.True(serving.Wait(10000))
        Finally
            listener.Close()
            File.Delete(target)
        End Try
    End Sub
End Class
