' Tests of the CSSD machine schedule through the running site (started by test.sh) and its database.
Public Class SiteTests
    Const SITE As String = "http://127.0.0.1:8095/"

    ' On 10/01/2030 in hospital TH1: autoclave A from 08:00 to 09:00 in 15-minute slots with a break at 08:30
    ' and a booked slot at 08:15, autoclave B from 08:00 to 08:30 in 30-minute slots; autoclave C only in TH2.
    Shared Sub New()
        ' LIKE 'T_' matches any two-character code that starts with T, so each run clears these
        ' test rows before inserting them again.
        Sql("DELETE FROM MachineBooking WHERE MachineCode LIKE 'T_'; DELETE FROM MachineSchedule WHERE MachineCode LIKE 'T_'; DELETE FROM Machine WHERE MachineCode LIKE 'T_'")
        ' Each entry is code|name|type, with names stored in upper, lower and mixed case; only the
        ' washer has type W.
        For Each m In {"TA|TEST AUTOCLAVE A|C", "TB|test autoclave b|C", "TC|Test Autoclave C|C", "TW|Test Washer W|W"}
            ' Split returns a String array, which passes straight through the ParamArray as @p0 to
            ' @p2 in column order.
            Sql("INSERT INTO Machine VALUES (@p0, @p1, @p2)", m.Split("|"c))
        Next
        Schedule("TH1", "TA", "08:00", "09:00", "08:30", "08:45", 15)
        ' Break start equals break end here, so this machine has no break and only autoclave A
        ' shows one.
        Schedule("TH1", "TB", "08:00", "08:30", "08:00", "08:00", 30)
        ' Same times as autoclave A, but under another hospital, so a TH1 session must not see it.
        Schedule("TH2", "TC", "08:00", "09:00", "08:00", "08:00", 15)
        Sql("INSERT INTO MachineBooking VALUES ('TA', @p0, 'JANE DOE')", #1/10/2030 8:15 AM#)
    End Sub

    Private Shared Sub Schedule(sHoCode As String, sMachine As String, sFrom As String, sTo As String, sBreakFrom As String, sBreakTo As String, nSlot As Integer)
        Sql("INSERT INTO MachineSchedule (HoCode, MachineCode, FromTime, ToTime, BreakStartTime, BreakEndTime, SlotDuation) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
            sHoCode, sMachine, CDate("2030-01-10 " & sFrom), CDate("2030-01-10 " & sTo), CDate("2030-01-10 " & sBreakFrom), CDate("2030-01-10 " & sBreakTo), nSlot)
    End Sub

    Private Shared Sub Sql(sSQL As String, ParamArray values() As Object)
        ' ExecuteNonQuery needs an open connection, so the connection is opened explicitly.
        Using con As New NpgsqlConnection("Host=127.0.0.1;Port=54329;Database=cssd;Username=postgres")
            con.Open()
            Dim cmd As New NpgsqlCommand(sSQL, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' A client whose session is signed in to the hospital through the sign-in stand-in.
    Private Shared Function SignIn(sHoCode As String) As HttpClient
        ' The cookie container keeps the session cookie, so later requests share the signed-in
        ' session.
        Dim client As New HttpClient(New HttpClientHandler With {.CookieContainer = New Net.CookieContainer()})
        ' Posting the code stores it in the session; the client follows the redirect, and a final
        ' error status throws.
        client.PostAsync(SITE & "SignIn.axd?ReturnUrl=%2fCSSDSchedule.aspx", New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"HoCode", sHoCode}})).Result.EnsureSuccessStatusCode()
        Return client
    End Function

    Private Shared Function FillMachineSchedule(client As HttpClient, sMachines As String, Optional sPage As String = "0", Optional sDisplayCount As String = "7") As String
        Dim sBody As String = "{""paramData"":{""Date"":""10/01/2030"",""Machines"":""" & sMachines & """,""Page"":""" & sPage & """,""DisplayCount"":""" & sDisplayCount & """}}"
        Dim response = client.PostAsync(SITE & "CSSDSchedule.aspx/FillMachineSchedule", New StringContent(sBody, Text.Encoding.UTF8, "application/json")).Result
        ' Page methods wrap their result in a d property, and its string value is returned.
        Return New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Dictionary(Of String, String))(response.Content.ReadAsStringAsync().Result)("d")
    End Function

    <Fact>
    Public Sub PageAsksForSignInThenListsTypeCMachines()
        ' A client without cookies has no hospital code in its session, so the request ends at the
        ' sign-in path after the redirect.
        Dim visit = New HttpClient().GetAsync(SITE & "CSSDSchedule.aspx").Result
        Assert.Equal("/SignIn.axd", visit.RequestMessage.RequestUri.AbsolutePath)

        Dim sPage As String = SignIn("TH1").GetStringAsync(SITE & "CSSDSchedule.aspx").Result
        Assert.Contains("value='TA' /> TEST AUTOCLAVE A", sPage)
        Assert.Contains("value='TB' /> test autoclave b", sPage)
        Assert.DoesNotContain("Test Washer W", sPage)
    End Sub

    <Fact>
    Public Sub ScheduleShowsSlotsBreakAndBookings()
        Dim sHtml As String = FillMachineSchedule(SignIn("TH1"), "TA,TB")
        ' Both stored spellings, upper and lower case, appear in title case in the schedule
        ' headers.
        Assert.Contains(">Test Autoclave A</div>", sHtml)
        Assert.Contains(">Test Autoclave B</div>", sHtml)
        Assert.Contains("08:30 - Break", sHtml)
        Assert.Contains("Booked By : Jane Doe", sHtml)
        ' A free slot carries the code, the name and start-duration, and the slots at each
        ' window's end are expected too.
        For Each sFree In {"data-ecod='TA' data-doc='Test Autoclave A' data-slot='08:00-15'", "data-ecod='TA' data-doc='Test Autoclave A' data-slot='09:00-15'",
                           "data-ecod='TB' data-doc='Test Autoclave B' data-slot='08:00-30'", "data-ecod='TB' data-doc='Test Autoclave B' data-slot='08:30-30'"}
            Assert.Contains(sFree, sHtml)
        Next
        ' Splitting on the marker gives one more piece than there are occurrences, so this asserts
        ' exactly one break.
        Assert.Equal(1, Split(sHtml, "- Break").Length - 1)
    End Sub

    <Fact>
    Public Sub ScheduleRules()
        Dim client As HttpClient = SignIn("TH1")
        Assert.Equal("No Machine Selected", FillMachineSchedule(client, ""))
        ' Another hospital's schedule is not shown.
        Assert.Equal("No Machine Selected", FillMachineSchedule(client, "TC"))
        ' One machine a page: the second page holds the second machine.
        Dim sHtml As String = FillMachineSchedule(client, "TA,TB", "1", "1")
        ' Page numbers start at zero, so page 1 with one machine per page holds the second code,
        ' TB.
        Assert.Contains(">Test Autoclave B</div>", sHtml)
        Assert.DoesNotContain("Test Autoclave A", sHtml)
        Assert.Contains("id='txtPageCount' value='1'", sHtml)
    End Sub

    <Fact>
    Public Sub FailedScheduleAnswersAMessageAndIsLogged()
        Dim sLog As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../src/App_Data/CSSD.log")
        ' Remembers the current length, or zero when the file is absent, so only text from this
        ' call is searched.
        Dim nBefore As Long = If(IO.File.Exists(sLog), New IO.FileInfo(sLog).Length, 0)
        ' The non-numeric page value is expected to make the call fail and return this fixed text.
        Assert.Equal("Failed to Display Machine Schedules.", FillMachineSchedule(SignIn("TH1"), "TA", "x"))
        Using reader As New IO.StreamReader(sLog)
            ' Skips the text that was logged before this test.
            reader.BaseStream.Seek(nBefore, IO.SeekOrigin.Begin)
            Assert.Contains("Method : FillMachineSchedule", reader.ReadToEnd())
        End Using
    End Sub
End Class
