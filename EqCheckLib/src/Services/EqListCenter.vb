' Talks to one HTTP handler on the server address from UserLoginInfo to add, update, delete and
' page through EqList records, choosing the action by filling a type and an id into one URL
' template. Add and update POST the record as JSON, and delete sends DELETE. Each of these three
' reads the reply body as a boolean and returns False on a non-success status. The query turns a
' JSON array into a list. A shared method uploads a file as multipart form data through its own
' HttpClient.
Imports System.Net.Http.Json
Imports System.Net.Http
Imports System.Web
Imports System.Net.Http.Headers
Imports System.Net.WebRequestMethods
Imports EqCheckLib.BLL
Imports Newtonsoft.Json
Imports File = System.IO.File

Namespace Services
Public Class EqListCenter
    Dim client As HttpClient
    ''' <summary>
    ''' The template is built once per instance, so ServerIP must be set before construction.
    ''' Doubled braces survive interpolation as {0} and {1} for later String.Format, giving for
    ''' example ty=add&amp;id=-.
    ''' </summary>
    Dim RestUrl As String = $"http://{UserLoginInfo.ServerIP}/handler/requestHandler.ashx?ty={{0}}&id={{1}}"

    Public Sub New()
        client = New HttpClient()
        ' Caps buffered reply bodies at 256000 bytes, so a larger response fails when read.
        client.MaxResponseContentBufferSize = 256000
    End Sub

    ''' <summary>
    ''' Completes with True at once and makes no request, as does SyncAsync.
    ''' </summary>
    Public Function PullLatestAsync() As Task(Of Boolean)
        Return Task.FromResult(True)
    End Function

    Public Function SyncAsync() As Task(Of Boolean)
        Return Task.FromResult(True)
    End Function

    Public Async Function AddItemAsync(item As BLL.EqList) As Task(Of Boolean)

        ' Add has no id, so "-" fills the id slot.
        Dim strUrl As String = String.Format(RestUrl, "add", "-")
        Dim uri = New Uri(strUrl)
        Dim json = JsonConvert.SerializeObject(item)
        Dim content = New StringContent(json)
        content.Headers.ContentType = New MediaTypeHeaderValue("application/json")

        Dim response = Await client.PostAsync(uri, content)
        If response.IsSuccessStatusCode Then
            Dim strCode = Await response.Content.ReadAsStringAsync()
            ' Only "true" or "false" in any case parse; any other body throws FormatException.
            Return Convert.ToBoolean(strCode)
        Else
            Return False
        End If
    End Function

    Public Async Function UpdateItemAsync(item As BLL.EqList) As Task(Of Boolean)

        Dim uri = New Uri(String.Format(RestUrl, "update", "-"))
        Dim json = JsonConvert.SerializeObject(item)
        Dim content = New StringContent(json)
        content.Headers.ContentType = New MediaTypeHeaderValue("application/json")

        Dim response = Await client.PostAsync(uri, content)
        If response.IsSuccessStatusCode Then
            Dim strCode = Await response.Content.ReadAsStringAsync()
            Return Convert.ToBoolean(strCode)
        Else
            Return False
        End If
    End Function

    Public Async Function DeleteItemAsync(id As String) As Task(Of Boolean)
        ' The id goes into the query string unescaped.
        Dim uri = New Uri(String.Format(RestUrl, "delete", id))
        Dim response = Await client.DeleteAsync(uri)
        If response.IsSuccessStatusCode Then
            Dim strCode = Await response.Content.ReadAsStringAsync()
            Return Convert.ToBoolean(strCode)
        Else
            Return False
        End If

    End Function


    Public Async Function GetItemsAsync(pageCount As Integer, pageSize As Integer) As Task(Of IEnumerable(Of EqList))
        ' pageSize fills {2} and pageCount fills {3}, so (2, 20) yields
        ' ...&pageSize=20&pageCount=2.
        Dim strUrl As String = String.Format(RestUrl & "&pageSize={2}&pageCount={3}", "query", "-", pageSize, pageCount)
        Dim uri = New Uri(strUrl)

        Dim Response = Await client.GetAsync(uri)
        Dim items = New List(Of EqList)
        If Response.IsSuccessStatusCode Then
            Dim content = Await Response.Content.ReadAsStringAsync()
            ' A body of "null" leaves items as Nothing rather than an empty list.
            items = JsonConvert.DeserializeObject(Of List(Of EqList))(content)
        End If
        Return items
    End Function

    ''' <summary>
    ''' 上传
    ''' </summary>
    ''' <param name="path">文件路径</param>
    Public Shared Async Function UploadFileAsync(url As String, path As String) As Task(Of UploadCallback)
        ' A shared method cannot reach the instance client, so it creates and disposes its own.
        Using client = New HttpClient()
            Using multipartContent = New MultipartFormDataContent("Upload---" & DateTime.Now.Ticks.ToString("x"))
                ' Reads the whole file into memory, and a missing path throws before any request
                ' is sent.
                Dim Bytes = File.ReadAllBytes(path)
                Dim MemoryStream As New System.IO.MemoryStream(Bytes)
                ' The part is always named "file" and sent as "upload.jpg", whatever the source
                ' path.
                multipartContent.Add(New StreamContent(MemoryStream), "file", "upload.jpg")
                Using response As HttpResponseMessage = Await client.PostAsync(url, multipartContent)
                    If (response.IsSuccessStatusCode) Then
                        Dim strCode = Await response.Content.ReadAsStringAsync()
                        Return JsonConvert.DeserializeObject(Of UploadCallback)(strCode)

                    Else
                        ' A failed status comes back as a FAIL result instead of an exception.
                        Return New UploadCallback With {.result = "FAIL", .desc = "Callback failure."}
                    End If
                End Using
            End Using
        End Using
    End Function


End Class
End Namespace
