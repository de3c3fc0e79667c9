Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Reads MT940 (SWIFT customer statement) files: splits them into blocks and fields, and turns
''' every statement into rows of an FXTable clone plus the balances per account and currency.
''' </summary>
Public Class ParseFile

    ''' <summary>
    ''' A field starts at a line beginning with its tag, e.g. ":20:", ":28C:" or ":60F:". Every
    ''' other line continues the field above it.
    ''' </summary>
    Private ReadOnly FieldTag As New Regex("^:\d{2}[A-Z]?:")

    ''' <summary>
    ''' First line of a :61: field, e.g. "0906010601D25,50NTRFINV-1001//BNK0001": value date,
    ''' optional entry date (MMDD), mark (C, D, RC, RD), optional funds code, amount, type code
    ''' after N, and the references. RC and RD come first so "RD" is not read as mark "R".
    ''' </summary>
    Private ReadOnly StatementLine As New Regex("^(?<vdate>\d{6})(?<edate>\d{4})?(?<mark>RC|RD|C|D)(?<funds>[A-Z])?(?<amount>\d+(,\d*)?)[NFS](?<type>[A-Z0-9]{3})(?<refs>.*)$")

    ''' <summary>
    ''' A :60F:/:60M:/:62F:/:62M: body, e.g. "C090531EUR1000,00".
    ''' </summary>
    Private ReadOnly BalanceLine As New Regex("^(?<mark>C|D)(?<date>\d{6})(?<currency>[A-Z]{3})(?<amount>\d+(,\d*)?)")

    ''' <summary>
    ''' Returns the inner text of every top-level block {id:...} in order. Other blocks end at
    ''' their matching brace, so block 3's nested {108:...} fields stay inside it; block 4 ends at
    ''' "-}" and its text is returned without the closing "-". Text without blocks gives an empty
    ''' list.
    ''' </summary>
    Public Function GetBlock(ByVal id As String, ByVal text As String) As List(Of String)
        Dim blocks As New List(Of String)
        Dim pos As Integer = 0
        Do
            Dim open = text.IndexOf("{"c, pos)
            If open < 0 Then Exit Do
            Dim colon = text.IndexOf(":"c, open)
            If colon < 0 Then Exit Do
            Dim blockId = text.Substring(open + 1, colon - open - 1)
            Dim close As Integer
            If blockId.Equals("4") Then
                close = text.IndexOf("-}", colon)
                If close < 0 Then Exit Do
                If blockId.Equals(id) Then blocks.Add(text.Substring(colon + 1, close - colon - 1))
                pos = close + 2
            Else
                ' Count braces from the opening one until the depth is back to zero.
                Dim depth As Integer = 0
                close = -1
                For i As Integer = open To text.Length - 1
                    If text(i) = "{"c Then depth += 1
                    If text(i) = "}"c Then depth -= 1
                    If depth = 0 Then
                        close = i
                        Exit For
                    End If
                Next
                If close < 0 Then Exit Do
                If blockId.Equals(id) Then blocks.Add(text.Substring(colon + 1, close - colon - 1))
                pos = close + 1
            End If
        Loop
        Return blocks
    End Function

    ''' <summary>
    ''' Splits a block 4 text into its fields in order. Each item starts with its tag; the
    ''' continuation lines of a field are kept in it, joined with CRLF. Blank lines and text
    ''' before the first tag are dropped.
    ''' </summary>
    Public Function Block4ToList(ByVal block As String) As List(Of String)
        Dim fields As New List(Of String)
        For Each line As String In block.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            If FieldTag.IsMatch(line) Then
                fields.Add(line.TrimEnd)
            ElseIf fields.Count > 0 AndAlso line.Trim.Length > 0 Then
                fields(fields.Count - 1) &= vbCrLf & line.TrimEnd
            End If
        Next
        Return fields
    End Function

    ''' <summary>
    ''' Parses every statement of args("fpath") into rows of table and reports
    ''' {"path", "balances", "table"} through progress, or {"path", "done" = "ER", "Status"} when
    ''' the file cannot be read or parsed. balances holds, per account and currency, {closing
    ''' date, closing balance, opening date} from the last :62F:/:62M: and the first
    ''' :60F:/:60M:.
    ''' </summary>
    Public Sub ProcessFile(ByVal args As Dictionary(Of String, Object), ByVal table As DataTable, ByVal progress As IProgress(Of Dictionary(Of String, Object)))
        Dim fpath As String = CStr(args("fpath"))
        Try
            Dim blocks = Me.GetBlock("4", File.ReadAllText(fpath))
            If blocks.Count = 0 Then
                Throw New FormatException("no MT940 statement (block 4) found.")
            End If

            Dim balances As New Dictionary(Of String, Dictionary(Of String, List(Of Object)))
            Dim usedIds As New HashSet(Of String)
            For Each block As String In blocks
                Dim account As String = String.Empty
                Dim statementNo As String = String.Empty
                Dim currency As String = Nothing
                Dim index As Integer = 0
                Dim lastRow As DataRow = Nothing
                For Each field As String In Me.Block4ToList(block)
                    Dim tag = FieldTag.Match(field).Value
                    Dim lines = field.Substring(tag.Length).Split(New String() {vbCrLf}, StringSplitOptions.None)
                    ' A :86: belongs to the :61: right before it, so any other field ends that.
                    Dim prevRow = lastRow
                    lastRow = Nothing
                    Select Case tag
                        Case ":25:"
                            account = lines(0).Trim
                        Case ":28C:", ":28:"
                            statementNo = lines(0).Trim
                        Case ":60F:", ":60M:"
                            Dim bal = Me.ReadBalance(lines(0))
                            currency = bal.Item2
                            If Not balances.ContainsKey(account) Then balances.Add(account, New Dictionary(Of String, List(Of Object)))
                            ' Only the first opening balance of an account and currency is kept.
                            If Not balances(account).ContainsKey(bal.Item2) Then
                                balances(account).Add(bal.Item2, New List(Of Object) From {bal.Item1, bal.Item3, bal.Item1})
                            End If
                        Case ":62F:", ":62M:"
                            Dim bal = Me.ReadBalance(lines(0))
                            If Not balances.ContainsKey(account) Then balances.Add(account, New Dictionary(Of String, List(Of Object)))
                            If balances(account).ContainsKey(bal.Item2) Then
                                balances(account)(bal.Item2)(0) = bal.Item1
                                balances(account)(bal.Item2)(1) = bal.Item3
                            Else
                                balances(account).Add(bal.Item2, New List(Of Object) From {bal.Item1, bal.Item3, bal.Item1})
                            End If
                        Case ":61:"
                            index += 1
                            lastRow = Me.ReadTransaction(lines, table.NewRow())
                            lastRow("Account") = account
                            If currency IsNot Nothing Then lastRow("Currency") = currency
                            ' The id is made from the statement and the line's place in it, so
                            ' reading the same file again gives the same ids; a repeat within the
                            ' file gets a "#n" suffix.
                            Dim fitid = $"{account}/{statementNo}/{index}"
                            Dim n As Integer = 1
                            While usedIds.Contains(fitid)
                                n += 1
                                fitid = $"{account}/{statementNo}/{index}#{n}"
                            End While
                            usedIds.Add(fitid)
                            lastRow("FITID") = fitid
                            table.Rows.Add(lastRow)
                        Case ":86:"
                            If prevRow IsNot Nothing Then
                                prevRow("Memo") = String.Join(" ", lines.Select(Function(x) x.Trim).Where(Function(x) x.Length > 0))
                            End If
                    End Select
                Next
            Next
            progress.Report(New Dictionary(Of String, Object) From {{"path", fpath}, {"balances", balances}, {"table", table}})
        Catch ex As IOException
            Me.ReportError(progress, fpath, $"Error reading file: {ex.Message}")
        Catch ex As UnauthorizedAccessException
            Me.ReportError(progress, fpath, $"Error reading file: {ex.Message}")
        Catch ex As NotSupportedException
            Me.ReportError(progress, fpath, $"Error reading file: {ex.Message}")
        Catch ex As ArgumentException
            Me.ReportError(progress, fpath, $"Error reading file: {ex.Message}")
        Catch ex As FormatException
            Me.ReportError(progress, fpath, $"Error parsing file: {ex.Message}")
        Catch ex As DataException
            Me.ReportError(progress, fpath, $"Error parsing file: {ex.Message}")
        End Try
    End Sub

    Private Sub ReportError(ByVal progress As IProgress(Of Dictionary(Of String, Object)), ByVal fpath As String, ByVal message As String)
        progress.Report(New Dictionary(Of String, Object) From {{"path", fpath}, {"done", "ER"}, {"Status", message}})
    End Sub

    ''' <summary>
    ''' Fills row from the lines of a :61: field: Date, Amount (signed by the mark), TRNTYPE,
    ''' Reference and Payee (the second line, if any).
    ''' </summary>
    Private Function ReadTransaction(ByVal lines As String(), ByVal row As DataRow) As DataRow
        Dim m = StatementLine.Match(lines(0).Trim)
        If Not m.Success Then Throw New FormatException($"bad :61: line ""{lines(0).Trim}"".")

        Dim amount = Me.ReadAmount(m.Groups("amount").Value)
        ' D and RC (reversal of a credit) take money out; C and RD put it in.
        If {"D", "RC"}.Contains(m.Groups("mark").Value) Then amount = -amount
        row("Date") = Date.ParseExact(m.Groups("vdate").Value, "yyMMdd", CultureInfo.InvariantCulture)
        row("Amount") = amount
        row("TRNTYPE") = If(m.Groups("type").Value.Equals("CHK"), "CHECK", If(amount < 0, "DEBIT", "CREDIT"))

        ' "OWNERREF//BANKREF": NONREF means the owner gave none, so the bank's reference is used.
        Dim refs = m.Groups("refs").Value
        Dim ownerRef = If(refs.Contains("//"), refs.Substring(0, refs.IndexOf("//")), refs).Trim
        Dim bankRef = If(refs.Contains("//"), refs.Substring(refs.IndexOf("//") + 2), String.Empty).Trim
        Dim reference = If(ownerRef.Equals("NONREF"), bankRef, ownerRef)
        If reference.Length > 0 Then row("Reference") = reference

        If lines.Length > 1 AndAlso lines(1).Trim.Length > 0 Then row("Payee") = lines(1).Trim
        Return row
    End Function

    ''' <summary>
    ''' Reads a balance field body into (date, currency, signed amount); D gives a negative
    ''' amount.
    ''' </summary>
    Private Function ReadBalance(ByVal body As String) As Tuple(Of Date, String, Decimal)
        Dim m = BalanceLine.Match(body.Trim)
        If Not m.Success Then Throw New FormatException($"bad balance ""{body.Trim}"".")
        Dim amount = Me.ReadAmount(m.Groups("amount").Value)
        If m.Groups("mark").Value.Equals("D") Then amount = -amount
        Return Tuple.Create(Date.ParseExact(m.Groups("date").Value, "yyMMdd", CultureInfo.InvariantCulture), m.Groups("currency").Value, amount)
    End Function

    ''' <summary>
    ''' SWIFT amounts use a comma as the decimal mark whatever the culture, e.g. "1399,50" or
    ''' "25,".
    ''' </summary>
    Private Function ReadAmount(ByVal text As String) As Decimal
        Return Decimal.Parse(text.Replace(","c, "."c).TrimEnd("."c), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture)
    End Function

End Class
