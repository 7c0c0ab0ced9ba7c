' Reads a parameter CSV of clients row by row, asks the eligibility engine about each one, and
' writes each outcome into a CSV under a working directory for the row's Primary Provider.
' provWriters creates a provWriter the first time a provider name appears. Each provWriter owns
' its directory and an open exp_client.csv writer until Finish. After the loop, every provider
' directory is zipped into the PDI incoming directory and deleted. The Bag counts are then logged,
' emailed and printed. Any exception escaping the loop is logged with the row count and emailed
' instead.
Imports System.Collections.Generic
Imports ezemail
Imports ezlog
Imports CwCsvHelper
Imports System.Text


Public Class MedicaidCsvReadWrite

    ''' <summary>
    ''' One provider's output set: the constructor must run before any Write call, and Finish must
    ''' be the last call, since it closes the writers and removes DirPath.
    ''' </summary>
    Private Class provWriter
        Public ReadOnly ProviderName As String
        Public ReadOnly StatusBag As New Bag
        Private w As CwCsvDiskWriter
        Private annualCSV As CwCsvDiskWriter
        Public Sub New(providerNm As String, headers As List(Of String), workingDir As String)
            ' The directory name is the conformed provider name plus a timestamp whose hh is the
            ' 12-hour clock; FreePath appends _2, _3 and on if that path already exists.
            DirPath = FreePath(IO.Path.Combine(workingDir, GetConformableColumnName(providerNm) & Now.ToString("_yyyyMMdd_hhmmss")))
            IO.Directory.CreateDirectory(DirPath)
            ProviderName = providerNm

            ' exp_provider.csv is written and closed at once: a header row, then one row using the
            ' provider name as both key and name.
            Using providerFile = New CwCsvHelper.CwCsvDiskWriter(IO.Path.Combine(DirPath, "exp_provider.csv"), 512, False)
                providerFile.WriteField("prv_pk")
                providerFile.WriteField("prv_name")
                providerFile.WriteField("prv_source")

                providerFile.NextRow()

                providerFile.WriteField(providerNm)
                providerFile.WriteField(providerNm)
                providerFile.WriteField("Medicaid CSV")

                providerFile.NextRow()
                providerFile.Finish()
            End Using


            ' exp_client.csv stays open for the writer's lifetime; its header is the list passed
            ' in, and each Write method below emits eight fields to match the eight headers
            ' ProcessParamList supplies.
            w = New CwCsvHelper.CwCsvDiskWriter(IO.Path.Combine(DirPath, "exp_client.csv"), 512, False)
            cstHeaders = headers

            For Each h As String In headers
                w.WriteField(h)
            Next
            w.NextRow()

            ' Maps the two-digit month from Now.ToString("MM") to its name, so the month lookups
            ' in the Write methods always find a key.
            Months("01") = "January"
            Months("02") = "February"
            Months("03") = "March"
            Months("04") = "April"
            Months("05") = "May"
            Months("06") = "June"
            Months("07") = "July"
            Months("08") = "August"
            Months("09") = "September"
            Months("10") = "October"
            Months("11") = "November"
            Months("12") = "December"
        End Sub

        Public ReadOnly Months As New Dictionary(Of String, String)
        Public ReadOnly cstHeaders As List(Of String)
        Public DirPath As String

        ''' <summary>
        ''' Opens exp_annual_review.csv on the first call and writes its header then; later calls
        ''' only append rows.
        ''' </summary>
        Public Sub WriteAnnualCSV(csvParamRdr As CwCsvReader, reply As AdapEligibilityReply)
            If IsNothing(annualCSV) Then
                annualCSV = New CwCsvHelper.CwCsvDiskWriter(IO.Path.Combine(DirPath, "exp_annual_review.csv"), 512, False)
                annualCSV.WriteField("first_name")
                annualCSV.WriteField("last_name")
                annualCSV.WriteField("dob")
                annualCSV.WriteField("gender_cs")
                annualCSV.WriteField("gender_cs_def_code")
                annualCSV.WriteField("ann_rv_year")

                For Each h In cstHeaders
                    ' Of the eight client headers, the reply and eURN columns are left out, so the
                    ' header has six fixed plus six custom columns, twelve in all, matching the
                    ' twelve fields each row writes.
                    If h = "cst_Last_Medicaid_Service_Reply" OrElse h = "cln_eurn" Then Continue For
                    annualCSV.WriteField(h)
                Next

                annualCSV.NextRow()
            End If

            annualCSV.WriteField(csvParamRdr.GetField("FirstName"))
            annualCSV.WriteField(csvParamRdr.GetField("LastName"))
            annualCSV.WriteField(csvParamRdr.GetField("DOB"))
            annualCSV.WriteField(csvParamRdr.GetField("Gender"))
            annualCSV.WriteField(csvParamRdr.GetField("Gender"))
            annualCSV.WriteField(csvParamRdr.GetField("MedicaidEligibleYearClnCustom"))
            annualCSV.WriteField(reply.MedicaidId)
            annualCSV.WriteField(reply.Upi)
            annualCSV.WriteField(Now.ToString("yyyy"))
            annualCSV.WriteField(Months(Now.ToString("MM")))
            annualCSV.WriteField(reply.MedicaidAidCode)
            annualCSV.WriteField(Now.ToString)

            annualCSV.NextRow()
        End Sub

        ''' <summary>
        ''' Writes one row for a client the engine answered: the input eURN, the reply's ids,
        ''' eligible year and month, aid code, status and the current time; the status is also
        ''' counted in StatusBag.
        ''' </summary>
        Public Sub WriteApiReply(csvParamRdr As CwCsvReader, reply As AdapEligibilityReply)
            w.WriteField(csvParamRdr.GetField("eURN"))
            w.WriteField(reply.MedicaidId)
            w.WriteField(reply.Upi)
            ' Only status "100" records the current year and month name; any other status writes
            ' N/A in both columns, as an empty aid code does below.
            If reply.Status = "100" Then
                w.WriteField(Now.ToString("yyyy"))
                w.WriteField(Months(Now.ToString("MM")))
            Else
                w.WriteField("N/A")
                w.WriteField("N/A")
            End If
            w.WriteField(If(reply.MedicaidAidCode = "", "N/A", reply.MedicaidAidCode))

            w.WriteField(reply.Status)
            w.WriteField(Now.ToString)
            StatusBag.Add(reply.Status)

            w.NextRow()
        End Sub

        ''' <summary>
        ''' Used when no reply exists (no ids, or an exception): the row echoes the client's
        ''' existing custom values from the input CSV, puts Msg in the status column and counts Msg
        ''' in StatusBag.
        ''' </summary>
        Public Sub WritePreApiCallError(csvParamRdr As CwCsvReader, Msg As String)
            w.WriteField(csvParamRdr.GetField("eURN"))
            w.WriteField(csvParamRdr.GetField("NV Medicaid ID Number (Cln. Custom)"))
            w.WriteField(csvParamRdr.GetField("DWSS UPI Number (Cln. Custom)"))
            w.WriteField(csvParamRdr.GetField("Medicaid Eligible Year (Cln. Custom)"))
            w.WriteField(csvParamRdr.GetField("Medicaid Eligible Month (Cln. Custom)"))
            w.WriteField(csvParamRdr.GetField("Medicaid Aid Code (Cln. Custom)"))

            w.WriteField(Msg)
            w.WriteField(Now.ToString)
            StatusBag.Add(Msg)

            w.NextRow()

        End Sub

        ''' <summary>
        ''' Both writers are finished before zipping so their content is on disk, and the directory
        ''' is deleted only after the zip exists; the zip takes its own timestamp and FreePath, so
        ''' its name can differ from the directory's.
        ''' </summary>
        Public Sub Finish(pdiDir As String, pdiSource As String)
            w.Finish()
            If Not IsNothing(annualCSV) Then annualCSV.Finish()
            IO.Compression.ZipFile.CreateFromDirectory(DirPath, FreePath(IO.Path.Combine(pdiDir, GetConformableColumnName(Me.ProviderName) & Now.ToString("_yyyyMMdd_hhmmss") & ".zip")))
            IO.Directory.Delete(DirPath, True)
        End Sub
    End Class

    ''' <summary>
    ''' Routes each row to the provWriter for its provider name, creating it with the shared headers
    ''' and working directory on first use. Names match exactly, and FreePath keeps directories
    ''' apart when two names conform to the same text.
    ''' </summary>
    Private Class provWriters
        Private writers As New Dictionary(Of String, provWriter)
        Private workingDir As String
        Private headers As List(Of String)
        Public Sub New(pWorkingDir As String, pHeaders As List(Of String))
            workingDir = pWorkingDir
            headers = pHeaders
        End Sub
        Public Sub WritePreApiCallError(providerName As String, csvParamRdr As CwCsvReader, Msg As String)
            getWriter(providerName).WritePreApiCallError(csvParamRdr, Msg)
        End Sub

        Public Sub WriteApiReply(providerName As String, csvParamRdr As CwCsvReader, reply As AdapEligibilityReply)
            getWriter(providerName).WriteApiReply(csvParamRdr, reply)
        End Sub

        Private Function getWriter(providerName As String) As provWriter
            If Not writers.ContainsKey(providerName) Then writers(providerName) = New provWriter(providerName, headers, workingDir)
            Return writers(providerName)
        End Function

        Public Sub FinishAndPackage(pdiDir As String, pdiSource As String)
            For Each w In writers.Values
                w.Finish(pdiDir, pdiSource)
            Next
        End Sub

        ''' <summary>
        ''' Lists providers in sorted order, each followed by its StatusBag text and a blank line.
        ''' </summary>
        Public Function SummaryString() As String
            Dim bagTags As New List(Of String)(writers.Keys)
            bagTags.Sort()
            Dim summary As String = ""
            For Each tag In bagTags
                summary &= tag & vbCrLf
                summary &= writers(tag).StatusBag.ToString()
                summary &= vbCrLf & vbCrLf
            Next
            Return summary
        End Function
    End Class

    Private mFilePathToParamCsv As String
    Private mWorkingDirectory As String
    Private mPdiIncomingFilesDir As String

    Private mPDISource As String

    Private mEmSetup As jEmailNotificationSetup

    Public Sub New(pFilePathToParamCsv As String,
                   pWorkingDirectory As String,
                   pPdiIncomingFilesDir As String,
                   pEmSetup As jEmailNotificationSetup)
        Me.mFilePathToParamCsv = pFilePathToParamCsv
        Me.mWorkingDirectory = pWorkingDirectory
        Me.mPdiIncomingFilesDir = pPdiIncomingFilesDir
        mEmSetup = pEmSetup
    End Sub


    ''' <summary>
    ''' Create a directory in the workingDir for provider. Write exp_provider.csv file to directory.
    ''' For each client, make an api call to MACC to get current service count
    ''' Save the result of that query to exp_client.csv in appropriate provider diretory.
    ''' Switch to next provider when pk changes.
    ''' After all clients done, zip each provider directory and write to pdi queue.
    ''' </summary>
    Public Sub ProcessParamList(mqe As NvMedicaidServiceQueryEngine)
        ezlog.ezlog.Instance.Log("l2ybm4spip", "Begin param csv reading")
        ' These checks sit outside the Try, so a missing directory throws to the caller without
        ' the error email.
        If Not IO.Directory.Exists(mWorkingDirectory) Then Throw New Exception("Working directory does not exist: " & mWorkingDirectory)
        If Not IO.Directory.Exists(mPdiIncomingFilesDir) Then Throw New Exception("PDI directory does not exist: " & mPdiIncomingFilesDir)

        ' The loop stops after 50000 rows or once 100 rows have failed inside the inner Try,
        ' whichever comes first.
        Dim maxParamRowsToProcess As Integer = 50000
        Dim rowsProcessed As Integer = 0

        Dim apiErrorCount As Integer

        Try
            Using csvParamRdr = New CwCsvReader(Me.mFilePathToParamCsv, ",")
                ' Header names come from GetConformableColumnName, for example "NV Medicaid ID
                ' Number" becomes cst_NV_Medicaid_ID_Number; WriteAnnualCSV skips two of these
                ' names by their literal text.
                Dim writers = New provWriters(mWorkingDirectory, New List(Of String) From {
                        "cln_eurn",
                        "cst_" & GetConformableColumnName("NV Medicaid ID Number"),
                        "cst_" & GetConformableColumnName("DWSS UPI Number"),
                        "cst_" & GetConformableColumnName("Medicaid Eligible Year"),
                        "cst_" & GetConformableColumnName("Medicaid Eligible Month"),
                        "cst_" & GetConformableColumnName("Medicaid Aid Code"),
                        "cst_" & GetConformableColumnName("Last Medicaid Service Reply"),
                        "cst_" & GetConformableColumnName("Last Medicaid Service Reply Date")
                    })

                apiErrorCount = 0

                ' allClientBag counts outcomes across all providers, while each provWriter's
                ' StatusBag counts only its own rows.
                Dim allClientBag = New Bag()
                While csvParamRdr.ReadRow()
                    rowsProcessed += 1
                    Dim ssn = csvParamRdr.GetField("SSN or TIN (Cln. Custom)")
                    Dim upi = csvParamRdr.GetField("DWSS UPI Number (Cln. Custom)")
                    Dim medicaidId = csvParamRdr.GetField("NV Medicaid ID Number (Cln. Custom)")
                    Console.Write(csvParamRdr.GetField("URN"))

                    ' The concatenation is empty only when all three ids are empty; such a row
                    ' makes no call and does not count toward the failure limit.
                    If ssn & upi & medicaidId = "" Then
                        allClientBag.Add("Missing SSN, UPI and MedicaidId.")
                        writers.WritePreApiCallError(csvParamRdr.GetField("Primary Provider"), csvParamRdr, "Missing SSN, UPI and MedicaidId.")
                        Console.WriteLine(" Missing SSN, UPI and MedicaidId.")
                    Else
                        Dim urn = csvParamRdr.GetField("URN")
                        ' The birth date is derived before the inner Try, so a URN too short for
                        ' its substrings, or with non-digit year characters, throws to the outer
                        ' Catch and ends the whole run.
                        Dim dobStr As String = makeBirthDateFromUrn(urn)

                        Try

                            ' CDate turns the yyyy-MM-dd text into a Date inside the Try, so an
                            ' impossible month or day counts as a row failure rather than stopping
                            ' the job.
                            Dim reply = mqe.GetAdapEligibility(CDate(dobStr), ssn, upi, medicaidId)
                            writers.WriteApiReply(csvParamRdr.GetField("Primary Provider"), csvParamRdr, reply)
                            allClientBag.Add(reply.Status)

                            Console.WriteLine(" " & reply.Status)

                        Catch ex As Exception
                            ' The exception message serves as both the bag tag and the status
                            ' column, so identical messages group together in the summaries.
                            apiErrorCount += 1
                            allClientBag.Add(ex.Message)
                            writers.WritePreApiCallError(csvParamRdr.GetField("Primary Provider"), csvParamRdr, ex.Message)
                            Console.WriteLine(" " & ex.Message)
                        End Try
                    End If

                    If apiErrorCount = 100 OrElse rowsProcessed = maxParamRowsToProcess Then Exit While
                End While

                ' Runs only when the loop ends normally; an exception reaching the outer Catch
                ' skips packaging, so directories made in this run stay unzipped in the working
                ' directory.
                writers.FinishAndPackage(mPdiIncomingFilesDir, mPDISource)

                ezlog.ezlog.Instance.Log("k3p%08@l!#", "Processed " & rowsProcessed.ToString() & " parameter csv rows.")
                Dim replies As String = "Reply Summary"
                For Each key In allClientBag.Tags()
                    replies &= " | " & key & " = " & allClientBag.Count(key).ToString()
                Next
                ezlog.ezlog.Instance.Log("k3p%08@l!#", "All Client Summary Total: " & allClientBag.SumTags().ToString())
                ezlog.ezlog.Instance.Log("a5r&saawx6", replies)
                Dim sb = New StringBuilder()
                sb.AppendLine("All Client Summary")
                sb.AppendLine(allClientBag.ToString())
                sb.AppendLine()
                sb.AppendLine()

                sb.AppendLine("Primary Provider Summaries")
                sb.AppendLine()
                sb.AppendLine(writers.SummaryString())

                ezemail.ezemail.SendEmail("PDI Client Summary: " & Today, sb.ToString(), mEmSetup, False)

                Console.WriteLine("All Clients Summary")
                Console.WriteLine()
                Console.WriteLine(allClientBag.ToString())
                Console.WriteLine()
                Console.WriteLine(writers.SummaryString())
            End Using

        Catch ex As Exception

            ' rowsProcessed is the count of rows read so far, which locates the row being handled
            ' when a failure came from the loop.
            ezlog.ezlog.Instance.Log("pqimdw&nag", "paramRow " & rowsProcessed.ToString() & " " & ex.Message)
            Dim sbx As New StringBuilder
            sbx.AppendLine("There was an errror processing client. Job did not run:")
            sbx.AppendLine(ex.Message)
            sbx.AppendLine(ex.StackTrace)
            ezemail.ezemail.SendEmail("PDI Client Summary Error: " & Today, sbx.ToString, mEmSetup, False)

        End Try

    End Sub

    ''' <summary>
    ''' Reads month, day and two-digit year from zero-based URN characters 4-5, 6-7 and 8-9, and
    ''' returns yyyy-MM-dd text. The century keeps the year from being in the future: digits 85 give
    ''' 2085, later than now, so 1985; digits 10 give 2010.
    ''' </summary>
    Private Function makeBirthDateFromUrn(urn As String) As String
        Dim mnth As String = urn.Substring(4, 2)
        Dim dy As String = urn.Substring(6, 2)
        Dim yr As String = urn.Substring(8, 2)

        If Integer.Parse("20" & yr) > Now.Year Then
            yr = "19" & yr
        Else
            yr = "20" & yr
        End If

        Dim dob As String = yr & "-" & mnth & "-" & dy
        Return dob
    End Function

    ''' <summary>
    ''' Builds a column-safe name: text from the first "(" on is dropped and the rest trimmed,
    ''' spaces become underscores, and every character that is not a letter, digit or underscore is
    ''' removed, so "DWSS UPI Number (Cln. Custom)" gives DWSS_UPI_Number.
    ''' </summary>
    Public Shared Function GetConformableColumnName(fieldName As String) As String
        Dim i As Integer = fieldName.IndexOf("(")
        If i > -1 Then fieldName = fieldName.Substring(0, i).Trim()
        Dim val As String = fieldName.Replace(" ", "_").Replace("+", "").Replace(":", "").Replace(",", "")
        Dim rems As New ArrayList()
        For Each c As Char In val.ToCharArray()
            If Not Char.IsLetterOrDigit(c) Then
                If c <> "_" Then rems.Add(c.ToString())
            End If
        Next

        For Each ch As String In rems
            val = val.Replace(ch, "")
        Next

        Return val
    End Function

    ''' <summary>
    ''' Gives the path itself while nothing is there, else the first free one with _2, _3 and on
    ''' before the extension, so a file or directory already on disk is never reused. For example,
    ''' two provider names that conform to the same text get their own directories and zips.
    ''' </summary>
    Public Shared Function FreePath(path As String) As String
        Dim n As Integer = 1
        Dim free As String = path
        While IO.File.Exists(free) OrElse IO.Directory.Exists(free)
            n += 1
            ' Each candidate is built from the original path, so the suffixes run _2, _3 rather
            ' than piling up as _2_3.
            free = IO.Path.Combine(IO.Path.GetDirectoryName(path), IO.Path.GetFileNameWithoutExtension(path) & "_" & n & IO.Path.GetExtension(path))
        End While
        Return free
    End Function

End Class
