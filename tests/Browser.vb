Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>Drives the running site as a browser does: GET, then post back every field the form holds.</summary>
Public Class Browser
    Public Const Site As String = "http://127.0.0.1:8080/"
    Private ReadOnly client As HttpClient
    Public Property Url As String
    Public Property Html As String

    ''' <summary>
    ''' The handler stores every cookie the site sets here, so the sign-in cookie is sent on each
    ''' later request.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer()

    Public Sub New()
        ' Redirects are followed, so Take sees the page the redirect chain ends on.
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = cookies, .AllowAutoRedirect = True})
        client.Timeout = TimeSpan.FromMinutes(3)
        client.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0 (X11; Linux x86_64) Gecko/20100101 Firefox/128.0")
    End Sub

    ''' <summary>A second window of the same browser: it shares the sign-in cookie.</summary>
    Public Function CopySession(other As Browser) As Browser
        ' Adds the other browser's cookies to this one and returns Me, so New
        ' Browser().CopySession(signedIn) gives a second client with the same sign-in.
        cookies.Add(other.cookies.GetAllCookies())
        Return Me
    End Function

    ''' <summary>A browser signed in as the staff; it stands on the page the sign-in opens.</summary>
    Public Shared Function SignIn(staffCode As String, password As String) As Browser
        Dim b As New Browser()
        ' The GET loads the page's form, so Submit has its hidden fields to post back.
        b.Open("logout.aspx")
        ' With a Nothing target an empty __EVENTTARGET is sent; the button reaches the server as
        ' the click because its name is in the values.
        b.Submit(Nothing, New Dictionary(Of String, String) From {{"txtStaffCode", staffCode}, {"txtPassword", password}, {"btnSignIn", "Sign in"}})
        Return b
    End Function

    Public Function Open(path As String) As Browser
        Return Take(client.GetAsync(If(path.StartsWith("http"), path, Site & path)).Result)
    End Function

    ''' <summary>Posts the form back with __EVENTTARGET = target; values replace fields of the same name.</summary>
    Public Function Submit(target As String, Optional values As IDictionary(Of String, String) = Nothing, Optional checked As IEnumerable(Of String) = Nothing) As Browser
        ' Scraped fields whose name is in values are dropped, so each replaced name is sent once,
        ' with the new value.
        Dim fields = FormFields().Where(Function(f) values Is Nothing OrElse Not values.ContainsKey(f.Key)).ToList()
        If values IsNot Nothing Then fields.AddRange(values)
        ' Each checked value is sent as its own "chk" field, so two boxes post chk=a&chk=b.
        If checked IsNot Nothing Then fields.AddRange(checked.Select(Function(v) New KeyValuePair(Of String, String)("chk", v)))
        ' Any __EVENTTARGET from the form or from values is removed, so exactly one is sent.
        fields.RemoveAll(Function(f) f.Key = "__EVENTTARGET")
        fields.Add(New KeyValuePair(Of String, String)("__EVENTTARGET", If(target, "")))
        ' Posts to the page last taken, so Open must come before the first Submit.
        Return Take(client.PostAsync(Url, New FormUrlEncodedContent(fields)).Result)
    End Function

    Private Function Take(response As HttpResponseMessage) As Browser
        ' After redirects, RequestMessage is the final request, so Url is the page that is shown.
        Url = response.RequestMessage.RequestUri.ToString()
        Html = response.Content.ReadAsStringAsync().Result
        Return Me
    End Function

    ''' <summary>The fields a browser sends: enabled inputs (checked boxes only), selected options, textareas.</summary>
    Public Function FormFields() As List(Of KeyValuePair(Of String, String))
        Dim fields As New List(Of KeyValuePair(Of String, String))
        ' An input with no type counts as text. Inputs with no name, disabled inputs and submit or
        ' button inputs are skipped; a click is sent only through Submit's values.
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim a = Attributes(m.Value)
            Dim type = If(a.ContainsKey("type"), a("type").ToLower(), "text")
            If Not a.ContainsKey("name") OrElse a.ContainsKey("disabled") OrElse type = "submit" OrElse type = "button" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not a.ContainsKey("checked") Then Continue For
            fields.Add(New KeyValuePair(Of String, String)(a("name"), If(a.ContainsKey("value"), a("value"), "")))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim a = Attributes(m.Groups(1).Value)
            If Not a.ContainsKey("name") OrElse a.ContainsKey("disabled") Then Continue For
            Dim options = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase).Select(Function(o) Attributes(o.Value)).ToList()
            ' The selected option is used, or else the first one. A select with no options sends
            ' nothing.
            Dim chosen = If(options.FirstOrDefault(Function(o) o.ContainsKey("selected")), options.FirstOrDefault())
            If chosen IsNot Nothing Then fields.Add(New KeyValuePair(Of String, String)(a("name"), chosen("value")))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim a = Attributes(m.Groups(1).Value)
            ' The first line break after the textarea's start tag is dropped, as HTML parsing
            ' does.
            If a.ContainsKey("name") AndAlso Not a.ContainsKey("disabled") Then fields.Add(New KeyValuePair(Of String, String)(a("name"), WebUtility.HtmlDecode(m.Groups(2).Value).TrimStart(ControlChars.Cr, ControlChars.Lf)))
        Next
        Return fields
    End Function

    Private Shared Function Attributes(tag As String) As Dictionary(Of String, String)
        Dim a As New Dictionary(Of String, String)
        ' Matches bare attributes and attributes with quoted values. Bare ones such as checked or
        ' disabled are stored with no value, which is why callers test them with ContainsKey.
        For Each m As Match In Regex.Matches(tag, "([\w:-]+)(?:\s*=\s*(?:""([^""]*)""|'([^']*)'))?")
            Dim name = m.Groups(1).Value.ToLower()
            ' The tag's own name also matches the pattern, so it is skipped here.
            If name = "input" OrElse name = "option" OrElse name = "select" OrElse name = "textarea" Then Continue For
            a(name) = WebUtility.HtmlDecode(m.Groups(2).Value & m.Groups(3).Value)
        Next
        Return a
    End Function

    ''' <summary>The inner text of the element with this id (tags removed).</summary>
    Public Function Text(id As String) As String
        ' The id goes into the pattern unescaped. The element name is captured so nested tags of
        ' the same kind can be counted.
        Dim start = Regex.Match(Html, "<(\w+)\b[^>]*\bid=""" & id & """[^>]*>")
        If Not start.Success Then Return Nothing
        Dim body = Html.Substring(start.Index + start.Length)
        Dim depth = 1
        ' Counts nested tags of the same name. For <div id="x"><div>a</div>b</div>, depth goes 1,
        ' 2, 1, 0, and the body is cut at the outer close. If no close is found, the body runs to
        ' the end.
        For Each t As Match In Regex.Matches(body, "<(/?)" & start.Groups(1).Value & "\b[^>]*>")
            depth += If(t.Groups(1).Value = "/", -1, 1)
            If depth = 0 Then
                body = body.Substring(0, t.Index)
                Exit For
            End If
        Next
        Return WebUtility.HtmlDecode(Regex.Replace(body, "<[^>]+>", "")).Trim()
    End Function

    ''' <summary>The start tag of the element with this id, or Nothing.</summary>
    Public Function Tag(id As String) As String
        Dim m = Regex.Match(Html, "<\w+\b[^>]*\bid=""" & id & """[^>]*>")
        Return If(m.Success, m.Value, Nothing)
    End Function

    ''' <summary>The value a browser would send for this field name.</summary>
    Public Function Field(name As String) As String
        ' Returns the first value under that name, or Nothing if no field has it.
        Return FormFields().Where(Function(f) f.Key = name).Select(Function(f) f.Value).FirstOrDefault()
    End Function

    ''' <summary>The texts of the options of a select.</summary>
    Public Function Options(name As String) As List(Of String)
        ' If no select has this name, the group is empty and the list comes back empty.
        Dim m = Regex.Match(Html, "<select\b[^>]*name=""" & name & """[^>]*>(.*?)</select>", RegexOptions.Singleline)
        Return Regex.Matches(m.Groups(1).Value, "<option\b[^>]*>(.*?)</option>").Select(Function(o) WebUtility.HtmlDecode(o.Groups(1).Value)).ToList()
    End Function

    ''' <summary>The control the page puts the focus on.</summary>
    Public Function Focused() As String
        ' Reads the id given to the WebForm_AutoFocus script call. Returns an empty string when
        ' the page sets no focus.
        Return Regex.Match(Html, "WebForm_AutoFocus\('(\w+)'").Groups(1).Value
    End Function

    Public Function Query(name As String) As String
        ' Returns the parameter from the current Url, or Nothing if it is absent; after sign-in,
        ' Query("StaffID") gives the staff's row ID.
        Return System.Web.HttpUtility.ParseQueryString(New Uri(Url).Query)(name)
    End Function
End Class
