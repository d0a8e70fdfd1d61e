Imports System.IO
Imports System.Net
Imports System.Web

''' <summary>
''' Form posts to the design server. The helpers below GetResponseAsString return Nothing or False
''' on any failure (no answer, an error status), which is what the API classes hand to their callers.
''' </summary>
Public Class Http
    Public Shared Timeout As Integer = 20000

    ''' <summary>
    ''' Posts the fields as a url-encoded form. Keys are encoded here; values go as the caller gives
    ''' them, so callers encode their own values (FeedBackForm does).
    ''' </summary>
    Public Shared Function GetPOSTWebRequest(ByVal Url As String, ByVal Fields As Dictionary(Of String, String)) As HttpWebRequest
        Dim Body As String = String.Join("&", Fields.Select(Function(F) HttpUtility.UrlEncode(F.Key) & "=" & F.Value))
        Return Request(Url, "application/x-www-form-urlencoded", System.Text.Encoding.UTF8.GetBytes(Body))
    End Function

    ''' <summary>
    ''' A POST request to Url with its body written.
    ''' </summary>
    Private Shared Function Request(ByVal Url As String, ByVal ContentType As String, ByVal Body As Byte()) As HttpWebRequest
        Dim Req As HttpWebRequest = CType(WebRequest.Create(Url), HttpWebRequest)
        Req.Method = "POST"
        Req.Timeout = Timeout
        Req.ContentType = ContentType
        Req.ContentLength = Body.Length
        Using Strm = Req.GetRequestStream()
            Strm.Write(Body, 0, Body.Length)
        End Using
        Return Req
    End Function

    Public Shared Function GetResponseAsString(ByVal Rsp As HttpWebResponse, ByVal Encoding As System.Text.Encoding) As String
        Using Reader As New StreamReader(Rsp.GetResponseStream(), Encoding)
            Return Reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Builds form fields from name, value pairs, encoding each value: Fields("id", 3, "tag", "3|7").
    ''' </summary>
    Public Shared Function Fields(ByVal ParamArray NameValues() As Object) As Dictionary(Of String, String)
        Dim Dict As New Dictionary(Of String, String)
        For i = 0 To NameValues.Length - 2 Step 2
            Dim Value As Object = NameValues(i + 1)
            If TypeOf Value Is Boolean Then Value = If(Value, "1", "0")
            Dict(NameValues(i)) = HttpUtility.UrlEncode(CStr(Value))
        Next
        Return Dict
    End Function

    ''' <summary>
    ''' The answer's text, or Nothing when the server fails to answer OK.
    ''' </summary>
    Public Shared Function Post(ByVal Url As String, ByVal FormFields As Dictionary(Of String, String)) As String
        Return AnswerText(Function() GetPOSTWebRequest(Url, FormFields))
    End Function

    ''' <summary>
    ''' The text that answers the request MakeRequest sends, or Nothing when sending or answering fails.
    ''' </summary>
    Private Shared Function AnswerText(ByVal MakeRequest As Func(Of HttpWebRequest)) As String
        Try
            Using Rsp As HttpWebResponse = MakeRequest().GetResponse()
                Return GetResponseAsString(Rsp, System.Text.Encoding.UTF8)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves the answer to SavePath. The file is written only when the whole answer has arrived.
    ''' </summary>
    Public Shared Function PostToFile(ByVal Url As String, ByVal FormFields As Dictionary(Of String, String), ByVal SavePath As String) As Boolean
        Try
            Using Rsp As HttpWebResponse = GetPOSTWebRequest(Url, FormFields).GetResponse()
                Using Mem As New MemoryStream
                    Rsp.GetResponseStream().CopyTo(Mem)
                    Directory.CreateDirectory(Path.GetDirectoryName(SavePath))
                    File.WriteAllBytes(SavePath, Mem.ToArray())
                End Using
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads a file as the request body, with the fields in the query string. Returns the answer.
    ''' </summary>
    Public Shared Function Upload(ByVal Url As String, ByVal FormFields As Dictionary(Of String, String), ByVal FilePath As String) As String
        Return AnswerText(Function() Request(Url & "?" & String.Join("&", FormFields.Select(Function(F) F.Key & "=" & F.Value)),
                                             "application/octet-stream", File.ReadAllBytes(FilePath)))
    End Function

    ''' <summary>
    ''' The answer's non-empty lines; an empty array when the call fails.
    ''' </summary>
    Public Shared Function PostLines(ByVal Url As String, ByVal FormFields As Dictionary(Of String, String)) As String()
        Dim Answer = Post(Url, FormFields)
        If Answer Is Nothing Then Return New String() {}
        Return Answer.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function
End Class
