' Turns one eligibility reply, held as a JSON dictionary, into six read-only string fields. It
' also builds dictionaries of the same shape for calls that never reached the service. The
' constructor is the only place the fields are set. A key absent from the dictionary leaves its
' field Nothing. NotReply output can be fed back through the constructor.
Imports ezjson

Public Class AdapEligibilityReply
    ''' <summary>
    ''' Each key is looked up on its own, so a partial reply still fills whatever fields it carries.
    ''' </summary>
    Public Sub New(pReply As Dictionary(Of String, JSONValue))
        Dim status As JSONRval = ezjson.JSON.GetValueOf("status", pReply)
        If status.Found Then
            Me.Status = status.Rval.GetKnownString()
        End If

        Dim medicaidId = ezjson.JSON.GetValueOf("medicaid_id", pReply)
        If medicaidId.Found Then Me.MedicaidId = medicaidId.Rval.GetKnownString()

        ' Somehow upi is not always coming through from adap elig, though it is with an eligibility call for AdAP, even if it's not "100." Why? We will see.
        Dim upi = ezjson.JSON.GetValueOf("dwss_upi", pReply)
        If upi.Found Then Me.Upi = upi.Rval.GetKnownString()

        Dim aidCode = ezjson.JSON.GetValueOf("medicaid_aid_code", pReply)
        If aidCode.Found Then Me.MedicaidAidCode = aidCode.Rval.GetKnownString().Trim()

        Dim dob As JSONRval = ezjson.JSON.GetValueOf("dob_yyyymmdd", pReply)
        If dob.Found Then Me.Dob = dob.Rval.GetKnownString()

        Dim transId As JSONRval = ezjson.JSON.GetValueOf("trans_id", pReply)
        If transId.Found Then Me.TransId = transId.Rval.GetKnownString()

    End Sub

    ''' <summary>
    ''' Returns a reply-shaped dictionary with empty ids and date, the given transaction number and
    ''' the given status, ready to pass to the constructor.
    ''' </summary>
    Public Function NotReply(transNum As String, status As String) As Dictionary(Of String, JSONValue)
        Dim d As New Dictionary(Of String, JSONValue)
        d("status") = New JSONValue("1")
        d("medicaid_id") = New JSONValue("")
        d("dwss_upi") = New JSONValue("")
        d("medicaid_aid_code") = New JSONValue("")
        d("dob_yyyymmdd") = New JSONValue("")
        d("trans_id") = New JSONValue(transNum)
        d("status") = New JSONValue(status)
        Return d
    End Function

    ''' <summary>
    ''' A Status of Nothing or anything but "100" gives the empty string; otherwise this gives the
    ''' current year, and SrvMo gives the two-digit current month.
    ''' </summary>
    Public Function SrvYear() As String
        If Status = "100" Then Return Now.ToString("yyyy") Else Return ""
    End Function

    Public Function SrvMo() As String
        If Status = "100" Then Return Now.ToString("MM") Else Return ""
    End Function

    Public ReadOnly Status As String
    Public ReadOnly Upi As String
    Public ReadOnly MedicaidId As String
    Public ReadOnly MedicaidAidCode As String
    Public ReadOnly Dob As String
    Public ReadOnly TransId As String

End Class
