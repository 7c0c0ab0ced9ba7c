Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports ezjson

Public Class EzidTests
    <Fact>
    Public Sub NewIdClampsItsLengthStartsLowercaseAndUsesTheAskedCharacterSets()
        ' Lengths are clamped to between 4 and 100: 2 gives 4, 500 gives 100, and 8 stays 8.
        Assert.Equal(4, ezid.ezid.NewId(2).Length)
        Assert.Equal(100, ezid.ezid.NewId(500).Length)
        Assert.Equal(8, ezid.ezid.NewId(8).Length)
        ' Without the flags, none of the 5000 joined characters may be uppercase or a symbol.
        Dim plain = String.Concat(Enumerable.Range(0, 50).Select(Function(i) ezid.ezid.NewId(100)))
        Assert.Matches("^[a-z0-9]+$", plain)
        Dim full = Enumerable.Range(0, 50).Select(Function(i) ezid.ezid.NewId(100, True, True)).ToList()
        Assert.All(full, Sub(id) Assert.Matches("^[a-z]", id))
        ' These checks run over all 5000 characters together, so they prove only that each set is
        ' used somewhere, not in every id.
        Assert.Matches("[A-Z]", String.Concat(full))
        Assert.Matches("[~!@#$%^&*()_+{}\[\]|,.<>?]", String.Concat(full))
    End Sub
End Class

Public Class EzlogTests
    <Fact>
    Public Sub FlushWritesOneHeaderPerDailyFileAppendsJsonLinesAndKeepsFiveFiles()
        ' Six empty files with older dates in their names stand for earlier days' logs.
        Dim dir = Directory.CreateTempSubdirectory("ezlog").FullName
        For d = 1 To 6
            File.WriteAllText(Path.Combine(dir, "log-2020-01-0" & d & ".txt"), "")
        Next
        Dim log = ezlog.ezlog.Instance()
        log.Setup(dir, "TestApp")
        Dim today = Path.Combine(dir, log.LogNameToday())

        log.Flush()
        ' Flushing with nothing logged creates no file.
        Assert.False(File.Exists(today))

        Dim token = log.Log("t1", "first")
        log.Flush()
        log.Log("t2", "second")
        log.Flush()

        ' Two flushes give one header line and two entries, three lines in all, so the header is
        ' written once per file, not once per flush.
        Dim lines = File.ReadAllLines(today)
        Assert.Equal("{""App"":""TestApp""}", lines(0))
        Assert.Equal(3, lines.Length)
        Dim first = JSON.DecodeFromStr(lines(1))
        Assert.Equal("first", first("Message").GetKnownString())
        Assert.Equal(token, first("UserToken").GetKnownString())
        Assert.Equal("second", JSON.DecodeFromStr(lines(2))("Message").GetKnownString())
        ' The six old files plus today's make seven; five are kept, so the two oldest names are
        ' deleted.
        Dim kept = Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)
        Assert.Equal({"log-2020-01-03.txt", "log-2020-01-04.txt", "log-2020-01-05.txt", "log-2020-01-06.txt", log.LogNameToday()}, kept)
    End Sub
End Class

Public Class EzrestclientTests
    ''' <summary>
    ''' Answers every request itself with the set status and a {"a":"b"} body and remembers the last
    ''' URI, so no network is used.
    ''' </summary>
    Private Class RecordingHandler
        Inherits HttpMessageHandler
        Public RequestUri As Uri
        Public Code As HttpStatusCode = HttpStatusCode.OK
        Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As Threading.CancellationToken) As Task(Of HttpResponseMessage)
            RequestUri = request.RequestUri
            Return Task.FromResult(New HttpResponseMessage(Code) With {.Content = New StringContent("{""a"":""b""}")})
        End Function
    End Class

    <Fact>
    Public Sub GetHttpJsonBuildsTheQueryStringAndRefusesAUrlThatHasOne()
        Dim handler As New RecordingHandler()
        Dim params As New Dictionary(Of String, String) From {{"a", "1 2"}, {"b", "x"}}
        Dim rval = ezrestclient.ezrestclient.GetHttpJson(New HttpClient(handler), "http://api.test/elig", params, 5)
        ' The space in "1 2" is encoded as +, and the pairs keep the dictionary's order.
        Assert.Equal("?a=1+2&b=x", handler.RequestUri.Query)
        Assert.Equal("b", rval.ResponseAsJson()("a").GetKnownString())

        ' Assert.Throws matches the exact type, so GetHttpJson must throw a plain Exception, not a
        ' subclass.
        Dim ex = Assert.Throws(Of Exception)(Function() ezrestclient.ezrestclient.GetHttpJson(New HttpClient(handler), "http://api.test/elig?c=1", params, 5))
        Assert.Equal("Use urlParameters instead", ex.Message)
    End Sub

    <Fact>
    Public Sub ANonSuccessCodeGivesNoJson()
        Dim handler As New RecordingHandler With {.Code = HttpStatusCode.NotFound}
        Dim rval = ezrestclient.ezrestclient.GetHttpJson(New HttpClient(handler), "http://api.test/elig", New Dictionary(Of String, String), 5)
        Assert.Equal("404", rval.HttpResponseCode)
        Assert.False(rval.IsSuccessResponseCode())
        ' The body is valid JSON, yet a 404 yields an empty result.
        Assert.Empty(rval.ResponseAsJson())
    End Sub
End Class

Public Class EzemailTests
    Private Shared Function Settings(port As String) As ezsettings.ezsettings
        ' No settings.json exists in that directory, so only these defaults count, with the port
        ' given per test.
        Return New ezsettings.ezsettings(Path.Combine(Path.GetTempPath(), "no-settings-here"), New Dictionary(Of String, String) From {
            {"Smpt_EmailServer", "mail.test"}, {"Smpt_EmailServerPort", port}, {"Smpt_EmailReqAuth", "1"},
            {"Smpt_EmailReqSSL", "0"}, {"Smpt_EmailSecurityProtocol", "3"}, {"Smpt_FromEmail", "from@test"}})
    End Function

    <Fact>
    Public Sub GetEmailNotificationSetupReadsNumericSettingsAndGivesNothingForANonNumber()
        Dim setup = ezemail.ezemail.GetEmailNotificationSetup(Settings("25"), New ArrayList From {"to@test"})
        Assert.Equal("mail.test", setup.ServerAddress)
        Assert.Equal(25, setup.Port)
        Assert.True(setup.RequiresAuthentication)
        Assert.False(setup.RequiresSSL)
        Assert.Equal(3, setup.SecurityOptionsIndex)
        ' A port that is not a number makes the whole setup Nothing, here with an empty recipient
        ' list.
        Assert.Null(ezemail.ezemail.GetEmailNotificationSetup(Settings("twenty-five"), New ArrayList))
    End Sub

    <Fact>
    Public Sub DecryptReadsTheIvThenThePayload()
        Dim key = Guid.NewGuid()
        ' A 16-byte key is two-key triple DES: K1 K2 K1.
        Dim encrypted As String
        Using des = TripleDES.Create()
            des.Key = key.ToByteArray().Concat(key.ToByteArray().Take(8)).ToArray()
            Dim cipher = des.EncryptCbc(Text.Encoding.UTF8.GetBytes("s3cret pwd"), des.IV)
            ' The IV goes in front of the cipher text before Base64, which is the layout Decrypt
            ' is tested to read.
            encrypted = Convert.ToBase64String(des.IV.Concat(cipher).ToArray())
        End Using
        ' The key is passed as the Guid's text, so Decrypt must turn it back into the same 16
        ' bytes for the round trip to hold.
        Dim plain = ezemail.ezemail.Decrypt(encrypted, key.ToString())
        ' NetworkCredential takes either a String or a SecureString password, and Password returns
        ' it as text either way.
        Assert.Equal("s3cret pwd", New NetworkCredential("", plain).Password)
    End Sub
End Class
