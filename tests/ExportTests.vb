Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFNordeaFactExpNET
Imports Mellaria.SAF.SAFHost
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFCompNET

' Each test runs the jobs through the stand-in host on its own database made from stubs/sample.sql.
Public Class ExportTests

    ''' <summary>
    ''' Each test gets a new instance of this class, so each test gets its own random temp folder
    ''' and database. The export file is named after the database with a .csv extension, and the
    ''' error log sits beside it as ExportFile &amp; ".err".
    ''' </summary>
    Private ReadOnly Database As String = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName, "demo.db")
    Private ReadOnly ExportFile As String = Path.ChangeExtension(Database, "csv")

    ''' <summary>
    ''' Loads sample.sql from the test output folder into the new database, so every test starts
    ''' from the same companies, currencies, invoices and user options.
    ''' </summary>
    Public Sub New()
        Sql(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.sql")))
    End Sub

    ''' <summary>
    ''' Opens a separate short-lived connection for each call and runs the whole text as one batch.
    ''' Tests use it both for the initial data and to change options or the schema between runs.
    ''' </summary>
    Private Sub Sql(ByVal Text As String)
        Using Connection As New SqliteConnection("Data Source=" & Database)
            Connection.Open()
            Call New SqliteCommand(Text, Connection).ExecuteNonQuery()
        End Using
    End Sub

    ' The host's start with Answer on standard input; what it printed.
    Private Function Run(ByVal Answer As String, ByVal ParamArray Args() As String) As String
        ' Console is process-wide, and the assembly turns off parallel test runs so redirections
        ' cannot interleave. Answer feeds the callback's Yes/No question: "y" answers Yes, and ""
        ' answers No, because ReadLine gives Nothing and Trim turns that into "".
        Dim Output As New StringWriter
        Console.SetOut(Output)
        Console.SetIn(New StringReader(Answer))
        ' The host expects database, export file, language, optional selection and then Name=Value
        ' properties, so Args supplies everything after the first two.
        SAFHost.Main({Database, ExportFile}.Concat(Args).ToArray())
        Return Output.ToString()
    End Function

    ''' <summary>
    ''' Document rows start with "1;" and hold the document number in field 4. For example,
    ''' "1;1;;10203040;1001;..." gives "1001".
    ''' </summary>
    Private Function DocumentNumbers() As String()
        Return File.ReadAllLines(ExportFile).Where(Function(Line) Line.StartsWith("1;")).Select(Function(Line) Line.Split(";"c)(4)).ToArray()
    End Function

    <Fact>
    Public Sub SetOptionsSetsTheFileMaskAndKeepsTheDefaults()
        Dim Exporter = CType(New DefaultPlugin, ISAFPluginNET).CreatePlugin("NordeaFactExp2013")
        ParamsValue(Exporter.Properties, "FileMask") = "*.txt"
        ' With no register SetOptions refuses. With one it succeeds and replaces the "*.txt" set
        ' just before with the language's own mask.
        Assert.False(Exporter.SetOptions(Nothing, Nothing))
        Assert.True(Exporter.SetOptions(New HostConnect(Database).InitObject("SDInvoice", "", "", "", SAFRecordSetType.rtForwardOnly), Nothing))
        Assert.Equal("Nordea export file 2013 (*.csv)|*.csv", ParamsValue(Exporter.Properties, "FileMask"))
        Assert.Equal("Normal", ParamsValue(Exporter.Properties, "Mode"))
        Assert.Equal("Ask", ParamsValue(Exporter.Properties, "ErrResponse"))
    End Sub

    <Fact>
    Public Sub ExportByRegistryNumberWritesTheFileAndStoresTheBatchNumber()
        ' The first export uses batch number 1 in the header. The footer
        ' "9;3;1184,25;1;-100,25;2;1284,50" counts the rows: three rows totalling 1234,50 + 50,00
        ' − 100,25 = 1184,25, one credit of −100,25 and two debits of 1284,50.
        Assert.Contains("Data exported successfully", Run("", "EN", "1,2,3"))
        Assert.Equal({"0;1;1234567;1;EUR;" & Today.ToString("yyyyMMdd") & ";1",
                      "1;1;;10203040;1001;20260305;1;20260404;1234,50;;;;;;;;;;",
                      "1;1;;10203040;1002;20260306;1;20260405;50,00;;;;;;;;;;",
                      "1;1;;10203040;1003;20260309;2;;-100,25;;;;;;;;;;",
                      "9;3;1184,25;1;-100,25;2;1284,50"}, File.ReadAllLines(ExportFile))
        ' "y" answers the overwrite question, since the file from the previous run is still there.
        ' The header's second field rising to 2 shows the batch number was kept between runs.
        Run("y", "EN", "7")
        Assert.StartsWith("0;2;1234567;3;USD;", File.ReadAllText(ExportFile))
        ' An AgreementNumber property passed on the command line replaces the header's fourth
        ' field, which is otherwise 3 for the USD invoice and 1 for the EUR ones.
        Run("y", "EN", "1", "AgreementNumber=77")
        Assert.StartsWith("0;3;1234567;77;EUR;", File.ReadAllText(ExportFile))
    End Sub

    <Fact>
    Public Sub ExportByFactoringCodePutsTheCodeThirdAndNeedsItsField()
        ' This option switches the third row field from the company's registry number to its
        ' factoring code, leaving the fourth field empty.
        Sql("INSERT INTO useroption VALUES (0, 'Export', 'SDInvoice.NordeaFactExportUseRegNo', 'False')")
        Run("", "EN", "4")
        Assert.Equal("1;1;NF200;;1004;20260310;1;20260409;320,00;;;;;;;;;;", File.ReadAllLines(ExportFile)(1))
        ' The file is deleted first so the final assertion shows that the refused run wrote
        ' nothing.
        File.Delete(ExportFile)
        Sql("ALTER TABLE grcompany DROP COLUMN U_NordeaFactCode")
        Assert.Contains("Nordea factoring code field is missing", Run("", "EN", "4"))
        Assert.False(File.Exists(ExportFile))
    End Sub

    <Fact>
    Public Sub MissingCodesGoToTheErrorLogAndTheDialogInsteadOfAFile()
        ' An existing log line checks that new errors are appended to the log and do not replace
        ' it.
        File.WriteAllText(ExportFile & ".err", "earlier" & vbNewLine)
        Dim Shown As New List(Of String)
        ' The messages dialog is modal, so this timer records and closes each open one; otherwise
        ' Run would not return.
        Dim Closer As New Timer With {.Interval = 300}
        AddHandler Closer.Tick, Sub()
                                    For Each Dialog In Application.OpenForms.OfType(Of frmImpMessagesBase)().ToList()
                                        Shown.Add(Dialog.Messages)
                                        Dialog.Close()
                                    Next
                                End Sub
        Closer.Start()
        Run("", "EN", "1,4,5,6")
        Sql("INSERT INTO useroption VALUES (0, 'Export', 'SDInvoice.NordeaFactExportUseRegNo', 'False')")
        Run("", "EN", "4,6")
        Closer.Stop()
        Assert.False(File.Exists(ExportFile))
        Assert.Equal({"Registry number for BALTIC is empty", "Nordea factoring code for CORVUS is empty"}, Shown)
        Dim Log = File.ReadAllLines(ExportFile & ".err")
        ' Lines starting with "******" are skipped, so only the messages themselves are compared.
        Assert.Equal({"earlier", "Registry number for BALTIC is empty", "Nordea factoring code for CORVUS is empty"}, Log.Where(Function(Line) Not Line.StartsWith("******")))
    End Sub

    <Fact>
    Public Sub RefusedExportsWriteNoFile()
        ' A client code of eight characters is refused. With no user options left, the same length
        ' message appears, so a missing code fails that check too.
        Sql("UPDATE useroption SET Value = '12345678'")
        Assert.Contains("not greater than 7 positions", Run("", "EN", "1"))
        Sql("DELETE FROM useroption")
        Assert.Contains("not greater than 7 positions", Run("", "EN", "1"))
        Sql("INSERT INTO useroption VALUES (0, 'Export', 'SDInvoice.NordeaFactClientCode', '1234567')")
        ' A filter matching no invoice gives the no-data message in the chosen language.
        Assert.Contains("Report has no data.", Run("", "EN", "ID=99"))
        Assert.Contains("Andmed puuduvad.", Run("", "EE", "ID=99"))
        Assert.Contains("Documents with different currencies are selected", Run("", "EN", "1,7"))
        Assert.False(File.Exists(ExportFile))
        File.WriteAllText(ExportFile, "kept")
        ' With no answer on input the overwrite question gets No, so the earlier file stays
        ' untouched.
        Assert.Contains("File already exists. Overwrite?", Run("", "EN", "1"))
        Assert.Equal("kept", File.ReadAllText(ExportFile))
    End Sub

    <Fact>
    Public Sub AnErrorInsideTheExportIsLoggedAndShownAndTheBatchNumberKept()
        Dim Output = Run("", "EN", "8")
        ' The log's second line holds the error text, which must also appear in what the host
        ' printed.
        Dim Logged = File.ReadAllLines(ExportFile & ".err")(1)
        Assert.NotEmpty(Logged)
        Assert.Contains(Logged, Output)
        Assert.False(File.Exists(ExportFile))
        ' A later export still starts at batch 1, so the failed export did not use up a number.
        Run("", "EN", "1")
        Assert.StartsWith("0;1;", File.ReadAllText(ExportFile))
    End Sub

    <Fact>
    Public Sub EachFormOfSelectionExportsJustItsRecords()
        ' "1,3" is passed as an array of IDs, "2" as one integer and the comparison text as a
        ' filter. With no selection at all, every remaining invoice is exported.
        Run("", "EN", "1,3")
        Assert.Equal({"1001", "1003"}, DocumentNumbers())
        Run("y", "EN", "2")
        Assert.Equal({"1002"}, DocumentNumbers())
        Run("y", "EN", "TotalAmount < 100 AND CurrencyID = 1")
        Assert.Equal({"1002", "1003", "1006"}, DocumentNumbers())
        Sql("DELETE FROM sdinvoice WHERE ID > 3")
        Run("y", "EN")
        Assert.Equal({"1001", "1002", "1003"}, DocumentNumbers())
    End Sub

End Class
