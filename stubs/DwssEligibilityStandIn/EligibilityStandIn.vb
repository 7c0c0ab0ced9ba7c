Imports ezjson

''' <summary>
''' Stand-in for the DWSS AdapServices eligibility API, which can't be reached from here. It answers
''' the eligibility POST from a records file (records.csv beside it): unique_id is looked up in the
''' column that unique_id_type names, with the same date of birth. A match gets status "100" and the
''' record's values, no match gets status "101" and empty values, an unknown unique_id_type HTTP 400.
''' </summary>
Public Class EligibilityStandIn
    Implements IDisposable
    Private Shared ReadOnly IdColumns As New Dictionary(Of String, String) From {
        {"Medicaid Billing Number", "medicaid_id"}, {"UPI", "dwss_upi"}, {"SSN", "ssn"}}
    Private ReadOnly mRecords As New List(Of Dictionary(Of String, String))
    Private ReadOnly mNoRecord As New Dictionary(Of String, String)
    Private ReadOnly mListener As New Net.HttpListener

    ''' <param name="prefix">Address to listen on, such as http://127.0.0.1:8085/</param>
    Public Sub New(prefix As String, recordsPath As String)
        Dim lines = IO.File.ReadAllLines(recordsPath)
        Dim names = lines(0).Split(","c)
        For Each line In lines.Skip(1)
            Dim values = line.Split(","c)
            mRecords.Add(Enumerable.Range(0, names.Length).ToDictionary(Function(i) names(i), Function(i) values(i)))
        Next
        For Each name In names
            mNoRecord(name) = ""
        Next
        mListener.Prefixes.Add(prefix)
        mListener.Start()
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Serve()
        While mListener.IsListening
            Dim ctx As Net.HttpListenerContext
            Try
                ctx = mListener.GetContext()
            Catch ex As Exception
                Return ' the listener was closed
            End Try
            Answer(ctx)
        End While
    End Sub

    Private Sub Answer(ctx As Net.HttpListenerContext)
        Dim request As Dictionary(Of String, JSONValue)
        Using r As New IO.StreamReader(ctx.Request.InputStream)
            request = JSON.DecodeFromStr(r.ReadToEnd())
        End Using
        Dim field = Function(name As String) JSON.GetValueOf(name, request).Rval?.GetKnownString()
        Dim column As String = Nothing
        If Not IdColumns.TryGetValue(If(field("unique_id_type"), ""), column) Then
            ctx.Response.StatusCode = 400
            ctx.Response.Close()
            Return
        End If
        Dim match = mRecords.FirstOrDefault(Function(rec) rec(column) = field("unique_id") AndAlso rec("dob") = field("dob_yyyymmdd"))
        Dim found = If(match, mNoRecord)
        Dim reply As New Dictionary(Of String, JSONValue)
        reply("status") = New JSONValue(If(match Is Nothing, "101", "100"))
        reply("medicaid_id") = New JSONValue(found("medicaid_id"))
        reply("dwss_upi") = New JSONValue(found("dwss_upi"))
        reply("medicaid_aid_code") = New JSONValue(found("medicaid_aid_code"))
        reply("dob_yyyymmdd") = New JSONValue(found("dob"))
        reply("trans_id") = New JSONValue(field("trans_id"))
        ctx.Response.ContentType = "application/json"
        ctx.Response.Close(Text.Encoding.UTF8.GetBytes(JSON.EncodeToStr(reply)), False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mListener.Close()
    End Sub
End Class

Module StandInProgram
    ''' <summary>
    ''' Usage: DwssEligibilityStandIn http://127.0.0.1:8085/ [records.csv]
    ''' </summary>
    Sub Main(args As String())
        Dim records = If(args.Length > 1, args(1), IO.Path.Combine(AppContext.BaseDirectory, "records.csv"))
        Dim standIn As New EligibilityStandIn(args(0), records)
        Console.WriteLine("DWSS eligibility stand-in listening on " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
