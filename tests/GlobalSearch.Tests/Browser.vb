Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>Opens the running site's pages (scripts/start) as a browser would, with one session.</summary>
Friend Class Browser
    Private Const Site As String = "http://127.0.0.1:8085/portal/GlobalSearch/GlobalSearch/"
    Private ReadOnly Cookies As New CookieContainer
    ''' <summary>The last page's HTML.</summary>
    Public Html As String

    Function Open(ByVal Page As String) As String
        Return Send(Page, Nothing)
    End Function

    ''' <summary>Posts the last page's hidden fields back to Page, with Fields (name, value, …) over them.</summary>
    Function Post(ByVal Page As String, ParamArray Fields As String()) As String
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input[^>]*type=""hidden""[^>]*>")
            form(Regex.Match(input.Value, "name=""([^""]*)""").Groups(1).Value) = WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        For i As Integer = 0 To Fields.Length - 1 Step 2
            form(Fields(i)) = Fields(i + 1)
        Next
        Return Send(Page, String.Join("&", form.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value))))
    End Function

    Private Function Send(ByVal Page As String, ByVal Body As String) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(Site & Page), HttpWebRequest)
        request.CookieContainer = Cookies
        If Body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using writer As New StreamWriter(request.GetRequestStream())
                writer.Write(Body)
            End Using
        End If
        Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Html = reader.ReadToEnd()
        End Using
        Return Html
    End Function

    ''' <summary>Searches all modules on GlobalSearch.aspx; gives the CSID it sends the browser on with.</summary>
    Function Search(ByVal Text As String) As Integer
        Open("GlobalSearch.aspx")
        Return CInt(Regex.Match(Post("GlobalSearch.aspx", "txtSearch", Text, "btnSearch", "Search", "ddlModules", "-1"), "SearchLR\.aspx\?CSID=(\d+)").Groups(1).Value)
    End Function

    ''' <summary>The titles that the result grid lists, in order.</summary>
    ReadOnly Property Titles As String()
        Get
            Return (From m As Match In Regex.Matches(Html, "return false;"">([^<]*)</a>") Select m.Groups(1).Value).ToArray()
        End Get
    End Property
End Class
