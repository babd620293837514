' The two web methods, called over HTTP POST on the host that ./start.sh runs, on the rows of fixture.sql.
Imports System.IO
Imports System.Net.Http
Imports System.Xml.Linq
Imports Npgsql
Imports Xunit

Public Class FixtureRows
    Public Sub New()
        Using cnConnection As New NpgsqlConnection("Host=/var/run/postgresql;Database=alderix")
            cnConnection.Open()
            Using cmCommand As New NpgsqlCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "fixture.sql")), cnConnection)
                cmCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class

Public Class DORMELIAWebProcessTests
    Implements IClassFixture(Of FixtureRows)

    Shared ReadOnly hcClient As New HttpClient()

    ' The caller's side of the request key: six skip digits of 0, two digits a character, each three digits plus one.
    Shared Function RequestKey(ByVal strText As String) As String
        Dim strPlain As String = "000000" & String.Concat(strText.Select(Function(chrChar) AscW(chrChar).ToString("00")))
        Dim strKey As String = ""
        While strPlain.Length > 2
            strKey &= (CInt(strPlain.Substring(0, 3)) + 1).ToString("000")
            strPlain = strPlain.Substring(3)
        End While
        Return strKey & strPlain
    End Function

    Shared Function NewKey() As String
        Return RequestKey(Guid.NewGuid().ToString("N").Substring(0, 10).ToUpper() & "EMPIRE")
    End Function

    ' Posts the fields and gives each row that comes back as its values joined by "|".
    Shared Function Post(ByVal strMethod As String, ByVal dicFields As Dictionary(Of String, String)) As List(Of String)
        Dim hrmResponse As HttpResponseMessage = hcClient.PostAsync("http://127.0.0.1:8080/DORMELIAWebProcess.asmx/" & strMethod, New FormUrlEncodedContent(dicFields)).Result
        Dim xdDocument As XDocument = XDocument.Parse(hrmResponse.Content.ReadAsStringAsync().Result)
        Return xdDocument.Descendants().First(Function(xeElement) xeElement.Name.LocalName = "DocumentElement").Elements() _
            .Select(Function(xeRow) String.Join("|", xeRow.Elements().Select(Function(xeValue) xeValue.Value))).ToList()
    End Function

    Shared Function Dashboard(ByVal strKey As String, ByVal strProductSeries As String, ByVal strAcctnoCB As String, ByVal strCompcodeCBAP As String,
                              ByVal strCriteriaLC As String, ByVal strFilterSetSJ As String) As List(Of String)
        Return Post("dashBoardOne", New Dictionary(Of String, String) From {
            {"strServer", "SQLEXPRESS"}, {"strDatabase", "alderix"}, {"strRequestKey", strKey}, {"strAcctnoCB", strAcctnoCB},
            {"strCompcodeCBAP", strCompcodeCBAP}, {"strCriteriaLC", strCriteriaLC}, {"strFilterSetSJ", strFilterSetSJ}, {"strLoginUserCode", "U1"},
            {"strproductseries", strProductSeries}, {"strdeptcode", "D1"}, {"strcompcode", "C1"}, {"strFiltersetPC", ""}, {"strFiltersetTS", ""}, {"strFiltersetSI", ""}})
    End Function

    Shared Function CashBank(ByVal strKey As String, ByVal strCompcode As String, Optional ByVal strDatabase As String = "alderix",
                             Optional ByVal strDateBegin As String = "03/01/2025") As List(Of String)
        Return Post("CashBank", New Dictionary(Of String, String) From {
            {"strServer", "SQLEXPRESS"}, {"strDatabase", strDatabase}, {"strRequestKey", strKey}, {"strAcctno", "1000"},
            {"strCompcode", strCompcode}, {"strDateBegin", strDateBegin}})
    End Function

    <Fact>
    Public Sub DashBoardOne_GivesEachPartOfTheDashboard()
        Assert.Equal(New String() {
            "inbox|A|2|0|1", "inbox|B|1|0|1", "outbox|A|1|0|0", "outbox|C|1|0|0", "message||1|0|0", "cashbank||0|729|0",
            "leavecalendar||2|0|0", "systemjournal||1|0|0", "accountpayablesummary||2|380|0", "paymentcollection||1|200|0",
            "debtagingsummary||1|460|0", "tenancystatus||1|1000|0", "salesinvoice||2|500|0"}, Dashboard(NewKey(), "SO", "1000", "C1", "", ""))
    End Sub

    <Fact>
    Public Sub DashBoardOne_EachProductSeriesReadsItsOwnTable()
        For Each strCase As String() In {
                New String() {"STK", "paymentcollection||2|130|0", "debtagingsummary||1|250|0", "salesinvoice||1|40|0"},
                New String() {"REDPM", "paymentcollection||1|70|0", "debtagingsummary||1|90|0", "salesinvoice||1|90|0"},
                New String() {"REDSA", "paymentcollection||1|15|0", "debtagingsummary||1|45|0", "salesinvoice||1|45|0"}}
            Dim lstRows As List(Of String) = Dashboard(NewKey(), strCase(0), "1000", "C1", "", "")
            Assert.Equal(strCase.Skip(1), lstRows.Where(Function(strRow) strRow.StartsWith("paymentcollection|") OrElse
                strRow.StartsWith("debtagingsummary|") OrElse strRow.StartsWith("salesinvoice|")))
        Next
    End Sub

    <Fact>
    Public Sub DashBoardOne_WithoutAccountAndWithGivenCriteria()
        Dim lstRows As List(Of String) = Dashboard(NewKey(), "SO", "", "", "itemid=1", "itemid>0")
        Assert.Contains("cashbank||0|0|0", lstRows)
        Assert.Contains("accountpayablesummary||0|0|0", lstRows)
        Assert.Contains("leavecalendar||1|0|0", lstRows)
        Assert.Contains("systemjournal||2|0|0", lstRows)
    End Sub

    <Fact>
    Public Sub CashBank_ListsTheMonthFromTheBalanceBroughtForward()
        Assert.Equal(New String() {
            "01/03/2025|BALANCE B/F|600|0|600", "05/03/2025|OR001|200|0|800", "10/03/2025|OR7|0|30|770", "20/03/2025|PV001|0|50|720"},
            CashBank(NewKey(), "C1"))
    End Sub

    <Fact>
    Public Sub CashBank_WithoutEarlierEntriesStartsFromZero()
        Assert.Equal(New String() {"01/02/2025|BALANCE B/F|0|0|0", "15/02/2025|JV001|500|0|500", "20/02/2025|OR6|100|0|600"},
            CashBank(NewKey(), "C1", strDateBegin:="02/01/2025"))
        Assert.Contains("cashbank||0|25|0", Dashboard(NewKey(), "SO", "1100", "C1", "", ""))
    End Sub

    <Fact>
    Public Sub CashBank_WithoutCommencementDateAnswersError()
        Assert.Equal(New String() {"error"}, CashBank(NewKey(), "C9"))
    End Sub

    <Fact>
    Public Sub RequestKey_WithoutEmpireIsRefused()
        Assert.Equal(New String() {"No Empire"}, Dashboard(RequestKey("ABCDEFGHIJEMPIRX"), "SO", "", "", "", ""))
    End Sub

    <Fact>
    Public Sub RequestKey_ThatCannotBeReadIsRefused()
        Assert.Equal(New String() {"Encryption error : 000000000"}, CashBank("000000000", "C1"))
    End Sub

    <Fact>
    Public Sub RequestKey_UsedTwiceIsRefused()
        Dim strKey As String = NewKey()
        CashBank(strKey, "C1")
        Assert.Equal(New String() {"Request number exist"}, Dashboard(strKey, "SO", "", "", "", ""))
    End Sub

    <Fact>
    Public Sub UnknownDatabase_AnswersConnectionError()
        Dim swWatch As Stopwatch = Stopwatch.StartNew()
        Assert.Equal(New String() {"Connection error : SQLEXPRESS/nosuchdb"}, CashBank(NewKey(), "C1", "nosuchdb"))
        Assert.True(swWatch.Elapsed.TotalSeconds < 30)
    End Sub

End Class
