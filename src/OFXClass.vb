' Builds an OFX bank statement as an XElement tree from transaction rows and per-account balance
' data. GetRoot is the entry point: it adds a sign-on block, then one BANKMSGSRSV1 holding a
' STMTTRNRS for each distinct account in TranRows. TranRows and _balancesDict must be filled
' before GetRoot runs, and every account in the rows needs a _balancesDict entry. MSGSRSV1 sets
' the Currency field to the account's first balance currency before building that account's
' transactions, and TransactionTag reads it to decide whether a row gets a CURRENCY block.
' Exchange rates come from the JSON in My.Settings.fxData, keyed by account then currency.
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Public Structure RateBorse
    Public Property Balance As Decimal
    Public Property Rate As Decimal
End Structure
Public Structure CURrateBorse
    Public Property Currency As String
    Public Property Rate As Decimal
End Structure


Public Class OFXClass
    ''' <summary>
    ''' Rows are read by column name: Account, Currency, TRNTYPE, Date, Amount, FITID, Reference,
    ''' Payee and Memo.
    ''' </summary>
    Public TranRows() As DataRow
    ''' <summary>
    ''' Keyed by account, then currency; in each list index 0 is the end or as-of date, index 1 the
    ''' balance and index 2 the start date. The first currency key of an account is treated as its
    ''' statement currency.
    ''' </summary>
    Public _balancesDict As Dictionary(Of String, Dictionary(Of String, List(Of Object)))
    Public ofxver As String
    ''' <summary>
    ''' An empty string returns True because the loop never runs; any lowercase or non-letter
    ''' character gives False.
    ''' </summary>
    Private Function IsAllUpper(input As String) As Boolean
        For Each ch As Char In input
            If Not Char.IsUpper(ch) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Picks a three-letter abbreviation for the local zone at dt. A first word that is already
    ''' three capitals is returned as is, e.g. a name starting "GMT". Otherwise the words' initials
    ''' are joined, so "Eastern Standard Time" gives "EST". Initials of any other length give
    ''' Nothing.
    ''' </summary>
    Private Function TimeZoneNames(dt As DateTime) As String
        Dim timezoneshort As String
        Dim timezonename As String
        timezonename = If(TimeZone.CurrentTimeZone.IsDaylightSavingTime(dt), TimeZone.CurrentTimeZone.DaylightName,
                          TimeZone.CurrentTimeZone.StandardName)
        timezoneshort = ""
        Dim names As String() = timezonename.Split(" "c)
        For Each name As String In names
            ' IndexOf returns the first equal word, so a later word identical to the first also
            ' passes this test.
            If Array.IndexOf(names, name) = 0 AndAlso name.Trim().Length = 3 AndAlso
               IsAllUpper(name.Trim()) Then
                Return name.Trim()
            End If
            If name.Length >= 1 Then
                timezoneshort += name.Substring(0, 1)
            End If
        Next
        Return If(timezoneshort.Length = 3, timezoneshort, Nothing)
    End Function

    ''' <summary>
    ''' One shared instance: the first Add attaches it to SONRS, and because it then has a parent,
    ''' LINQ to XML copies it into each later STMTTRNRS.
    ''' </summary>
    Private ReadOnly status As New XElement("STATUS",
                New XElement("CODE", "0"),
                New XElement("SEVERITY", "INFO"))
    ''' <summary>
    ''' Each pattern matches from the first character, so Match(...).Value is the prefix of at most
    ''' N characters, cut short at any newline since . does not match one; a 40-character payee
    ''' yields its first 32.
    ''' </summary>
    Private ReadOnly limit_22 As New Regex(".{0,22}")
    Private ReadOnly limit_32 As New Regex(".{0,32}")
    Private ReadOnly limit_255 As New Regex(".{0,255}")
    Private ReadOnly cheque_12 As New Regex(".{0,12}")
    Private ReadOnly state_5 As New Regex(".{0,5}")
    Private ReadOnly postcode_11 As New Regex(".{0,11}")
    Private ReadOnly country_3 As New Regex(".{0,3}")


    Private Function SIGNONMSGSRSV1() As XElement
        Dim ele As New XElement("SIGNONMSGSRSV1")
        Dim sub1 As New XElement("SONRS")
        sub1.Add(status)
        ' The current time goes through FormatDates as a string, so it gets the same offset suffix
        ' as the statement dates.
        sub1.Add(New XElement("DTSERVER", FormatDates(Date.Now.ToString())), New XElement("LANGUAGE", "ENG"))
        ele.Add(sub1)

        Return ele
    End Function

    Private Function FormatDatesOld(value As DateTime) As String
        Try
            ' The brackets are literal and z is the offset in whole hours without padding, so a
            ' time five hours behind UTC ends in "[-5]".
            Return value.ToString("yyyyMMddHHmmss[z]")
        Catch ex As Exception
            ' The fallback gives plain UTC digits with no offset suffix.
            Return value.ToUniversalTime().ToString("yyyyMMddHHmmss")
        End Try
    End Function

    ''' <summary>
    ''' Accepts either a date string or an OLE Automation date number. Text that IsDate rejects is
    ''' converted to Double and read with FromOADate, e.g. 1.5 means one day and twelve hours after
    ''' the OADate base.
    ''' </summary>
    Private Function FormatDates(value As String) As String
        Dim dt As Date
        Try
            If Not IsDate(value) Then
                dt = DateTime.FromOADate(value)
                Return dt.ToString("yyyyMMddHHmmss[z]")
            Else
                dt = value
                Return dt.ToString("yyyyMMddHHmmss[z]")
            End If
        Catch ex As Exception
            ' The fallback repeats the same conversion, shifts to UTC and drops the suffix; input
            ' that is neither a date nor a number throws from here.
            If Not IsDate(value) Then
                dt = DateTime.FromOADate(value)
                dt = dt.ToUniversalTime()
                Return dt.ToString("yyyyMMddHHmmss")
            Else
                dt = value
                dt = dt.ToUniversalTime()
                Return dt.ToString("yyyyMMddHHmmss")
            End If
        End Try
    End Function

    ''' <summary>
    ''' Statement currency of the account that MSGSRSV1 is processing; TransactionTag's second
    ''' branch compares rows against it.
    ''' </summary>
    Private Currency As String = Nothing

    Private ReadOnly zone As System.TimeZone = System.TimeZone.CurrentTimeZone
    ''' <summary>
    ''' Taken once when the instance is built. Only whole hours are kept, so +5:30 becomes "+5" and
    ''' -5:00 becomes "-5", the minus coming from Hours itself.
    ''' </summary>
    Private offsets As TimeSpan = zone.GetUtcOffset(Date.Now)
    Private offset As String = If(offsets.TotalMinutes >= 0, "+", String.Empty) & offsets.Hours

    Private JSer As New JavaScriptSerializer()

    Private Function MSGSRSV1() As List(Of XElement)
        Dim list As New List(Of XElement)
        Dim BANKACCTFROM As XElement = Nothing
        Dim LEDGERBAL As XElement = Nothing
        Dim BALLIST As XElement = Nothing
        ' Null accounts are dropped and the rest trimmed, so " A1" and "A1 " merge into one
        ' statement.
        Dim accounts = (From x In TranRows Where Not IsDBNull(x("Account")) Select CStr(x("Account")).Trim()).ToList().Distinct()
        Dim i As String = Nothing
        Dim Bank As XElement = New XElement("BANKMSGSRSV1")
        For Each i In accounts
            ' A KeyNotFoundException follows if an account in the rows has no balance entry.
            Currency = _balancesDict(i).Keys.First()
            BALLIST = Nothing
            ' Longer IDs keep their last 22 characters; shorter ones are left-padded with '*' to
            ' 22, so "12345" becomes 17 asterisks then "12345".
            BANKACCTFROM = New XElement("BANKACCTFROM",
                                     New XElement("BANKID", "999999"),
                                     New XElement("ACCTID", If(i.Length > 22, Right(i, 22), i.PadLeft(22, "*"c))),
                                     New XElement("ACCTTYPE", "CHECKING")
                                    )
            ' Dates come from the statement currency's list: index 2 for the start, index 0 for
            ' the end.
            Dim up = New XElement("BANKTRANLIST",
                                        New XElement("DTSTART", FormatDates(_balancesDict(i)(Currency)(2))),
                                        New XElement("DTEND", FormatDates(_balancesDict(i)(Currency)(0)))
                                      )
            ' Rows match on the trimmed account and keep their original order within each
            ' statement.
            For Each row As DataRow In TranRows.Where(Function(x) CStr(x("Account")).Trim().Equals(i)).ToArray()
                up.Add(TransactionTag(row, Currency))
            Next
            LEDGERBAL = New XElement("LEDGERBAL")

            ' With more than one currency, each gets its own BAL entry and the ledger balance
            ' becomes a rate-weighted sum.
            If _balancesDict(i).Keys.Count > 1 Then
                Dim TotalCashUSD As Decimal = 0
                ' fxData(i) must hold a rate for every currency of this account, or the lookup
                ' throws.
                Dim fxData As Dictionary(Of String, Object) = JSer.Deserialize(My.Settings.fxData, GetType(Object))
                BALLIST = New XElement("BALLIST")
                For Each item As String In _balancesDict(i).Keys

                    ' FormatNumber uses two decimals, no leading zero, no parentheses and no
                    ' grouping, so 0.5 gives ".50" and -1234.5 gives "-1234.50".
                    BALLIST.Add(
                        New XElement("BAL",
                                     New XElement("NAME", $"Cash Balance {item}"),
                                     New XElement("DESC", $"Cash Balance {item}"),
                                     New XElement("BALTYPE", "DOLLAR"),
                                     New XElement("VALUE",
                                                  FormatNumber(_balancesDict(i)(item)(1), 2, TriState.False,
                                                               TriState.False, TriState.False)),
                                     New XElement("DTASOF", FormatDates(_balancesDict(i)(item)(0))),
                                     New XElement("CURRENCY", New XElement("CURRATE", fxData(i).Item(item)),
                                                  New XElement("CURSYM", item)
                                                 )
                                    )
                       )
                    ' E.g. USD 100 at rate 1 plus EUR 50 at rate 1.1 gives 100 + 55 = 155.
                    TotalCashUSD += CDec(fxData(i).item(item)) * CDec(_balancesDict(i)(item)(1))
                Next
                ' The total is written unformatted, dated from the statement currency's index 0.
                LEDGERBAL.Add(New XElement("BALAMT", TotalCashUSD), New XElement("DTASOF", FormatDates(_balancesDict(i)(Me.Currency)(0))))
            Else
                ' A single-currency account reports its stored balance directly.
                LEDGERBAL.Add(New XElement("BALAMT", _balancesDict(i)(Me.Currency)(1)),
                              New XElement("DTASOF", FormatDates(_balancesDict(i)(Me.Currency)(0))))
            End If
            ' BALLIST is Nothing for single-currency accounts, and LINQ to XML skips Nothing
            ' content, so the element is omitted; every statement uses TRNUID 0.
            Bank.Add(New XElement("STMTTRNRS",
                             New XElement("TRNUID", 0),
                             status,
                             New XElement("STMTRS",
                                          New XElement("CURDEF", Me.Currency),
                                          BANKACCTFROM,
                                          up,
                                          LEDGERBAL,
                                         BALLIST
                                         )
                     )
            )
        Next
        ' One BANKMSGSRSV1 is returned even when there are no accounts.
        list.Add(Bank)

        Return list
    End Function


    ''' <summary>
    ''' Rows in the statement currency get no CURRENCY child; other rows get one from CurrencyTag.
    ''' </summary>
    Private Function TransactionTag(row As DataRow, primarycurrency As String) As XElement
        ' Object.Equals is used, so a DBNull currency falls to the second branch, where the
        ' IsDBNull test suppresses the CURRENCY block.
        If row("Currency").Equals(primarycurrency) Then
            Return (New XElement("STMTTRN",
                             New XElement("TRNTYPE", row("TRNTYPE")),
                                New XElement("DTPOSTED", FormatDates(CDate(row("Date")).ToString())),
                                New XElement("TRNAMT", FormatNumber(CDec(row("Amount")), 2, TriState.False, TriState.False, TriState.False)),
                                New XElement("FITID", row("FITID")),
                                 If(CStr(row("TRNTYPE")) = "CHECK" AndAlso (Not IsDBNull(row("Reference")) AndAlso CStr(row("Reference")).Length > 0), New XElement("CHECKNUM", cheque_12.Match(CStr(row("Reference"))).Value), Nothing),
                                  If(CheckNull(row), New XElement("REFNUM", limit_32.Match(CStr(row("Reference"))).Value), Nothing),
                                 If(IsDBNull(row("Payee")) OrElse CStr(row("Payee")).Length = 0, Nothing, New XElement("NAME", limit_32.Match(CStr(row("Payee"))).Value)),
                                 If(IsDBNull(row("Memo")) OrElse CStr(row("Memo")).Length = 0, Nothing, New XElement("MEMO", limit_255.Match(CStr(row("Memo"))).Value.Trim()))
                               ))

        Else
            ' Same fields as the first branch plus the trailing CURRENCY element, added only when
            ' the row currency differs from the Currency field.
            Return (New XElement("STMTTRN",
                                 New XElement("TRNTYPE", row("TRNTYPE")),
                                    New XElement("DTPOSTED", FormatDates(CDate(row("Date")).ToString())),
                                    New XElement("TRNAMT", FormatNumber(CDec(row("Amount")), 2, TriState.False, TriState.False, TriState.False)),
                                    New XElement("FITID", row("FITID")),
                                    If(CStr(row("TRNTYPE")) = "CHECK" AndAlso (Not IsDBNull(row("Reference")) AndAlso CStr(row("Reference")).Length > 0), New XElement("CHECKNUM", cheque_12.Match(CStr(row("Reference"))).Value), Nothing),
                                  If(CheckNull(row), New XElement("REFNUM", limit_32.Match(CStr(row("Reference"))).Value), Nothing),
                                    If(IsDBNull(row("Payee")) OrElse CStr(row("Payee")).Length = 0, Nothing, New XElement("NAME", limit_32.Match(CStr(row("Payee"))).Value)),
                                     If(IsDBNull(row("Memo")) OrElse CStr(row("Memo")).Length = 0, Nothing, New XElement("MEMO", limit_255.Match(CStr(row("Memo"))).Value.Trim())),
                                    If(IsDBNull(row("Currency")) OrElse CStr(row("Currency")) = Currency, Nothing, CurrencyTag(row, primarycurrency))
                               ))
        End If

    End Function
    Dim rates As List(Of CURrateBorse)
    ''' <summary>
    ''' fxData is deserialized again on every call, once per foreign-currency row.
    ''' </summary>
    Private Function CurrencyTag(row As DataRow, primarycurrency As String) As XElement
        Dim fxData As Dictionary(Of String, Object) = JSer.Deserialize(My.Settings.fxData, GetType(Object))
        ' Rates are keyed by account, then currency, as for the balances. A missing account or row
        ' currency falls back to a rate of "1".
        Dim account As String = CStr(row("Account")).Trim()
        ' fxData(account) is a late-bound Object, so ContainsKey and Item resolve at run time on
        ' the deserialized dictionary.
        Dim ele As New XElement("CURRENCY", New XElement("CURRATE", If(fxData.ContainsKey(account), If(fxData(account).ContainsKey(row("Currency")), fxData(account).Item(row("Currency")), "1"), "1")), New XElement("CURSYM", row("Currency")))
        Return ele
    End Function
    ''' <summary>
    ''' True only for a non-CHECK row with a non-blank Reference, so REFNUM and CHECKNUM never
    ''' appear together; a missing column or other read error yields False.
    ''' </summary>
    Private Function CheckNull(cell As DataRow) As Boolean
        'This will return if the MT94 had a reference
        If CStr(cell("TRNTYPE")) <> "CHECK" Then
            Try
                If (IsDBNull(cell("Reference"))) Then Return False
                If String.IsNullOrEmpty(CStr(cell("Reference")).Trim) Then Return False
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sign-on comes first, then the bank messages, matching OFX element order.
    ''' </summary>
    Public Function GetRoot() As XElement
        Dim root As New XElement("OFX")
        root.Add(SIGNONMSGSRSV1())

        root.Add(MSGSRSV1())
        Return root
    End Function

End Class
