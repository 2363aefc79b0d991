Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class Module1Tests
    Private Shared ReadOnly appDir As String = Path.GetDirectoryName(Module1.eventLogFile)
    Private Shared ReadOnly standInUrl As String = StartStandIn()
    ''' <summary>
    ''' Nothing is started on this port after FreePort releases it, so requests to it fail and drive
    ''' the fallback and error paths.
    ''' </summary>
    Private Shared ReadOnly closedUrl As String = $"http://127.0.0.1:{FreePort()}"

    Private Shared Function FreePort() As Integer
        ' Binding to port 0 makes the system pick an unused port, which is read and then released
        ' for the caller.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Private Shared Function StartStandIn() As String
        Dim port As Integer = FreePort()
        ApiStandIn.Start(port)
        Return $"http://127.0.0.1:{port}"
    End Function

    ''' <summary>
    ''' Removes the caches, the logs and LogHistory beside the executable, and writes cache files.
    ''' </summary>
    Private Shared Sub ResetFiles(ParamArray cacheFiles As String())
        ' Deleting the cache folders makes the next calls download; File.Delete below does nothing
        ' when a log is absent.
        For Each folder As String In {"childList", "childDetail", "LogHistory"}
            If Directory.Exists(Path.Combine(appDir, folder)) Then Directory.Delete(Path.Combine(appDir, folder), True)
        Next
        File.Delete(Module1.eventLogFile)
        File.Delete(Module1.errorLogFile)
        ' cacheFiles comes in pairs of relative path and content: ("childList/PA.json", json)
        ' creates childList and writes json there, and an odd count fails on cacheFiles(i + 1).
        For i As Integer = 0 To cacheFiles.Length - 1 Step 2
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(appDir, cacheFiles(i))))
            File.WriteAllText(Path.Combine(appDir, cacheFiles(i)), cacheFiles(i + 1))
        Next
    End Sub

    <Fact>
    Public Sub Main_PrintsEveryChildOfTheStateWithDetails()
        ResetFiles()
        Module1.apiBaseUrl = standInUrl
        Dim original As TextWriter = Console.Out
        Dim output As New StringWriter()
        Console.SetOut(output)
        Module1.Main({})
        Module1.Main({"PA"})
        Console.SetOut(original)

        Dim text As String = output.ToString()
        Assert.StartsWith("Usage:", text)
        Assert.Contains("Ada Example", text)
        Assert.Contains("Ben Sample", text)
        Assert.DoesNotContain("Cleo", text)
        ' The expected age comes from GetPersonAge itself, so the assertion holds on any date.
        Assert.Contains($"Age Now: {Module1.GetPersonAge(#4/9/2012#)}", text)
        Assert.Contains("Missing Since: Mar 7, 2026", text)
        Assert.Contains("Missing From: Philipsburg, PA", text)
        Assert.Contains("Height: 4'7""", text)
        Assert.Contains("Height: 5'0""", text)
        Assert.Contains("Weight: 80", text)
        Assert.Contains("Hair: Lt. Brown", text)
        Assert.Contains("Eyes: Hazel", text)
        Assert.Contains("Race: Am. Ind.", text)
    End Sub

    <Fact>
    Public Sub GetMissingChildren_ReadsFreshCacheDownloadsStaleOneAndFallsBackOnFailure()
        ResetFiles("childList/PA.json", "{""status"":""success"",""persons"":[{""firstName"":""Cached""}]}")
        Dim cacheFile As String = Path.Combine(appDir, "childList", "PA.json")
        Module1.apiBaseUrl = standInUrl
        ' A file just written counts as fresh, so its one cached child is returned without a
        ' download.
        Assert.Equal("Cached", Module1.GetMissingChildren("PA").Single().firstName)

        ' Backdating two hours makes the cache stale, so the list is downloaded and written over
        ' the cache.
        File.SetLastWriteTime(cacheFile, Now.AddHours(-2))
        Assert.Equal({"Ada", "Ben"}, Module1.GetMissingChildren("PA").Select(Function(p) p.firstName))
        Assert.Contains("Ada", File.ReadAllText(cacheFile))

        File.SetLastWriteTime(cacheFile, Now.AddHours(-2))
        ' With a stale cache and no server, the two children cached just before are returned, and
        ' an entry is logged that starts with "Error - ", names the call and its arguments, and
        ' ends with a blank line.
        Module1.apiBaseUrl = closedUrl
        Assert.Equal(2, Module1.GetMissingChildren("PA").Count)
        Dim errorLog As String = File.ReadAllText(Module1.errorLogFile)
        Assert.StartsWith("Error - ", errorLog)
        Assert.Contains("GetMissingChildren(stateAbbr=PA)", errorLog)
        Assert.EndsWith(vbCrLf & vbCrLf, errorLog)
    End Sub

    <Fact>
    Public Sub GetMissingChildDetail_ReadsFreshCacheFallsBackOnFailureAndRejectsUnknownCase()
        ' The cache name joins orgPrefix, caseNum and seqNumber: STANDIN + 1001 + 1 gives
        ' STANDIN10011.json.
        ResetFiles("childDetail/STANDIN10011.json", "{""status"":""success"",""childBean"":{""firstName"":""Cached""}}")
        Dim cacheFile As String = Path.Combine(appDir, "childDetail", "STANDIN10011.json")
        Module1.apiBaseUrl = standInUrl
        Assert.Equal("Cached", Module1.GetMissingChildDetail("STANDIN", "1001", 1).firstName)
        Assert.Null(Module1.GetMissingChildDetail("STANDIN", "9999", 1))

        File.SetLastWriteTime(cacheFile, Now.AddHours(-2))
        Module1.apiBaseUrl = closedUrl
        Assert.Equal("Cached", Module1.GetMissingChildDetail("STANDIN", "1001", 1).firstName)
        Assert.Contains("GetMissingChildDetail(orgPrefix=STANDIN, CaseNum=1001, seqNumber=1)", File.ReadAllText(Module1.errorLogFile))
    End Sub

    <Fact>
    Public Sub DownloadString_ReturnsServedTextAndThrowsTheLastErrorWhenEveryAttemptFails()
        Assert.Contains("Ada", Module1.DownloadString($"{standInUrl}/?action=publicSearch&missState=PA"))
        ' With nothing listening, the failure reaches the caller as a WebException.
        Assert.Throws(Of WebException)(Function() Module1.DownloadString($"{closedUrl}/"))
    End Sub

    <Fact>
    Public Sub AppendLog_RollsOverAtTwoMegabytesIntoLogHistory()
        ' events.log starts at 2,097,151 one-byte characters, one short of 2 MiB, and LogHistory
        ' already holds events_1.log.
        ResetFiles("LogHistory/events_1.log", "older", "events.log", New String("x"c, 2 * 1024 * 1024 - 1))
        Module1.AppendLog(Module1.eventLogFile, "a")
        ' Appending "a" gives exactly 2,097,152 bytes with no rollover, so the limit may be
        ' reached but not passed; no line ending is added.
        Assert.Equal(2 * 1024 * 1024, New FileInfo(Module1.eventLogFile).Length)

        Module1.AppendLog(Module1.eventLogFile, "entry")
        ' The next entry would pass the limit, so the full file moves to events_2.log because
        ' events_1.log is taken, and events.log restarts with the entry alone.
        Assert.Equal(2 * 1024 * 1024, New FileInfo(Path.Combine(appDir, "LogHistory", "events_2.log")).Length)
        Assert.Equal("entry", File.ReadAllText(Module1.eventLogFile))
    End Sub

    <Fact>
    Public Sub DisplayHelpers_CountAgeFromTheBirthdayAndKeepUnknownCodes()
        ' A birthday exactly ten years ago counts as 10, and one day later still counts as 9, so
        ' the age goes up on the birthday itself.
        Assert.Equal(10, Module1.GetPersonAge(Today.AddYears(-10)))
        Assert.Equal(9, Module1.GetPersonAge(Today.AddYears(-10).AddDays(1)))
        ' An unknown hair code comes back unchanged, and 65.5 inches splits into 5 feet and 5 1/2
        ' inches.
        Assert.Equal("LtBrown", Module1.GetHairColor("LtBrown"))
        Assert.Equal("5'5 1/2""", Module1.convertInches(65.5))
    End Sub
End Class
