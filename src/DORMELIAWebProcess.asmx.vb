Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO

''' <summary>
''' Serves two web methods, dashBoardOne and CashBank. Each validates a request key and then reads
''' either dashboard tiles or a one-month account statement from a SQL Server database named by the
''' caller; the private sub* helpers run the individual queries for them.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://localhost/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class DORMELIAWebProcess
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' This is the connection for the whole instance. Each dashboard helper closes it and replaces
    ''' it with a fresh connection to the same server, instance and database, so after any helper
    ''' call it no longer refers to the connection the web method opened.
    ''' </summary>
    Dim cnConnection1 As SqlConnection
    ''' <summary>
    ''' Reused by the register checks in both web methods; subTableInfo declares its own local of
    ''' the same name.
    ''' </summary>
    Dim cmSqlCommand As SqlCommand
    Dim cmSqlDataAdapter As SqlDataAdapter
    ''' <summary>
    ''' These are scratch objects reused by every method. Each query overwrites dsDataset and
    ''' dtDatatable, so a value read from them must be used before the next query runs. After the
    ''' error table is built, drDatarow keeps pointing at that table's row for the rest of the web
    ''' method.
    ''' </summary>
    Dim dsDataset As DataSet
    Dim dtDatatable As DataTable
    Dim drDatarow As DataRow

    ''' <summary>
    ''' This is a field, not a local. dashBoardOne, CashBank, subCashBankDashBoard and
    ''' subLeaveCalendar all use it as a loop counter, so a helper that loops on it must not be
    ''' called from inside another loop on it.
    ''' </summary>
    Dim intIndex As Integer

    ''' <summary>
    ''' Builds the dashboard for one user as a table of tiles: inbox and outbox task counts per
    ''' document type, unread messages, cash/bank balance, leave today, journal entries, and
    ''' count-and-amount pairs for payables, collections, debt aging, tenancy and sales invoices.
    ''' Validation failures return a one-row errortable instead.
    ''' </summary>
    <WebMethod()> _
    Public Function dashBoardOne(ByVal strServer As String, _
                                 ByVal strDatabase As String, _
                                 ByVal strRequestKey As String, _
                                 ByVal strAcctnoCB As String, _
                                 ByVal strCompcodeCBAP As String, _
                                 ByVal strCriteriaLC As String, _
                                 ByVal strFilterSetSJ As String, _
                                 ByVal strLoginUserCode As String, _
                                 ByVal strproductseries As String, _
                                 ByVal strdeptcode As String, _
                                 ByVal strcompcode As String, _
                                 ByVal strFiltersetPC As String, _
                                 ByVal strFiltersetTS As String, _
                                 ByVal strFiltersetSI As String) As DataTable

        ' Forces a full garbage collection and waits for pending finalizers at the start of every
        ' call.
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Dim strServerName As String = ""
        Dim strPath As String
        Dim apprequestregister As String

        ' The machine name comes from the ServerName column of the first row of an XML file. The
        ' second path is tried only when the first file is missing.
        strPath = "C:\Web Server\pm\AldeRix.xml"

        If File.Exists(strPath) = False Then
            strPath = "C:\Web Server\dormelia\AldeRix.xml"
        End If

        If File.Exists(strPath) = True Then
            Dim stfsStream As New FileStream(strPath, FileMode.Open, FileAccess.Read)
            Dim stfsStreamReader As New StreamReader(stfsStream)
            dsDataset = New DataSet()
            dsDataset.ReadXml(stfsStreamReader)
            stfsStream.Close()

            ' An existing file whose first table has no rows throws here, outside any Try.
            drDatarow = dsDataset.Tables(0).Rows(0)
            strServerName = Trim(drDatarow.Item("ServerName"))
        End If

        ' With no file or a blank ServerName the local machine is used. The strServer argument is
        ' always appended after a backslash as the instance name.
        If strServerName = "" Then
            strServerName = "(local)"
        End If

        ' This is the error reply: a one-column table named errortable whose single row carries
        ' the message. Every failed check below returns it instead of the dashboard, so callers
        ' tell the two apart by table name or column.
        dtDatatable = New DataTable
        dtDatatable.TableName = "errortable"

        dtDatatable.Columns.Add(New DataColumn("errormessage", GetType(String)))
        drDatarow = dtDatatable.NewRow()

        ' Uses Windows integrated security with a 300-second connect timeout; the data source is
        ' the server name, a backslash, then strServer.
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)

        Try
            cnConnection1.Open()
        Catch ex As Exception
            ' The message names the instance and database passed in, not the machine name read
            ' from the file.
            drDatarow.Item("errormessage") = "Connection error : " & strServer & "/" & strDatabase
            dtDatatable.Rows.Add(drDatarow)
            Return dtDatatable
        End Try

        Try
            ' Any exception while decoding ends here with an encryption error. A key that decodes
            ' to an empty string does not throw, and instead fails the next check.
            strRequestKey = CStr(subDecrypt(strRequestKey))
        Catch ex As Exception
            drDatarow.Item("errormessage") = "Encryption error : " & strRequestKey
            dtDatatable.Rows.Add(drDatarow)
            Return dtDatatable
        End Try

        ' The decoded key must be a 10-character register number followed by EMPIRE. Mid from
        ' position 11 takes the whole rest of the string, so "1234567890EMPIRE" passes. A key
        ' shorter than 11 characters, or with anything after EMPIRE, fails.
        If Mid(strRequestKey, 11) <> "EMPIRE" Then
            drDatarow.Item("errormessage") = "No Empire"
            dtDatatable.Rows.Add(drDatarow)
            Return dtDatatable
        End If

        ' The first ten characters become the register number, e.g. "1234567890" from the key
        ' above.
        apprequestregister = Left(strRequestKey, 10)

        ' A register number already in apprequestregister is refused, so each number works for
        ' only one request while its entry is kept.
        cmSqlCommand = New SqlCommand("SELECT COUNT(*) FROM apprequestregister WHERE registerno=@registerno", cnConnection1)
        cmSqlCommand.Parameters.AddWithValue("@registerno", apprequestregister)

        ' ExecuteScalar returns an Object, compared late-bound with 0.
        If cmSqlCommand.ExecuteScalar > 0 Then
            drDatarow.Item("errormessage") = "Request number exist"
            dtDatatable.Rows.Add(drDatarow)
            Return dtDatatable
        End If

        ' Purges entries older than one day, since GETDATE()-1 subtracts one day. A register
        ' number can therefore be used again once a later request has purged its entry.
        cmSqlCommand = New SqlCommand("DELETE FROM apprequestregister WHERE dateregister < GETDATE()-1", cnConnection1)
        cmSqlCommand.ExecuteNonQuery()

        ' This positional INSERT relies on apprequestregister having three columns in the order
        ' number, registration time, flag. The number is recorded before any dashboard query runs,
        ' so a later failure still uses it up.
        cmSqlCommand = New SqlCommand("INSERT INTO apprequestregister VALUES (@registerno, GETDATE(), 0)", cnConnection1)
        cmSqlCommand.Parameters.AddWithValue("@registerno", apprequestregister)

        cmSqlCommand.ExecuteNonQuery()

        Dim strAmount As String = ""
        Dim strItemCount As String = ""
        Dim strResult As String = ""
        Dim strDoc As String = ""
        ' Holds the taskdoc of the last group written. It starts as a single quote so that the
        ' first inbox row differs from it and is handled by the second block below.
        Dim strTransit As String = "'"
        Dim intTaskCount As Integer = 0
        Dim intUnnoticedCount As Integer = 0
        Dim intNoticedCount As Integer = 0
        Dim intLoop3 As Integer = 0
        Dim intUnnoticed As Integer = 0

        Dim dtInbox, dtOutbox, dtDashboard As DataTable
        Dim strParts As String()

        ' The reply has one row per tile. name identifies the tile and inoutbox holds the taskdoc
        ' for inbox/outbox rows. itemcount is text, and amount and other are Decimal; other is
        ' non-zero only for inbox unnoticed counts. The string values passed for amount and other
        ' are converted to Decimal when rows are added.
        dtDashboard = New DataTable

        dtDashboard.TableName = "Table"

        dtDashboard.Columns.Add(New DataColumn("name", GetType(String)))
        dtDashboard.Columns.Add(New DataColumn("inoutbox", GetType(String)))
        dtDashboard.Columns.Add(New DataColumn("itemcount", GetType(String)))
        dtDashboard.Columns.Add(New DataColumn("amount", GetType(Decimal)))
        dtDashboard.Columns.Add(New DataColumn("other", GetType(Decimal)))

        ' Returns one row per open task assigned to the user, with its document type and the
        ' number of notice records the user has for it.
        dtInbox = subInbox(strServerName, strServer, strDatabase, strLoginUserCode)

        ' A dashboard row is written whenever a row's taskdoc differs from the last one written.
        ' The inner loop then counts every row in the table with that taskdoc, so counts are
        ' per-document totals and rows of one taskdoc are expected to arrive together. Example:
        ' rows A/0, A/2, B/0 give ("inbox","A","2","0","1") and ("inbox","B","1","0","1").
        For intIndex = 0 To dtInbox.Rows.Count - 1
            ' In the inbox loop this block runs only when strTransit has become empty, that is
            ' after a group whose taskdoc is empty has been written. Its body is the same as the
            ' block below.
            If strTransit = "" Then
                intTaskCount = 0
                intNoticedCount = 0
                For intLoop3 = 0 To dtInbox.Rows.Count - 1
                    If Convert.ToString(dtInbox.Rows(intLoop3).Item("taskdoc")) <> Convert.ToString(dtInbox.Rows(intIndex).Item("taskdoc")) Then Continue For
                    strDoc = Convert.ToString(dtInbox.Rows(intLoop3).Item("taskdoc"))
                    intTaskCount += 1
                    ' A task counts as noticed when the user has at least one notice record for
                    ' it. The remaining tasks of that taskdoc are unnoticed and go into the other
                    ' column.
                    If Convert.ToInt32(dtInbox.Rows(intLoop3).Item("tasknotice")) > 0 Then
                        intNoticedCount += 1
                    End If
                Next

                ' Unnoticed is tasks minus noticed for this taskdoc; the If below keeps the
                ' reported value at zero or above.
                intUnnoticed = intTaskCount - intNoticedCount

                If intUnnoticed > 0 Then
                    intUnnoticedCount = intUnnoticed
                Else
                    intUnnoticedCount = 0
                End If

                ' Values are positional: name, inoutbox, itemcount, amount, other.
                dtDashboard.Rows.Add("inbox", strDoc, Convert.ToString(intTaskCount), "0", Convert.ToString(intUnnoticedCount))

                strTransit = Convert.ToString(dtInbox.Rows(intIndex).Item("taskdoc"))
            End If

            If strTransit <> Convert.ToString(dtInbox.Rows(intIndex).Item("taskdoc")) Then

                intTaskCount = 0
                intNoticedCount = 0
                For intLoop3 = 0 To dtInbox.Rows.Count - 1
                    If Convert.ToString(dtInbox.Rows(intLoop3).Item("taskdoc")) <> Convert.ToString(dtInbox.Rows(intIndex).Item("taskdoc")) Then Continue For
                    strDoc = Convert.ToString(dtInbox.Rows(intLoop3).Item("taskdoc"))
                    intTaskCount += 1
                    If Convert.ToInt32(dtInbox.Rows(intLoop3).Item("tasknotice")) > 0 Then
                        intNoticedCount += 1
                    End If
                Next

                intUnnoticed = intTaskCount - intNoticedCount

                If intUnnoticed > 0 Then
                    intUnnoticedCount = intUnnoticed
                Else
                    intUnnoticedCount = 0
                End If

                dtDashboard.Rows.Add("inbox", strDoc, Convert.ToString(intTaskCount), "0", Convert.ToString(intUnnoticedCount))

                strTransit = Convert.ToString(dtInbox.Rows(intIndex).Item("taskdoc"))
            End If
        Next

        ' Reset to empty so the first outbox row takes the first block. Its taskdoc then equals
        ' strTransit, so the second block is skipped for that same row.
        strTransit = ""

        ' Returns one row per open task the user created. Outbox tiles carry only a count per
        ' taskdoc, with amount and other fixed at 0.
        dtOutbox = subOutBox(strServerName, strServer, strDatabase, strLoginUserCode)

        For intIndex = 0 To dtOutbox.Rows.Count - 1
            If strTransit = "" Then
                intTaskCount = 0
                For intLoop3 = 0 To dtOutbox.Rows.Count - 1
                    If Convert.ToString(dtOutbox.Rows(intLoop3).Item("taskdoc")) <> Convert.ToString(dtOutbox.Rows(intIndex).Item("taskdoc")) Then Continue For
                    strDoc = Convert.ToString(dtOutbox.Rows(intLoop3).Item("taskdoc"))
                    intTaskCount += 1
                Next

                ' Outbox rows have no notice tracking, so the other column is always 0.
                dtDashboard.Rows.Add("outbox", strDoc, Convert.ToString(intTaskCount), "0", "0")

                strTransit = Convert.ToString(dtOutbox.Rows(intIndex).Item("taskdoc"))
            End If

            If strTransit <> Convert.ToString(dtOutbox.Rows(intIndex).Item("taskdoc")) Then

                intTaskCount = 0
                For intLoop3 = 0 To dtOutbox.Rows.Count - 1
                    If Convert.ToString(dtOutbox.Rows(intLoop3).Item("taskdoc")) <> Convert.ToString(dtOutbox.Rows(intIndex).Item("taskdoc")) Then Continue For
                    strDoc = Convert.ToString(dtOutbox.Rows(intLoop3).Item("taskdoc"))
                    intTaskCount += 1
                Next

                dtDashboard.Rows.Add("outbox", strDoc, Convert.ToString(intTaskCount), "0", "0")

                strTransit = Convert.ToString(dtOutbox.Rows(intIndex).Item("taskdoc"))
            End If
        Next

        ' The message tile's itemcount is the number of the user's tasks that have unread
        ' messages.
        dtDashboard.Rows.Add("message", "", subMessage(strServerName, strServer, strDatabase, strLoginUserCode), "0", "0")

        ' The cash/bank balance needs both an account number and a company code. If either is
        ' empty, a zero row is written without querying.
        If strAcctnoCB = "" Or strCompcodeCBAP = "" Then
            dtDashboard.Rows.Add("cashbank", "", "0", "0", "0")
        Else
            strAmount = subCashBankDashBoard(strServerName, strServer, strDatabase, strAcctnoCB, strCompcodeCBAP)
            dtDashboard.Rows.Add("cashbank", "", "0", strAmount, "0")
        End If

        ' Empty criteria becomes 1=1, which counts leave across all employees. The criteria text
        ' is put into the SQL unchanged, so it must be a valid boolean expression on the employee
        ' table.
        If strCriteriaLC = "" Then
            strCriteriaLC = "1=1"
            strItemCount = subLeaveCalendar(strServerName, strServer, strDatabase, strCriteriaLC)
            dtDashboard.Rows.Add("leavecalendar", "", strItemCount, "0", "0")
        Else
            strItemCount = subLeaveCalendar(strServerName, strServer, strDatabase, strCriteriaLC)
            dtDashboard.Rows.Add("leavecalendar", "", strItemCount, "0", "0")
        End If

        ' The default filter counts today's requestjournal entries by matching the year, month and
        ' day of register against GETDATE(). Because the filter is appended after WHERE, it may
        ' end with its own ORDER BY, as this default does.
        If strFilterSetSJ = "" Then
            strFilterSetSJ = "DATEPART(yy,GETDATE())=DATEPART(yy,register) AND DATEPART(m,GETDATE())=DATEPART(m,register) AND DATEPART(d,GETDATE())=DATEPART(d,register) ORDER BY register"
            strItemCount = subSystemJournal(strServerName, strServer, strDatabase, strFilterSetSJ)
            dtDashboard.Rows.Add("systemjournal", "", strItemCount, "0", "0")
        Else
            strItemCount = subSystemJournal(strServerName, strServer, strDatabase, strFilterSetSJ)
            dtDashboard.Rows.Add("systemjournal", "", strItemCount, "0", "0")
        End If

        ' The payables summary requires a company code. The helpers from here on return
        ' "count^amount".
        If strCompcodeCBAP = "" Then
            dtDashboard.Rows.Add("accountpayablesummary", "", "0", "0", "0")
        Else
            strResult = subAccountPayableSummary(strServerName, strServer, strDatabase, strCompcodeCBAP)
            ' Splitting on ^ gives exactly two parts for every string these helpers return, e.g.
            ' "2^500" gives itemcount "2" and amount "500".
            strParts = strResult.Split("^")
            strItemCount = strParts(0)
            strAmount = strParts(1)
            dtDashboard.Rows.Add("accountpayablesummary", "", strItemCount, strAmount, "0")
        End If

        ' Payment collection, debt aging and sales invoices choose their table and key from
        ' strproductseries. For an unrecognised series the first two return "0^0".
        strResult = subPaymentCollection(strServerName, strServer, strDatabase, strproductseries, strdeptcode, strcompcode, strFiltersetPC)
        strParts = strResult.Split("^")
        strItemCount = strParts(0)
        strAmount = strParts(1)
        dtDashboard.Rows.Add("paymentcollection", "", strItemCount, strAmount, "0")

        strResult = subDebtAgingSummary(strServerName, strServer, strDatabase, strproductseries, strdeptcode, strcompcode)
        strParts = strResult.Split("^")
        strItemCount = strParts(0)
        strAmount = strParts(1)
        dtDashboard.Rows.Add("debtagingsummary", "", strItemCount, strAmount, "0")

        ' For tenancy status, itemcount is the number of attached agreements and amount their
        ' summed builtup value.
        strResult = subTenancyStatus(strServerName, strServer, strDatabase, strFiltersetTS, strdeptcode)
        strParts = strResult.Split("^")
        strItemCount = strParts(0)
        strAmount = strParts(1)
        dtDashboard.Rows.Add("tenancystatus", "", strItemCount, strAmount, "0")

        strResult = subSalesInvoice(strServerName, strServer, strDatabase, strproductseries, strdeptcode, strcompcode, strFiltersetSI)
        strParts = strResult.Split("^")
        strItemCount = strParts(0)
        strAmount = strParts(1)
        dtDashboard.Rows.Add("salesinvoice", "", strItemCount, strAmount, "0")

        Return dtDashboard

    End Function

    ''' <summary>
    ''' Reads the open tasks assigned to the user; the GROUP BY gives one row per taskdoc and taskid
    ''' pair.
    ''' </summary>
    Private Function subInbox(ByVal strServerName As String, _
                              ByVal strServer As String, _
                              ByVal strDatabase As String, _
                              ByVal strLoginUserCode As String) As DataTable

        ' Closes the current connection and opens a new one to the same server, instance and
        ' database. Every helper below starts this way, so none depends on the connection state
        ' left by the one before.
        cnConnection1.Close()
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)
        cnConnection1.Open()

        Dim strSqlCmd As String = ""

        ' The subquery counts this user's potasksnotice records for each task; dashBoardOne treats
        ' any count above zero as noticed.
        strSqlCmd = "SELECT taskdoc, (SELECT COUNT(*) FROM potasksnotice WHERE usercode=@usercode AND taskid=a.taskid) AS tasknotice FROM potasks AS a WHERE assignuser=@usercode AND taskclose=0 GROUP BY taskdoc, taskid"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        ' Nothing is replaced with an empty string, because a parameter added with a null value is
        ' not sent and the query would fail for lack of it.
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@usercode", If(strLoginUserCode, ""))

        dsDataset = New DataSet

        cmSqlDataAdapter.Fill(dsDataset)

        dtDatatable = dsDataset.Tables(0)

        Return dtDatatable

    End Function

    ''' <summary>
    ''' Works like subInbox, but selects tasks the user created (usercode) rather than tasks
    ''' assigned to the user, and returns only taskdoc.
    ''' </summary>
    Private Function subOutBox(ByVal strServerName As String, _
                               ByVal strServer As String, _
                               ByVal strDatabase As String, _
                               ByVal strLoginUserCode As String) As DataTable

        cnConnection1.Close()
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)
        cnConnection1.Open()

        Dim strSqlCmd As String = ""

        ' The GROUP BY on taskid keeps one row per task, so the per-taskdoc count in dashBoardOne
        ' is a task count.
        strSqlCmd = "SELECT taskdoc FROM potasks AS a WHERE usercode=@usercode AND taskclose=0 GROUP BY taskdoc, taskid"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@usercode", If(strLoginUserCode, ""))

        dsDataset = New DataSet

        cmSqlDataAdapter.Fill(dsDataset)

        dtDatatable = dsDataset.Tables(0)

        Return dtDatatable
    End Function

    ''' <summary>
    ''' Counts distinct tasks, created by or assigned to the user, that have at least one non-empty
    ''' message with no messageread record for this user.
    ''' </summary>
    Private Function subMessage(ByVal strServerName As String, _
                                ByVal strServer As String, _
                                ByVal strDatabase As String, _
                                 ByVal strLoginUserCode As String) As String

        cnConnection1.Close()
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)
        cnConnection1.Open()

        Dim strSqlCmd As String = ""

        ' message>'' excludes both empty and NULL messages, since a comparison with NULL is never
        ' true.
        strSqlCmd = "SELECT DISTINCT a.taskid FROM messagelog AS a, potasks AS b WHERE a.taskid=b.taskid AND (b.usercode=@usercode" & _
                    " OR b.assignuser=@usercode" & _
                    ") AND message>'' AND (SELECT COUNT(*) FROM messageread WHERE messageid=a.itemid AND usercode=@usercode" & _
                    ")=0"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@usercode", If(strLoginUserCode, ""))

        dsDataset = New DataSet

        cmSqlDataAdapter.Fill(dsDataset)

        dtDatatable = dsDataset.Tables(0)

        ' Only the number of rows is used, returned as text.
        Return Convert.ToString(dtDatatable.Rows.Count)

    End Function

    ''' <summary>
    ''' Computes today's balance of one account for one company. It takes the general-ledger total
    ''' up to today, then adds unposted entries in each active module's transaction table since the
    ''' company's GL commencement date when their glcode debits the account, and subtracts them when
    ''' it credits it. It returns "0" when a lookup comes back empty. Example: a GL total of 1000
    ''' with one module holding 200 of such debits and 50 of credits gives "1150".
    ''' </summary>
    Private Function subCashBankDashBoard(ByVal strServerName As String, _
                                          ByVal strServer As String, _
                                          ByVal strDatabase As String, _
                                          ByVal strAcctno As String, _
                                          ByVal strCompcode As String) As String
        cnConnection1.Close()
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)
        cnConnection1.Open()

        Dim dblAmount As Double
        Dim strSqlCmd, strDateTime, strCommenceDate, strAppTable, strApp As String
        Dim dtTables, dtApps As DataTable
        Dim intTable As Integer
        Dim strDate As String

        strSqlCmd = ""

        ' Today's date as a month-first literal; SQL Server reads such literals under the
        ' session's date format.
        strDateTime = Date.Now.ToString("MM/dd/yyyy")

        dblAmount = 0

        'CHECK TABLE EXIST
        strSqlCmd = "SELECT table_name FROM INFORMATION_SCHEMA.TABLES"
        ' Lists every table in the database. The list is used below to skip modules that have no
        ' <app>trnxmain table.
        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)

        ' An empty table list or module list returns "0" before the GL total is read.
        If dsDataset.Tables(0).Rows.Count = 0 Then
            Return "0"
        End If

        dtTables = dsDataset.Tables(0)
        'END OF CHECK TABLE EXIST

        strSqlCmd = "SELECT * FROM sysmenu WHERE active=1"
        ' Reads the active modules. Each row's app value names a module whose transactions live in
        ' <app>trnxmain.
        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)

        If dsDataset.Tables(0).Rows.Count = 0 Then
            Return "0"
        End If

        dtApps = dsDataset.Tables(0)

        ' The date is spliced in as a literal, while account and company are passed as parameters.
        strSqlCmd = "SELECT SUM(amount) AS amount FROM gltrnxmain WHERE acctno=@acctno AND compcode=@compcode AND dateacct<='" & strDateTime & "'"
        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@acctno", strAcctno)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@compcode", strCompcode)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)

        ' A SUM without GROUP BY returns one row even when nothing matches, with NULL in amount;
        ' the IsDBNull check below maps that to 0.
        If dsDataset.Tables(0).Rows.Count = 0 Then
            Return "0"
        End If

        dtDatatable = dsDataset.Tables(0)

        If IsDBNull(dtDatatable.Rows(0).Item("amount")) = True Then
            dblAmount = 0
        Else
            dblAmount = Convert.ToDouble(dtDatatable.Rows(0).Item("amount"))
        End If

        ' Reads the commencement date from accompcode.glcommence for this company, embedding the
        ' company code with its quotes doubled. An empty result ends the method with "0"; that
        ' covers no row, NULL, or a query error swallowed inside subTableInfo.
        strCommenceDate = subTableInfo("accompcode", "compcode=N'" & Replace(strCompcode, "'", "''") & "'", "glcommence", cnConnection1)

        If strCommenceDate = "" Then
            Return "0"
        End If

        strApp = ""
        strAppTable = ""
        intTable = 0

        ' The commencement date is parsed to DateTime and rendered month-first, to match the other
        ' date literals.
        strDate = (Convert.ToDateTime(strCommenceDate)).ToString("MM/dd/yyyy")

        ' For each active module, the inner loop looks for a table named exactly <app>trnxmain,
        ' using the trimmed, lower-cased app value. The two sums run only when that table is
        ' found.
        For intIndex = 0 To dtApps.Rows.Count - 1
            strApp = Trim(Convert.ToString(dtApps.Rows(intIndex).Item("app"))).ToLower()
            strAppTable = strApp & "trnxmain"

            For intTable = 0 To dtTables.Rows.Count - 1
                If Trim(Convert.ToString(dtTables.Rows(intTable).Item("table_name"))) = strAppTable Then

                    ' Selects entries whose glcode, department and company match a glcode row that
                    ' debits this account, and that are not voided, not posted (datepost IS NULL),
                    ' and dated from commencement through today.
                    strSqlCmd = "SELECT SUM(amount) AS amount FROM " & strAppTable & " AS a, glcode AS b WHERE b.debitacctno>'' AND b.debitacctno=@acctno" & _
                    " AND a.glcode=b.glcode AND a.deptcode=b.deptcode AND b.app='" & _
                    strApp & "' AND a.datevoid IS NULL AND a.compcode=@compcode" & _
                    " AND b.compcode=@compcode" & _
                    " AND dateacct<='" & _
                    strDateTime & "' AND datepost IS NULL AND dateacct>='" & strDate & "'"
                    cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
                    cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@acctno", strAcctno)
                    cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@compcode", strCompcode)
                    dsDataset = New DataSet
                    cmSqlDataAdapter.Fill(dsDataset)
                    dtDatatable = dsDataset.Tables(0)

                    If dtDatatable.Rows.Count = 0 Then
                        Return "0"
                    End If

                    If IsDBNull(dtDatatable.Rows(0).Item("amount")) = False Then
                        dblAmount += Convert.ToDouble(dtDatatable.Rows(0).Item("amount"))
                    End If

                    ' Applies the same filter on the credit side, and these amounts are
                    ' subtracted. An entry whose glcode both debits and credits the account is
                    ' therefore added and then cancelled out.
                    strSqlCmd = "SELECT SUM(amount) AS amount FROM " & strAppTable & " AS a, glcode AS b WHERE b.creditacctno>'' AND b.creditacctno=@acctno" & _
                    " AND a.glcode=b.glcode AND a.deptcode=b.deptcode AND b.app='" & _
                    strApp & "' AND a.datevoid IS NULL AND a.compcode=@compcode" & _
                    " AND b.compcode=@compcode" & _
                    " AND dateacct<='" & _
                    strDateTime & "' AND datepost IS NULL AND dateacct>='" & strDate & "'"
                    cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
                    cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@acctno", strAcctno)
                    cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@compcode", strCompcode)
                    dsDataset = New DataSet
                    cmSqlDataAdapter.Fill(dsDataset)
                    dtDatatable = dsDataset.Tables(0)

                    If dtDatatable.Rows.Count = 0 Then
                        Return "0"
                    End If

                    If IsDBNull(dtDatatable.Rows(0).Item("amount")) = False Then
                        dblAmount -= Convert.ToDouble(dtDatatable.Rows(0).Item("amount"))
                    End If
                End If
            Next
        Next

        ' The balance is returned as text; dashBoardOne places it into the Decimal amount column.
        Return Convert.ToString(dblAmount)

    End Function

    ''' <summary>
    ''' Counts leave transactions covering today for employees who match the caller's criteria and
    ''' are employed today. It runs two queries: first the employee itemids, then the non-void leave
    ''' rows whose staffid is in that list.
    ''' </summary>
    Private Function subLeaveCalendar(ByVal strServerName As String, _
                                      ByVal strServer As String, _
                                      ByVal strDatabase As String, _
                                      ByVal strCriteriaLC As String) As String

        Dim strDateFrom, strDateEnd, strEmployee As String
        Dim strSqlCmd As String

        cnConnection1.Close()
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)
        cnConnection1.Open()

        ' strDateFrom is today and strDateEnd is tomorrow, both as month-first literals.
        strDateFrom = DateAndTime.Now.ToString("MM/dd/yyyy")
        strDateEnd = DateAndTime.Now.AddDays(1).ToString("MM/dd/yyyy")
        strSqlCmd = ""
        strEmployee = ""

        ' Employed today means hired before tomorrow, and either not terminated or terminated
        ' today or later.
        strSqlCmd = "SELECT * FROM employee WHERE " & strCriteriaLC & " AND dateemploy<'" & strDateEnd & _
                    "' AND (dateterminate IS NULL OR dateterminate>='" & strDateFrom & "')"
        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        ' Builds a comma list of itemids. With ids 5 and 7 it becomes "5,7,", and the next line
        ' drops the trailing comma to give "5,7".
        For intIndex = 0 To dtDatatable.Rows.Count - 1
            strEmployee += Trim(Convert.ToString(dtDatatable.Rows(intIndex).Item("itemid"))) & ","
        Next

        If strEmployee.Length > 0 Then strEmployee = strEmployee.Trim.Substring(0, strEmployee.Length - 1)

        ' When no employee matches, "0" is returned before an empty IN () list could be built.
        If strEmployee = "" Then Return "0"

        ' The four OR branches test today's date against datebegin and dateend: leave starting
        ' today, ending today, spanning today, or lying wholly within today. Together they select
        ' leave that overlaps today. The LEFT JOIN keeps every leave row whether or not a matching
        ' leave type is found.
        strSqlCmd = "SELECT a.itemid FROM hrlmleavetrnx AS a LEFT JOIN hrlmeventleave AS b ON b.leavetype=a.leavetype AND b.compcode=a.compcode WHERE staffid IN (" & strEmployee & _
                    ") AND (datebegin>='" & strDateFrom & "' AND datebegin<='" & strDateFrom & _
                    "' OR dateend>='" & strDateFrom & "' AND dateend<='" & strDateFrom & _
                    "' OR datebegin<='" & strDateFrom & "' AND dateend>='" & strDateFrom & _
                    "' OR datebegin>='" & strDateFrom & "' AND dateend<='" & strDateFrom & _
                    "') AND datevoid IS NULL"
        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        Return Convert.ToString(dtDatatable.Rows.Count)
    End Function

    ''' <summary>
    ''' Counts requestjournal rows matching the caller's filter.
    ''' </summary>
    Private Function subSystemJournal(ByVal strServerName As String, _
                                      ByVal strServer As String, _
                                      ByVal strDatabase As String, _
                                      ByVal strFilterSetSJ As String) As String

        Dim strSqlCmd As String

        cnConnection1.Close()
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)
        cnConnection1.Open()

        strSqlCmd = ""

        ' The filter is appended after WHERE unchanged, so an empty filter would leave a bare
        ' WHERE; dashBoardOne substitutes its default before calling.
        strSqlCmd = "SELECT itemid FROM requestjournal WHERE " & strFilterSetSJ
        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)

        dtDatatable = dsDataset.Tables(0)

        Return Convert.ToString(dtDatatable.Rows.Count)

    End Function

    ''' <summary>
    ''' Returns "count^amount" for one company's open payables. The count is the number of distinct
    ''' accounts with credit entries (amount&lt;0) still carrying a balance on acctlink 4. The
    ''' amount is the sum of those entries' balances dated up to now. The count query has no date
    ''' condition, so a future-dated entry can raise the count but not the sum. Example: two
    ''' accounts with balances 300 and 200 give "2^500".
    ''' </summary>
    Private Function subAccountPayableSummary(ByVal strServerName As String, _
                                              ByVal strServer As String, _
                                              ByVal strDatabase As String, _
                                              ByVal strCompcodeAP As String) As String

        cnConnection1.Close()
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)
        cnConnection1.Open()

        Dim strItemCount, strAmount As String
        Dim strSqlCmd As String

        strItemCount = ""
        strAmount = ""
        strSqlCmd = ""

        ' The GROUP BY acctno makes the row count a count of accounts, not of entries.
        strSqlCmd = "SELECT acctno FROM gltrnxmain AS a WHERE amount<0 AND balance>0 AND compcode=@compcode" & _
                      " AND acctlink=4 GROUP BY acctno"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@compcode", strCompcodeAP)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)

        dtDatatable = dsDataset.Tables(0)
        strItemCount = Convert.ToString(dtDatatable.Rows.Count)

        ' Only this query limits dateacct to the current time.
        strSqlCmd = "SELECT SUM(balance) AS amount FROM gltrnxmain AS a WHERE amount<0 AND balance>0 AND dateacct<=GETDATE() AND compcode=@compcode" & _
                      " AND acctlink=4"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@compcode", strCompcodeAP)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)

        dtDatatable = dsDataset.Tables(0)

        ' A SUM over no rows gives NULL, which is reported as "0".
        If IsDBNull(dtDatatable.Rows(0).Item("amount")) = True Then
            strAmount = "0"
        Else
            strAmount = Convert.ToString(dtDatatable.Rows(0).Item("amount"))
        End If

        Return strItemCount & "^" & strAmount

    End Function

    ''' <summary>
    ''' Counts and sums receipts, identified by an OR prefix, for one product series. Both queries
    ''' share the same WHERE, so the count and the amount cover the same rows. Example: three
    ''' receipts of 100 give "3^300".
    ''' </summary>
    Private Function subPaymentCollection(ByVal strServerName As String, _
                                          ByVal strServer As String, _
                                          ByVal strDatabase As String, _
                                          ByVal strProductSeries As String, _
                                          ByVal strDeptCode As String, _
                                          ByVal strCompCode As String, _
                                          ByVal strFilterSet As String) As String
        Dim strSqlCmd, strAmount As String
        Dim strItemCount, strTable, strDept As String

        cnConnection1.Close()
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)
        cnConnection1.Open()

        strItemCount = ""
        strAmount = ""
        strSqlCmd = ""
        strTable = ""
        strDept = ""

        ' The series picks the table and the value bound to @dept. SO binds the company code
        ' against compcode in gltrnxmain; REDSA, REDPM and STK bind the department code against
        ' deptcode in their own tables. Any other series, including empty, returns "0^0" without a
        ' query.
        Select Case strProductSeries
            Case "SO"
                strTable = "gltrnxmain"
                strDept = strCompCode
            Case "REDSA"
                strTable = "redsatrnxmain"
                strDept = strDeptCode
            Case "REDPM"
                strTable = "redpmtrnxmain"
                strDept = strDeptCode
            Case "STK"
                strTable = "stktrnxmain"
                strDept = strDeptCode
            Case Else
                Return "0^0"
        End Select

        ' The filter text is appended after AND, so it must be a boolean SQL expression; empty
        ' becomes 1=1.
        If strFilterSet = "" Then
            strFilterSet = "1=1"
        End If

        ' SO matches receipts by docno prefix and positive amount; the other series match by
        ' glcode prefix and void=0.
        Select Case strProductSeries
            Case "SO"
                strSqlCmd = "SELECT itemid FROM " & strTable & " WHERE docno LIKE 'OR%' AND compcode=@dept" & _
                " AND amount>0 AND " & _
                strFilterSet
            Case Else
                strSqlCmd = "SELECT itemid FROM " & strTable & " WHERE glcode LIKE 'OR%' AND deptcode=@dept" & _
                " AND void=0 AND " & _
                strFilterSet
        End Select

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        ' The same parameter name is used whether it holds a company or a department code.
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@dept", If(strDept, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)
        ' The row count of the first query becomes the item count.
        strItemCount = Convert.ToString(dtDatatable.Rows.Count)

        Select Case strProductSeries
            Case "SO"
                strSqlCmd = "SELECT SUM(amount) AS amount FROM " & strTable & " WHERE docno LIKE 'OR%' AND compcode=@dept" & _
                " AND amount>0 AND " & _
                strFilterSet
            Case Else
                strSqlCmd = "SELECT SUM(amount) AS amount FROM " & strTable & " WHERE glcode LIKE 'OR%' AND deptcode=@dept" & _
                " AND void=0 AND " & _
                strFilterSet
        End Select

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@dept", If(strDept, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If IsDBNull(dtDatatable.Rows(0).Item("amount")) = True Then
            strAmount = "0"
        Else
            strAmount = Convert.ToString(dtDatatable.Rows(0).Item("amount"))
        End If

        Return strItemCount & "^" & strAmount

    End Function

    ''' <summary>
    ''' Returns "count^amount" of outstanding receivables. The count is the number of distinct
    ''' debtors with a positive balance: accounts for SO, parties for the other series. The amount
    ''' is their summed balance dated up to now. An unknown series returns "0^0".
    ''' </summary>
    Private Function subDebtAgingSummary(ByVal strServerName As String, _
                                         ByVal strServer As String, _
                                         ByVal strDatabase As String, _
                                         ByVal strProductSeries As String, _
                                         ByVal strDeptCode As String, _
                                         ByVal strCompCode As String) As String

        cnConnection1.Close()
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)
        cnConnection1.Open()

        Dim strAmount, strSqlCmd, strItemCount As String
        Dim strTable, strDept As String

        strItemCount = ""
        strAmount = ""
        strSqlCmd = ""
        strTable = ""
        strDept = ""

        Select Case strProductSeries
            Case "SO"
                strTable = "gltrnxmain"
                strDept = strCompCode
            Case "REDSA"
                strTable = "redsatrnxmain"
                strDept = strDeptCode
            Case "REDPM"
                strTable = "redpmtrnxmain"
                strDept = strDeptCode
            Case "STK"
                strTable = "stktrnxmain"
                strDept = strDeptCode
            Case Else
                Return "0^0"
        End Select

        ' SO uses gltrnxmain entries with positive amount on acctlink 3. STK has its own branch
        ' because its count query leaves out the datetrnx limit, which its sum and the REDSA/REDPM
        ' count both apply.
        Select Case strProductSeries
            Case "SO"
                strSqlCmd = "SELECT acctno FROM gltrnxmain AS a WHERE amount>0 AND balance>0 AND compcode=@dept" & _
              " AND acctlink=3 GROUP BY acctno"
            Case "STK"
                strSqlCmd = "SELECT partyid FROM stktrnxmain WHERE drcr=0 AND balance>0 AND void=0 AND deptcode=@dept" & _
              " GROUP BY partyid"
            Case Else
                ' REDSA and REDPM share this branch through the table name chosen above.
                strSqlCmd = "SELECT partyid FROM " & strTable & " WHERE drcr=0 AND balance>0 AND void=0 AND datetrnx<=GETDATE() AND deptcode=@dept" & _
             " GROUP BY partyid"
        End Select

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@dept", If(strDept, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)
        strItemCount = Convert.ToString(dtDatatable.Rows.Count)

        Select Case strProductSeries
            Case "SO"
                strSqlCmd = "SELECT SUM(balance) AS amount FROM gltrnxmain AS a WHERE amount>0 AND balance>0 AND dateacct<=GETDATE() AND compcode=@dept" & _
             " AND acctlink=3"
            Case "STK"
                strSqlCmd = "SELECT SUM(balance) AS amount FROM stktrnxmain WHERE drcr=0 AND balance>0 AND void=0 AND datetrnx<=GETDATE() AND deptcode=@dept"
            Case Else
                strSqlCmd = "SELECT SUM(balance) AS amount FROM " & strTable & " WHERE drcr=0 AND balance>0 AND void=0 AND datetrnx<=GETDATE() AND deptcode=@dept"
        End Select

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@dept", If(strDept, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If IsDBNull(dtDatatable.Rows(0).Item("amount")) = True Then
            strAmount = "0"
        Else
            strAmount = Convert.ToString(dtDatatable.Rows(0).Item("amount"))
        End If

        Return strItemCount & "^" & strAmount

    End Function

    ''' <summary>
    ''' Counts agreements with agrmparty 2 attached to lots and sums their builtup, for one
    ''' department code and the caller's filter.
    ''' </summary>
    Private Function subTenancyStatus(ByVal strServerName As String, _
                                      ByVal strServer As String, _
                                      ByVal strDatabase As String, _
                                      ByVal strFilterset As String, _
                                      ByVal strDeptCode As String) As String
        cnConnection1.Close()
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)
        cnConnection1.Open()

        Dim strAmount, strSqlCmd, strItemCount As String

        strItemCount = ""
        strAmount = ""
        strSqlCmd = ""

        If strFilterset = "" Then
            strFilterset = "1=1"
        End If

        ' The department code and filter sit in the LEFT JOIN's ON clause, not in a WHERE. Every
        ' redlotinfo row is therefore kept, and the conditions decide only which agreement rows
        ' attach. COUNT(b.lotno) and SUM(b.builtup) skip the NULLs of lots with nothing attached.
        ' The filter must be valid inside ON.
        strSqlCmd = "SELECT COUNT(b.lotno) AS lotcount FROM redlotinfo AS a LEFT JOIN redpmbillagrm AS b ON b.lotid=a.itemid AND b.agrmparty=2 AND a.deptcode=@deptcode AND " & _
          strFilterset

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@deptcode", If(strDeptCode, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        ' COUNT never returns NULL, so this branch matters only in the SUM check below, where the
        ' result is NULL when no agreement attaches.
        If IsDBNull(dtDatatable.Rows(0).Item("lotcount")) = True Then
            strItemCount = "0"
        Else
            strItemCount = Convert.ToString(dtDatatable.Rows(0).Item("lotcount"))
        End If

        strSqlCmd = "SELECT SUM(b.builtup) AS builtup FROM redlotinfo AS a LEFT JOIN redpmbillagrm AS b ON b.lotid=a.itemid AND b.agrmparty=2 AND a.deptcode=@deptcode AND " & _
          strFilterset

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@deptcode", If(strDeptCode, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If IsDBNull(dtDatatable.Rows(0).Item("builtup")) = True Then
            strAmount = "0"
        Else
            strAmount = Convert.ToString(dtDatatable.Rows(0).Item("builtup"))
        End If

        Return strItemCount & "^" & strAmount
    End Function

    ''' <summary>
    ''' Returns "count^amount" for sales invoices. The count is distinct document numbers (GROUP BY
    ''' docno) and the amount is the total over all matching lines, so a three-line invoice of 10
    ''' per line gives "1^30".
    ''' </summary>
    Private Function subSalesInvoice(ByVal strServerName As String, _
                                          ByVal strServer As String, _
                                          ByVal strDatabase As String, _
                                          ByVal strProductSeries As String, _
                                          ByVal strDeptCode As String, _
                                          ByVal strCompCode As String, _
                                          ByVal strFilterSet As String) As String
        Dim strSqlCmd, strAmount As String
        Dim strItemCount, strTable, strDept As String

        cnConnection1.Close()
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)
        cnConnection1.Open()

        strItemCount = ""
        strAmount = ""
        strSqlCmd = ""
        strTable = ""
        strDept = ""

        ' Unlike the collection and aging helpers, an unrecognised or empty series falls back to
        ' gltrnxmain with the company code instead of returning "0^0". STK binds the company code;
        ' REDPM and REDSA bind the department code.
        Select Case strProductSeries
            Case "STK"
                strTable = "stktrnxmain"
                strDept = strCompCode
            Case "REDPM"
                strTable = "redpmtrnxmain"
                strDept = strDeptCode
            Case "REDSA"
                strTable = "redsatrnxmain"
                strDept = strDeptCode
            Case Else
                strTable = "gltrnxmain"
                strDept = strCompCode
        End Select

        If strFilterSet = "" Then
            strFilterSet = "1=1"
        End If

        ' STK and REDPM match invoices by glcode prefix IV, and REDSA by prefix PB; all three
        ' exclude rows flagged void or gstvoid. The fallback matches AR documents with docno
        ' prefix IV and a positive amount.
        Select Case strProductSeries
            Case "STK"
                strSqlCmd = "SELECT docno FROM " & strTable & " WHERE glcode LIKE 'IV%' AND void=0 AND gstvoid=0 AND deptcode=@dept" & _
                " AND " & _
                strFilterSet & " GROUP BY docno"
            Case "REDPM"
                strSqlCmd = "SELECT docno FROM " & strTable & " WHERE glcode LIKE 'IV%' AND void=0 AND gstvoid=0 AND deptcode=@dept" & _
                " AND " & _
                strFilterSet & " GROUP BY docno"
            Case "REDSA"
                strSqlCmd = "SELECT docno FROM " & strTable & " WHERE glcode LIKE 'PB%' AND void=0 AND gstvoid=0 AND deptcode=@dept" & _
                " AND " & _
                strFilterSet & " GROUP BY docno"
            Case Else
                strSqlCmd = "SELECT docno FROM " & strTable & " WHERE docno LIKE 'IV%' AND source='AR' AND amount>0 AND compcode=@dept" & _
                " AND " & _
                strFilterSet & " GROUP BY docno"
        End Select

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@dept", If(strDept, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)
        ' Rows are grouped by docno, so this is a document count.
        strItemCount = Convert.ToString(dtDatatable.Rows.Count)

        Select Case strProductSeries
            Case "STK"
                strSqlCmd = "SELECT SUM(amount) AS amount FROM " & strTable & " WHERE glcode LIKE 'IV%' AND void=0 AND gstvoid=0 AND deptcode=@dept" & _
                " AND " & _
                strFilterSet
            Case "REDPM"
                strSqlCmd = "SELECT SUM(amount) AS amount FROM " & strTable & " WHERE glcode LIKE 'IV%' AND void=0 AND gstvoid=0 AND deptcode=@dept" & _
                " AND " & _
                strFilterSet
            Case "REDSA"
                strSqlCmd = "SELECT SUM(amount) AS amount FROM " & strTable & " WHERE glcode LIKE 'PB%' AND void=0 AND gstvoid=0 AND deptcode=@dept" & _
                " AND " & _
                strFilterSet
            Case Else
                strSqlCmd = "SELECT SUM(amount) AS amount FROM " & strTable & " WHERE docno LIKE 'IV%' AND source='AR' AND amount>0 AND compcode=@dept" & _
                " AND " & _
                strFilterSet
        End Select

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@dept", If(strDept, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        If IsDBNull(dtDatatable.Rows(0).Item("amount")) = True Then
            strAmount = "0"
        Else
            strAmount = Convert.ToString(dtDatatable.Rows(0).Item("amount"))
        End If

        Return strItemCount & "^" & strAmount

    End Function

    ''' <summary>
    ''' Returns a one-month statement for an account and company starting at strDateBegin, given as
    ''' MM/dd/yyyy. The first row is an opening BALANCE B/F, followed by every entry in the window
    ''' in date order with debit, credit and running balance. It uses the same server lookup,
    ''' connection, key check and register rules as dashBoardOne, and replies with the errortable on
    ''' failure.
    ''' </summary>
    <WebMethod()> _
    Public Function CashBank(ByVal strServer As String, _
                             ByVal strDatabase As String, _
                             ByVal strRequestKey As String, _
                             ByVal strAcctno As String, _
                             ByVal strCompcode As String, _
                             ByVal strDateBegin As String) As DataTable

        GC.Collect()
        GC.WaitForPendingFinalizers()

        Dim strServerName As String = ""
        Dim strPath As String
        Dim dtResult, dtApps, dtTables As DataTable
        Dim strSqlCmd, strSqlList, strCommenceDate, strDateEnd, strDate, strApp, strAppTable, strDateAcct As String
        Dim apprequestregister As String

        strPath = "C:\Web Server\pm\AldeRix.xml"

        If File.Exists(strPath) = False Then
            strPath = "C:\Web Server\dormelia\AldeRix.xml"
        End If

        If File.Exists(strPath) = True Then
            Dim stfsStream As New FileStream(strPath, FileMode.Open, FileAccess.Read)
            Dim stfsStreamReader As New StreamReader(stfsStream)
            dsDataset = New DataSet()
            dsDataset.ReadXml(stfsStreamReader)
            stfsStream.Close()

            drDatarow = dsDataset.Tables(0).Rows(0)
            strServerName = Trim(drDatarow.Item("ServerName"))
        End If

        If strServerName = "" Then
            strServerName = "(local)"
        End If

        dtDatatable = New DataTable
        dtDatatable.TableName = "errortable"

        dtDatatable.Columns.Add(New DataColumn("errormessage", GetType(String)))
        drDatarow = dtDatatable.NewRow()

        ' The connection is made the same way as in dashBoardOne and stays open for every query
        ' below, since this method calls no helper that replaces it.
        cnConnection1 = New SqlConnection((New SqlConnectionStringBuilder With {.DataSource = strServerName & "\" & strServer, .InitialCatalog = strDatabase, .IntegratedSecurity = True, .ConnectTimeout = 300}).ConnectionString)

        Try
            cnConnection1.Open()
        Catch ex As Exception
            drDatarow.Item("errormessage") = "Connection error : " & strServer & "/" & strDatabase
            dtDatatable.Rows.Add(drDatarow)
            Return dtDatatable
        End Try

        Try
            strRequestKey = CStr(subDecrypt(strRequestKey))
        Catch ex As Exception
            drDatarow.Item("errormessage") = "Encryption error : " & strRequestKey
            dtDatatable.Rows.Add(drDatarow)
            Return dtDatatable
        End Try

        ' The key rule matches dashBoardOne: ten register characters followed by EMPIRE.
        If Mid(strRequestKey, 11) <> "EMPIRE" Then
            drDatarow.Item("errormessage") = "No Empire"
            dtDatatable.Rows.Add(drDatarow)
            Return dtDatatable
        End If

        apprequestregister = Left(strRequestKey, 10)

        cmSqlCommand = New SqlCommand("SELECT COUNT(*) FROM apprequestregister WHERE registerno=@registerno", cnConnection1)
        cmSqlCommand.Parameters.AddWithValue("@registerno", apprequestregister)

        If cmSqlCommand.ExecuteScalar > 0 Then
            drDatarow.Item("errormessage") = "Request number exist"
            dtDatatable.Rows.Add(drDatarow)
            Return dtDatatable
        End If

        cmSqlCommand = New SqlCommand("DELETE FROM apprequestregister WHERE dateregister < GETDATE()-1", cnConnection1)
        cmSqlCommand.ExecuteNonQuery()

        cmSqlCommand = New SqlCommand("INSERT INTO apprequestregister VALUES (@registerno, GETDATE(), 0)", cnConnection1)
        cmSqlCommand.Parameters.AddWithValue("@registerno", apprequestregister)

        ' The register number is stored before the date is parsed, so a malformed strDateBegin
        ' still uses it up.
        cmSqlCommand.ExecuteNonQuery()

        strSqlCmd = ""
        strSqlList = ""

        ' ParseExact with the invariant culture accepts only the exact MM/dd/yyyy form and throws
        ' otherwise; this call is outside any Try.
        Dim DateBegin As DateTime = DateTime.ParseExact(strDateBegin, _
                                                  "MM/dd/yyyy", _
                                                  DateTimeFormatInfo.InvariantInfo)
        ' AddMonths keeps the day of the month where possible and otherwise clamps to the month's
        ' last day, so a begin on the 31st before a 30-day month ends on the 30th. The window
        ' includes both ends.
        Dim DateEnd As DateTime = DateBegin.AddMonths(1)

        strDateEnd = DateEnd.ToString("MM/dd/yyyy")

        Dim dblAmount As Double = 0
        Dim intTable As Integer

        'CHECK TABLE EXIST
        strSqlCmd = "SELECT table_name FROM INFORMATION_SCHEMA.TABLES"
        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)

        ' Unlike subCashBankDashBoard, an empty table list or module list produces an error reply
        ' here.
        If dsDataset.Tables(0).Rows.Count = 0 Then
            drDatarow.Item("errormessage") = "error"
            dtDatatable.Rows.Add(drDatarow)
            Return dtDatatable
        Else
            dtTables = dsDataset.Tables(0)
        End If

        strSqlCmd = "SELECT * FROM sysmenu WHERE active=1"
        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)

        If dsDataset.Tables(0).Rows.Count = 0 Then
            drDatarow.Item("errormessage") = "error"
            dtDatatable.Rows.Add(drDatarow)
            Return dtDatatable
        Else
            dtApps = dsDataset.Tables(0)
        End If

        ' The opening balance starts as the GL total strictly before the begin date, with the
        ' caller's date text used as the literal.
        strSqlCmd = "SELECT SUM(amount) AS amount FROM gltrnxmain WHERE acctno=@acctno AND compcode=@compcode AND dateacct<'" & strDateBegin & "'"

        cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@acctno", If(strAcctno, ""))
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@compcode", If(strCompcode, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)

        ' dtDatatable still holds the error table at this point, so this branch returns it. From
        ' the next line on, dtDatatable holds query results.
        If dsDataset.Tables(0).Rows.Count = 0 Then
            drDatarow.Item("errormessage") = "error"
            dtDatatable.Rows.Add(drDatarow)
            Return dtDatatable
        End If

        dtDatatable = dsDataset.Tables(0)

        If IsDBNull(dtDatatable.Rows(0).Item("amount")) = True Then
            dblAmount = 0
        Else
            dblAmount = Convert.ToDouble(dtDatatable.Rows(0).Item("amount"))
        End If

        strCommenceDate = subTableInfo("accompcode", "compcode=N'" & Replace(strCompcode, "'", "''") & "'", "glcommence", cnConnection1)

        ' The reply is built through drDatarow.Table because drDatarow still belongs to the error
        ' table, while dtDatatable now holds the GL query result.
        If strCommenceDate = "" Then
            drDatarow.Item("errormessage") = "error"
            drDatarow.Table.Rows.Add(drDatarow)
            Return drDatarow.Table
        End If

        strApp = ""
        strAppTable = ""
        intTable = 0

        ' The commencement date limits both the opening module sums and the listed module entries,
        ' so unposted module entries dated before it are ignored.
        strDate = (Convert.ToDateTime(strCommenceDate)).ToString("MM/dd/yyyy")

        ' This is the base of the statement query: GL rows in the window, tagged with drcr 2 so
        ' their signed amount is kept as it is. Each module adds a UNION ALL part below, and every
        ' part must list the same 14 columns in the same order.
        strSqlList = "SELECT source, datepost, dateacct, deptcode, docno, refno, manualno, partyname, itemdscp, amount, 2 AS drcr, 0.0 AS debitamount, 0.0 AS creditamount, 0.0 AS balancecd FROM gltrnxmain WHERE acctno=@acctno AND compcode=@compcode AND dateacct>='" & strDateBegin & "' AND dateacct<='" & strDateEnd & "'"

        For intIndex = 0 To dtApps.Rows.Count - 1
            strApp = Trim(Convert.ToString(dtApps.Rows(intIndex).Item("app"))).ToLower()
            strAppTable = strApp & "trnxmain"

            For intTable = 0 To dtTables.Rows.Count - 1
                If Trim(Convert.ToString(dtTables.Rows(intTable).Item("table_name"))) = strAppTable Then

                    ' Adds the modules' share of the opening balance: unposted entries from
                    ' commencement up to but not including the begin date. Entries voided only
                    ' after the begin date count as still live at that point.
                    strSqlCmd = "SELECT SUM(amount) AS amount FROM " & strAppTable & " AS a, glcode AS b WHERE b.debitacctno>'' AND b.debitacctno=@acctno" & _
                    " AND a.glcode=b.glcode AND a.deptcode=b.deptcode AND b.app='" & _
                    strApp & "' AND (a.datevoid IS NULL OR a.datevoid>'" & _
                    strDateBegin & "') AND a.compcode=@compcode" & _
                    " AND b.compcode=@compcode" & _
                    " AND dateacct<'" & _
                    strDateBegin & "' AND datepost IS NULL AND dateacct>='" & strDate & "'"
                    cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
                    cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@acctno", If(strAcctno, ""))
                    cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@compcode", If(strCompcode, ""))
                    dsDataset = New DataSet
                    cmSqlDataAdapter.Fill(dsDataset)
                    dtDatatable = dsDataset.Tables(0)

                    If IsDBNull(dtDatatable.Rows(0).Item("amount")) = False Then
                        dblAmount += Convert.ToDouble(dtDatatable.Rows(0).Item("amount"))
                    End If

                    ' This is the credit-side counterpart, subtracted from the opening balance.
                    strSqlCmd = "SELECT SUM(amount) AS amount FROM " & strAppTable & " AS a, glcode AS b WHERE b.creditacctno>'' AND b.creditacctno=@acctno" & _
                    " AND a.glcode=b.glcode AND a.deptcode=b.deptcode AND b.app='" & _
                    strApp & "' AND (a.datevoid IS NULL OR a.datevoid>'" & _
                    strDateBegin & "') AND a.compcode=@compcode" & _
                    " AND b.compcode=@compcode" & _
                    " AND dateacct<'" & _
                    strDateBegin & "' AND datepost IS NULL AND dateacct>='" & strDate & "'"
                    cmSqlDataAdapter = New SqlDataAdapter(strSqlCmd, cnConnection1)
                    cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@acctno", If(strAcctno, ""))
                    cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@compcode", If(strCompcode, ""))
                    dsDataset = New DataSet
                    cmSqlDataAdapter.Fill(dsDataset)
                    dtDatatable = dsDataset.Tables(0)

                    If IsDBNull(dtDatatable.Rows(0).Item("amount")) = False Then
                        dblAmount -= Convert.ToDouble(dtDatatable.Rows(0).Item("amount"))
                    End If

                    ' Adds the module rows for the window. source is the module name, docno is the
                    ' first two glcode characters followed by the numeric docno, and drcr comes
                    ' from the row. Debit and credit matches are joined with OR, so an entry
                    ' matching either side is listed once per matching glcode row.
                    strSqlList = strSqlList & " UNION ALL SELECT '" & strApp & "' AS source, datepost, dateacct, a.deptcode, LEFT(a.glcode,2)+LTRIM(STR(docno)) AS docno, refno, manualno, '' AS partyname, a.itemdscp, amount, a.drcr, 0.0 AS debitamount, 0.0 AS creditamount, 0.0 AS balancecd FROM " & strAppTable & " AS a, glcode AS b WHERE (b.debitacctno>'' AND b.debitacctno=@acctno" & _
                    " OR b.creditacctno>'' AND b.creditacctno=@acctno) AND a.glcode=b.glcode AND a.deptcode=b.deptcode AND b.app='" & strApp & _
                    "' AND a.compcode=@compcode" & _
                    " AND b.compcode=@compcode" & _
                    " AND dateacct>='" & strDateBegin & _
                    "' AND dateacct<='" & strDateEnd & _
                    "' AND datepost IS NULL AND dateacct>='" & strDate & "'"
                End If
            Next
        Next

        ' An ORDER BY after the last part sorts the whole union by date.
        strSqlList = strSqlList & " ORDER BY dateacct"

        ' The same two named parameters serve every part of the union.
        cmSqlDataAdapter = New SqlDataAdapter(strSqlList, cnConnection1)
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@acctno", If(strAcctno, ""))
        cmSqlDataAdapter.SelectCommand.Parameters.AddWithValue("@compcode", If(strCompcode, ""))
        dsDataset = New DataSet
        cmSqlDataAdapter.Fill(dsDataset)
        dtDatatable = dsDataset.Tables(0)

        ' The statement table is named Table, with date and document as text and three Decimal
        ' amount columns.
        dtResult = New DataTable
        dtResult.TableName = "Table"

        dtResult.Columns.Add(New DataColumn("dateacct", GetType(String)))
        dtResult.Columns.Add(New DataColumn("docno", GetType(String)))
        dtResult.Columns.Add(New DataColumn("debitamount", GetType(Decimal)))
        dtResult.Columns.Add(New DataColumn("creditamount", GetType(Decimal)))
        dtResult.Columns.Add(New DataColumn("balancecd", GetType(Decimal)))

        Dim decDebit, decCredit As Decimal
        Dim docno As String = ""

        ' The opening row is dated at the begin date and shown day-first, unlike the month-first
        ' query literals.
        strDateAcct = DateBegin.ToString("dd/MM/yyyy")

        ' A positive opening balance goes to debit; zero or negative goes to credit as its
        ' absolute value. The Decimal locals start at 0, so the other column stays 0. Example:
        ' -250 gives debit 0, credit 250 and balance -250.
        If dblAmount > 0 Then
            decDebit = CDec(dblAmount)
        Else
            decCredit = CDec(dblAmount * -1)
        End If

        dtResult.Rows.Add(strDateAcct, "BALANCE B/F", decDebit, decCredit, dblAmount)

        ' Holds one signed amount per result row. With no rows the upper bound is -1, which
        ' declares an empty array.
        Dim decAmount(dtDatatable.Rows.Count - 1) As Decimal

        For intIndex = 0 To dtDatatable.Rows.Count - 1
            ' drcr 0 flips the sign; drcr 1 and the GL rows' 2 keep it.
            If Convert.ToInt32(dtDatatable.Rows(intIndex).Item("drcr")) = 0 Then
                decAmount(intIndex) = Convert.ToDecimal(dtDatatable.Rows(intIndex).Item("amount")) * -1
            Else
                decAmount(intIndex) = Convert.ToDecimal(dtDatatable.Rows(intIndex).Item("amount"))
            End If
        Next

        ' For each row, a positive signed amount is a debit and a zero or negative one is a credit
        ' of its absolute value; the running balance adds the signed amount. Example: from an
        ' opening of 500, a GL amount of -100 gives credit 100 and balance 400. A module row of 50
        ' with drcr 0 then gives credit 50 and balance 350.
        For intIndex = 0 To dtDatatable.Rows.Count - 1
            strDateAcct = (Convert.ToDateTime(dtDatatable.Rows(intIndex).Item("dateacct"))).ToString("dd/MM/yyyy")
            docno = Convert.ToString(dtDatatable.Rows(intIndex).Item("docno"))

            If decAmount(intIndex) > 0 Then
                decCredit = 0
                decDebit = decAmount(intIndex)
            Else
                decCredit = decAmount(intIndex) * -1
                decDebit = 0
            End If

            ' The running balance is kept as Double and converted to Decimal when stored in
            ' balancecd.
            dblAmount += Convert.ToDouble(decAmount(intIndex))

            dtResult.Rows.Add(strDateAcct, docno, decDebit, decCredit, dblAmount)

        Next

        Return dtResult

    End Function

    ''' <summary>
    ''' Returns the first column of the first row of SELECT column FROM table, with an optional
    ''' WHERE, as a string; it returns "" when there is no row or on any error. Table, column and
    ''' criteria are joined straight into the SQL, so callers pass finished SQL text; the callers
    ''' here quote the company code and double its quotes.
    ''' </summary>
    Public Function subTableInfo(ByVal strTableName As String, ByVal strCriteria As String, ByVal strColumnName As String, ByVal cnConnection As SqlConnection) As String
        Dim cmSqlCommand As SqlCommand
        Dim cnConnectionState As ConnectionState
        Dim strSqlcmd As String

        ' Non-blank criteria get a WHERE prefix; blank criteria select from the whole table.
        If Trim(strCriteria) > "" Then strCriteria = " WHERE " & strCriteria

        ' A connection that was closed on entry is opened here and closed again in Finally; one
        ' that was already open is left open.
        cnConnectionState = cnConnection.State

        If cnConnectionState = ConnectionState.Closed Then
            cnConnection.Open()
        End If

        ' For example, the callers' arguments produce SELECT glcommence FROM accompcode WHERE
        ' compcode=N'...'.
        strSqlcmd = "SELECT " & strColumnName & " FROM " & strTableName & strCriteria

        cmSqlCommand = New SqlCommand(strSqlcmd, cnConnection)

        Try
            ' ExecuteScalar gives Nothing when there are no rows, and CStr turns that into "". A
            ' NULL value makes CStr throw; that exception, like any query error, is swallowed, and
            ' the method falls through to return "".
            Return CStr(cmSqlCommand.ExecuteScalar)
        Catch ex As Exception
        Finally
            If cnConnectionState = ConnectionState.Closed Then cnConnection.Close()
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Decodes a digit string in two stages. First, every full group of three digits is decremented
    ''' by one. Then the first six digits of the result act as a cycling key of skip counts, and
    ''' after each skip the next two digits give a character code. It returns "" for blank input,
    ''' non-digit input or a non-numeric pair, while conversion failures throw to the caller.
    ''' </summary>
    Public Function subDecrypt(ByVal cCrypstr)

        Dim strDecrypted As String
        Dim strtrimcode, strCrypstr As String
        Dim shtLoop As Short
        Dim chrTemp As String
        Dim chrTemp2 As String
        Dim strTempDecrypt As String

        ' The untyped parameter is trimmed first. Inner spaces pass the digit check below but can
        ' make the later Integer conversions throw.
        cCrypstr = Trim(cCrypstr)

        If Len(cCrypstr) = 0 Then
            Return ""
        End If

        If IsDBNull(cCrypstr) = True Then
            Return ""
        End If

        ' Anything other than digits and spaces returns "" without decoding.
        If Not System.Text.RegularExpressions.Regex.IsMatch(cCrypstr, "^[0-9 ]+$") Then
            Return ""
        End If

        ' Example: "124066" becomes "123065". A group of 000 becomes -001, since the result is
        ' formatted after subtracting.
        While Len(cCrypstr) > 2
            strtrimcode = Left(cCrypstr, 3)
            cCrypstr = Mid(cCrypstr, 4)
            strtrimcode = Format(CType(strtrimcode, Integer) - 1, "000")
            strTempDecrypt += strtrimcode
        End While

        ' A leftover of one or two digits is appended without being decremented. strTempDecrypt
        ' starts as Nothing, which concatenation treats as empty.
        strTempDecrypt += cCrypstr

        strCrypstr = strTempDecrypt

        ' The first six digits are the key. Each key digit, 0 to 9, is the number of digits to
        ' skip before reading the next character. Example: with key 100000 and remaining digits
        ' 965, one digit is skipped and 65 becomes the character with code 65.
        chrTemp = Left(strCrypstr, 6)
        shtLoop = 1
        strCrypstr = Mid(strCrypstr, 7)
        strDecrypted = ""

        While Len(strCrypstr) > 0
            'skips the number of chars given by the current digit of chrTemp
            strCrypstr = Mid(strCrypstr, CType(Mid(chrTemp, shtLoop, 1), Integer) + 1)

            'returns cryp_str starting first char (length 2)
            chrTemp2 = Left(strCrypstr, 2)

            ' Running out of digits after a skip leaves an empty pair, which is not numeric and
            ' ends decoding with "".
            If Not IsNumeric(chrTemp2) Then
                Return ""
            End If

            'return string of the char code given by the first 2 numeric chars
            strDecrypted += ChrW(CType(chrTemp2, Integer))

            'returns cryp_str from position 3 onward.
            strCrypstr = Mid(strCrypstr, 3)

            ' After the sixth key digit the key starts again at the first.
            If shtLoop = 6 Then
                shtLoop = 1
            Else
                shtLoop += 1
            End If
        End While

        Return strDecrypted

    End Function

    ''' <summary>
    ''' Closes the instance's current connection when the service is disposed. Connections that the
    ''' helpers replaced earlier are not reachable from here.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso cnConnection1 IsNot Nothing Then cnConnection1.Close()
        MyBase.Dispose(disposing)
    End Sub

End Class
