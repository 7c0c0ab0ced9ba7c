' Sends HTTP requests with JSON or query-string parameters, blocks until a response arrives or a
' time limit passes, and returns the status code and body as strings in an HttpClientRval.
' RestClientWithCookies keeps one HttpClient and one CookieContainer for its lifetime, so cookies
' set by one POST go out with later ones. ezrestclient offers a shared GET helper that uses an
' HttpClient owned by the caller and builds the query string itself. It also has a routine that
' copies Set-Cookie headers into a container.
Imports System.Web

Public Class HttpClientRval
    Public ReadOnly HttpResponseCode As String
    Public ReadOnly HttpBody As String
    Public Sub New(pHttpResponseCode As String, pHttpBody As String)
        HttpResponseCode = pHttpResponseCode
        HttpBody = pHttpBody
    End Sub
    ''' <summary>
    ''' The status code is stored as text, so it is parsed first. "204" gives True and "302" gives
    ''' False, and text that is not a number makes Parse throw, which is caught and gives False.
    ''' </summary>
    Public Function IsSuccessResponseCode() As Boolean
        Try
            Dim intHttpRespCode As Integer = Integer.Parse(HttpResponseCode)
            Return intHttpRespCode >= 200 AndAlso intHttpRespCode < 300
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A non-success response yields an empty dictionary and never reaches the decoder, so an error
    ''' body is never parsed as JSON.
    ''' </summary>
    Public Function ResponseAsJson() As Dictionary(Of String, ezjson.JSONValue)
        'helper for when the json body just maps directly to a dictionary
        If (IsSuccessResponseCode()) Then
            Return ezjson.JSON.DecodeFromStr(HttpBody)
        Else
            Return New Dictionary(Of String, ezjson.JSONValue)
        End If
    End Function
End Class

Public Class RestClientWithCookies
    Private ReadOnly HttpCln As Net.Http.HttpClient
    Private ReadOnly CookieCnt As Net.CookieContainer
    ''' <summary>
    ''' The handler holds the same CookieContainer, so cookies from each response are stored and
    ''' sent with every later request from this instance.
    ''' </summary>
    Public Sub New()
        CookieCnt = New Net.CookieContainer
        Dim clnHdl As New Net.Http.HttpClientHandler With {
            .UseCookies = True,
            .CookieContainer = CookieCnt
        }
        HttpCln = New Net.Http.HttpClient(clnHdl)
    End Sub
    Public Function PostHttpJson(urlNoParams As String, urlParameters As Dictionary(Of String, ezjson.JSONValue), timeoutInSeconds As Integer) As HttpClientRval

        'encode params as json
        Dim strJson As String = ezjson.JSON.EncodeToStr(urlParameters)
        Dim content As New Net.Http.StringContent(strJson, System.Text.Encoding.UTF8, "application/json")
        'Send the request
        Dim resp As Task(Of Net.Http.HttpResponseMessage) = HttpCln.PostAsync(urlNoParams, content)

        'If IO waiting length is exceeded, then throw a timeout
        If Not resp.Wait(timeoutInSeconds * 1000) Then
            Throw New TimeoutException
        End If

        'Throw underlying exception if encountered
        If Not resp.Exception Is Nothing Then
            Throw resp.Exception
        End If
        'copy response into variables
        Dim respStr As String = resp.Result.Content.ReadAsStringAsync.Result
        ' The HttpStatusCode enum is converted to its numeric text, such as "200", which
        ' IsSuccessResponseCode later parses.
        Dim rVal As New HttpClientRval(resp.Result.StatusCode, respStr)
        Return rVal
    End Function

End Class

Public Class ezrestclient
    Private Shared Sub SetCookies(message As Net.Http.HttpResponseMessage, urlNoParams As String, cc As Net.CookieContainer)

        'check response header for set cookie
        Dim sets As IEnumerable(Of String) = Nothing
        message.Headers.TryGetValues("Set-Cookie", sets)

        If Not IsNothing(sets) Then
            For Each setCookie In sets
                ' Only the part before the first ";" is kept, which is the name=value pair.
                ' Attributes such as Path or Expires are dropped.
                Dim cklist As String() = setCookie.Split(";")
                Dim ck As String = cklist.FirstOrDefault
                ' The name is the text before the first "=" and the value is the text between the
                ' first and second "=". A pair with no "=" makes the index throw.
                Dim ckObj As New Net.Cookie(ck.Split("=")(0), ck.Split("=")(1), "/")

                ' An empty container gets the cookie added. Otherwise only an existing cookie with
                ' the same name has its value updated, and a new name is not added.
                If cc.Count = 0 Then
                    cc.Add(New Uri("https://api.example/"), ckObj)
                Else
                    For Each cookie As Net.Cookie In cc.GetCookies(New Uri("https://api.example/"))
                        If cookie.Name = ckObj.Name Then
                            If Not (cookie.Value = ckObj.Value) Then
                                cookie.Value = ckObj.Value
                            End If
                            Exit For
                        End If
                    Next
                End If
            Next
        End If
    End Sub
    Public Shared Function GetHttpJson(httpCln As Net.Http.HttpClient, urlNoParams As String, urlParameters As Dictionary(Of String, String), timeoutInSeconds As Integer) As HttpClientRval
        Dim resp As Task(Of Net.Http.HttpResponseMessage) = Nothing
        Dim rVal As HttpClientRval = Nothing

        ' The query string is built only from urlParameters, so a URL that already has "?" is
        ' rejected.
        If Not (-1 = urlNoParams.IndexOf("?")) Then
            Throw New Exception("Use urlParameters instead")
        End If
        'Send the request
        Dim strParams As String = ""
        ' The keys and values are URL-encoded and joined in dictionary order. For example, {"q":"a
        ' b","n":"1"} gives "?q=a+b&n=1", and an empty dictionary appends nothing.
        For Each key In urlParameters.Keys
            If (strParams = "") Then
                strParams = "?"
            Else
                strParams &= "&"
            End If
            strParams &= HttpUtility.UrlEncode(key)
            strParams &= "="
            strParams &= HttpUtility.UrlEncode(urlParameters.Item(key))
        Next
        Dim uri As New Uri(urlNoParams & strParams)
        resp = httpCln.GetAsync(uri, Net.Http.HttpCompletionOption.ResponseContentRead)
        'If IO waiting length is exceeded, then throw a timeout
        If Not resp.Wait(timeoutInSeconds * 1000) Then
            Throw New TimeoutException
        End If

        'Throw underlying exception if encountered
        If Not resp.Exception Is Nothing Then
            Throw resp.Exception
        End If
        'copy response into variables
        rVal = New HttpClientRval(resp.Result.StatusCode, resp.Result.Content.ReadAsStringAsync.Result)

        Return rVal
    End Function

End Class
