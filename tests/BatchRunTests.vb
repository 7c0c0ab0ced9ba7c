Imports System.IO.Compression
Imports DwssEligibilityStandIn
Imports ezjson
Imports netDumbster.smtp

''' <summary>
''' Runs the built console as its users do: in a working directory that holds the
''' D:\DwssMedicaid\Log and D:\DwssMedicaid\Settings folders, against the DWSS stand-in and an SMTP
''' server, with stubs/settings.json and stubs/dwss_clients.csv.
''' </summary>
Public Class BatchRunTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own temporary directory,
    ''' SMTP server and eligibility listener, all started by these initializers before the
    ''' constructor body runs.
    ''' </summary>
    Private ReadOnly mDir As String = Directory.CreateTempSubdirectory("nvbatch").FullName
    Private ReadOnly mSmtp As SimpleSmtpServer = SimpleSmtpServer.Start(FreePort())
    Private ReadOnly mStandInUrl As String = "http://127.0.0.1:" & FreePort() & "/"
    Private ReadOnly mStandIn As New EligibilityStandIn(mStandInUrl, Path.Combine(AppContext.BaseDirectory, "records.csv"))
    ''' <summary>
    ''' Gives the year, a comma and the full invariant month name, which the expected export rows
    ''' hold as two CSV columns for a matched client.
    ''' </summary>
    Private ReadOnly mYearMonth As String = Now.ToString("yyyy,MMMM", Globalization.CultureInfo.InvariantCulture)

    ''' <summary>
    ''' Binding port 0 on loopback lets the operating system pick an unused port, and the listener
    ''' is stopped at once so the caller can bind that port.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>
    ''' Overrides come as name, value pairs, so an odd count throws on changes(i + 1); an override
    ''' to "" still wins, since ezsettings keeps a key the file holds even when it is empty.
    ''' </summary>
    Private Function Run(ParamArray changes As String()) As String
        Dim settings = JSON.DecodeFromStr(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "settings.json")))
        settings("DwssApiUrl") = New JSONValue(mStandInUrl & "AdapServices/adapeligibility")
        settings("Smpt_EmailServerPort") = New JSONValue(mSmtp.Configuration.Port.ToString())
        For i = 0 To changes.Length - 1 Step 2
            settings(changes(i)) = New JSONValue(changes(i + 1))
        Next
        ' Where "D:\DwssMedicaid\Log" is not a rooted path, as on Linux, Path.Combine makes it one
        ' folder name under mDir, and the console finds it from its working directory.
        Directory.CreateDirectory(Path.Combine(mDir, "D:\DwssMedicaid\Log"))
        File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(mDir, "D:\DwssMedicaid\Settings")).FullName, "settings.json"), JSON.EncodeToStr(settings))
        Dim psi As New ProcessStartInfo("dotnet", {"exec", Path.Combine(AppContext.BaseDirectory, "NevadaMedicaidConsole.dll")}) With {.WorkingDirectory = mDir, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            ' Standard output is drained before WaitForExit so the child never blocks on a full
            ' pipe.
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
        ' Returns the text of the day's log named by LogNameToday; if the console wrote no such
        ' file, ReadAllText throws.
        Return File.ReadAllText(Path.Combine(mDir, "D:\DwssMedicaid\Log", ezlog.ezlog.Instance().LogNameToday()))
    End Function

    ''' <summary>
    ''' The folder may hold slashes and may itself end in .csv, as "in/dwss_batch1.csv" does;
    ''' File.Copy throws if the target already exists.
    ''' </summary>
    Private Function PutCsv(folder As String, name As String) As String
        Dim target = Path.Combine(Directory.CreateDirectory(Path.Combine(mDir, folder)).FullName, name)
        File.Copy(Path.Combine(AppContext.BaseDirectory, "dwss_clients.csv"), target)
        Return target
    End Function

    ''' <summary>
    ''' Single throws unless exactly one zip matches the provider, and empty entries are dropped, so
    ''' index 0 is the header and data rows start at 1.
    ''' </summary>
    Private Function ZipLines(provider As String, entry As String) As String()
        Using zip = ZipFile.OpenRead(Directory.GetFiles(Path.Combine(mDir, "out"), provider & "_*.zip").Single())
            Assert.Equal({"exp_client.csv", "exp_provider.csv"}, zip.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n))
            Using r As New StreamReader(zip.GetEntry(entry).Open())
                Return r.ReadToEnd().Split(vbCrLf, StringSplitOptions.RemoveEmptyEntries)
            End Using
        End Using
    End Function

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(mDir, "work"))
        Directory.CreateDirectory(Path.Combine(mDir, "out"))
    End Sub

    <Fact>
    Public Sub FolderModeZipsEachProviderMovesTheCsvMailsTheSummaryAndLogs()
        ' Only the top-level copy is processed: the nested one stays put and the one already in
        ' processed is kept, so the moved file becomes dwss_clients_2.csv.
        PutCsv("in/dwss_batch1.csv", "dwss_clients.csv")
        Dim nested = PutCsv("in/dwss_batch2.csv/nested", "dwss_clients.csv")
        Dim earlier = PutCsv("processed", "dwss_clients.csv")
        Dim log = Run()

        Dim desert = ZipLines("Desert_Clinic", "exp_client.csv")
        Assert.StartsWith($"E1001,10000001,20000001,{mYearMonth},M1,100,", desert(1))
        Assert.StartsWith($"E1002,10000002,20000002,{mYearMonth},M2,100,", desert(2))
        ' E1005 matches no record, so the call answers status 101 and the row carries empty ids
        ' and N/A.
        Assert.StartsWith("E1005,,,N/A,N/A,N/A,101,", desert(3))
        Dim valley = ZipLines("Valley_Health_Inc", "exp_client.csv")
        Assert.StartsWith($"E1003,10000003,20000003,{mYearMonth},M3,100,", valley(1))
        Assert.StartsWith("E1004,,,2024,May,X1,""Missing SSN, UPI and MedicaidId."",", valley(2))
        Assert.Equal("""Valley Health, Inc."",""Valley Health, Inc."",Medicaid CSV", ZipLines("Valley_Health_Inc", "exp_provider.csv")(1))

        Assert.True(File.Exists(earlier))
        Assert.True(File.Exists(Path.Combine(mDir, "processed", "dwss_clients_2.csv")))
        Assert.False(Directory.Exists(Path.Combine(mDir, "in", "dwss_batch1.csv")))
        Assert.True(File.Exists(nested))

        Dim mail = mSmtp.ReceivedEmail.Single()
        Assert.StartsWith("PDI Client Summary: ", mail.Headers("Subject"))
        ' The counts 3 + 1 + 1 cover the five rows the log reports.
        Assert.Contains("100: 3" & vbLf & "101: 1" & vbLf & "Missing SSN, UPI and MedicaidId.: 1", mail.MessageParts(0).BodyData.ReplaceLineEndings(vbLf))

        Assert.StartsWith("{""App"":""Nevada Medicaid Api bridge to CAREWare""}", log)
        Assert.Contains("Processed 5 parameter csv rows.", log)
    End Sub

    <Fact>
    Public Sub SingleFileModeMovesTheFileWithTheDatePrefixAndKeepsProvidersWithTheSameFileNameApart()
        Dim csv = PutCsv("single", "clients.csv")
        ' Dropping the comma gives E1004 a provider name that differs from "Valley Health, Inc."
        ' but, as the test name says, gives the same file name, so out holds three zips.
        File.WriteAllText(csv, File.ReadAllText(csv).Replace("E1004,""Valley Health, Inc.""", "E1004,Valley Health Inc"))
        Run("ParamFileSelPattern", "", "ParameterCsvFileName", csv)

        Assert.Equal(3, Directory.GetFiles(Path.Combine(mDir, "out")).Length)
        Assert.False(File.Exists(csv))
        Assert.True(File.Exists(Path.Combine(mDir, "processed", Today.ToString("yyyyMMdd") & "clients.csv")))
        Assert.Equal("PDI Client Summary: " & Today, mSmtp.ReceivedEmail.Single().Headers("Subject"))

        ' The first run moved the file away, so this copy is fresh and keeps the original provider
        ' names; its two providers add two zips, making five.
        PutCsv("single", "clients.csv")
        Run("ParamFileSelPattern", "", "ParameterCsvFileName", csv)
        Assert.True(File.Exists(Path.Combine(mDir, "processed", Today.ToString("yyyyMMdd") & "clients_2.csv")))
        Assert.Equal(5, Directory.GetFiles(Path.Combine(mDir, "out")).Length)
    End Sub

    <Fact>
    Public Sub AFailedCallBecomesTheClientsRowAndAMissingWorkingDirectoryStopsTheRun()
        PutCsv("in/dwss_batch1.csv", "dwss_clients.csv")
        ' Nothing listens on a fresh free port, so every eligibility call fails and each of
        ' Desert_Clinic's three data rows holds the error text.
        Run("DwssApiUrl", "http://127.0.0.1:" & FreePort() & "/")
        Dim desert = ZipLines("Desert_Clinic", "exp_client.csv")
        Assert.Equal(4, desert.Length)
        Assert.All(desert.Skip(1), Sub(row) Assert.Contains("Connection refused", row))
        Assert.True(File.Exists(Path.Combine(mDir, "processed", "dwss_clients.csv")))

        Dim csv = PutCsv("in/dwss_batch2.csv", "dwss_clients.csv")
        ' With the working directory missing, the run stops before touching the input, so the csv
        ' stays where it was.
        Dim log = Run("CsvOutWorkingDir", "missing")
        Assert.Contains("Working directory does not exist: missing", log)
        Assert.True(File.Exists(csv))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mStandIn.Dispose()
        mSmtp.Dispose()
        Directory.Delete(mDir, True)
    End Sub
End Class
