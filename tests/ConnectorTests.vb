Imports System.IO
Imports System.Xml.Linq
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>Connector.exe with its database GSTR.mdb (SQLite through the OleDb stand-in) beside it.</summary>
<Collection("programs")>
Public Class ConnectorTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so these fields are set up again for every test.
    ''' appDir is taken from exe, so it must stay declared after it. It is the folder where the
    ''' tests look for GSTR.mdb, op_result.xml and GSTR.log.
    ''' </summary>
    Private ReadOnly exe As String = CopyApp("004_Connector", "Connector.exe")
    Private ReadOnly work As String = NewFolder()
    Private ReadOnly appDir As String = Path.GetDirectoryName(exe)

    ''' <summary>
    ''' SQLite accepts the Access-style brackets and type names such as TEXT(50) and DOUBLE, so this
    ''' schema works on the file the tests query.
    ''' </summary>
    Private Const SCHEMA As String = "CREATE TABLE [gst_sales] ([party] TEXT(50), [invoice_no] TEXT(20), [amount] DOUBLE)"
    ''' <summary>
    ''' Two rows in DataSet XML whose element names match the columns. Tests replace the table name
    ''' in both this and SCHEMA to load other tables.
    ''' </summary>
    Private Const ROWS As String = "<NewDataSet>" &
        "<gst_sales><party>Acme Traders</party><invoice_no>INV-1</invoice_no><amount>1250.5</amount></gst_sales>" &
        "<gst_sales><party>Bharat Steel</party><invoice_no>INV-2</invoice_no><amount>99</amount></gst_sales></NewDataSet>"

    ''' <summary>
    ''' Inputs are written under work, apart from appDir, and C1 checks that a successful import
    ''' deletes them.
    ''' </summary>
    Private Function Write(ByVal name As String, ByVal text As String) As String
        Dim file As String = Path.Combine(work, name)
        System.IO.File.WriteAllText(file, text)
        Return file
    End Function

    ''' <summary>
    ''' As the tests use it, the first argument picks the operation: 1 creates and loads a table
    ''' from a schema file and a data file, 2 exports a table, and 3 drops a comma-separated list of
    ''' tables.
    ''' </summary>
    Private Sub Connector(ByVal ParamArray args() As String)
        Run(exe, Env(), args)
    End Sub

    ''' <summary>
    ''' Reads the database directly with Mono.Data.Sqlite, not through the program. Each row becomes
    ''' its values joined by "|". For example, the INV-1 row gives its party, "INV-1" and "1250.5",
    ''' and the amount 99 gives "99".
    ''' </summary>
    Private Function Query(ByVal sql As String) As List(Of String)
        Dim found As New List(Of String)
        Using cn As New SqliteConnection("Data Source=" & Path.Combine(appDir, "GSTR.mdb"))
            cn.Open()
            Using reader As SqliteDataReader = New SqliteCommand(sql, cn).ExecuteReader()
                While reader.Read()
                    found.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader(i).ToString())))
                End While
            End Using
        End Using
        Return found
    End Function

    ''' <summary>
    ''' Sorted by name so the lists compare in a fixed order; a database with no tables gives an
    ''' empty list.
    ''' </summary>
    Private Function Tables() As List(Of String)
        Return Query("select name from sqlite_master where type = 'table' order by name")
    End Function

    Private Function Result() As XElement
        Return XDocument.Load(Path.Combine(appDir, "op_result.xml")).Root.Element("connector_result")
    End Function

    ''' <summary>
    ''' A missing log reads as empty, so a Contains check fails as an assertion instead of throwing.
    ''' </summary>
    Private Function Log() As String
        Dim file As String = Path.Combine(appDir, "GSTR.log")
        Return If(System.IO.File.Exists(file), System.IO.File.ReadAllText(file), "")
    End Function

    <Fact> Public Sub C1_CreatesTheTableCopiesTheRowsAndDeletesTheInputs()
        Dim schemaFile As String = Write("schema.sql", SCHEMA), dataFile As String = Write("data.xml", ROWS)
        ' The arguments are the operation, the table, the schema file and the data file.
        Connector("1", "gst_sales", schemaFile, dataFile)

        Assert.Equal("true", Result().Element("success").Value)
        Assert.Equal("2", Result().Element("rows_effected").Value)
        Assert.Equal({"Acme Traders|INV-1|1250.5", "Bharat Steel|INV-2|99"}, Query("select * from [gst_sales] order by invoice_no"))
        Assert.False(System.IO.File.Exists(schemaFile))
        Assert.False(System.IO.File.Exists(dataFile))

        ' A table name with a space must work both as an argument and inside the brackets of the
        ' schema.
        Connector("1", "gst sales", Write("spaced.sql", SCHEMA.Replace("[gst_sales]", "[gst sales]")), Write("spaced.xml", ROWS))
        Assert.Equal("true", Result().Element("success").Value)
        Assert.Equal({"Acme Traders|INV-1|1250.5", "Bharat Steel|INV-2|99"}, Query("select * from [gst sales] order by invoice_no"))
    End Sub

    <Fact> Public Sub C2_WritesTheRowsAndTheirSchema()
        Connector("1", "gst_sales", Write("schema.sql", SCHEMA), Write("data.xml", ROWS))
        Dim outDir As String = Directory.CreateDirectory(Path.Combine(work, "ConnUP")).FullName
        Dim outFile As String = Path.Combine(outDir, "Out.xml")
        ' The export is expected to write Out.xsd beside Out.xml, and this operation writes no
        ' op_result.xml.
        Connector("2", "gst_sales", Win(outFile))

        Dim written = XDocument.Load(outFile).Root.Elements().ToList()
        Assert.Equal(2, written.Count)
        ' Rows come back in the order they were inserted, so the second is the INV-2 row.
        Assert.Equal("Bharat Steel", written(1).Element("party").Value)
        Dim schemaText As String = System.IO.File.ReadAllText(Path.Combine(outDir, "Out.xsd"))
        Assert.Contains("name=""amount"" type=""xs:double""", schemaText)
        Assert.False(System.IO.File.Exists(Path.Combine(appDir, "op_result.xml")))
    End Sub

    <Fact> Public Sub C3_DropsTheListedTables()
        Connector("1", "gst_a", Write("a.sql", SCHEMA.Replace("gst_sales", "gst_a")), Write("a.xml", ROWS.Replace("gst_sales", "gst_a")))
        Connector("1", "gst_b", Write("b.sql", SCHEMA.Replace("gst_sales", "gst_b")), Write("b.xml", ROWS.Replace("gst_sales", "gst_b")))
        Connector("1", "gst_c", Write("c.sql", SCHEMA.Replace("gst_sales", "gst_c")), Write("c.xml", ROWS.Replace("gst_sales", "gst_c")))
        Assert.Equal({"gst_a", "gst_b", "gst_c"}, Tables())

        ' One argument holds both names, and only gst_b must remain.
        Connector("3", "gst_a,gst_c")

        Assert.Equal({"gst_b"}, Tables())
    End Sub

    <Fact> Public Sub C4_WrongArgumentsOrNoDatabaseAreLogged()
        Connector("7", "gst_sales")
        Assert.Contains("ErrorDescription = Incorrect arguments specified...!", Log())

        ' Without the database, the log must name both connection methods that were tried and the
        ' file, and the export writes nothing.
        System.IO.File.Delete(Path.Combine(appDir, "GSTR.mdb"))
        Connector("2", "gst_sales", Path.Combine(work, "out.xml"))
        Assert.Contains("Method = connect_oledb, connect_jet", Log())
        Assert.Contains("GSTR.mdb", Log())
        Assert.False(System.IO.File.Exists(Path.Combine(work, "out.xml")))
    End Sub

    <Fact> Public Sub AFailedCopyDropsTheTable()
        ' The data holds buyer elements, but the table's only column is a NOT NULL party, so every
        ' insert fails. The table this run created must then be dropped, and rows_effected must be
        ' 0.
        Connector("1", "gst_sales", Write("schema.sql", "CREATE TABLE [gst_sales] ([party] TEXT(50) NOT NULL)"),
                  Write("data.xml", "<r><gst_sales><buyer>Acme</buyer></gst_sales><gst_sales><buyer>Bharat</buyer></gst_sales></r>"))

        Assert.Equal("false", Result().Element("success").Value)
        Assert.Equal("0", Result().Element("rows_effected").Value)
        Assert.Empty(Tables())
        Assert.Contains("Method = AccessBulkCopy", Log())
    End Sub

    <Fact> Public Sub AnExistingTableIsKeptAndItsRowsReplaced()
        Connector("1", "gst_sales", Write("schema.sql", SCHEMA), Write("data.xml", ROWS))
        ' The table already exists, so this different schema must be ignored: the old columns
        ' stay, the old rows give way to the single new one, and no table check or creation is
        ' logged.
        Connector("1", "gst_sales", Write("schema.sql", "CREATE TABLE [gst_sales] ([other] TEXT)"),
                  Write("data.xml", "<r><gst_sales><party>Chola Mills</party><invoice_no>INV-3</invoice_no><amount>7</amount></gst_sales></r>"))

        Assert.Equal("1", Result().Element("rows_effected").Value)
        Assert.Equal({"Chola Mills|INV-3|7"}, Query("select * from [gst_sales]"))
        Assert.DoesNotContain("check_or_create_table", Log())
    End Sub

    <Fact> Public Sub AMissingSchemaOrDataFileIsRefused()
        Connector("1", "gst_sales", Path.Combine(work, "missing.sql"), Write("data.xml", ROWS))
        Connector("1", "gst_sales", Write("schema.sql", SCHEMA), Path.Combine(work, "missing.xml"))

        ' Split yields one more part than there are matches, so two logged refusals give three
        ' parts.
        Assert.Equal(2, Log().Split({"Incorrect arguments specified...!"}, StringSplitOptions.None).Length - 1)
        Assert.Empty(Tables())
        Assert.False(System.IO.File.Exists(Path.Combine(appDir, "op_result.xml")))
    End Sub
End Class
