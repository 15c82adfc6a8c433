'Needs the PostgreSQL server that RPOS7.ini names, as .ci/run starts it.
Public Class AuditLogTests
    Implements IDisposable
    ''' <summary>
    ''' Field initializers run before the body of New, so whatever this constructor sets up is
    ''' already in place when New calls getLocalData.
    ''' </summary>
    Dim dataLayer As New WebinstallerDemo_datalayer.WebinstallerDemo_datalayer("RPOS7")
    Dim connection As NpgsqlConnection
    Dim csvFile As String = Path.GetTempFileName()

    Public Sub New()
        ' Same connection string the production code reads, with Provider dropped as the OleDb
        ' stub does, so Npgsql accepts it.
        Dim builder As New DbConnectionStringBuilder With {.ConnectionString = getLocalData("DBNAME", "LOCAL")}
        builder.Remove("Provider")
        connection = New NpgsqlConnection(builder.ConnectionString)
        connection.Open()
        ' xUnit builds a new instance for each test, so the schema is applied and the tables
        ' emptied before every test.
        Execute(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")))
        Execute("truncate MedAudDBRPOS7.Med_Aud_Header, RPOS7TracDB.Med_Aud_master, RPOSAUDITDB.MED_AUD_MASTER, RPOSTracDB.Med_Aud_master, MedAudDBDE.MED_AUD_MASTER, DETracDB.Med_Aud_master")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        connection.Dispose()
        File.Delete(csvFile)
    End Sub

    ''' <summary>
    ''' Unnamed parameters bind by position to $1, $2 and so on, in the order the values are given.
    ''' </summary>
    Private Sub Execute(sql As String, ParamArray values As Object())
        Using command As New NpgsqlCommand(sql, connection)
            For Each value In values
                command.Parameters.Add(New NpgsqlParameter With {.Value = value})
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    'Two groups in January 2024 and a row after it, in a POS table and its TRAC table.
    Private Sub Fill(posTable As String, tracTable As String)
        ' The TRAC table gets a fixed column list. Rows 1 and 2 are Sale/Cash on 1 January at
        ' 10:00 and 11:00, row 3 is Void/Card on 2 January, and row 4 falls in February.
        For Each table In {posTable, tracTable & "(aud_seq_id, auditlog, aud_remarks, aud_date)"}
            Execute("insert into " & table & " values ($1, 'Sale', 'Cash', $2), ($3, 'Sale', 'Cash', $4), ($5, 'Void', 'Card', $6), ($7, 'Sale', 'Cash', $8)",
                    1, #1/1/2024 10:00:00 AM#, 2, #1/1/2024 11:00:00 AM#, 3, #1/2/2024 9:00:00 AM#, 4, #2/1/2024 9:00:00 AM#)
        Next
    End Sub

    Private Function Export(product As String) As String()
        ' Pins the culture so the expected strings below do not depend on the machine running the
        ' test.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Assert.True(dataLayer.getAuditlog("session", csvFile, product, "2024-01-01", "2024-01-31"))
        ' Lines are sorted because export order is not asserted, and double quotes become single
        ' quotes so the expected literals stay readable.
        Return File.ReadAllLines(csvFile).OrderBy(Function(line) line).Select(Function(line) line.Replace("""", "'")).ToArray()
    End Function

    ''' <summary>
    ''' Row 4 from 1 February drops out because the range ends on 31 January. Sale/Cash gives a
    ''' count of 2, with first time 10:00 and last time 11:00.
    ''' </summary>
    Shared ReadOnly TracLines As String() = {"'TRAC','Sale','Cash','2','01-Jan-2024 10:00:00','01-Jan-2024 11:00:00'",
                                             "'TRAC','Void','Card','1','02-Jan-2024 09:00:00','02-Jan-2024 09:00:00'"}

    <Theory>
    <InlineData("RPOS7", "MedAudDBRPOS7.Med_Aud_Header(audit_rowid, mah_tran_desc, mah_tran_flag, mah_datetime)", "RPOS7TracDB.Med_Aud_master")>
    <InlineData("RPOS6", "RPOSAUDITDB.MED_AUD_MASTER(aud_seq_id, aud_tran_type, aud_remarks, aud_date)", "RPOSTracDB.Med_Aud_master")>
    Public Sub PosSummaryGroupsByTransactionAndFlag(product As String, posTable As String, tracTable As String)
        Fill(posTable, tracTable)
        ' The POS rows show the same grouping: transaction type and flag, count, then earliest and
        ' latest time.
        Assert.Equal({"'POS','Sale','Cash','2','01-Jan-2024 10:00:00','01-Jan-2024 11:00:00'",
                      "'POS','Void','Card','1','02-Jan-2024 09:00:00','02-Jan-2024 09:00:00'"}.Concat(TracLines), Export(product))
    End Sub

    <Theory>
    <InlineData("DE")>
    <InlineData("DE6")>
    Public Sub DeSummaryGroupsByRemarks(product As String)
        ' DE and DE6 read the same pair of tables.
        Fill("MedAudDBDE.MED_AUD_MASTER(aud_seq_id, aud_tran_type, aud_remarks, aud_date)", "DETracDB.Med_Aud_master")
        ' Grouping here is by remarks, so the remark fills both text columns. Sorting puts Card
        ' before Cash.
        Assert.Equal({"'DE','Card','Card','1','02-Jan-2024 09:00:00','02-Jan-2024 09:00:00'",
                      "'DE','Cash','Cash','2','01-Jan-2024 10:00:00','01-Jan-2024 11:00:00'"}.Concat(TracLines), Export(product))
    End Sub

    <Fact>
    Public Sub UnknownProductOrUnwritableFileFails()
        Assert.False(dataLayer.getAuditlog("session", csvFile, "XYZ", "2024-01-01", "2024-01-31"))
        ' csvFile is a file, so a path beneath it cannot be created. The export reports False
        ' instead of throwing.
        Assert.False(dataLayer.getAuditlog("session", Path.Combine(csvFile, "out.csv"), "RPOS7", "2024-01-01", "2024-01-31"))
    End Sub

    <Fact>
    Public Sub CsvWritesBytesAsHexNullAsEmptyAndQuotesText()
        Execute("create table if not exists csv_check (data bytea, missing text, note text); truncate csv_check")
        Execute("insert into csv_check values ($1, null, $2)", New Byte() {1, 171}, "say ""hi"", then go")
        ' The parameters argument is not used by GetDatareader, so Nothing is enough.
        Dim reader = New classConnection(getLocalData("DBNAME", "LOCAL")).GetDatareader("select data, missing, note from csv_check", Nothing)
        Assert.True(New clsCSVGenerator(reader, csvFile).doProcess())
        ' Bytes 1 and 171 appear as \x01AB. The null column becomes an empty field, and the text
        ' is quoted with its inner quotes doubled.
        Assert.Equal("""\x01AB"",,""say """"hi"""", then go""", File.ReadAllText(csvFile).TrimEnd())
    End Sub
End Class
