<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs Module1.Main with the arguments a user would type, on files made in a temporary folder,
''' and reads the files that come out. The tests change the current directory, the console and the
''' log, so none runs in parallel with another.
''' </summary>
Public Class JobTests
    Implements IDisposable

    Private Const ClientColumns As String = "cln_pk cln_eurn cln_urn_suffix cln_client_id cln_last_name cln_first_name cln_middle_name cln_street cln_city cln_state cln_county cln_zip cln_phone cln_dob cln_dob_estimated cln_gender_cs_def_code cln_race_cs_1_def_code cln_ethnicity_cs_def_code cln_risk_msm cln_risk_idu cln_risk_hetero cln_risk_hemo cln_risk_perinatal cln_risk_transfusion cln_risk_other cln_risk_other_description cln_risk_unknown cln_vital_status cln_date_of_death cln_enrollment_status cln_enrollment_date cln_date_case_closed cln_hiv_status cln_hiv_date cln_hiv_date_est cln_aids_date cln_aids_date_est cln_date_art_first_prescribed cln_pre_art_reason cln_med_allergies cln_notes cln_encrypted_UCI cln_adap_application_date cln_hiv_risk_label cln_birth_gender cln_hispanic_subgroup cln_pacific_subgroup cln_asian_subgroup cln_phone_type cln_mailing_street cln_mailing_city cln_mailing_state cln_mailing_zip cln_mailing_phone_1 cln_mailing_phone_1_type cln_mailing_phone_2 cln_mailing_phone_2_type cln_primary_diagnosis_code cln_primary_diagnosis_date cln_common_notes cln_preferred_name cln_stateno"
    Private Const Identity As String = "first_name last_name dob gender_cs_def_code urn_suffix "
    Private Const ServiceColumns As String = Identity & "srv_pk srv_delete srv_cs_1_def_code srv_date srv_quantity srv_price srv_contract_name srv_category srv_billing_employee srv_billing_start_time srv_billing_end_time srv_receipt_1_date srv_receipt_1_amount srv_receipt_1_source srv_receipt_1_delete srv_receipt_1_is_oop srv_receipt_2_date srv_receipt_2_amount srv_receipt_2_source srv_receipt_2_delete srv_receipt_2_is_oop"
    Private Const Notes As String = " Smith, ""Jr""" & vbLf & "II "
    Private Const AnnClient As String = "cln_pk=c1|cln_eurn=E1|cln_client_id=ID1|cln_first_name=Ann|cln_last_name=Lee|cln_dob=1980-01-02|cln_gender_cs_def_code=F|cln_urn_suffix=1|cln_race_cs_1_def_code=1000001|cln_notes=" & Notes
    Private Const BobClient As String = "cln_pk=c2|cln_eurn=E2|cln_client_id=ID2|cln_first_name=Bob|cln_last_name=Ray|cln_dob=1990-03-04|cln_gender_cs_def_code=M|cln_urn_suffix=2|cln_race_cs_1_def_code=0100000"
    Private Const AnnRef As String = "first_name=Ann|last_name=Lee|dob=1980-01-02|gender_cs_def_code=F|urn_suffix=1|"

    Private ReadOnly _dir As String = Directory.CreateTempSubdirectory("pdi").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' Imports the sample and checks the database that comes out: client and linked rows in order,
    ''' and foreign keys taken from the matched client.
    ''' </summary>
    <Fact>
    Public Sub Csv2mdbLoadsClientsServicesReceiptsAndOtherTables()
        ' Import runs csv2mdb and asserts exit code 0; Database then requires the output zip to
        ' hold a single .mdb entry.
        Dim data As DataSet = Database(Import(Sample()))
        Assert.Equal({"c1", "c2"}, Values(data.Tables("exp_client"), "cln_pk"))
        Dim ann As DataRow = data.Tables("exp_client").Rows(0)
        ' The one race code column of the first client ends up spread over seven cln_race_ Yes/No
        ' columns; this checks each flag in the order listed.
        Assert.Equal({True, False, False, False, False, False, True}, {"white", "black", "asian", "pacific", "indian", "other", "unknown"}.Select(Function(r) CBool(ann("cln_race_" & r))))
        ' The notes must come through exactly, with their leading and trailing spaces, doubled
        ' quotes and line break.
        Assert.Equal(Notes, CStr(ann("cln_notes")))
        Assert.Equal({"c1"}, Values(data.Tables("exp_service"), "srv_cln_fk"))
        ' The service's two numbered receipt column groups become two exp_receipt rows, both
        ' pointing at service s1.
        Assert.Equal({"s1", "s1"}, Values(data.Tables("exp_receipt"), "rcp_srv_fk"))
        Assert.Equal({"10", "20"}, Values(data.Tables("exp_receipt"), "rcp_amount"))
        Assert.Equal({"Dana"}, Values(data.Tables("mtd_employee"), "emp_name"))
    End Sub

    ''' <summary>
    ''' Runs mdb2csv twice, first on the csv2mdb output zip and then on the .mdb extracted from it,
    ''' so both input kinds must give the same CSV entries.
    ''' </summary>
    <Fact>
    Public Sub Mdb2csvWritesClientsAndLinkedTablesFromAZipAndFromTheMdb()
        Dim imported As String = Import(Sample())
        ZipFile.ExtractToDirectory(imported, Path.Combine(_dir, "mdb"))
        ' The second input is the single file extracted from the zip; Assert.Single fails if the
        ' zip held more than the .mdb.
        For Each input As String In {imported, Assert.Single(Directory.GetFiles(Path.Combine(_dir, "mdb")))}
            Dim output As String = input & ".csv.zip"
            Assert.Equal(0, Module1.Main({"mdb2csv", input, output, "cln_client_id"}))
            Using archive As ZipArchive = ZipFile.OpenRead(output)
                ' Order sorts the entry names, so the order in which the job writes them does not
                ' matter.
                Assert.Equal({"exp_client.csv", "exp_receipt.csv", "exp_service.csv", "mtd_employee.csv"}, archive.Entries.Select(Function(e) e.Name).Order())
            End Using
            Dim clients As List(Of Dictionary(Of String, String)) = CsvInZip(output, "exp_client.csv")
            Assert.Equal({"1000001", Notes}, {clients(0)("cln_race_cs_1_def_code"), clients(0)("cln_notes")})
            Dim service As Dictionary(Of String, String) = Assert.Single(CsvInZip(output, "exp_service.csv"))
            ' Take(8) relies on ReadCsv building each dictionary in file column order, so this
            ' checks the leading identity columns and their order as well as their values.
            Assert.Equal({"first_name", "last_name", "gender_cs", "gender_cs_def_code", "dob", "urn_suffix", "match_id", "srv_pk"}, service.Keys.Take(8))
            Assert.Equal({"Ann", "Lee", "", "F", "1980-01-02", "1", "ID1", "s1"}, service.Values.Take(8))
        Next
    End Sub

    ''' <summary>
    ''' The output folder is two levels below the temporary folder and does not exist beforehand, so
    ''' the job has to create it.
    ''' </summary>
    <Fact>
    Public Sub ExtractExpProviderWritesProvidersIntoANewFolder()
        Dim folder As String = Path.Combine(_dir, "providers", "new")
        Assert.Equal(0, Module1.Main({"extractexp_provider", Import(Sample()), folder, ""}))
        Dim provider As Dictionary(Of String, String) = Assert.Single(ReadCsv(File.OpenRead(Path.Combine(folder, "exp_provider.csv"))))
        ' The provider's name is kept, while its source comes out as Default MDB instead of the
        ' imported x.
        Assert.Equal({"Clinic A", "Default MDB"}, {provider("prv_name"), provider("prv_source")})
        ' The pk must parse as a GUID, so the imported p1 is not kept.
        Assert.True(Guid.TryParse(provider("prv_pk"), Nothing))
    End Sub

    <Fact>
    Public Sub WithoutArgumentsRunsTheFixedCsv2mdbJob()
        ' On Linux the job's backslashed paths are plain file names in the current directory.
        File.Copy(Sample(), Path.Combine(_dir, "C:\Dest\Test Practice Export10_11_2022xxx.zip"))
        ' The current directory is process-wide state; restoring it in Finally keeps a failing run
        ' from leaving later tests inside a folder that Dispose deletes.
        Dim previous As String = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(_dir)
        Try
            Assert.Equal(0, Module1.Main({}))
        Finally
            Directory.SetCurrentDirectory(previous)
        End Try
        ' The job's output path, with no extension, is taken as the zip holding the database; the
        ' sample's two clients must be there.
        Assert.Equal(2, Database(Path.Combine(_dir, "C:\Dest\Output\Test Practice Export10_11_2022xxx")).Tables("exp_client").Rows.Count)
    End Sub

    <Fact>
    Public Sub RunsAreLoggedToTheDayFileAndATokenIsFoundAgain()
        Dim zip As String = Sample()
        Module1.Main({"csv2mdb", zip, Path.Combine(_dir, "out.zip"), ""})
        ' The log lives beside the test binaries, one file per month and day; the run logs its
        ' input path as an event_message element.
        Dim log As String = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, $"PDIMdbToCsvConverter_events_{Today.Month}_{Today.Day}.txt"))
        Assert.Contains("<event_message>inputPath: " & zip & "</event_message>", log)
        Dim token As String = "Token-" & Guid.NewGuid().ToString()
        ' The message holds angle brackets and an ampersand, so finding it again checks that XML
        ' escaping in the log round-trips.
        XMLLog.Instance.QueueMessage("tokened event in <C:\A & B>", EventLogEntryType.Warning, token)
        ' Another case misses the recent events in memory, so the token is found in the file.
        Assert.Contains("tokened event in <C:\A & B>", XMLLog.Instance.ReadEventLogByToken(token.ToLower()))
    End Sub

    ''' <summary>
    ''' Feeds rows that break different rules and checks what the job keeps from each file.
    ''' </summary>
    <Fact>
    Public Sub Csv2mdbSkipsWhatFailsAndTranslatesInsuranceAndDependants()
        ' Client c3 has no race code, service s2 names no known client, and mtd_employee has an
        ' emp_badge column; mtd_missing is a file that the template database has no table for.
        Dim data As DataSet = Database(Import(CsvZip("rules.zip",
            {"exp_client", ClientColumns, AnnClient, BobClient, "cln_pk=c3|cln_first_name=Cy"},
            {"exp_service", ServiceColumns, AnnRef & "srv_pk=s1", "first_name=Zed|srv_pk=s2", AnnRef & "srv_pk=s3"},
            {"exp_insurance_assessment", Identity & "ins_as_pk ins_as_cs_1_def_code ins_as_cs_2_def_code ins_as_cs_3_def_code ins_as_other_insurance ins_as_date ins_as_delete ins_as_full_lis ins_as_high_risk_pool", AnnRef & "ins_as_pk=i1|ins_as_cs_1_def_code=2|ins_as_cs_2_def_code=7"},
            {"exp_relations", Identity & "rlt_pk rlt_dependant_cln_fk rlt_dependant_first_name rlt_dependant_last_name rlt_dependant_dob rlt_dependant_gender_cs_def_code rlt_dependant_urn_suffix rlt_relation_type rlt_delete", AnnRef & "rlt_pk=r1|rlt_dependant_first_name=Bob|rlt_dependant_last_name=Ray|rlt_dependant_dob=1990-03-04|rlt_dependant_gender_cs_def_code=M|rlt_dependant_urn_suffix=2|rlt_relation_type=Child"},
            {"mtd_employee", "emp_pk emp_name emp_badge", "emp_pk=e1|emp_name=Dana|emp_badge=7"},
            {"exp_map_client_provider", "map_cl_cln_fk", "map_cl_cln_fk=c1"},
            {"mtd_missing", "x", "x=1"})))
        ' A client without race flags fails and ends exp_client; the clients before it stay.
        Assert.Equal({"c1", "c2"}, Values(data.Tables("exp_client"), "cln_pk"))
        ' An unknown client abandons the rest of its file; the rows before it stay.
        Assert.Equal({"s1"}, Values(data.Tables("exp_service"), "srv_pk"))
        ' The insurance row's cs_1 code 2 becomes the primary insurance code.
        Dim insurance As DataRow = data.Tables("exp_insurance_assessment").Rows(0)
        Assert.Equal("2", CStr(insurance("ins_as_primary_insurance_code")))
        ' The codes 2 and 7 must set exactly these two ins_as_ins_tp_ flags, with every other flag
        ' left False.
        Assert.Equal({"ins_as_ins_tp_medicare", "ins_as_ins_tp_medicare_ab"}, From c In insurance.Table.Columns.Cast(Of DataColumn)() Where c.ColumnName.StartsWith("ins_as_ins_tp_") AndAlso CBool(insurance(c)) Select c.ColumnName)
        ' The relation's index client is matched from its identity columns and its dependant from
        ' the rlt_dependant_ columns, giving c1 and c2.
        Assert.Equal({"c1"}, Values(data.Tables("exp_relations"), "rlt_index_cln_fk"))
        Assert.Equal({"c2"}, Values(data.Tables("exp_relations"), "rlt_dependant_cln_fk"))
        ' A field that the table lacks fails its row.
        Assert.Empty(data.Tables("mtd_employee").Rows)
        ' A linked table that the export writes without identity columns is copied as it is.
        Assert.Equal({"c1"}, Values(data.Tables("exp_map_client_provider"), "map_cl_cln_fk"))
    End Sub

    <Fact>
    Public Sub AnInputOfAnUnknownKindFailsWithItsMessage()
        ' Console.Error is redirected to a StringWriter so the messages can be checked, and
        ' restored in Finally so the other tests write to the real stream again.
        Dim errors As New StringWriter
        Dim previous As TextWriter = Console.Error
        Console.SetError(errors)
        Try
            ' in.txt is never created, so the runs must fail on the extension alone and return 1
            ' before reading any file.
            Assert.Equal(1, Module1.Main({"csv2mdb", Path.Combine(_dir, "in.txt"), Path.Combine(_dir, "out.zip"), ""}))
            Assert.Equal(1, Module1.Main({"mdb2csv", Path.Combine(_dir, "in.txt"), Path.Combine(_dir, "out.zip"), ""}))
        Finally
            Console.SetError(previous)
        End Try
        Assert.Contains("Invalid csv2mdb mode input file extension: in.txt", errors.ToString())
        Assert.Contains("Invalid mdb2csv input file extension: (txt)", errors.ToString())
    End Sub

    ''' <summary>
    ''' Builds the input database from the template, adds rows directly, and checks what mdb2csv
    ''' leaves out and how it translates codes.
    ''' </summary>
    <Fact>
    Public Sub Mdb2csvLeavesOutOrphansAndEmptyTablesAndTranslatesCodes()
        Dim data As New DataSet
        ' The template is read as a DataSet in XML with an inline schema, so its tables and column
        ' types are present before any row is added.
        data.ReadXml(Path.Combine(AppContext.BaseDirectory, "PDI Template.mdb"), XmlReadMode.ReadSchema)
        AddRow(data.Tables("exp_client"), "cln_pk=c1|cln_client_id=ID1|cln_first_name=Ann")
        AddRow(data.Tables("exp_service"), "srv_pk=s1|srv_cln_fk=c1")
        ' s2 points at a client that does not exist, so the export must drop it.
        AddRow(data.Tables("exp_service"), "srv_pk=s2|srv_cln_fk=gone")
        AddRow(data.Tables("exp_diagnosis"), "dgn_pk=d1|dgn_cln_fk=c1|dgn_icd10_code=B20|dgn_definition_name=HIV")
        AddRow(data.Tables("exp_diagnosis"), "dgn_pk=d2|dgn_cln_fk=c1|dgn_definition_name=Flu|dgn_definition_code=J11")
        AddRow(data.Tables("exp_insurance_assessment"), "ins_as_pk=i1|ins_as_cln_fk=c1|ins_as_ins_tp_private=True|ins_as_ins_tp_medicare=True|ins_as_primary_insurance_code=3")
        AddRow(data.Tables("exp_insurance_assessment"), "ins_as_pk=i2|ins_as_cln_fk=c1|ins_as_ins_tp_private=True|ins_as_ins_tp_medicare=True|ins_as_primary_insurance_code=2")
        Dim mdb As String = Path.Combine(_dir, "rules.mdb")
        data.WriteXml(mdb, XmlWriteMode.WriteSchema)

        Dim output As String = Path.Combine(_dir, "rules.zip")
        Assert.Equal(0, Module1.Main({"mdb2csv", mdb, output, "cln_client_id"}))
        Assert.Equal({"s1"}, CsvInZip(output, "exp_service.csv").Select(Function(r) r("srv_pk")))
        ' exp_test has no rows, so no CSV entry is written for it and CsvInZip returns Nothing.
        Assert.Null(CsvInZip(output, "exp_test.csv"))
        Dim diagnoses As List(Of Dictionary(Of String, String)) = CsvInZip(output, "exp_diagnosis.csv")
        ' A diagnosis with an ICD-10 code gets ICD10CM and that code; one without gets an empty
        ' dgn_cs_1 and its definition name as the def code.
        Assert.Equal({"ICD10CM", "B20", "", "Flu"}, {diagnoses(0)("dgn_cs_1"), diagnoses(0)("dgn_cs_1_def_code"), diagnoses(1)("dgn_cs_1"), diagnoses(1)("dgn_cs_1_def_code")})
        ' The primary code comes first, where the import reads it, whether or not it is a flag code.
        Dim insurance As List(Of Dictionary(Of String, String)) = CsvInZip(output, "exp_insurance_assessment.csv")
        ' The first row's primary code 3 is followed by the codes of its two flags, with unused
        ' slots left empty.
        Assert.Equal({"3", "1", "2", ""}, Enumerable.Range(1, 4).Select(Function(i) insurance(0)($"ins_as_cs_{i}_def_code")))
        ' When the primary code, 2, is also one of the flag codes, it is listed once, so only 1
        ' follows it.
        Assert.Equal({"2", "1", "", ""}, Enumerable.Range(1, 4).Select(Function(i) insurance(1)($"ins_as_cs_{i}_def_code")))
    End Sub

    ''' <summary>
    ''' Two clients, a service with two receipts, an employee and a provider.
    ''' </summary>
    Private Function Sample() As String
        ' Rows omit most columns; CsvZip writes empty quoted values for them.
        Return CsvZip("sample.zip",
            {"exp_client", ClientColumns, AnnClient, BobClient},
            {"exp_service", ServiceColumns, AnnRef & "srv_pk=s1|srv_date=2024-05-01|srv_receipt_1_date=2024-05-02|srv_receipt_1_amount=10|srv_receipt_2_date=2024-05-03|srv_receipt_2_amount=20"},
            {"mtd_employee", "emp_pk emp_name", "emp_pk=e1|emp_name=Dana"},
            {"exp_provider", "prv_pk prv_name prv_source", "prv_pk=p1|prv_name=Clinic A|prv_source=x"})
    End Function

    ''' <summary>
    ''' Zips CSV files, each given as its name, its space-separated columns and its rows; a row is
    ''' column=value pairs joined by "|", and every value is written in double quotes.
    ''' </summary>
    Private Function CsvZip(ByVal name As String, ParamArray files As String()()) As String
        ' Each zip gets a folder named after it, so Sample, called in several tests, reuses sample
        ' and sample.zip within a test's own temporary folder.
        Dim folder As String = Path.Combine(_dir, Path.GetFileNameWithoutExtension(name))
        Directory.CreateDirectory(folder)
        For Each csv As String() In files
            Dim columns As String() = csv(1).Split(" "c)
            Dim lines As New List(Of String) From {String.Join(",", columns)}
            For Each row As String In csv.Skip(2)
                Dim values As Dictionary(Of String, String) = Pairs(row)
                ' Every field is quoted, with inner quotes doubled, so values with commas, quotes
                ' or line breaks such as Notes stay one field.
                lines.Add(String.Join(",", columns.Select(Function(c) """" & If(values.ContainsKey(c), values(c), "").Replace("""", """""") & """")))
            Next
            File.WriteAllLines(Path.Combine(folder, csv(0) & ".csv"), lines)
        Next
        Dim zip As String = Path.Combine(_dir, name)
        ' CreateFromDirectory throws if the zip already exists, so each CsvZip name can be used
        ' once per test.
        ZipFile.CreateFromDirectory(folder, zip)
        Return zip
    End Function

    Private Shared Function Pairs(ByVal row As String) As Dictionary(Of String, String)
        ' A pair is split at its first =, so a value may contain =; a pair without = throws, and
        ' so does a repeated column name.
        Return row.Split("|"c).ToDictionary(Function(p) p.Substring(0, p.IndexOf("="c)), Function(p) p.Substring(p.IndexOf("="c) + 1))
    End Function

    ''' <summary>
    ''' Adds a row with the given column=value pairs; Yes/No columns not named are False.
    ''' </summary>
    Private Shared Sub AddRow(ByVal table As DataTable, ByVal row As String)
        ' NewRow leaves each column DBNull or its default; the loop below then sets every Yes/No
        ' column to False unless the pairs name it.
        Dim added As DataRow = table.NewRow()
        For Each c As DataColumn In table.Columns
            If c.DataType Is GetType(Boolean) Then added(c) = False
        Next
        For Each pair As KeyValuePair(Of String, String) In Pairs(row)
            ' Values are given as strings; the DataRow converts them to the column's type, so True
            ' works for a Boolean column.
            added(pair.Key) = pair.Value
        Next
        table.Rows.Add(added)
    End Sub

    ''' <summary>
    ''' Runs csv2mdb on the zip, checks that it succeeded and returns the output zip.
    ''' </summary>
    Private Function Import(ByVal zip As String) As String
        ' ChangeExtension turns sample.zip into sample.out.zip beside the input.
        Dim output As String = Path.ChangeExtension(zip, ".out.zip")
        Assert.Equal(0, Module1.Main({"csv2mdb", zip, output, ""}))
        Return output
    End Function

    ''' <summary>
    ''' The database in a csv2mdb output zip, which must hold only that .mdb.
    ''' </summary>
    Private Shared Function Database(ByVal zip As String) As DataSet
        ' The DataSet is read while the archive is still open, since the entry stream belongs to
        ' it.
        Using archive As ZipArchive = ZipFile.OpenRead(zip)
            Dim entry As ZipArchiveEntry = Assert.Single(archive.Entries)
            Assert.EndsWith(".mdb", entry.Name)
            Dim data As New DataSet
            data.ReadXml(entry.Open(), XmlReadMode.ReadSchema)
            Return data
        End Using
    End Function

    Private Shared Function Values(ByVal table As DataTable, ByVal column As String) As String()
        ' DBNull becomes an empty string through ToString, so missing values compare equal to "".
        Return table.Rows.Cast(Of DataRow)().Select(Function(r) r(column).ToString()).ToArray()
    End Function

    ''' <summary>
    ''' The rows of a CSV file in a zip, or Nothing when the zip has no such file.
    ''' </summary>
    Private Shared Function CsvInZip(ByVal zip As String, ByVal name As String) As List(Of Dictionary(Of String, String))
        Using archive As ZipArchive = ZipFile.OpenRead(zip)
            Dim entry As ZipArchiveEntry = archive.GetEntry(name)
            ' ReadCsv reads the whole entry before Using closes the archive.
            Return If(entry Is Nothing, Nothing, ReadCsv(entry.Open()))
        End Using
    End Function

    Private Shared Function ReadCsv(ByVal stream As Stream) As List(Of Dictionary(Of String, String))
        ' TrimWhiteSpace is off and quoted fields are enabled, so leading spaces and embedded line
        ' breaks are kept as written.
        Using parser As New TextFieldParser(stream) With {.HasFieldsEnclosedInQuotes = True, .TrimWhiteSpace = False}
            parser.SetDelimiters(",")
            Dim headers As String() = parser.ReadFields()
            Dim rows As New List(Of Dictionary(Of String, String))
            Do Until parser.EndOfData
                Dim fields As String() = parser.ReadFields()
                ' Each row maps header to field by position; a row with fewer fields than headers
                ' throws.
                rows.Add(Enumerable.Range(0, headers.Length).ToDictionary(Function(i) headers(i), Function(i) fields(i)))
            Loop
            Return rows
        End Using
    End Function

End Class
