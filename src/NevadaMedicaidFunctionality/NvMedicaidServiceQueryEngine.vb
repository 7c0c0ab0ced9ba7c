Imports ezjson
Imports ezrestclient
Imports ezid

''' <summary>
''' One instance keeps a single REST client for every call it makes.
''' </summary>
Public Class NvMedicaidServiceQueryEngine
    Public ReadOnly UrlToApiAdapElig As String
    Public Sub New(pUrlToApiAdapElig As String)
        Me.UrlToApiAdapElig = pUrlToApiAdapElig
    End Sub

    ''' <summary>
    ''' Get medicaid or upi by client info from MACC.
    ''' </summary>
    ''' <returns></returns>
    ''' <exception cref="Exception"></exception>
    Public Function GetAdapEligibility(pDob As Date, pSsn As String, pUpi As String, pMedicaidBillingNum As String) As AdapEligibilityReply

        Dim reply As AdapEligibilityReply = Nothing

        ' Have to call for each id since if reply is not 100, non-validitiy gets thrown up instead.
        If pMedicaidBillingNum <> "" AndAlso pMedicaidBillingNum <> "0" Then
            reply = getEligByType("Medicaid Billing Number", pMedicaidBillingNum, pDob)
            If reply.Status = "100" Then Return reply
        End If

        ' UPI not always being returned by hits to this api either. Why? We will see. 
        If pUpi <> "" AndAlso pUpi <> "0" Then
            reply = getEligByType("UPI", pUpi, pDob)
            If reply.Status = "100" Then Return reply
        End If

        ' Dashes are removed before the SSN is sent.
        Dim ssnNoDashes As String = pSsn.Replace("-", "")
        reply = getEligByType("SSN", ssnNoDashes, pDob)

        Return reply
    End Function

    Private ReadOnly mCookieCnt As New Net.CookieContainer()
    Private mRestCln As New RestClientWithCookies()
    ''' <summary>
    ''' A blank ID makes no network call; the reply is built from the request map with a status like
    ''' "Empty ID for SSN". A non-success HTTP code throws, and the caller records the message.
    ''' </summary>
    Private Function getEligByType(pIdType As String, pId As String, pDob As Date) As AdapEligibilityReply
        Dim p As New Dictionary(Of String, JSONValue)
        ' Every request gets a fresh transaction ID.
        p("trans_id") = New JSONValue(ezid.ezid.NewId(10, False, False))
        p("dob_yyyymmdd") = New JSONValue(pDob.ToString("yyyy-MM-dd"))
        p("unique_id") = New JSONValue(pId)
        p("unique_id_type") = New JSONValue(pIdType)
        p("service_yyyy") = New JSONValue(Now.ToString("yyyy"))
        p("service_mm") = New JSONValue(Now.ToString("MM"))

        If pId.Trim = "" Then
            p("status") = New JSONValue("Empty ID for " & pIdType)
            Return New AdapEligibilityReply(p)
        End If

        Dim rval As HttpClientRval = mRestCln.PostHttpJson(UrlToApiAdapElig, p, 10)
        If rval.IsSuccessResponseCode Then
            Return New AdapEligibilityReply(rval.ResponseAsJson())
        Else
            Throw New Exception("HTTP Response: " & rval.HttpResponseCode)
        End If
    End Function

End Class
