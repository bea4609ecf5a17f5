' Stand-in for the update server, which this repository does not hold: it answers the update web
' service's CheckUpdatev2 and GetUpdateToken and serves the downloads that the updater asks for.
' It takes the requests that a proxy gets, so the updater runs with http_proxy=http://127.0.0.1:<port>
' and its own addresses stay as they are.
' Usage: UpdateServer <port> <updates folder>, whose subfolders GeneralUpdate and AgentUpdate hold
' the files of each update.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports ICSharpCode.SharpZipLib.Zip

Module UpdateServer
    Private Const TempUri As String = "http://tempuri.org/"
    Private UpdatesDir As String
    ' token -> update type
    Private Tokens As New Dictionary(Of String, String)
    ' client ID and update type -> the state of the folder that this client downloaded
    Private Downloaded As New Dictionary(Of String, String)

    Sub Main(ByVal args() As String)
        UpdatesDir = args(1)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://+:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Update server stand-in on port " & args(0) & ", updates in " & UpdatesDir)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                If context.Request.HttpMethod = "POST" Then Answer(context) Else Download(context)
                context.Response.Close()
            Catch ex As Exception
                Console.WriteLine(context.Request.HttpMethod & " " & context.Request.Url.ToString() & ": error " & ex.Message)
                context.Response.Abort()
            End Try
        Loop
    End Sub

    ' The web service's two calls, as SOAP 1.1 document/literal.
    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim request As New XmlDocument
        request.Load(context.Request.InputStream)
        Dim method As XmlElement = request.SelectSingleNode("/*/*[local-name()='Body']/*")
        Dim result As String
        Select Case method.LocalName
            Case "CheckUpdatev2"
                Dim clientID As String = method("ClientID", TempUri).InnerText
                result = Status(clientID, "GeneralUpdate") & "-" & Status(clientID, "AgentUpdate")
                Console.WriteLine("CheckUpdatev2 by " & clientID & ": " & result)
            Case "GetUpdateToken"
                Dim updateType As String = method("UpdateType", TempUri).InnerText
                result = ""
                If State(updateType) <> "" Then
                    result = Guid.NewGuid().ToString("N")
                    Tokens(result) = updateType
                End If
                Console.WriteLine("GetUpdateToken " & updateType & " by " & method("AgentCode", TempUri).InnerText & ": """ & result & """")
            Case Else
                Throw New NotSupportedException(method.LocalName)
        End Select
        Dim bytes() As Byte = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & _
            "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & _
            "<" & method.LocalName & "Response xmlns=""" & TempUri & """><" & method.LocalName & "Result>" & result & _
            "</" & method.LocalName & "Result></" & method.LocalName & "Response></soap:Body></soap:Envelope>")
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    ' /XANGDAUHH/<token>/<host name>?clientID=<client ID>: the update's folder as a zip.
    Private Sub Download(ByVal context As HttpListenerContext)
        Dim parts() As String = context.Request.Url.AbsolutePath.Split("/"c)
        Dim clientID As String = context.Request.QueryString("clientID")
        Dim updateType As String = Nothing
        If parts.Length < 3 OrElse Not Tokens.TryGetValue(parts(2), updateType) Then
            Console.WriteLine("Download " & context.Request.Url.AbsolutePath & " by " & clientID & ": 404")
            context.Response.StatusCode = 404
            Return
        End If
        Dim folderState As String = State(updateType)
        Dim zip As New MemoryStream
        Call New FastZip().CreateZip(zip, Path.Combine(UpdatesDir, updateType), True, "", "")
        Dim bytes() As Byte = zip.ToArray()
        context.Response.ContentType = "application/zip"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        Downloaded(clientID & "|" & updateType) = folderState
        Console.WriteLine("Download " & updateType & " by " & clientID & ": " & bytes.Length & " bytes")
    End Sub

    ' "NeedUpdate" while the update's folder holds files that this client has not downloaded as they are now.
    Private Function Status(ByVal clientID As String, ByVal updateType As String) As String
        Dim folderState As String = State(updateType)
        Dim got As String = Nothing
        If folderState <> "" AndAlso Not (Downloaded.TryGetValue(clientID & "|" & updateType, got) AndAlso got = folderState) Then
            Return "NeedUpdate"
        End If
        Return "UpToDate"
    End Function

    ' Each file of the update's folder with the hash of its content; "" when it holds none.
    Private Function State(ByVal updateType As String) As String
        Dim folder As String = Path.Combine(UpdatesDir, updateType)
        If Not Directory.Exists(folder) Then Return ""
        Dim files() As String = Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
        Array.Sort(files, StringComparer.Ordinal)
        Dim result As New StringBuilder
        Using md5 As MD5 = MD5.Create()
            For Each f As String In files
                result.Append(f).Append(" ").Append(Convert.ToBase64String(md5.ComputeHash(File.ReadAllBytes(f)))).Append(vbLf)
            Next
        End Using
        Return result.ToString()
    End Function
End Module
