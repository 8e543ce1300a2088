' Stand-in for the hotel program's SQL Server database: the data lives in SQLite; T-SQL batches
' run after a small rewrite of the forms the project's batches use, and the dbo procedures are
' SQLite queries over the stand-in's tables.
Public Class HotelDatabase
    ''' <summary>
    ''' The data lives only in an in-memory SQLite database, so every change is lost when the
    ''' process ends, unlike SQL Server, which keeps it on disk.
    ''' </summary>
    Private ReadOnly _connection As New SqliteConnection("Data Source=:memory:")

    ''' <summary>
    ''' Each procedure: the queries of its result sets, in order, then one query for each output
    ''' parameter. The RPC parameters are bound under their own names.
    ''' </summary>
    Private Shared ReadOnly Procedures As New Dictionary(Of String, (Results As String(), Outputs As Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase) From {
        {"BankAccount", ({"select b.IBAN, b.BIC from tblBankAccounts b where b.BankAccountID = case when @pIsInvoice = 1 then (select BankAccountID from tblInvoices where InvoiceID = @pNoteinvoiceID) else (select BankAccountID from tblnotes where NoteID = @pNoteinvoiceID) end"}, Nothing)},
        {"PeppolSuppierContact", ({"select ifnull((select Tel from tblSupplierContacts where FactNo = @pFactNo), '') COMPANY_TEL, ifnull((select Email from tblSupplierContacts where FactNo = @pFactNo), '') COMPANY_EMAIL"}, Nothing)},
        {"Acc_UBL_RefOrders", ({"select ifnull(group_concat(r.RefOrder, ', '), '') RefOrders from tblnotes n join tblReservations r on n.resid = r.id where (@pIsInvoice = 0 and n.FactNo = @pFactuurNr) or (@pIsInvoice = 1 and n.GroupAccountID = @pNoteInvoiceID)"}, Nothing)},
        {"ACC_UBL_Type", ({"select case when sum(SubTotal) < 0 then 1 else 0 end IsCreditNote from vwDocumentLines where FactNo = @pFactNr"}, Nothing)},
        {"Acc_UBL_Prepayments", ({"select Date, Total Payment from tblpayments where @pIsInvoice = 0 and NoteID = @pNoteInvoiceID union all select Date, Payment from tblInvoicePayments where @pIsInvoice = 1 and InvoiceID = @pNoteInvoiceID"}, Nothing)},
        {"Acc_UBL_RekNum", ({"select RekNum, BTW, sum(SubTotal * Teken) SubTotal from vwDocumentLines where FactNo = @pFactNr group by RekNum, BTW order by RekNum, BTW"}, Nothing)},
        {"Acc_UBL_InvoiceAndNotesList", ({"select NoteID, case when IsCredit = 1 then -1 else 1 end Teken from tblnotes where FactNo = @pFactNr or GroupAccountID in (select InvoiceID from tblInvoices where IFactNo = @pFactNr) order by NoteID"},
            New Dictionary(Of String, String) From {
                {"@InvoiceID", "select ifnull((select InvoiceID from tblInvoices where IFactNo = @pFactNr), 0)"},
                {"@InvoiceSign", "select ifnull((select case when IsCredit = 1 then -1 else 1 end from tblInvoices where IFactNo = @pFactNr), 1)"}})},
        {"Acc_UBL_InvoiceLines", ({"select Name1, Price, Aantal, BTW from tblArticles where InvoiceID = @pInvoiceID",
            "select RentalItemName, TimeFrom, TimeTo, ItemCount, Total, Price, BTW from tblHires where InvoiceID = @pInvoiceID",
            "select RoomName, Persons, TimeFrom, TimeTo, Price, BTW from tblRooms where InvoiceID = @pInvoiceID"}, Nothing)},
        {"Acc_UBL_NoteLines", ({"select Roomtype, DateFrom, DateTo, Adults, Childern, Babies, Price, Aantal, BTW, Arrid, Name, PriceA, PriceB, PriceC, ArrBTWa, ArrBTWb, ArrBTWc from tblStays where NoteID = @pNoteID",
            "select Name1, Price, Aantal, BTW from tblArticles where NoteID = @pNoteID",
            "select RentalItemName, TimeFrom, TimeTo, ItemCount, Total, Price, BTW from tblHires where NoteID = @pNoteID",
            "select RoomName, Persons, TimeFrom, TimeTo, Price, BTW from tblRooms where NoteID = @pNoteID",
            "select SubTotal, BTW from tblCommissions where NoteID = @pNoteID",
            "select PrePayAmount, BTW, Description from tblPrepayAccounts where NoteID = @pNoteID"}, Nothing)}
    }

    Public Sub New(scripts As IEnumerable(Of String))
        _connection.Open()
        _connection.CreateFunction("tsql_left", Function(text As String, length As Long) If(text Is Nothing, Nothing, text.Substring(0, CInt(Math.Min(length, text.Length)))))
        Using command = _connection.CreateCommand()
            For Each script In scripts
                command.CommandText = File.ReadAllText(script)
                command.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The T-SQL forms of the project's batches, rewritten for SQLite.
    ''' </summary>
    Public Shared Function Rewrite(sql As String) As String
        sql = Regex.Replace(sql, "(\[dbo\]|\bdbo)\.fx_getparam\s*\(\s*'([^']*)'\s*\)", "(select Value from tblParams where Name = '$2')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "(\[dbo\]|\bdbo)\.", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\[(\w+)\]", "$1")
        sql = Regex.Replace(sql, "\bN'", "'")
        sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bleft\s*\(", "tsql_left(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bSTRING_AGG\s*\(", "group_concat(", RegexOptions.IgnoreCase)
        ' Only the first TOP (n) is rewritten, and its LIMIT goes at the end of the whole text, so
        ' a TOP inside a subquery limits the outer query here; SQL Server applies each TOP to its
        ' own query.
        Dim top = Regex.Match(sql, "\bTOP\s*\(\s*(\d+)\s*\)", RegexOptions.IgnoreCase)
        If top.Success Then
            sql = sql.Remove(top.Index, top.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(1).Value
        End If
        Return sql
    End Function

    ''' <summary>
    ''' Runs a batch. A batch that starts with declare is read as variables and if/else/BEGIN/END
    ''' lines, and only the statements its conditions choose are run.
    ''' </summary>
    Public Sub Batch(text As String, reply As TdsReply, Optional parameters As List(Of RpcParameter) = Nothing)
        ' One lock serializes every session, so batches and procedures run one at a time, while
        ' SQL Server runs sessions concurrently.
        SyncLock _connection
            Try
                Dim statements As New List(Of String)
                If Regex.IsMatch(text, "^\s*declare\b", RegexOptions.IgnoreCase) Then
                    Dim lines = text.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()).Where(Function(l) l <> "").ToList()
                    Dim variables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    Dim i As Integer = 0
                    While i < lines.Count
                        Interpret(lines, i, True, variables, statements)
                    End While
                Else
                    statements.Add(text)
                End If
                For Each statement In statements
                    Using command = Bound(Rewrite(statement), If(parameters, New List(Of RpcParameter)))
                        Send(command, reply, If(parameters Is Nothing, &HFD, &HFF), If(parameters Is Nothing, 0, 1))
                    End Using
                Next
                If parameters IsNot Nothing Then
                    reply.Bytes(&H79, 0, 0, 0, 0)
                    reply.Done(&HFE, 0, 0)
                ElseIf statements.Count = 0 Then
                    reply.Done(&HFD, 0, 0)
                End If
            Catch ex As Exception
                ' Every failure is reported as error 50000 with severity 16, whereas SQL Server
                ' sends the number and severity of the actual error, such as 208 for an object
                ' that does not exist.
                reply.Error(50000, 16, ex.Message)
                reply.Done(If(parameters Is Nothing, &HFD, &HFE), 2, 0)
            End Try
        End SyncLock
    End Sub

    Private Shared Sub Interpret(lines As List(Of String), ByRef i As Integer, execute As Boolean, variables As Dictionary(Of String, String), statements As List(Of String))
        Dim line = lines(i)
        i += 1
        If line.StartsWith("declare ", StringComparison.OrdinalIgnoreCase) Then
            For Each m As Match In Regex.Matches(line, "@(\w+)\s+\w+\s*=\s*([^,]+)")
                If execute Then variables(m.Groups(1).Value) = m.Groups(2).Value.Trim()
            Next
        ElseIf line.StartsWith("if ", StringComparison.OrdinalIgnoreCase) Then
            ' Only "if @variable = literal" is understood here, and the declared text is compared
            ' with the literal as strings, so 01 and 1 differ; SQL Server accepts any condition
            ' and compares the values.
            Dim condition = Regex.Match(line, "^if\s+@(\w+)\s*=\s*(\S+)$", RegexOptions.IgnoreCase)
            If Not condition.Success Then Throw New InvalidOperationException("Incorrect syntax near '" & line & "'.")
            Dim holds = variables(condition.Groups(1).Value) = condition.Groups(2).Value
            Interpret(lines, i, execute AndAlso holds, variables, statements)
            If i < lines.Count AndAlso lines(i).Equals("else", StringComparison.OrdinalIgnoreCase) Then
                i += 1
                Interpret(lines, i, execute AndAlso Not holds, variables, statements)
            End If
        ElseIf line.Equals("BEGIN", StringComparison.OrdinalIgnoreCase) Then
            While Not lines(i).TrimEnd(";"c).Equals("END", StringComparison.OrdinalIgnoreCase)
                Interpret(lines, i, execute, variables, statements)
            End While
            i += 1
        ElseIf execute Then
            statements.Add(Regex.Replace(line, "@(\w+)", Function(m) variables(m.Groups(1).Value)))
        End If
    End Sub

    Public Sub Procedure(name As String, parameters As List(Of RpcParameter), reply As TdsReply)
        SyncLock _connection
            Dim definition As (Results As String(), Outputs As Dictionary(Of String, String)) = Nothing
            If Not Procedures.TryGetValue(Regex.Replace(name, "^(\[?dbo\]?\.)", "", RegexOptions.IgnoreCase).Trim("["c, "]"c), definition) Then
                reply.Error(2812, 16, $"Could not find stored procedure '{name}'.")
                reply.Done(&HFE, 2, 0)
                Return
            End If
            Try
                For Each query In definition.Results
                    Using command = Bound(query, parameters)
                        Send(command, reply, &HFF, 1)
                    End Using
                Next
                reply.Bytes(&H79, 0, 0, 0, 0)
                For ordinal = 0 To parameters.Count - 1
                    If parameters(ordinal).IsOutput Then
                        ' Each output parameter comes back as an int, whereas SQL Server returns
                        ' it in the type the procedure declares for it.
                        Using command = Bound(definition.Outputs(parameters(ordinal).Name), parameters)
                            reply.ReturnValue(ordinal, parameters(ordinal).Name, command.ExecuteScalar())
                        End Using
                    End If
                Next
                reply.Done(&HFE, 0, 0)
            Catch ex As Exception
                reply.Error(50000, 16, ex.Message)
                reply.Done(&HFE, 2, 0)
            End Try
        End SyncLock
    End Sub

    Private Function Bound(query As String, parameters As List(Of RpcParameter)) As SqliteCommand
        Dim command = _connection.CreateCommand()
        command.CommandText = query
        For Each p In parameters.Where(Function(x) query.Contains(x.Name, StringComparison.OrdinalIgnoreCase))
            command.Parameters.AddWithValue(p.Name, If(p.Value, DBNull.Value))
        Next
        Return command
    End Function

    ''' <summary>
    ''' Sends every result set of the command: column types from the declared types, or else from
    ''' the values (text in the form yyyy-MM-dd is a date).
    ''' </summary>
    Private Shared Sub Send(command As SqliteCommand, reply As TdsReply, doneToken As Byte, moreStatus As Integer)
        Using reader = command.ExecuteReader()
            Do
                If reader.FieldCount > 0 Then
                    Dim rows As New List(Of Object())
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        rows.Add(values)
                    End While
                    Dim columns As New List(Of TdsColumn)
                    For c = 0 To reader.FieldCount - 1
                        Dim ordinal = c
                        columns.Add(New TdsColumn With {.Name = reader.GetName(c), .Kind = Kind(reader.GetDataTypeName(c), rows.Select(Function(r) r(ordinal)).Where(Function(v) Not TypeOf v Is DBNull).ToList())})
                    Next
                    reply.Columns(columns)
                    rows.ForEach(AddressOf reply.Row)
                    reply.Done(doneToken, moreStatus Or &H10, rows.Count)
                Else
                    reply.Done(doneToken, moreStatus Or &H10, Math.Max(reader.RecordsAffected, 0))
                End If
            Loop While reader.NextResult()
        End Using
    End Sub

    ''' <summary>
    ''' Columns are only ever typed as int, float, bit, datetime or nvarchar, whereas SQL Server
    ''' sends each column's own type, such as bigint, decimal or date.
    ''' </summary>
    Private Shared Function Kind(declared As String, values As List(Of Object)) As ColumnKind
        declared = declared.ToUpperInvariant()
        If declared.Contains("DATE") OrElse declared.Contains("TIME") Then Return ColumnKind.DateTime
        If declared.Contains("BIT") Then Return ColumnKind.Bit
        If declared.Contains("INT") Then Return ColumnKind.Int
        If declared.Contains("REAL") OrElse declared.Contains("FLOA") Then Return ColumnKind.Float
        If declared.Contains("TEXT") OrElse declared.Contains("CHAR") Then Return ColumnKind.NVarChar
        If values.Count = 0 Then Return ColumnKind.NVarChar
        If values.All(Function(v) TypeOf v Is String AndAlso Regex.IsMatch(CStr(v), "^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}(:\d{2})?)?$")) Then Return ColumnKind.DateTime
        If values.Any(Function(v) TypeOf v Is String) Then Return ColumnKind.NVarChar
        If values.Any(Function(v) TypeOf v Is Double) Then Return ColumnKind.Float
        Return ColumnKind.Int
    End Function
End Class
