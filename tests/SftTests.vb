' Calls the running service over HTTP as its clients do: run through ./sft.sh test, which starts it.
Public Class SftTests
    ''' <summary>
    ''' One client is shared by all tests, and its calls block on .Result.
    ''' </summary>
    Private Shared ReadOnly objClient As New HttpClient()

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test first resets the settings to local
    ''' values and fails early if that call is rejected. This undoes the values that
    ''' UpdateDataThenRequestDataGivesTheLastSet writes.
    ''' </summary>
    Public Sub New()
        Assert.True(CallSft("UpdateData", "PdvSvr", "127.0.0.1", "PdvUsr", "sft", "PdvPas", "sft", "FacSvr", "127.0.0.1", "FacUsr", "sft", "FacPas", "sft", "FacLic", "L1", "PortHf", "1", "PortTS", "2")("Result").GetValue(Of Boolean))
    End Sub

    ' strFields: name, value, name, value...; user and password are the ones of src/Web.config unless given.
    Private Function CallSft(ByVal strMethod As String, ByVal ParamArray strFields() As String) As JsonNode
        ' Pairs in strFields are applied in order after these defaults, so a later pair overrides
        ' an earlier one, and passing "password" replaces the default credential.
        Dim dicFields As New Dictionary(Of String, String) From {{"user", "sft"}, {"password", "change-me"}}
        For i As Integer = 0 To strFields.Length - 1 Step 2
            dicFields(strFields(i)) = strFields(i + 1)
        Next
        ' Posts the form fields to the method's path and parses the JSON answer without checking
        ' the HTTP status.
        Dim objResponse As HttpResponseMessage = objClient.PostAsync("http://127.0.0.1:8099/Sft.asmx/" & strMethod, New FormUrlEncodedContent(dicFields)).Result
        Return JsonNode.Parse(objResponse.Content.ReadAsStringAsync().Result)
    End Function

    ' Three sales of strDate from intFolio on, the second one invoiced.
    Private Function SaveThree(ByVal strDate As String, ByVal intFolio As Integer, ByVal ParamArray strFields() As String) As JsonNode
        ' Row i has folio intFolio + i, hour 10 + i on strDate, total 10.5 + i, and invoiced 1
        ' only when i = 1. For intFolio 11 that gives folios 11, 12 and 13 with totals 10.5, 11.5
        ' and 12.5.
        Dim strRows As String = String.Join(",", Enumerable.Range(0, 3).Select(Function(i) "{""folio"":" & (intFolio + i) & ",""sale_date"":""" & strDate & "T1" & i & ":00:00"",""total"":" & (10 + i) & ".5,""invoiced"":" & If(i = 1, 1, 0) & "}"))
        ' The flags default to off; the pairs in strFields come after them and so override them.
        Return CallSft("SaveSale", {"strDBDate", strDate, "strDSet", "{""Sales"":[" & strRows & "]}", "strBK", "0", "strDwn", "0", "strInvR", "0", "folFix", "0", "lastFol", "0"}.Concat(strFields).ToArray())
    End Function

    Private Function LoadSale(ByVal strDate As String, ByVal ParamArray strFields() As String) As JsonNode
        ' By default the sales are read from the database, without invoices.
        Return CallSft("LoadSale", {"strDBDate", strDate, "strFact", "0", "strFactDateBegin", "", "strFactDateEnd", "", "strReadBkFile", "0"}.Concat(strFields).ToArray())
    End Function

    Private Function Folios(ByVal objAnswer As JsonNode) As String
        ' Folios in answer order, comma-joined; an empty Sales array gives an empty string.
        Return String.Join(",", objAnswer("Data")("Sales").AsArray().Select(Function(r) r("folio").ToString()))
    End Function

    <Fact>
    Public Sub UpdateDataThenRequestDataGivesTheLastSet()
        CallSft("UpdateData", "PdvSvr", "svr2", "PdvUsr", "usr2", "PdvPas", "pas2", "FacSvr", "fsvr2", "FacUsr", "fusr2", "FacPas", "fpas2", "FacLic", "lic2", "PortHf", "81", "PortTS", "82")
        ' Passwords come back decrypted, while the file must hold something other than the plain
        ' password.
        Assert.Equal("{""PdvSvr"":""svr2"",""PdvUsr"":""usr2"",""PdvPas"":""pas2"",""FacSvr"":""fsvr2"",""FacUsr"":""fusr2"",""FacPas"":""fpas2"",""FacLic"":""lic2"",""PortHf"":""81"",""PortTS"":""82""}", CallSft("RequestData")("Data").ToJsonString())
        Assert.NotEqual("pas2", JsonNode.Parse(File.ReadAllText("/ManSft/WSDL/Data.json"))("PdvPas").ToString())
    End Sub

    <Fact>
    Public Sub RequestEmailDataGivesAllOrOneValue()
        CallSft("UpdateEmailData", "EmailAccount", "pos@example.com", "EmailPassword", "contraseña", "EmailServer", "127.0.0.1", "EmailPort", "2525", "EmailSSL", "0")
        ' ToJsonString escapes the non-ASCII letter, so the expected text uses the escape.
        Assert.Equal("{""EmailAccount"":""pos@example.com"",""EmailPassword"":""contrase\u00F1a"",""EmailServer"":""127.0.0.1"",""EmailPort"":""2525"",""EmailSSL"":""0""}", CallSft("RequestEmailData", "strType", "")("Data").ToJsonString())
        Assert.Equal("contraseña", CallSft("RequestEmailData", "strType", "EmailPassword")("Data").ToString())
    End Sub

    <Fact>
    Public Sub WrongPasswordChangesNothingAndUnknownTypeFails()
        Dim objAnswer As JsonNode = CallSft("UpdateData", "password", "wrong", "PdvSvr", "x", "PdvUsr", "x", "PdvPas", "x", "FacSvr", "x", "FacUsr", "x", "FacPas", "x", "FacLic", "x", "PortHf", "x", "PortTS", "x")
        Assert.False(objAnswer("Result").GetValue(Of Boolean))
        Assert.Equal("Invalid user or password", objAnswer("Message").ToString())
        ' The rejected update left the server that the constructor set.
        Assert.Equal("127.0.0.1", CallSft("RequestData")("Data")("PdvSvr").ToString())
        Assert.Equal("Unknown type", CallSft("RequestEmailData", "strType", "Bogus")("Message").ToString())
    End Sub

    <Fact>
    Public Sub SaveSaleReplacesTheDatesSales()
        SaveThree("2026-01-10", 11)
        ' Saving the same folios again still returns 3, since the day's rows are deleted first.
        Assert.Equal(3, SaveThree("2026-01-10", 11)("Data").GetValue(Of Integer))
        Dim objAnswer As JsonNode = LoadSale("2026-01-10")
        Assert.Equal("11,12,13", Folios(objAnswer))
        ' Index 1 is folio 12, whose total is 11.5.
        Assert.Equal(11.5, objAnswer("Data")("Sales")(1)("total").GetValue(Of Double))
    End Sub

    <Fact>
    Public Sub BkSaleWritesTheBackupThatLoadSaleReads()
        SaveThree("2026-01-11", 21)
        Assert.Equal(3, CallSft("BkSale", "strDBDate", "2026-01-11")("Data").GetValue(Of Integer))
        CallSft("CleanUpSales", "strDBDates", "2026-01-11")
        ' After the cleanup the database has none of the day's sales, but the backup still has all
        ' three.
        Assert.Equal("", Folios(LoadSale("2026-01-11")))
        Assert.Equal("21,22,23", Folios(LoadSale("2026-01-11", "strReadBkFile", "1")))
    End Sub

    <Fact>
    Public Sub CleanUpSalesDeletesEachListedDate()
        SaveThree("2026-01-12", 31)
        SaveThree("2026-01-13", 41)
        ' Three rows from each of the two days give 6.
        Assert.Equal(6, CallSft("CleanUpSales", "strDBDates", "2026-01-12,2026-01-13")("Data").GetValue(Of Integer))
        Assert.Equal("", Folios(LoadSale("2026-01-13")))
    End Sub

    <Fact>
    Public Sub SaveSaleRenumbersAndKeepsInvoicedRows()
        Assert.Equal("101,102,103", Folios(SaveThree("2026-01-14", 51, "folFix", "1", "lastFol", "100", "strDwn", "1")))
        ' From the first save only the stored invoiced folio 102 remains, and the two new rows get
        ' 201 and 202.
        Assert.Equal("102,201,202", Folios(SaveThree("2026-01-14", 51, "folFix", "1", "lastFol", "200", "strDwn", "1", "strInvR", "1")))
    End Sub

    <Fact>
    Public Sub LoadSaleFailsWithoutBackupOrWithABadDate()
        Assert.Equal("No backup file for 2026-01-20", LoadSale("2026-01-20", "strReadBkFile", "1")("Message").ToString())
        ' The slash-separated date fails ParseDate, so Result is false.
        Assert.False(LoadSale("2026/01/20")("Result").GetValue(Of Boolean))
    End Sub

    <Fact>
    Public Sub InvoicesOfARangeIncludeBothDays()
        ' The test expects the fac database to already hold invoices on both days; both RFCs
        ' appear because the end day is included.
        Assert.Equal("[""AAA010101AAA"",""XAXX010101000""]", CallSft("RequestRfc", "strFactDateBegin", "2026-11-01", "strFactDateEnd", "2026-11-02")("Data").ToJsonString())
        Assert.Equal(3, LoadSale("2026-01-10", "strFact", "1", "strFactDateBegin", "2026-11-01", "strFactDateEnd", "2026-11-02")("Data")("Invoices").AsArray().Count)
    End Sub

    <Fact>
    Public Sub SendBKSaleFileMailsTheBackup()
        CallSft("UpdateEmailData", "EmailAccount", "pos@example.com", "EmailPassword", "secret", "EmailServer", "127.0.0.1", "EmailPort", "2525", "EmailSSL", "0")
        SaveThree("2026-01-15", 61)
        CallSft("BkSale", "strDBDate", "2026-01-15")
        Dim objAnswer As JsonNode = CallSft("SendBKSaleFile", "strEmailTo", "a@example.com,b@example.com", "strDBDate", "2026-01-15", "strF", "", "strSucName", "Centro", "bolInvR", "1")
        Assert.True(objAnswer("Result").GetValue(Of Boolean), objAnswer.ToJsonString())
        ' Reads the file named by SFT_MAIL_LOG, which must receive the message sent to the
        ' configured server.
        Dim strLog As String = File.ReadAllText(Environment.GetEnvironmentVariable("SFT_MAIL_LOG"))
        ' With bolInvR the invoiced sale is dropped, leaving two sales totalling 10.5 + 12.5 =
        ' 23.00, and the empty strF names the attachment after the backup.
        For Each strLine As String In {"To: a@example.com, b@example.com", "Subject: Centro 2026-01-15", "Sales: 2", "Total: 23.00", "filename=2026-01-15.json"}
            Assert.Contains(strLine, strLog)
        Next
        ' No backup exists for that day, so the call fails with the message from ReadBackup.
        Assert.Equal("No backup file for 2026-01-21", CallSft("SendBKSaleFile", "strEmailTo", "a@example.com", "strDBDate", "2026-01-21", "strF", "", "strSucName", "Centro", "bolInvR", "0")("Message").ToString())
    End Sub
End Class
