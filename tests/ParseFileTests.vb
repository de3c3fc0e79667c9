Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports MT940Parser
Imports Xunit

Public Class ParseFileTests

    ''' <summary>
    ''' Collects reports at once, unlike Progress(Of T), which posts them later.
    ''' </summary>
    Private Class Collector
        Implements IProgress(Of Dictionary(Of String, Object))
        ''' <summary>
        ''' Every report, in arrival order; each Run expects exactly one.
        ''' </summary>
        Public ReadOnly Reports As New List(Of Dictionary(Of String, Object))
        Public Sub Report(value As Dictionary(Of String, Object)) Implements IProgress(Of Dictionary(Of String, Object)).Report
            Reports.Add(value)
        End Sub
    End Class

    ' Columns as Form1_Load defines FXTable.
    Private Shared Function NewTable() As DataTable
        Dim t As New DataTable()
        ' FITID is unique, so adding a second row with the same FITID throws ConstraintException;
        ' CV has no DataType and so holds strings.
        t.Columns.AddRange({New DataColumn() With {.ColumnName = "cb", .AllowDBNull = False, .DefaultValue = False, .DataType = GetType(Boolean)},
                        New DataColumn() With {.ColumnName = "Date", .AllowDBNull = False, .DefaultValue = Date.Today, .DataType = GetType(Date)},
                        New DataColumn() With {.ColumnName = "FITID", .AllowDBNull = False, .DataType = GetType(String), .Unique = True},
                        New DataColumn() With {.ColumnName = "Memo", .AllowDBNull = True, .DataType = GetType(String)},
                        New DataColumn() With {.ColumnName = "Payee", .AllowDBNull = True, .DataType = GetType(String)},
                        New DataColumn() With {.ColumnName = "Reference", .AllowDBNull = True, .DataType = GetType(String)},
                        New DataColumn() With {.ColumnName = "TRNTYPE", .AllowDBNull = False, .DefaultValue = "DEBIT", .DataType = GetType(String)},
                        New DataColumn() With {.ColumnName = "Amount", .AllowDBNull = False, .DefaultValue = 0, .DataType = GetType(Decimal)},
                        New DataColumn() With {.ColumnName = "Currency", .AllowDBNull = False, .DefaultValue = "USD", .DataType = GetType(String)},
                        New DataColumn() With {.ColumnName = "Rate", .AllowDBNull = False, .DefaultValue = 1, .DataType = GetType(Decimal)},
                        New DataColumn() With {.ColumnName = "Account", .AllowDBNull = False, .DefaultValue = "W", .DataType = GetType(String)},
                        New DataColumn() With {.ColumnName = "CV", .DefaultValue = "N"}})
        Return t
    End Function

    ''' <summary>
    ''' Builds one MT940 message: header blocks 1 to 3; block 4 with :20:, the account in :25:,
    ''' :28C:, the opening balance in :60F:, the given lines and the closing balance in :62F:; then
    ''' trailer block 5. A line without a leading tag continues the field before it.
    ''' </summary>
    Private Shared Function Stmt(account As String, opening As String, closing As String, ParamArray lines As String()) As String
        Return $"{{1:F01BANK}}{{2:O940}}{{3:{{108:X}}}}{{4:{vbCrLf}:20:S{vbCrLf}:25:{account}{vbCrLf}:28C:1/1{vbCrLf}:60F:{opening}{vbCrLf}" &
            String.Join(vbCrLf, lines) & $"{vbCrLf}:62F:{closing}{vbCrLf}-}}{{5:{{CHK:1}}}}"
    End Function

    ''' <summary>
    ''' Writes text to a new temp file unless a path is given, runs ProcessFile on it once and
    ''' returns its single report, which must name the same path.
    ''' </summary>
    Private Shared Function Run(text As String, Optional path As String = Nothing) As Dictionary(Of String, Object)
        If path Is Nothing Then
            path = IO.Path.GetTempFileName()
            File.WriteAllText(path, text)
        End If
        Dim c As New Collector()
        ' Call is needed because a VB statement can't begin with New.
        Call New ParseFile().ProcessFile(New Dictionary(Of String, Object) From {{"fpath", path}}, NewTable(), c)
        Assert.Single(c.Reports)
        Assert.Equal(path, c.Reports(0)("path"))
        Return c.Reports(0)
    End Function

    <Fact>
    Public Sub SplitsBlocksAndFields()
        Dim p As New ParseFile()
        ' Two messages back to back; the first one's :86: runs over two lines.
        Dim text = Stmt("111", "C090101EUR1,00", "C090101EUR1,00", ":61:090101C1,00NTRFA", ":86:one", "two") & Stmt("222", "C090101EUR1,00", "C090101EUR1,00")
        Dim b4 = p.GetBlock("4", text)
        Assert.Equal(2, b4.Count)
        ' Block 3 is returned whole, inner braces included.
        Assert.Equal({"{108:X}", "{108:X}"}, p.GetBlock("3", text))
        ' Fields are split at each tag, and a continuation line joins its field with CRLF.
        Assert.Equal({":20:S", ":25:111", ":28C:1/1", ":60F:C090101EUR1,00", ":61:090101C1,00NTRFA", ":86:one" & vbCrLf & "two", ":62F:C090101EUR1,00"}, p.Block4ToList(b4(0)))
        ' Text with no {4: block yields no blocks.
        Assert.Empty(p.GetBlock("4", ":20:S" & vbCrLf & ":25:1"))
    End Sub

    <Fact>
    Public Sub RowsFollowMarksTypesAndReferences()
        ' First :61:: booked 1 June 2009, a 1234,5 debit, customer reference OWN1 before // and
        ' bank reference BNK1 after, payee line Acme, and a two-line :86:. Second: a credit of 2
        ' with no decimals and NONREF, so BNK2 becomes the reference. Third: RC 3,00 with NCHK, a
        ' reversed credit, so −3 and CHECK. Fourth: RDR 4,25, a reversed debit, so +4.25 and
        ' CREDIT.
        Dim text = Stmt("ACC", "C090531EUR10,00", "C090603EUR10,00",
                        ":61:0906010601D1234,5NTRFOWN1//BNK1", "Acme", ":86:Pay", "inv 7",
                        ":61:090602C2,NTRFNONREF//BNK2",
                        ":61:090603RC3,00NCHK000123",
                        ":61:090604RDR4,25NMSCNONREF")
        Dim saved = Thread.CurrentThread.CurrentCulture
        ' "," is a thousands separator in en-US and the decimal mark in de-DE.
        Try
            ' The expectations are the same in both cultures, so amounts must be read with "," as
            ' the decimal mark whatever the current culture.
            For Each culture In {"en-US", "de-DE"}
                Thread.CurrentThread.CurrentCulture = New CultureInfo(culture)
                Dim rows = DirectCast(Run(text)("table"), DataTable).Rows
                Assert.Equal(4, rows.Count)
                Assert.Equal({-1234.5D, 2D, -3D, 4.25D}, rows.Cast(Of DataRow).Select(Function(r) CDec(r("Amount"))))
                Assert.Equal({"DEBIT", "CREDIT", "CHECK", "CREDIT"}, rows.Cast(Of DataRow).Select(Function(r) CStr(r("TRNTYPE"))))
                Assert.Equal({"OWN1", "BNK2", "000123"}, rows.Cast(Of DataRow).Take(3).Select(Function(r) CStr(r("Reference"))))
                Assert.Equal(New Date(2009, 6, 1), rows(0)("Date"))
                Assert.Equal("Acme", rows(0)("Payee"))
                ' The :86: lines are joined with a space into Memo: "Pay" and "inv 7" give "Pay
                ' inv 7".
                Assert.Equal("Pay inv 7", rows(0)("Memo"))
                ' A transaction with no payee line and no :86: leaves both columns DBNull.
                Assert.True(IsDBNull(rows(1)("Payee")) AndAlso IsDBNull(rows(1)("Memo")))
                Assert.Equal("EUR", rows(3)("Currency"))
                ' :61: carries no currency or account, so both come from the statement around it.
                Assert.Equal("ACC", rows(3)("Account"))
            Next
        Finally
            ' The thread's culture is restored even if an assertion fails.
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub BalancesPerAccountAndCurrency()
        ' Account A has two EUR statements, from a 1 Jan opening debit of 5,00 to a 3 Jan closing
        ' debit of 2,00; B has one USD statement on 1 Jan at 7,00.
        Dim text = Stmt("A", "D090101EUR5,00", "C090102EUR1,50", ":61:090102C6,50NTRFX") &
                   Stmt("A", "C090102EUR1,50", "D090103EUR2,00", ":61:090103D3,50NTRFY") &
                   Stmt("B", "C090101USD7,00", "C090101USD7,00", ":61:090101C0,00NTRFZ")
        ' Balances are keyed by account, then currency, each a list of closing date, signed
        ' closing balance and start date.
        Dim bal = DirectCast(Run(text)("balances"), Dictionary(Of String, Dictionary(Of String, List(Of Object))))
        Assert.Equal({"A", "B"}, bal.Keys)
        ' For A: the last closing, 3 Jan 2009 at −2 (D makes it negative), and the start, 1 Jan
        ' 2009, the first statement's opening date; the 1,50 in between is not kept.
        Assert.Equal(New Object() {New Date(2009, 1, 3), -2D, New Date(2009, 1, 1)}, bal("A")("EUR"))
        Assert.Equal(New Object() {New Date(2009, 1, 1), 7D, New Date(2009, 1, 1)}, bal("B")("USD"))
    End Sub

    <Fact>
    Public Sub FitidsAreUniqueAndStable()
        ' Same account and statement number twice, as some banks send.
        Dim path = IO.Path.GetTempFileName()
        ' Three transactions alike in every field, two in one statement and one in a second
        ' statement with the same account and number.
        File.WriteAllText(path, Stmt("A", "C090101EUR0,", "C090101EUR0,", ":61:090101C1,NTRFX", ":61:090101C1,NTRFX") &
                                Stmt("A", "C090101EUR0,", "C090101EUR0,", ":61:090101C1,NTRFX"))
        ' Each call parses the file again, so two calls check that the ids repeat.
        Dim ids = Function() DirectCast(Run(Nothing, path)("table"), DataTable).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("FITID"))).ToArray
        Dim first = ids()
        Assert.Equal(3, first.Distinct.Count)
        Assert.Equal(first, ids())
    End Sub

    <Fact>
    Public Sub ReportsErrorForUnreadableOrBlocklessFile()
        ' A file that doesn't exist, under a fresh GUID name, and a file with no blocks.
        For Each r In {Run(Nothing, IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString)), Run("no statement here")}
            ' Both give done "ER", a status starting "Error" and no table.
            Assert.Equal("ER", r("done"))
            Assert.StartsWith("Error", CStr(r("Status")))
            Assert.False(r.ContainsKey("table"))
        Next
    End Sub

    <Fact>
    Public Sub OfxMatchesPaddedAccountsAndRatesForeignRowsByAccount()
        ' Account 111 has an EUR statement and a USD statement; the USD row is a 2,00 debit.
        Dim r = Run(Stmt("111", "C090101EUR10,00", "C090102EUR10,00", ":61:090101C1,00NTRFA") & Stmt("111", "C090101USD5,00", "C090102USD5,00", ":61:090101D2,00NTRFB"))
        Dim rows = DirectCast(r("table"), DataTable).Rows.Cast(Of DataRow).ToArray()
        ' Fixed-width text columns hand accounts back padded.
        For Each row In rows
            ' Adds three trailing spaces to each account.
            row("Account") = $"{row("Account")}   "
        Next
        ' Rates per account and currency: for 111, EUR at 1 and USD at 1.5.
        Program.Settings.fxData = "{""111"":{""EUR"":1,""USD"":1.5}}"
        Try
            Dim trns = New OFXClass With {._balancesDict = r("balances"), .TranRows = rows, .ofxver = "202"}.GetRoot().Descendants("STMTTRN").ToList()
            Assert.Equal(2, trns.Count)
            ' The USD transaction must carry CURRATE 1.5, found under 111 despite the padding.
            Assert.Equal("1.5", trns(1).Element("CURRENCY").Element("CURRATE").Value)
        Finally
            ' fxData is a shared setting, so it is cleared again for the tests that follow.
            Program.Settings.fxData = String.Empty
        End Try
    End Sub

End Class
