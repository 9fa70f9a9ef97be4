' Converts client data between an Access database, built from a template file next to the
' executable, and a zip of per-table CSV files, in one of three modes picked by the first
' argument. mdb2csv reads every exp_ and mtd_ table over OLE DB and turns each row into CSV
' columns, putting client identity columns (names, DOB, gender, URN suffix, optional match id) in
' place of client foreign keys. csv2mdb unzips such files and loads exp_client first through DAO,
' building a map from client identity to primary key. It then loads every other file, resolving
' identity columns back to client keys, and zips the filled database. extractexp_provider writes
' only exp_provider.csv. Messages go to the console and to the XMLLog queue, which Main flushes at
' the end of every run.
Option Strict On

Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Data.OleDb
Imports Microsoft.Office.Interop.Access
Imports CwCsvHelper

Module Module1
    ''' <summary>
    ''' Passed as the second constructor argument of every CwCsvDiskWriter created in this module,
    ''' both for the row writer and for the temporary copy in RewriteCsvFileWithMissingHeaders.
    ''' </summary>
    Public Const CsvWriterBufferSize As Integer = 512

    ''' <summary>
    ''' Identity of a client used as a dictionary key in csv2mdb mode. Exported CSV rows carry these
    ''' five values instead of a client primary key, and ProcessClientCsvFile maps each identity to
    ''' the cln_pk read from exp_client.csv, so TranslateCsvData can turn the identity columns back
    ''' into a foreign key.
    ''' </summary>
    Public Structure ClientRefRecord
        Public FirstName As String
        Public LastName As String
        Public DOB As String
        Public GenderRPK As String
        Public URNSuffix As String

        ''' <summary>
        ''' Every field must be non-Nothing, because Equals and GetHashCode call ToLower on the
        ''' names and the suffix.
        ''' </summary>
        Public Sub New(ByVal pFirstName As String, ByVal pLastName As String, ByVal pDOB As String, ByVal pGenderRPK As String, ByVal pURNSuffix As String)
            With Me
                .FirstName = pFirstName
                .LastName = pLastName
                .DOB = pDOB
                .GenderRPK = pGenderRPK
                .URNSuffix = pURNSuffix
            End With
        End Sub

        ''' <summary>
        ''' Names and URN suffix compare without regard to case, while DOB and GenderRPK must match
        ''' exactly. For example "Ann"/"LEE" equals "ann"/"Lee" when DOB, gender and suffix are
        ''' identical, but two different spellings of the same date do not match.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal o As Object) As Boolean
            ' Comparison with an object of another type raises an exception instead of returning
            ' False, so this key must only be mixed with other ClientRefRecord values.
            If o.GetType IsNot Me.GetType Then Throw New Exception("Illegal type for comparison: " & o.GetType.ToString())
            Return CType(o, ClientRefRecord).FirstName.ToLower() = Me.FirstName.ToLower() AndAlso CType(o, ClientRefRecord).LastName.ToLower() = Me.LastName.ToLower() AndAlso CType(o, ClientRefRecord).DOB = Me.DOB AndAlso CType(o, ClientRefRecord).GenderRPK = Me.GenderRPK AndAlso CType(o, ClientRefRecord).URNSuffix.ToLower() = Me.URNSuffix.ToLower()
        End Function

        ''' <summary>
        ''' Built from the same fields as Equals, with the same case rules, so equal keys hash alike.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return (FirstName.ToLower() & "|" & LastName.ToLower() & "|" & DOB & "|" & GenderRPK & "|" & URNSuffix.ToLower()).GetHashCode()
        End Function
    End Structure

    ''' <summary>
    ''' One target row for the Access database: the table to open and a map from column name to text
    ''' value. A single CSV row can yield several of these, as exp_service rows do for their
    ''' receipts.
    ''' </summary>
    Public Structure CSVRowTranslation
        Public TableName As String
        Public Vals As Dictionary(Of String, String)

        Public Sub New(ByVal pTableName As String, ByVal pVals As Dictionary(Of String, String))
            With Me
                .TableName = pTableName
                .Vals = pVals
            End With
        End Sub
    End Structure

    ''' <summary>
    ''' Cache from the OLE DB column DATA_TYPE numbers to the type names compared in
    ''' MdbFieldDataTypeIsWrappedInQuotes; built on first use by the MDBDataTypes property.
    ''' </summary>
    Private _MDBDataTypes As Dictionary(Of Integer, String)

    ''' <summary>
    ''' Set only when Main runs with fewer than four arguments; WriteDebug writes nothing unless it
    ''' is True.
    ''' </summary>
    Private _useDebug As Boolean = False

    ''' <summary>
    ''' Arguments are mode, input path, output path and the exp_client column used as match id.
    ''' Returns 0 on success and 1 when any exception reaches this method; errors that lower methods
    ''' catch and report themselves do not change the exit code.
    ''' </summary>
    Public Function Main(ByVal args As String()) As Integer
        Try
            Dim mode As String
            Dim inputPath As String
            Dim outputPath As String
            Dim matchIDField As String

            ' With fewer than four arguments the run switches on debug logging and uses fixed
            ' csv2mdb paths instead of the command line.
            If args.Length < 4 Then
                _useDebug = True
                mode = "csv2mdb"
                inputPath = "C:\Dest\Test Practice Export10_11_2022xxx.zip"
                outputPath = "C:\Dest\Output\Test Practice Export10_11_2022xxx"
            Else
                ' Mode is lowercased, so "MDB2CSV" and "mdb2csv" pick the same branch.
                mode = args(0).ToLower
                inputPath = args(1)
                outputPath = args(2)
                matchIDField = args(3)
            End If

            writeMessage("inputPath: " & inputPath)
            writeMessage("outputPath: " & outputPath)

            ' The third argument is only used by mdb2csv mode; csv2mdb resolves clients by
            ' identity alone, and extractexp_provider writes no identity columns.
            If mode = "mdb2csv" Then
                MdbToCsv(inputPath, outputPath, matchIDField)
            ElseIf mode = "csv2mdb" Then
                CsvToMdb(inputPath, outputPath)
            ElseIf mode = "extractexp_provider" Then
                ExtractExpProvider(inputPath, outputPath)
            Else
                Throw New Exception("mode must be csv2mdb, mdb2csv, Or Extractexp_provider. mode was: " & args(0))
            End If

            writeMessage("processing complete")

            Return 0
        Catch ex As Exception
            ' Message and stack trace are written to standard error and queued in the log before
            ' the exit code 1 is returned.
            Dim errString = "Error: " & ex.Message & vbCrLf
            errString &= "Stack Trace: " & ex.StackTrace & vbCrLf
            reportError(errString)

            Return 1
        Finally
            ' Runs on success and failure alike, so queued messages are written out and old log
            ' files pruned before the process exits.
            flushLog()
            XMLLog.Instance.deleteOutOfDateLogFiles()
        End Try
    End Function

    ''' <summary>
    ''' Debug output goes through writeMessage, so it reaches both the console and the log only when
    ''' _useDebug was set in Main.
    ''' </summary>
    Public Sub WriteDebug(ByVal msg As String)
        If _useDebug Then
            writeMessage(msg)
        End If
    End Sub

    '***************************************************************************************************************************
    '***************************************************************************************************************************
    '******************************** All functionality for the csv2mdb functionality mode****************************************
    '***************************************************************************************************************************
    Public Sub CsvToMdb(ByVal inputPath As String, ByVal zipOutputPath As String)
        ' Builds a fresh copy of the template database from a zip of CSV files and zips it to
        ' zipOutputPath. Clients are loaded first so their keys are known when the other files are
        ' translated; each later file then opens and closes the database on its own, and the
        ' method waits for the Access lock file to disappear before zipping. Temporary folders are
        ' named with new GUIDs so concurrent runs in the same directories do not collide.
        If Path.GetExtension(inputPath).ToUpper <> ".ZIP" Then Throw New Exception("Invalid csv2mdb mode input file extension: " & Path.GetFileName(inputPath))
        If Not File.Exists(PDITemplatePath) Then Throw New Exception("PDI Template file was not found at: " & PDITemplatePath)

        writeMessage("Extracting zip file")
        ' The CSVs are extracted into a new GUID-named folder beside the input zip, so the
        ' extraction never meets existing files.
        Dim importDataDir As String = Path.GetDirectoryName(inputPath)
        Dim importDataDirUnzipDir As String = Path.Combine(importDataDir, Guid.NewGuid.ToString)
        ZipFile.ExtractToDirectory(inputPath, importDataDirUnzipDir)
        writeMessage("Successfully extracted zip file to " & importDataDirUnzipDir)

        ' The database goes into its own GUID-named folder beside the output zip, named after the
        ' zip, so that folder can later be zipped whole and deleted; e.g. output "X.zip" gives
        ' "<dir>\<guid>\X.mdb".
        Dim mdbPath As String = Path.Combine(Path.GetDirectoryName(zipOutputPath), Guid.NewGuid.ToString, Path.GetFileNameWithoutExtension(zipOutputPath) & ".mdb")
        Directory.CreateDirectory(Path.GetDirectoryName(mdbPath))
        writeMessage("Checking to see if the mdb file exists")
        ' Read-only attributes are cleared before deleting, since File.Delete refuses read-only
        ' files.
        If File.Exists(mdbPath) Then
            writeMessage("Mdb file exists. Deleting it.")
            File.SetAttributes(mdbPath, FileAttributes.Normal)
            File.Delete(mdbPath)
            writeMessage("Mdb file deleted.")
        End If

        ' The template supplies every table and column; the import only adds rows, so any table
        ' named by a CSV must already exist in the template.
        File.Copy(PDITemplatePath, mdbPath)
        File.SetAttributes(mdbPath, FileAttributes.Normal)

        ' exp_client.csv is required: it is read before anything else because every other file
        ' resolves its client foreign keys through the returned identity map.
        Dim clientCsvPath As String = Path.Combine(importDataDirUnzipDir, "exp_client.csv")
        Dim clientRefs As Dictionary(Of ClientRefRecord, String) = ProcessClientCsvFile(clientCsvPath, mdbPath)

        ' Every top-level file in the extracted folder is treated as a table whose name is its
        ' file name without extension.
        Dim files = Directory.GetFiles(importDataDirUnzipDir)

        For Each csvFilePath In files
            ' The client file was already loaded above and is skipped here by a case-insensitive
            ' name check.
            If Path.GetFileNameWithoutExtension(csvFilePath).ToUpper() <> "EXP_CLIENT" Then
                writeMessage("Processing csv file " & Path.GetFileName(csvFilePath))
                ProcessCsvFile(csvFilePath, mdbPath, clientRefs)
                writeMessage("Successfully processed csv file " & Path.GetFileName(csvFilePath))
            End If
        Next

        ' The extracted CSVs are no longer needed once every file has been loaded.
        CleanUpDir(importDataDirUnzipDir)

        ' An earlier output zip is removed, since ZipFile.CreateFromDirectory refuses to overwrite
        ' an existing file.
        If File.Exists(zipOutputPath) Then
            File.SetAttributes(zipOutputPath, FileAttributes.Normal)
            File.Delete(zipOutputPath)
        End If

        writeMessage("writing zip file: " & zipOutputPath)
        ' Start time is kept only to log how long the lock-file wait took.
        Dim ldbStartTime As DateTime = DateTime.Now
        ' Polls once per second until the .ldb lock file beside the database is gone, trying to
        ' delete it each time; delete failures are ignored because the file is still held, and the
        ' loop only ends once the file no longer exists.
        While File.Exists(Path.Combine(Path.GetDirectoryName(mdbPath), Path.GetFileNameWithoutExtension(mdbPath) & ".ldb")) 'Needs to run because Access does cleanup tasks when we close the connection
            Threading.Thread.Sleep(1000)
            Try
                File.Delete(Path.Combine(Path.GetDirectoryName(mdbPath), Path.GetFileNameWithoutExtension(mdbPath) & ".ldb"))
            Catch ex As Exception

            End Try
        End While

        writeMessage("LDB took " & DateTime.Now.Subtract(ldbStartTime).ToString)

        ' The zip holds the contents of the GUID folder, which is the database and anything still
        ' left beside it.
        ZipFile.CreateFromDirectory(Path.GetDirectoryName(mdbPath), zipOutputPath)
        CleanUpDir(Path.GetDirectoryName(mdbPath))
    End Sub

    ''' <summary>
    ''' Loads exp_client.csv into the exp_client table row by row and returns a map from each
    ''' client's identity to its cln_pk. A failure is reported and ends the load, but the map built
    ''' so far is still returned, and CsvToMdb goes on with the other files.
    ''' </summary>
    Public Function ProcessClientCsvFile(ByVal clientCsvPath As String, ByVal mdbOutputPath As String) As Dictionary(Of ClientRefRecord, String)
        writeMessage("processing client file: " & clientCsvPath)
        Dim tableName As String = "exp_client"
        Dim clientRefs As New Dictionary(Of ClientRefRecord, String)

        ' A new DAO engine per call; FreeLocks on it in Finally releases its locks before the next
        ' file opens the same database.
        Dim mdbEngine As New DAO.DBEngine
        Dim mdbDB As DAO.Database = Nothing
        Dim recordSets As New Dictionary(Of String, DAO.Recordset)
        Try
            mdbDB = mdbEngine.OpenDatabase(mdbOutputPath)

            ' Rows are read with comma separators; column values are taken by header name through
            ' TranslateClientCsvData.
            Using csvReader As New CwCsvReader(clientCsvPath, ",")
                Do While csvReader.ReadRow()
                    Dim clientValues As Dictionary(Of String, String) = TranslateClientCsvData(csvReader)
                    writeMessage("Processing client with eurn " & clientValues("cln_eurn"))
                    ' The identity key is built from the translated values, so cln_gender here
                    ' holds the CSV's cln_gender_cs_def_code value, matching the
                    ' gender_cs_def_code column that other tables carry.
                    Dim clientRef As New ClientRefRecord(clientValues("cln_first_name"), clientValues("cln_last_name"), clientValues("cln_dob"), clientValues("cln_gender"), clientValues("cln_urn_suffix"))
                    ' Indexer assignment rather than Add, so a later client with the same identity
                    ' replaces the earlier key instead of raising; that later key is the one other
                    ' tables resolve to.
                    clientRefs(clientRef) = clientValues("cln_pk")

                    ' The recordset is opened once, on the first row, and reused for every row;
                    ' the map also lets Finally close it.
                    If Not recordSets.ContainsKey(tableName.ToUpper) Then
                        recordSets(tableName.ToUpper) = mdbDB.OpenRecordset(tableName)
                    End If

                    Try
                        recordSets(tableName.ToUpper).AddNew()
                        For Each k As String In clientValues.Keys
                            ' Empty CSV cells are not assigned, so those fields keep whatever
                            ' value a new record gets from the template table, usually Null or a
                            ' column default.
                            If clientValues(k) <> "" Then
                                recordSets(tableName.ToUpper).Fields(k).Value = clientValues(k)
                            End If
                        Next

                        recordSets(tableName.ToUpper).Update()
                    Catch ex As Exception
                        ' The error is reported with the client's EURN and rethrown, so the outer
                        ' handler reports it again and the read loop stops at this row.
                        reportError("Error processing client with eurn: " & clientValues("cln_eurn") & " in export table: " & tableName & " Error Details: " & ex.Message)
                        Throw ex
                    End Try

                    writeMessage("Successfully processed client with eurn " & clientValues("cln_eurn"))
                Loop

                csvReader.Finish()
            End Using
        Catch ex As Exception
            ' Swallows the failure after reporting it; the caller gets the partial identity map,
            ' including the client whose insert failed, since it was added to the map before the
            ' insert.
            reportError("Error processing record in export table: " & tableName & " Error Details: " & ex.Message)
        Finally
            ' Runs even after a failure, so the recordsets and the database are closed and locks
            ' held by this engine are released before the next file opens the same database.
            For Each k As String In recordSets.Keys
                recordSets(k).Close()
            Next

            If mdbDB IsNot Nothing Then mdbDB.Close()
            mdbEngine.FreeLocks()
        End Try

        ' Returned even after a failure, so CsvToMdb still imports other tables, but rows for
        ' clients not in this map will fail their lookup.
        Return clientRefs
    End Function

    ''' <summary>
    ''' Imports one non-client CSV file into the tables its rows translate to. Each CSV row goes
    ''' through TranslateCsvData, which may yield several target rows, and each is added as a new
    ''' record in its table. A failure on any record stops this file, and the method finally waits
    ''' for the Access lock file to clear before returning.
    ''' </summary>
    Public Sub ProcessCsvFile(ByVal csvFilePath As String, ByVal mdbOutputPath As String, ByVal clientRefs As Dictionary(Of ClientRefRecord, String))
        writeMessage("processing csv file: " & csvFilePath)

        ' The table name comes from the file name, e.g. "exp_test.csv" gives "exp_test";
        ' TranslateCsvData picks its column mapping from it.
        Dim tableName As String = Path.GetFileNameWithoutExtension(csvFilePath)

        ' Counts target records, not CSV lines, so receipts produced from an exp_service row each
        ' take their own number in the log.
        Dim recCount As Integer = 1

        ' A separate engine and database handle for every file; Finally closes them so the lock is
        ' released before the next file.
        Dim mdbEngine As New DAO.DBEngine
        Dim mdbDB As DAO.Database = Nothing
        Dim recordSets As New Dictionary(Of String, DAO.Recordset)

        Try
            mdbDB = mdbEngine.OpenDatabase(mdbOutputPath)

            Using csvReader As New CwCsvReader(csvFilePath, ",")


                Do While csvReader.ReadRow()
                    ' Client identity is resolved here; if a row names a client that is not in
                    ' clientRefs, the dictionary lookup raises, the outer handler reports it, and
                    ' the rest of the file is not imported.
                    Dim translations As List(Of CSVRowTranslation) = TranslateCsvData(tableName, csvReader, clientRefs)
                    For Each translation As CSVRowTranslation In translations
                        ' Recordsets are keyed by the uppercased table name, so a table reached
                        ' through several translations, like exp_receipt, is opened once.
                        If Not recordSets.ContainsKey(translation.TableName.ToUpper) Then
                            recordSets(translation.TableName.ToUpper) = mdbDB.OpenRecordset(translation.TableName)
                        End If

                        writeMessage("Processing record " & recCount)
                        Dim lastFieldAttempted As String = ""
                        Dim lastValueLength As Integer
                        Try
                            recordSets(translation.TableName.ToUpper).AddNew()
                            For i = 0 To translation.Vals.Keys.Count - 1
                                ' Extra diagnostics for files whose path contains MTD_EMPLOYEE in
                                ' any case: each field's name and DAO type number is logged before
                                ' its value is set, empty values included.
                                If csvFilePath.ToUpper.IndexOf("MTD_EMPLOYEE") >= 0 Then
                                    writeMessage("Doing emp field # " & i & ". " & recordSets(translation.TableName.ToUpper).Fields(translation.Vals.Keys(i)).Name & " (" & recordSets(translation.TableName.ToUpper).Fields(translation.Vals.Keys(i)).Type & ")")
                                End If
                                ' Only non-empty values are written, and the field name and value
                                ' length are recorded first so the error report below can name the
                                ' field being set when the assignment failed.
                                If translation.Vals(translation.Vals.Keys(i)) <> "" Then
                                    lastFieldAttempted = translation.Vals.Keys(i)
                                    lastValueLength = translation.Vals(translation.Vals.Keys(i)).Length
                                    recordSets(translation.TableName.ToUpper).Fields(translation.Vals.Keys(i)).Value = translation.Vals(translation.Vals.Keys(i))
                                End If
                            Next

                            ' Update commits the new record; without it the AddNew row would be
                            ' discarded when the recordset moves or closes.
                            recordSets(translation.TableName.ToUpper).Update()
                        Catch ex As Exception
                            reportError("Error processing record: " & recCount & " in export table: " & translation.TableName & " Error Details: " & ex.Message)
                            reportError("Last attempted field: " & lastFieldAttempted & " Value Length: " & lastValueLength)
                            ' A failed row ends this file. Exit Do leaves the read loop, so the
                            ' remaining rows of the file are not imported. The recordsets are
                            ' still closed in Finally, and CsvToMdb goes on to the next file.
                            Exit Do
                        End Try
                        recCount += 1
                    Next
                Loop

                csvReader.Finish()
            End Using

            writeMessage("Passed processCSV")
        Catch ex As Exception
            ' Reached for translation errors, such as a client identity not in the map, and for
            ' open or read failures; the message names the file's table, not the target table.
            reportError("Error processing record in export table: " & tableName & " Error Details: " & ex.Message)
        Finally
            ' Closed here so that a failure also releases the database and its lock file.
            For Each k As String In recordSets.Keys
                recordSets(k).Close()
            Next

            If mdbDB IsNot Nothing Then mdbDB.Close()
            mdbEngine.FreeLocks()
        End Try

        ' Same lock-file wait as in CsvToMdb: the next file opens the same database, so this
        ' returns only once the .ldb file beside it is gone.
        While File.Exists(Path.Combine(Path.GetDirectoryName(mdbOutputPath), Path.GetFileNameWithoutExtension(mdbOutputPath) & ".ldb")) 'Needs to run because Access does cleanup tasks when we close the connection
            Threading.Thread.Sleep(1000)
            Try
                File.Delete(Path.Combine(Path.GetDirectoryName(mdbOutputPath), Path.GetFileNameWithoutExtension(mdbOutputPath) & ".ldb"))
            Catch ex As Exception

            End Try
        End While
    End Sub

    '***************************************************************************************************************************
    '***************************************************************************************************************************
    '******************************** All functionality for the ProcessCsvFile subroutine****************************************
    '***************************************************************************************************************************
    Public Sub ProcessCsvFile_old(ByVal csvFilePath As String, ByVal mdbConn As OleDbConnection, ByVal clientCsvPath As String)

    End Sub

    ''' <summary>
    ''' Removes the ten ASCII digits by ten successive replacements and keeps every other character
    ''' in order, e.g. "A12b3" gives "Ab".
    ''' </summary>
    Public Function RemoveDigits(ByVal s As String) As String
        Dim retval As String = s.Replace("1", "")
        retval = retval.Replace("2", "")
        retval = retval.Replace("3", "")
        retval = retval.Replace("4", "")
        retval = retval.Replace("5", "")
        retval = retval.Replace("6", "")
        retval = retval.Replace("7", "")
        retval = retval.Replace("8", "")
        retval = retval.Replace("9", "")
        retval = retval.Replace("0", "")
        Return retval
    End Function

    ''' <summary>
    ''' Each race helper reads one position of the flag string built by CreateRaceFlagString and
    ''' returns "True" or "False" as text. Position 0 is white, then black, asian, pacific, indian
    ''' and other; a string shorter than the position read makes Substring raise.
    ''' </summary>
    Public Function CsvClnRaceWhite(ByVal raceFlags As String) As String
        Return (raceFlags.Substring(0, 1) = "1").ToString()
    End Function

    Public Function CsvClnRaceBlack(ByVal raceFlags As String) As String
        Return (raceFlags.Substring(1, 1) = "1").ToString()
    End Function

    Public Function CsvClnRaceAsian(ByVal raceFlags As String) As String
        Return (raceFlags.Substring(2, 1) = "1").ToString()
    End Function

    Public Function CsvClnRacePacific(ByVal raceFlags As String) As String
        Return (raceFlags.Substring(3, 1) = "1").ToString()
    End Function

    Public Function CsvClnRaceIndian(ByVal raceFlags As String) As String
        Return (raceFlags.Substring(4, 1) = "1").ToString()
    End Function

    Public Function CsvClnRaceOther(ByVal raceFlags As String) As String
        Return (raceFlags.Substring(5, 1) = "1").ToString()
    End Function

    Public Function CsvClnRaceUnknown(ByVal raceFlags As String) As String
        ' The unknown flag is the seventh character and is the only one checked for length, so a
        ' six-character string gives "False" here instead of raising; e.g. "0100001" gives black
        ' and unknown True.
        Return (raceFlags.Length > 6 AndAlso raceFlags.Substring(6, 1) = "1").ToString()
    End Function

    ''' <summary>
    ''' True for exp_ tables other than client, attachments, provider, receipt and the client-provider
    ''' map, and false for mtd_ tables. Every table this returns True for must have the identity
    ''' columns in its CSV; the export writes none for the five tables left out.
    ''' </summary>
    Public Function TableRefersToClientRecord(ByVal tableName As String) As Boolean
        ' Lowercased first, so table names in any case are tested the same way.
        Dim table As String = tableName.ToLower
        Return table.StartsWith("exp_") AndAlso table <> "exp_client" AndAlso table <> "exp_attachments" AndAlso table <> "exp_provider" AndAlso table <> "exp_receipt" AndAlso table <> "exp_map_client_provider"
    End Function

    ''' <summary>
    ''' Maps one exp_client.csv row to the column names of the exp_client table, the reverse of the
    ''' exp_client case of TranslateMDBData. Insertion order becomes the order fields are set in
    ''' ProcessClientCsvFile, and each key must be a field of the table, since every non-empty value
    ''' is assigned to the field of that name.
    ''' </summary>
    Public Function TranslateClientCsvData(ByVal reader As CwCsvReader) As Dictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)

        retval.Add("cln_pk", reader.GetField("cln_pk"))
        retval.Add("cln_eurn", reader.GetField("cln_eurn"))
        retval.Add("cln_urn_suffix", reader.GetField("cln_urn_suffix"))
        retval.Add("cln_client_id", reader.GetField("cln_client_id"))
        retval.Add("cln_last_name", reader.GetField("cln_last_name"))
        retval.Add("cln_first_name", reader.GetField("cln_first_name"))
        retval.Add("cln_middle_name", reader.GetField("cln_middle_name"))
        retval.Add("cln_street", reader.GetField("cln_street"))
        retval.Add("cln_city", reader.GetField("cln_city"))
        retval.Add("cln_state", reader.GetField("cln_state"))
        retval.Add("cln_county", reader.GetField("cln_county"))
        retval.Add("cln_zip", reader.GetField("cln_zip"))
        retval.Add("cln_phone", reader.GetField("cln_phone"))
        retval.Add("cln_dob", reader.GetField("cln_dob"))
        retval.Add("cln_dob_estimated", reader.GetField("cln_dob_estimated"))
        ' The CSV's coded gender column fills the table's cln_gender, which is also the gender
        ' part of the identity key.
        retval.Add("cln_gender", reader.GetField("cln_gender_cs_def_code"))


        ' The single seven-character race string is split back into the seven boolean columns,
        ' e.g. "1000000" sets cln_race_white to "True" and the others to "False".
        Dim race1 As String = reader.GetField("cln_race_cs_1_def_code")
        retval.Add("cln_race_white", CsvClnRaceWhite(race1))
        retval.Add("cln_race_black", CsvClnRaceBlack(race1))
        retval.Add("cln_race_asian", CsvClnRaceAsian(race1))
        retval.Add("cln_race_pacific", CsvClnRacePacific(race1))
        retval.Add("cln_race_indian", CsvClnRaceIndian(race1))
        retval.Add("cln_race_other", CsvClnRaceOther(race1))
        retval.Add("cln_race_unknown", CsvClnRaceUnknown(race1))

        ' Renamed columns: the CSV's ethnicity code fills cln_hispanic, and below,
        ' cln_hiv_risk_label fills cln_risk_label; the export writes them under the CSV names.
        retval.Add("cln_hispanic", reader.GetField("cln_ethnicity_cs_def_code"))
        retval.Add("cln_risk_msm", reader.GetField("cln_risk_msm"))
        retval.Add("cln_risk_idu", reader.GetField("cln_risk_idu"))
        retval.Add("cln_risk_hetero", reader.GetField("cln_risk_hetero"))
        retval.Add("cln_risk_hemo", reader.GetField("cln_risk_hemo"))
        retval.Add("cln_risk_perinatal", reader.GetField("cln_risk_perinatal"))
        retval.Add("cln_risk_transfusion", reader.GetField("cln_risk_transfusion"))
        retval.Add("cln_risk_other", reader.GetField("cln_risk_other"))
        retval.Add("cln_risk_other_description", reader.GetField("cln_risk_other_description"))
        retval.Add("cln_risk_unknown", reader.GetField("cln_risk_unknown"))
        retval.Add("cln_vital_status", reader.GetField("cln_vital_status"))
        retval.Add("cln_date_of_death", reader.GetField("cln_date_of_death"))
        retval.Add("cln_enrollment_status", reader.GetField("cln_enrollment_status"))
        retval.Add("cln_enrollment_date", reader.GetField("cln_enrollment_date"))
        retval.Add("cln_date_case_closed", reader.GetField("cln_date_case_closed"))
        retval.Add("cln_hiv_status", reader.GetField("cln_hiv_status"))
        retval.Add("cln_hiv_date", reader.GetField("cln_hiv_date"))
        retval.Add("cln_hiv_date_est", reader.GetField("cln_hiv_date_est"))
        retval.Add("cln_aids_date", reader.GetField("cln_aids_date"))
        retval.Add("cln_aids_date_est", reader.GetField("cln_aids_date_est"))
        retval.Add("cln_date_art_first_prescribed", reader.GetField("cln_date_art_first_prescribed"))
        retval.Add("cln_pre_art_reason", reader.GetField("cln_pre_art_reason"))
        retval.Add("cln_med_allergies", reader.GetField("cln_med_allergies"))
        retval.Add("cln_notes", reader.GetField("cln_notes"))
        retval.Add("cln_encrypted_UCI", reader.GetField("cln_encrypted_UCI"))
        retval.Add("cln_adap_application_date", reader.GetField("cln_adap_application_date"))
        retval.Add("cln_risk_label", reader.GetField("cln_hiv_risk_label"))
        retval.Add("cln_birth_gender", reader.GetField("cln_birth_gender"))
        retval.Add("cln_hispanic_subgroup", reader.GetField("cln_hispanic_subgroup"))
        retval.Add("cln_pacific_subgroup", reader.GetField("cln_pacific_subgroup"))
        retval.Add("cln_asian_subgroup", reader.GetField("cln_asian_subgroup"))
        retval.Add("cln_phone_type", reader.GetField("cln_phone_type"))
        retval.Add("cln_mailing_street", reader.GetField("cln_mailing_street"))
        retval.Add("cln_mailing_city", reader.GetField("cln_mailing_city"))
        retval.Add("cln_mailing_state", reader.GetField("cln_mailing_state"))
        retval.Add("cln_mailing_zip", reader.GetField("cln_mailing_zip"))
        retval.Add("cln_mailing_phone_1", reader.GetField("cln_mailing_phone_1"))
        retval.Add("cln_mailing_phone_1_type", reader.GetField("cln_mailing_phone_1_type"))
        retval.Add("cln_mailing_phone_2", reader.GetField("cln_mailing_phone_2"))
        retval.Add("cln_mailing_phone_2_type", reader.GetField("cln_mailing_phone_2_type"))
        retval.Add("cln_primary_diagnosis_code", reader.GetField("cln_primary_diagnosis_code"))
        retval.Add("cln_primary_diagnosis_date", reader.GetField("cln_primary_diagnosis_date"))
        retval.Add("cln_common_notes", reader.GetField("cln_common_notes"))
        retval.Add("cln_preferred_name", reader.GetField("cln_preferred_name"))
        retval.Add("cln_stateno", reader.GetField("cln_stateno"))

        Return retval
    End Function

    ''' <summary>
    ''' Turns one row of a non-client CSV into the rows to insert. Tables that refer to clients get
    ''' their foreign key by looking up the row's identity columns in clientRefs. Known tables map
    ''' CSV headers to table columns one by one, unknown tables copy every header unchanged, and
    ''' exp_service rows also yield one exp_receipt row per filled receipt slot. The main row is
    ''' always first in the returned list.
    ''' </summary>
    Public Function TranslateCsvData(ByVal tableName As String, ByVal reader As CwCsvHelper.CwCsvReader, ByVal clientRefs As Dictionary(Of ClientRefRecord, String)) As List(Of CSVRowTranslation)
        Dim retval As New List(Of CSVRowTranslation)
        Dim multipleRecords As New List(Of CSVRowTranslation)
        Dim translatedVals As New Dictionary(Of String, String)

        Dim clientFK As String = ""
        ' Only tables for which TableRefersToClientRecord is True read the identity columns; for
        ' the rest clientFK stays "" and is not written.
        If TableRefersToClientRecord(tableName) Then
            Dim clientRef As New ClientRefRecord(reader.GetField("first_name"), reader.GetField("last_name"), reader.GetField("dob"), reader.GetField("gender_cs_def_code"), reader.GetField("urn_suffix"))
            ' Dictionary indexer, so an identity not loaded from exp_client.csv raises
            ' KeyNotFoundException and ends the file in ProcessCsvFile.
            clientFK = clientRefs(clientRef)
        End If



        ' Matching is on the lowercased name, so file names in any case select the same mapping.
        Select Case tableName.ToLower
            Case "exp_adap_enrollment_history"
                'These columns are just the columns in "exp_adap_enrollment_bak" and are deprecated however
                'they are being exported by the PDI exporter and are currently the only way we can get records
                'that didn't originate with IPM to come over in the transfer. 
                translatedVals.Add("adp_en_hs_pk", reader.GetField("adp_en_hs_pk"))
                translatedVals.Add("adp_en_hs_cln_fk", clientFK)
                translatedVals.Add("adp_en_hs_date", reader.GetField("adp_en_hs_date"))
                translatedVals.Add("adp_en_hs_status_code", reader.GetField("adp_en_hs_status_code"))
                translatedVals.Add("adp_en_hs_disenroll_code", reader.GetField("adp_en_hs_disenroll_code"))
                translatedVals.Add("adp_en_hs_other_disenroll_code", reader.GetField("adp_en_hs_other_disenroll_code"))
                translatedVals.Add("adp_en_hs_delete", reader.GetField("adp_en_hs_delete"))

                '''currently this collection is 2 types of records. It's both A and E records. All the A records
                '''are recorded in here as 100% date of enrollment. Then we have E records that need to be added
                '''either cancelled or disenrolled. If an A record is changed to some other action type.
                '''can that come up? A record is cancelled. A record is disenrolled. Many E records are enrolled
                '''without a corresponding A record.
            Case "exp_annual_review"
                translatedVals.Add("ann_rv_pk", reader.GetField("ann_rv_pk"))
                translatedVals.Add("ann_rv_cln_fk", clientFK)
                translatedVals.Add("ann_rv_year", reader.GetField("ann_rv_year"))

                translatedVals.Add("ann_rv_q1_substance_abuse_history", reader.GetField("ann_rv_q1_substance_abuse_hst_code"))
                translatedVals.Add("ann_rv_q1_substance_abuse_treatment", reader.GetField("ann_rv_q1_substance_abuse_trt_status"))

                translatedVals.Add("ann_rv_q2_substance_abuse_history", reader.GetField("ann_rv_q2_substance_abuse_hst_code"))
                translatedVals.Add("ann_rv_q2_substance_abuse_treatment", reader.GetField("ann_rv_q2_substance_abuse_trt_status"))

                translatedVals.Add("ann_rv_q3_substance_abuse_history", reader.GetField("ann_rv_q3_substance_abuse_hst_code"))
                translatedVals.Add("ann_rv_q3_substance_abuse_treatment", reader.GetField("ann_rv_q3_substance_abuse_trt_status"))

                translatedVals.Add("ann_rv_q4_substance_abuse_history", reader.GetField("ann_rv_q4_substance_abuse_hst_code"))
                translatedVals.Add("ann_rv_q4_substance_abuse_treatment", reader.GetField("ann_rv_q4_substance_abuse_trt_status"))

                translatedVals.Add("ann_rv_q1_mental_health_history", reader.GetField("ann_rv_q1_mental_health_hst_code"))
                translatedVals.Add("ann_rv_q1_mental_health_treatment", reader.GetField("ann_rv_q1_mental_health_trt_status"))

                translatedVals.Add("ann_rv_q2_mental_health_history", reader.GetField("ann_rv_q2_mental_health_hst_code"))
                translatedVals.Add("ann_rv_q2_mental_health_treatment", reader.GetField("ann_rv_q2_mental_health_trt_status"))

                translatedVals.Add("ann_rv_q3_mental_health_history", reader.GetField("ann_rv_q3_mental_health_hst_code"))
                translatedVals.Add("ann_rv_q3_mental_health_treatment", reader.GetField("ann_rv_q3_mental_health_trt_status"))

                translatedVals.Add("ann_rv_q4_mental_health_history", reader.GetField("ann_rv_q4_mental_health_hst_code"))
                translatedVals.Add("ann_rv_q4_mental_health_treatment", reader.GetField("ann_rv_q4_mental_health_trt_status"))

            Case "exp_appointment"
                translatedVals.Add("app_pk", reader.GetField("app_pk"))
                translatedVals.Add("app_cln_fk", clientFK)
                translatedVals.Add("app_delete", reader.GetField("app_delete"))
                translatedVals.Add("app_date", reader.GetField("app_date"))
                translatedVals.Add("app_amount", reader.GetField("app_amount"))
                translatedVals.Add("app_employee", reader.GetField("app_employee"))
                translatedVals.Add("app_comment", reader.GetField("app_comment"))
                translatedVals.Add("app_sent_to_employee", reader.GetField("app_sent_to_employee"))
                translatedVals.Add("app_subservice", reader.GetField("app_subservice"))
            Case "exp_attachments"
                translatedVals.Add("att_pk", reader.GetField("att_pk"))
                translatedVals.Add("att_file_name", reader.GetField("att_file_name"))
                translatedVals.Add("att_cnt_tp_label", reader.GetField("att_cnt_tp_label"))
                translatedVals.Add("att_comment", reader.GetField("att_comment"))
                translatedVals.Add("att_file_date", reader.GetField("att_file_date"))
                translatedVals.Add("att_attach_date", reader.GetField("att_attach_date"))
                translatedVals.Add("att_file_type", reader.GetField("att_file_type"))
                translatedVals.Add("att_record_fk", reader.GetField("att_record_fk"))
                translatedVals.Add("att_field_location_rfk", reader.GetField("att_field_location_rfk"))
                translatedVals.Add("att_custom_field_name", reader.GetField("att_custom_field_name"))
            Case "exp_case_note"
                translatedVals.Add("cas_nt_pk", reader.GetField("cas_nt_pk"))
                translatedVals.Add("cas_nt_cln_fk", clientFK)
                translatedVals.Add("cas_nt_date", reader.GetField("cas_nt_date"))
                translatedVals.Add("cas_nt_note", reader.GetField("cas_nt_note"))
                translatedVals.Add("cas_nt_employee", reader.GetField("cas_nt_employee"))
                translatedVals.Add("cas_nt_delete", reader.GetField("cas_nt_delete"))
            Case "exp_counseling_testing"
                translatedVals.Add("cns_ts_pk", reader.GetField("cns_ts_pk"))
                translatedVals.Add("cns_ts_cln_fk", clientFK)
                translatedVals.Add("cns_ts_pre_counsel", reader.GetField("cns_ts_pre_counsel_code"))
                translatedVals.Add("cns_ts_pre_counsel_date", reader.GetField("cns_ts_pre_counsel_date"))
                translatedVals.Add("cns_ts_post_counsel", reader.GetField("cns_ts_post_counsel_code"))
                translatedVals.Add("cns_ts_post_counsel_date", reader.GetField("cns_ts_post_counsel_date"))
                translatedVals.Add("cns_ts_reason_no_post_counsel", reader.GetField("cns_ts_reason_no_post_counsel"))
                translatedVals.Add("cns_ts_post_counsel_referred", reader.GetField("cns_ts_post_counsel_referred"))
                translatedVals.Add("cns_ts_hiv_tested", reader.GetField("cns_ts_hiv_tested"))
                translatedVals.Add("cns_ts_hiv_tested_result", reader.GetField("cns_ts_hiv_tested_result"))
                translatedVals.Add("cns_ts_hiv_tested_date", reader.GetField("cns_ts_hiv_tested_date"))
                translatedVals.Add("cns_ts_pn_offered", reader.GetField("cns_ts_pn_offered"))
                translatedVals.Add("cns_ts_pn_number", reader.GetField("cns_ts_pn_number"))
                translatedVals.Add("cns_ts_comment", reader.GetField("cns_ts_comment"))
                translatedVals.Add("cns_ts_delete", reader.GetField("cns_ts_delete"))
            Case "exp_custom_subform"
                translatedVals.Add("cst_sb_pk", reader.GetField("cst_sb_pk"))
                translatedVals.Add("cst_sb_cln_fk", clientFK)
                translatedVals.Add("cst_sb_date", reader.GetField("cst_sb_date"))
                translatedVals.Add("cst_sb_cst_sb_tb_key", reader.GetField("cst_sb_cst_sb_tb_key"))
                translatedVals.Add("cst_sb_cst_sb_tb_label", reader.GetField("cst_sb_cst_sb_tb_name"))
                translatedVals.Add("cst_sb_delete", reader.GetField("cst_sb_delete"))
            Case "exp_diagnosis"
                translatedVals.Add("dgn_pk", reader.GetField("dgn_pk"))
                translatedVals.Add("dgn_cln_fk", clientFK)
                translatedVals.Add("dgn_delete", reader.GetField("dgn_delete"))
                translatedVals.Add("dgn_definition_code", reader.GetField("dgn_cs_1_def_code"))
                translatedVals.Add("dgn_assessment", reader.GetField("dgn_assessment"))
                translatedVals.Add("dgn_date", reader.GetField("dgn_date"))
                translatedVals.Add("dgn_comment", reader.GetField("dgn_comment"))
                translatedVals.Add("dgn_problem", reader.GetField("dgn_problem"))
                translatedVals.Add("dgn_problem_status", reader.GetField("dgn_problem_status"))
                translatedVals.Add("dgn_date_resolved", reader.GetField("dgn_date_resolved"))
            Case "exp_drug_payment"
                translatedVals.Add("drg_py_pk", reader.GetField("drg_py_pk"))
                translatedVals.Add("drg_py_delete", reader.GetField("drg_py_delete"))
                translatedVals.Add("drg_py_cln_fk", clientFK)
                translatedVals.Add("drg_py_ndc", reader.GetField("drg_py_ndc"))
                translatedVals.Add("drg_py_date", reader.GetField("drg_py_date"))
                translatedVals.Add("drg_py_quantity", reader.GetField("drg_py_quantity"))
                translatedVals.Add("drg_py_unit_price", reader.GetField("drg_py_unit_price"))
                translatedVals.Add("drg_py_total", reader.GetField("drg_py_total"))
                translatedVals.Add("drg_py_dispenser_code", reader.GetField("drg_py_dispenser_code"))
                translatedVals.Add("drg_py_funding_code", reader.GetField("drg_py_funding_code"))
                translatedVals.Add("drg_py_insurance_code", reader.GetField("drg_py_insurance_code"))
                translatedVals.Add("drg_py_comments", reader.GetField("drg_py_comments"))
                translatedVals.Add("drg_py_dispense_fee", reader.GetField("drg_py_dispense_fee"))
                translatedVals.Add("drg_py_duration", reader.GetField("drg_py_duration"))
            Case "exp_eligibility"
                translatedVals.Add("elg_pk", reader.GetField("elg_pk"))
                translatedVals.Add("elg_cln_fk", clientFK)
                translatedVals.Add("elg_date", reader.GetField("elg_date"))
                translatedVals.Add("elg_yes_no_code", reader.GetField("elg_yes_no_code"))
                translatedVals.Add("elg_elg_cs_code", reader.GetField("elg_elg_cs_code"))
                translatedVals.Add("elg_comment", reader.GetField("elg_comment"))
                translatedVals.Add("elg_delete", reader.GetField("elg_delete"))
                translatedVals.Add("elg_fnd_sr_code", reader.GetField("elg_fnd_sr_code"))
            Case "exp_form_design_data"
                translatedVals.Add("frm_ds_pk", reader.GetField("frm_ds_pk"))
                translatedVals.Add("frm_ds_cln_fk", clientFK)
                translatedVals.Add("frm_ds_data_date", reader.GetField("frm_ds_data_date"))
                translatedVals.Add("frm_ds_form_data_pk", reader.GetField("frm_ds_form_data_pk"))
                translatedVals.Add("frm_ds_form_design_name", reader.GetField("frm_ds_form_design_name"))
                translatedVals.Add("frm_ds_mapping_table_name", reader.GetField("frm_ds_mapping_table_name"))
                translatedVals.Add("frm_ds_map_record_fk", reader.GetField("frm_ds_map_record_fk"))
                translatedVals.Add("frm_ds_delete", reader.GetField("frm_ds_delete"))
                translatedVals.Add("frm_ds_control_id", reader.GetField("frm_ds_control_id"))
            Case "exp_immunization"
                translatedVals.Add("imm_pk", reader.GetField("imm_pk"))
                translatedVals.Add("imm_cln_fk", clientFK)
                translatedVals.Add("imm_delete", reader.GetField("imm_delete"))
                translatedVals.Add("imm_definition_code", reader.GetField("imm_cs_1_def_code"))
                translatedVals.Add("imm_received_code", reader.GetField("imm_received_code"))
                translatedVals.Add("imm_date", reader.GetField("imm_date"))
                translatedVals.Add("imm_immunity_code", reader.GetField("imm_immunity_code"))
                translatedVals.Add("imm_admin_amount", reader.GetField("imm_admin_amount"))
                translatedVals.Add("imm_admin_units", reader.GetField("imm_admin_units"))
                translatedVals.Add("imm_manufacturer_name", reader.GetField("imm_manufacturer_name"))
                translatedVals.Add("imm_manufacturer_code", reader.GetField("imm_manufacturer_code"))
                translatedVals.Add("imm_lot_number", reader.GetField("imm_lot_number"))
            Case "exp_insurance_assessment"
                translatedVals.Add("ins_as_pk", reader.GetField("ins_as_pk"))
                ' The primary insurance code is taken from the first coded slot, where the export
                ' writes the primary code read from the source database.
                translatedVals.Add("ins_as_primary_insurance_code", reader.GetField("ins_as_cs_1_def_code"))


                ' Collects the codes of the filled ins_as_cs_N_def_code columns, and each
                ' insurance type flag below is set to "True" or "False" by whether its code is
                ' among them.
                Dim codes As List(Of String) = GetCsvInsuranceAssessmentCodes(reader)
                ' Contains compares whole strings, so code "11" sets only the private individual
                ' flag and not the private flag of code "1"; e.g. codes {3,1,2} set private,
                ' medicare and medicaid to "True".
                translatedVals.Add("ins_as_ins_tp_private", codes.Contains("1").ToString())
                translatedVals.Add("ins_as_ins_tp_medicare", codes.Contains("2").ToString())
                translatedVals.Add("ins_as_ins_tp_medicaid", codes.Contains("3").ToString())
                translatedVals.Add("ins_as_ins_tp_other_public", codes.Contains("4").ToString())
                translatedVals.Add("ins_as_ins_tp_no_insurance", codes.Contains("5").ToString())
                translatedVals.Add("ins_as_ins_tp_other", codes.Contains("6").ToString())
                translatedVals.Add("ins_as_ins_tp_unknown", codes.Contains("9").ToString())

                translatedVals.Add("ins_as_ins_tp_medicare_ab", codes.Contains("7").ToString())
                translatedVals.Add("ins_as_ins_tp_medicare_d", codes.Contains("8").ToString())
                translatedVals.Add("ins_as_ins_tp_private_ind", codes.Contains("11").ToString())
                translatedVals.Add("ins_as_ins_tp_private_emp", codes.Contains("10").ToString())
                translatedVals.Add("ins_as_ins_tp_va_military", codes.Contains("13").ToString())
                translatedVals.Add("ins_as_ins_tp_ihs", codes.Contains("14").ToString())

                translatedVals.Add("ins_as_other_insurance", reader.GetField("ins_as_other_insurance"))
                translatedVals.Add("ins_as_date", reader.GetField("ins_as_date"))
                translatedVals.Add("ins_as_cln_fk", clientFK)
                translatedVals.Add("ins_as_delete", reader.GetField("ins_as_delete"))
                translatedVals.Add("ins_as_full_lis", reader.GetField("ins_as_full_lis"))
                translatedVals.Add("ins_as_high_risk_pool", reader.GetField("ins_as_high_risk_pool"))
            Case "exp_medication"
                translatedVals.Add("mdc_pk", reader.GetField("mdc_pk"))
                translatedVals.Add("mdc_cln_fk", clientFK)
                translatedVals.Add("mdc_delete", reader.GetField("mdc_delete"))
                translatedVals.Add("mdc_medication_code", reader.GetField("mdc_cs_1_def_code"))
                translatedVals.Add("mdc_units", reader.GetField("mdc_units"))
                translatedVals.Add("mdc_strength", reader.GetField("mdc_strength"))
                translatedVals.Add("mdc_frequency", reader.GetField("mdc_frequency"))
                translatedVals.Add("mdc_start_date", reader.GetField("mdc_start_date"))
                translatedVals.Add("mdc_end_date", reader.GetField("mdc_end_date"))
                translatedVals.Add("mdc_indication", reader.GetField("mdc_indication"))
                translatedVals.Add("mdc_prophylaxis", reader.GetField("mdc_prophylaxis"))
                translatedVals.Add("mdc_discontinue_reason", reader.GetField("mdc_discontinue_reason"))
                translatedVals.Add("mdc_comment", reader.GetField("mdc_comment"))
                translatedVals.Add("mdc_instructions", reader.GetField("mdc_instructions"))
            Case "exp_message"
                translatedVals.Add("mss_pk", reader.GetField("mss_pk"))
                translatedVals.Add("mss_cln_fk", clientFK)
                translatedVals.Add("mss_to_provider", reader.GetField("mss_to_provider"))
                translatedVals.Add("mss_from_user", reader.GetField("mss_from_user"))
                translatedVals.Add("mss_to_user", reader.GetField("mss_to_user"))
                translatedVals.Add("mss_send_date", reader.GetField("mss_send_date"))
                translatedVals.Add("mss_message", reader.GetField("mss_message"))
                translatedVals.Add("mss_received", reader.GetField("mss_received"))
                translatedVals.Add("mss_received_date", reader.GetField("mss_received_date"))
                translatedVals.Add("mss_resolved", reader.GetField("mss_resolved"))
                translatedVals.Add("mss_resolved_date", reader.GetField("mss_resolved_date"))
            Case "exp_out_of_pocket_expense"
                translatedVals.Add("out_pc_pk", reader.GetField("out_pc_pk"))
                translatedVals.Add("out_pc_description", reader.GetField("out_pc_description"))
                translatedVals.Add("out_pc_amount", reader.GetField("out_pc_amount"))
                translatedVals.Add("out_pc_date", reader.GetField("out_pc_date"))
                translatedVals.Add("out_pc_delete", reader.GetField("out_pc_delete"))
                translatedVals.Add("out_pc_cln_fk", clientFK)
            Case "exp_poverty_level_assessment"
                translatedVals.Add("pvr_lv_pk", reader.GetField("pvr_lv_pk"))
                translatedVals.Add("pvr_lv_household_income", reader.GetField("pvr_lv_household_income"))
                translatedVals.Add("pvr_lv_household_size", reader.GetField("pvr_lv_household_size"))
                translatedVals.Add("pvr_lv_date", reader.GetField("pvr_lv_date"))
                translatedVals.Add("pvr_lv_delete", reader.GetField("pvr_lv_delete"))
                translatedVals.Add("pvr_lv_individual_income", reader.GetField("pvr_lv_individual_income"))
                translatedVals.Add("pvr_lv_cln_fk", clientFK)
            Case "exp_pregnancy"
                translatedVals.Add("prg_pk", reader.GetField("prg_pk"))
                translatedVals.Add("prg_cln_fk", clientFK)
                translatedVals.Add("prg_delete", reader.GetField("prg_delete"))
                translatedVals.Add("prg_est_conception_date", reader.GetField("prg_est_conception_date"))
                translatedVals.Add("prg_pn_care_date", reader.GetField("prg_pn_care_date"))
                translatedVals.Add("prg_pn_visits", reader.GetField("prg_pn_visits"))
                translatedVals.Add("prg_pn_art_counsel", reader.GetField("prg_pn_art_counsel"))
                translatedVals.Add("prg_pn_art_offered", reader.GetField("prg_pn_art_offered"))
                translatedVals.Add("prg_pn_art_taken", reader.GetField("prg_pn_art_taken"))
                translatedVals.Add("prg_pn_art_date", reader.GetField("prg_pn_art_date"))
                translatedVals.Add("prg_outcome", reader.GetField("prg_outcome"))
                translatedVals.Add("prg_delivery_date", reader.GetField("prg_delivery_date"))
                translatedVals.Add("prg_newborn_status", reader.GetField("prg_newborn_status"))
            Case "exp_provider"
                translatedVals.Add("prv_name", reader.GetField("prv_name"))
                translatedVals.Add("prv_source", reader.GetField("prv_source"))
            Case "exp_referral"
                translatedVals.Add("rfr_pk", reader.GetField("rfr_pk"))
                translatedVals.Add("rfr_delete", reader.GetField("rfr_delete"))
                translatedVals.Add("rfr_cln_fk", clientFK)
                translatedVals.Add("rfr_referred_to", reader.GetField("rfr_referred_to"))
                translatedVals.Add("rfr_service_category", reader.GetField("rfr_service_category"))
                translatedVals.Add("rfr_date_referred", reader.GetField("rfr_date_referred"))
                translatedVals.Add("rfr_status", reader.GetField("rfr_status"))
                translatedVals.Add("rfr_date_received", reader.GetField("rfr_date_received"))
                translatedVals.Add("rfr_class", reader.GetField("rfr_class"))
                translatedVals.Add("rfr_comment", reader.GetField("rfr_comment"))
            Case "exp_relations"
                translatedVals.Add("rlt_pk", reader.GetField("rlt_pk"))
                translatedVals.Add("rlt_index_cln_fk", clientFK)

                ' A dependant key given directly in the CSV is used as is; otherwise the
                ' dependant's identity columns are looked up in clientRefs the same way as the
                ' index client.
                If reader.GetField("rlt_dependant_cln_fk") <> "" Then
                    translatedVals.Add("rlt_dependant_cln_fk", reader.GetField("rlt_dependant_cln_fk"))
                Else
                    ' If the dependant's identity is not in clientRefs the lookup raises and
                    ' ProcessCsvFile stops the file.
                    Dim depRef As New ClientRefRecord(reader.GetField("rlt_dependant_first_name"), reader.GetField("rlt_dependant_last_name"), reader.GetField("rlt_dependant_dob"), reader.GetField("rlt_dependant_gender_cs_def_code"), reader.GetField("rlt_dependant_urn_suffix"))
                    clientFK = clientRefs(depRef)
                    translatedVals.Add("rlt_dependant_cln_fk", clientRefs(depRef))
                End If

                ' The one relation type column fills both the label and the fk column of the
                ' table.
                translatedVals.Add("rlt_relation_label", reader.GetField("rlt_relation_type"))
                translatedVals.Add("rlt_relation_fk", reader.GetField("rlt_relation_type"))
                translatedVals.Add("rlt_delete", reader.GetField("rlt_delete"))
            Case "exp_service"
                translatedVals.Add("srv_pk", reader.GetField("srv_pk"))
                translatedVals.Add("srv_cln_fk", clientFK)
                translatedVals.Add("srv_delete", reader.GetField("srv_delete"))
                translatedVals.Add("srv_subservice", reader.GetField("srv_cs_1_def_code"))
                translatedVals.Add("srv_date", reader.GetField("srv_date"))
                translatedVals.Add("srv_quantity", reader.GetField("srv_quantity"))
                translatedVals.Add("srv_price", reader.GetField("srv_price"))
                translatedVals.Add("srv_contract_name", reader.GetField("srv_contract_name"))
                translatedVals.Add("srv_category", reader.GetField("srv_category"))
                translatedVals.Add("srv_billing_employee", reader.GetField("srv_billing_employee"))
                translatedVals.Add("srv_billing_start_time", reader.GetField("srv_billing_start_time"))
                translatedVals.Add("srv_billing_end_time", reader.GetField("srv_billing_end_time"))

                ' Receipt slots are numbered from 1 and read in order until a slot is absent or
                ' has an empty date.
                Dim i As Integer = 1
                ' The header check comes first and AndAlso short-circuits, so a file without
                ' receipt columns yields no receipts; with slots 1 and 2 dated and slot 3 empty,
                ' two exp_receipt rows are produced.
                Do While reader.Headers().Contains("srv_receipt_" & i.ToString & "_date") AndAlso reader.GetField("srv_receipt_" & i.ToString & "_date") <> ""
                    Dim rcp As New Dictionary(Of String, String)
                    ' Each receipt gets a new GUID as its key and points at its service through
                    ' rcp_srv_fk set to the service row's srv_pk.
                    rcp.Add("rcp_pk", Guid.NewGuid.ToString)
                    rcp.Add("rcp_srv_fk", reader.GetField("srv_pk"))
                    rcp.Add("rcp_date", reader.GetField("srv_receipt_" & i.ToString & "_date"))
                    rcp.Add("rcp_amount", reader.GetField("srv_receipt_" & i.ToString & "_amount"))
                    rcp.Add("rcp_source", reader.GetField("srv_receipt_" & i.ToString & "_source"))
                    rcp.Add("rcp_delete", reader.GetField("srv_receipt_" & i.ToString & "_delete"))
                    rcp.Add("rcp_is_out_of_pocket", reader.GetField("srv_receipt_" & i.ToString & "_is_oop"))
                    multipleRecords.Add(New CSVRowTranslation("exp_receipt", rcp))
                    i += 1
                Loop
            Case "exp_sharing_request"
                translatedVals.Add("shr_rq_pk", reader.GetField("shr_rq_pk"))
                translatedVals.Add("shr_rq_cln_fk", clientFK)
                translatedVals.Add("shr_rq_from_provider", reader.GetField("shr_rq_from_provider"))
                translatedVals.Add("shr_rq_to_provider", reader.GetField("shr_rq_to_provider"))
                translatedVals.Add("shr_rq_start_date", reader.GetField("shr_rq_start_date"))
                translatedVals.Add("shr_rq_end_date", reader.GetField("shr_rq_end_date"))
                translatedVals.Add("shr_rq_sharing_type", reader.GetField("shr_rq_sharing_type"))
                translatedVals.Add("shr_rq_delete", reader.GetField("shr_rq_delete"))
            Case "exp_test"
                translatedVals.Add("tst_pk", reader.GetField("tst_pk"))
                translatedVals.Add("tst_cln_fk", clientFK)
                translatedVals.Add("tst_delete", reader.GetField("tst_delete"))
                translatedVals.Add("tst_date", reader.GetField("tst_date"))
                translatedVals.Add("tst_comment", reader.GetField("tst_comment"))
                translatedVals.Add("tst_result", reader.GetField("tst_cs_1_val_code"))
                translatedVals.Add("tst_titer", reader.GetField("tst_titer"))
                translatedVals.Add("tst_test_definition_label", reader.GetField("tst_cs_1_def_code"))
                translatedVals.Add("tst_action_code", reader.GetField("tst_action_code"))
                translatedVals.Add("tst_action_label", reader.GetField("tst_action_code"))
                translatedVals.Add("tst_score", reader.GetField("tst_score"))
            Case "exp_vital_sign"
                ' The vital sign key is a new GUID on every import; any key in the CSV is not
                ' used.
                translatedVals.Add("vtl_sg_pk", Guid.NewGuid.ToString)
                translatedVals.Add("vtl_sg_cln_fk", clientFK)
                translatedVals.Add("vtl_sg_delete", reader.GetField("vtl_sg_delete"))
                translatedVals.Add("vtl_sg_date", reader.GetField("vtl_sg_date"))
                translatedVals.Add("vtl_sg_vital_name", reader.GetField("vtl_sg_vital_name"))
                translatedVals.Add("vtl_sg_value", reader.GetField("vtl_sg_value"))
                translatedVals.Add("vtl_sg_notes", reader.GetField("vtl_sg_notes"))
            ' Tables without a mapping, such as mtd_ tables, are copied with every CSV header used
            ' as a column name, so each header must exist in the target table.
            Case Else
                writeMessage("Writing other table: " & tableName)
                For Each k As String In reader.Headers()
                    translatedVals.Add(k, reader.GetField(k))
                Next
        End Select


        ' The main row goes first and receipts follow, so ProcessCsvFile adds the service record
        ' before the receipts that point at it.
        retval.Add(New CSVRowTranslation(tableName, translatedVals))

        For Each csvRow In multipleRecords
            retval.Add(csvRow)
        Next

        Return retval
    End Function

    ''' <summary>
    ''' Gives the client foreign key column of each table in mdb2csv mode, or "" when the table has
    ''' none. The match is case-sensitive, so it relies on the lowercased names from PDITableNames.
    ''' exp_map_client_provider is listed here, while TableRefersToClientRecord leaves it out.
    ''' </summary>
    Public Function ClientFkName(ByVal tableName As String) As String
        Select Case tableName
            Case "exp_adap_enrollment_history"
                'These columns are just the columns in "exp_adap_enrollment_bak" and are deprecated however
                'they are being exported by the PDI exporter and are currently the only way we can get records
                'that didn't originate with IPM to come over in the transfer. 
                Return "adp_en_hs_cln_fk"

                '''currently this collection is 2 types of records. It's both A and E records. All the A records
                '''are recorded in here as 100% date of enrollment. Then we have E records that need to be added
                '''either cancelled or disenrolled. If an A record is changed to some other action type.
                '''can that come up? A record is cancelled. A record is disenrolled. Many E records are enrolled
                '''without a corresponding A record.
            Case "exp_annual_review"
                Return "ann_rv_cln_fk"

            Case "exp_appointment"
                Return "app_cln_fk"

            Case "exp_case_note"
                Return "cas_nt_cln_fk"

            Case "exp_counseling_testing"
                Return "cns_ts_cln_fk"

            Case "exp_custom_subform"
                Return "cst_sb_cln_fk"

            Case "exp_diagnosis"
                Return "dgn_cln_fk"

            Case "exp_drug_payment"
                Return "drg_py_cln_fk"

            Case "exp_eligibility"
                Return "elg_cln_fk"

            Case "exp_form_design_data"
                Return "frm_ds_cln_fk"

            Case "exp_immunization"
                Return "imm_cln_fk"

            Case "exp_insurance_assessment"
                Return "ins_as_cln_fk"

            Case "exp_map_client_provider"
                Return "map_cl_cln_fk"

            Case "exp_medication"
                Return "mdc_cln_fk"

            Case "exp_message"
                Return "mss_cln_fk"

            Case "exp_out_of_pocket_expense"
                Return "out_pc_cln_fk"

            Case "exp_poverty_level_assessment"
                Return "pvr_lv_cln_fk"

            Case "exp_pregnancy"
                Return "prg_cln_fk"

            Case "exp_referral"
                Return "rfr_cln_fk"

            Case "exp_relations"
                Return "rlt_index_cln_fk"

            Case "exp_service"
                Return "srv_cln_fk"

            Case "exp_sharing_request"
                Return "shr_rq_cln_fk"

            Case "exp_test"
                Return "tst_cln_fk"

            Case "exp_vital_sign"
                Return "vtl_sg_cln_fk"

        End Select
        ' Tables not listed, including exp_client, exp_attachments, exp_provider and all mtd_
        ' tables, get "", which tells TranslateMDBData to skip the client lookup.
        Return ""
    End Function


    ''' <summary>
    ''' Reads the exp_client row whose cln_pk is clientFK and returns every column as text, or
    ''' Nothing when no row has that key.
    ''' </summary>
    Public Function MdbClientRow(ByVal mdbConnection As OleDbConnection, ByVal clientFK As String) As Dictionary(Of String, String)
        Dim clientCmd As OleDbCommand = mdbConnection.CreateCommand()
        ' The key is passed as a positional OLE DB parameter; the name given to AddWithValue is
        ' not used for matching, only the order.
        clientCmd.CommandText = "SELECT * FROM exp_client WHERE cln_pk = ?"
        clientCmd.Parameters.AddWithValue("@cln_pk", clientFK)
        Dim clientReader As OleDbDataReader = clientCmd.ExecuteReader()
        ' Nothing for a missing client makes TranslateMDBData skip the row, so records whose
        ' client is gone are left out of the export.
        If Not clientReader.Read Then
            clientReader.Close()
            Return Nothing
        Else
            Dim retval As New Dictionary(Of String, String)

            ' Column names come from the reader's schema, so the dictionary holds every column of
            ' exp_client; Null values become "" through ToString.
            Dim schemaTable As DataTable = clientReader.GetSchemaTable()
            For Each row As DataRow In schemaTable.Rows
                Dim colName As String = row.Item("ColumnName").ToString
                retval.Add(colName, clientReader(colName).ToString)
            Next

            clientReader.Close()

            Return retval
        End If
    End Function

    ''' <summary>
    ''' Packs the seven race booleans into a string of "1" and "0" in the order white, black, asian,
    ''' pacific, indian, other, unknown, e.g. only black and unknown give "0100001"; the CsvClnRace
    ''' functions read it back by position.
    ''' </summary>
    Public Function CreateRaceFlagString(ByVal isWhite As Boolean, ByVal isBlack As Boolean, ByVal isAsian As Boolean, ByVal isPacific As Boolean, ByVal isIndian As Boolean, ByVal isOther As Boolean, ByVal isUnknown As Boolean) As String
        Dim sb As New StringBuilder

        sb.Append(IIf(isWhite, "1", "0"))
        sb.Append(IIf(isBlack, "1", "0"))
        sb.Append(IIf(isAsian, "1", "0"))
        sb.Append(IIf(isPacific, "1", "0"))
        sb.Append(IIf(isIndian, "1", "0"))
        sb.Append(IIf(isOther, "1", "0"))
        sb.Append(IIf(isUnknown, "1", "0"))

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Adds the identity columns every client-linked CSV row carries in place of a foreign key;
    ''' their names are the ones TranslateCsvData reads to rebuild ClientRefRecord. gender_cs is
    ''' always blank, and the coded gender goes in gender_cs_def_code.
    ''' </summary>
    Public Sub AddCsvClientData(ByVal csvData As Dictionary(Of String, String), ByVal clientData As Dictionary(Of String, String), ByVal matchIDField As String)
        csvData.Add("first_name", clientData("cln_first_name"))
        csvData.Add("last_name", clientData("cln_last_name"))
        csvData.Add("gender_cs", "")
        csvData.Add("gender_cs_def_code", clientData("cln_gender"))
        csvData.Add("dob", clientData("cln_dob"))
        csvData.Add("urn_suffix", clientData("cln_urn_suffix"))
        ' An empty match field writes a blank match_id; otherwise matchIDField must name an
        ' exp_client column, or the lookup raises and WriteCsvRow reports the row and skips it.
        If matchIDField = "" Then
            csvData.Add("match_id", "")
        Else
            csvData.Add("match_id", clientData(matchIDField))
        End If
    End Sub

    ''' <summary>
    ''' Returns the first non-empty of the ICD-10 code, the definition name and the definition code,
    ''' or "" if all three are empty.
    ''' </summary>
    Public Function DiagnosisDefCode(ByVal mdbReader As OleDbDataReader) As String
        Dim retval As String = mdbReader("dgn_icd10_code").ToString
        If retval = "" Then retval = mdbReader("dgn_definition_name").ToString
        If retval = "" Then retval = mdbReader("dgn_definition_code").ToString
        Return retval
    End Function

    ''' <summary>
    ''' Prefers the label column and falls back to the code when the label is empty or Null, e.g.
    ''' label "" and code "5" give "5"; many export columns named _code therefore hold labels.
    ''' </summary>
    Public Function MDBCodeOrLabelField(ByVal mdbReader As OleDbDataReader, ByVal labelFieldName As String, ByVal codeFieldName As String) As String
        Dim retval As String = mdbReader(labelFieldName).ToString
        If retval = "" Then retval = mdbReader(codeFieldName).ToString
        Return retval
    End Function

    ''' <summary>
    ''' Lists the insurance type codes whose flag column is true, the reverse of the ins_as_ins_tp_
    ''' flags set in TranslateCsvData. Codes are added in the order the flags are checked, not in
    ''' numeric order.
    ''' </summary>
    Public Function GetInsuranceCodes(ByVal mdbReader As OleDbDataReader) As List(Of String)
        Dim retval As New List(Of String)

        If CBool(mdbReader("ins_as_ins_tp_private")) Then
            retval.Add("1")
        End If

        If CBool(mdbReader("ins_as_ins_tp_medicare")) Then
            retval.Add("2")
        End If

        If CBool(mdbReader("ins_as_ins_tp_medicaid")) Then
            retval.Add("3")
        End If

        If CBool(mdbReader("ins_as_ins_tp_other_public")) Then
            retval.Add("4")
        End If

        If CBool(mdbReader("ins_as_ins_tp_no_insurance")) Then
            retval.Add("5")
        End If

        If CBool(mdbReader("ins_as_ins_tp_other")) Then
            retval.Add("6")
        End If

        ' The unknown code is added before the medicare part codes, and private employer's code
        ' "10" after private individual's "11", so all flags set would give
        ' 1,2,3,4,5,6,9,7,8,11,10,13,14.
        If CBool(mdbReader("ins_as_ins_tp_unknown")) Then
            retval.Add("9")
        End If

        If CBool(mdbReader("ins_as_ins_tp_medicare_ab")) Then
            retval.Add("7")
        End If

        If CBool(mdbReader("ins_as_ins_tp_medicare_d")) Then
            retval.Add("8")
        End If

        If CBool(mdbReader("ins_as_ins_tp_private_ind")) Then
            retval.Add("11")
        End If

        If CBool(mdbReader("ins_as_ins_tp_private_emp")) Then
            retval.Add("10")
        End If

        If CBool(mdbReader("ins_as_ins_tp_va_military")) Then
            retval.Add("13")
        End If

        If CBool(mdbReader("ins_as_ins_tp_ihs")) Then
            retval.Add("14")
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Reads ins_as_cs_1_def_code, ins_as_cs_2_def_code and so on, stopping at the first empty
    ''' slot, so a code after a gap is not collected; e.g. slots 3, 1, empty, 2 give {3,1}.
    ''' </summary>
    Public Function GetCsvInsuranceAssessmentCodes(ByVal reader As CwCsvReader) As List(Of String)
        Dim retval As New List(Of String)
        Dim i As Integer = 1
        Do While reader.GetField("ins_as_cs_" & i & "_def_code") <> ""
            retval.Add(reader.GetField("ins_as_cs_" & i & "_def_code"))
            i += 1
        Loop
        Return retval
    End Function

    ''' <summary>
    ''' Scans a client CSV for the first row matching name, gender code and URN suffix without
    ''' regard to case, and returns all its columns keyed by header. DOB is not compared, so two
    ''' clients differing only in DOB return the first one found.
    ''' </summary>
    Public Function csvClientRow(ByVal clientCsvPath As String, ByVal firstName As String, ByVal lastName As String, ByVal genderCode As String, ByVal urnSuffix As String) As Dictionary(Of String, String)
        Dim reader As New CwCsvReader(clientCsvPath, ",")
        Dim retval As Dictionary(Of String, String)
        Do While reader.ReadRow()
            If reader.GetField("cln_first_name").ToUpper = firstName.ToUpper AndAlso
                    reader.GetField("cln_last_name").ToUpper = lastName.ToUpper AndAlso
                    reader.GetField("cln_gender_cs_def_code").ToUpper = genderCode.ToUpper AndAlso
                    reader.GetField("cln_urn_suffix").ToUpper = urnSuffix.ToUpper Then

                retval = New Dictionary(Of String, String)

                For Each fld As String In reader.Headers
                    retval.Add(fld, reader.GetField(fld))
                Next

                Exit Do
            End If
        Loop
        reader.Finish()

        ' retval stays Nothing when no row matched, which is reported as an exception naming the
        ' client.
        If IsNothing(retval) Then Throw New Exception("Client not found: " & lastName & ", " & firstName)

        Return retval
    End Function

    ''' <summary>
    ''' True when exp_client has at least one row with the given cln_pk; the count is read from the
    ''' first column of the single result row.
    ''' </summary>
    Public Function clientInMdb(ByVal clnPK As String, ByVal mdbConn As OleDbConnection) As Boolean
        Dim mdbCmd As OleDbCommand = mdbConn.CreateCommand()
        mdbCmd.CommandText = "SELECT count(*) AS 'recordCount' FROM exp_client WHERE cln_pk = ?"
        mdbCmd.Parameters.AddWithValue("@cln_pk", clnPK)
        Dim mdbReader As OleDbDataReader = mdbCmd.ExecuteReader()
        mdbReader.Read()

        Dim retval As Boolean = (CInt(mdbReader.GetValue(0)) <> 0)
        mdbReader.Close()
        Return retval
    End Function

    ''' <summary>
    ''' Builds an INSERT command for one row: column names in the dictionary's key order, then
    ''' values in the same order, each formatted by FormattedMDBInsertVal. Every value triggers a
    ''' schema lookup for its column type. Example: {a_pk "x", a_n ""} with a text key gives INSERT
    ''' INTO t (a_pk,a_n) VALUES ('x',NULL).
    ''' </summary>
    Public Function insertRowCmd(ByVal tableName As String, ByVal rowData As Dictionary(Of String, String), ByVal conn As OleDbConnection) As OleDbCommand
        Dim sql As New StringBuilder("INSERT INTO ")
        sql.Append(tableName)
        sql.Append(" (")

        Dim i As Integer
        Dim k As String
        For i = 0 To rowData.Keys.Count - 1
            k = rowData.Keys(i)
            sql.Append(k)
            If i <> rowData.Keys.Count - 1 Then sql.Append(",")
        Next

        sql.Append(") VALUES (")

        For j As Integer = 0 To rowData.Keys.Count - 1
            Dim key As String = rowData.Keys(j)
            sql.Append(FormattedMDBInsertVal(rowData(key), key, tableName, conn))
            If j <> rowData.Count - 1 Then sql.Append(",")
        Next

        sql.Append(")")

        Return New OleDbCommand(sql.ToString, conn)
    End Function

    ''' <summary>
    ''' Empty text becomes the SQL keyword NULL; other values are wrapped per column type, with
    ''' single quotes doubled, e.g. O'Neil in a text column gives 'O''Neil' and 42 in a LONG column
    ''' gives 42.
    ''' </summary>
    Public Function FormattedMDBInsertVal(ByVal val As String, ByVal fieldName As String, ByVal tableName As String, ByVal mdbConn As OleDbConnection) As String
        If val = "" Then
            Return "NULL"
        Else
            Dim wrapper As String = ValWrapper(fieldName, tableName, mdbConn)
            Return wrapper & val.Replace("'", "''") & wrapper
        End If
    End Function

    ''' <summary>
    ''' Returns the quote character to put around a literal, or "" for numeric and yes/no columns.
    ''' </summary>
    Public Function ValWrapper(ByVal fieldName As String, ByVal tableName As String, ByVal mdbConn As OleDbConnection) As String
        If MdbFieldDataTypeIsWrappedInQuotes(fieldName, tableName, mdbConn) Then
            Return "'"
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Only the seven numeric and yes/no type names are left unquoted; text, dates, GUIDs and an
    ''' unknown type, which MdbFieldDataType reports as "", are all quoted.
    ''' </summary>
    Public Function MdbFieldDataTypeIsWrappedInQuotes(ByVal fieldName As String, ByVal tableName As String, ByVal mdbConn As OleDbConnection) As Boolean
        Dim dataType As String = MdbFieldDataType(fieldName, tableName, mdbConn).ToUpper
        Return dataType <> "YESNO" AndAlso
                dataType <> "SHORT" AndAlso
                dataType <> "LONG" AndAlso
                dataType <> "SINGLE" AndAlso
                dataType <> "DOUBLE" AndAlso
                dataType <> "DECIMAL" AndAlso
                dataType <> "CURRENCY"
    End Function

    ''' <summary>
    ''' Looks up a column's type name from the OLE DB Columns schema of the open connection,
    ''' matching the column name without regard to case. Returns "" after logging when the column is
    ''' not found, its DATA_TYPE is not an integer, or the number is not in MDBDataTypes.
    ''' </summary>
    Public Function MdbFieldDataType(ByVal fieldName As String, ByVal tableName As String, ByVal mdbConn As OleDbConnection) As String
        ' The restriction array is catalog, schema, table, column; only the table name is
        ' restricted, so the loop below picks the column.
        Dim dt As DataTable = mdbConn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, tableName, Nothing})
        For Each r As DataRow In dt.Rows
            If r("COLUMN_NAME").ToString.ToUpper = fieldName.ToUpper Then
                Dim typeKey As Integer
                If Not Integer.TryParse(r("DATA_TYPE").ToString, typeKey) Then
                    writeMessage("Failed to parse data type key for field: " & tableName & "." & fieldName)
                    Return ""
                ElseIf Not MDBDataTypes.ContainsKey(typeKey) Then
                    writeMessage("Data type not found for field. field: " & tableName & "." & fieldName & ", type key: " & typeKey.ToString)
                    Return ""
                Else
                    Return MDBDataTypes(typeKey)
                End If
            End If
        Next
        writeMessage("Data type not found for field: " & tableName & "." & fieldName)
        Return ""
    End Function

    ''' <summary>
    ''' Returns the lowercased names of all tables starting with exp_ or mtd_; MdbToCsv and
    ''' ClientFkName depend on these names being lowercase.
    ''' </summary>
    Public Function PDITableNames(ByVal mdbConn As OleDbConnection) As List(Of String)
        Dim dt As DataTable = mdbConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, Nothing})
        Dim retval As New List(Of String)
        For Each r As DataRow In dt.Rows
            Dim tabName As String = r("TABLE_NAME").ToString.ToLower
            If tabName.StartsWith("exp_") OrElse tabName.StartsWith("mtd_") Then
                retval.Add(tabName)
            End If
        Next
        Return retval
    End Function

    ''' <summary>
    ''' Extracts a zip into a new GUID folder beside it and returns the path of the first top-level
    ''' .mdb file in it. The caller owns the folder and deletes it by taking the directory of the
    ''' returned path; only .mdb is looked for, so an .accdb inside a zip is not found.
    ''' </summary>
    Public Function mdbPathFromZip(ByVal inputPath As String) As String
        writeMessage("mdbPathFromZip inputPath: " & inputPath)
        Dim importDataDir As String = Path.GetDirectoryName(inputPath)
        Dim importDataDirUnzipDir As String = Path.Combine(importDataDir, Guid.NewGuid.ToString)
        ZipFile.ExtractToDirectory(inputPath, importDataDirUnzipDir)
        Dim retval As String = ""
        Dim files = Directory.GetFiles(importDataDirUnzipDir)
        For Each filePath In files
            writeMessage("checking path..." & filePath)
            writeMessage("     extension: " & Path.GetExtension(filePath).ToLower)
            If Path.GetExtension(filePath).ToLower = ".mdb" Then
                retval = filePath
                Exit For
            End If
        Next

        ' With no database found, the extracted folder is deleted before raising, since the caller
        ' never gets its path.
        If retval = "" Then
            CleanUpDir(importDataDirUnzipDir)
            Throw New Exception("mdb2csv error: mdb file not found in zip file")
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Writes only exp_provider.csv into outputPath, creating the folder if needed. Zip input is
    ''' unpacked through mdbPathFromZip and the unpacked folder is deleted at the end. No match id
    ''' field is passed, and the provider rows need none.
    ''' </summary>
    Public Sub ExtractExpProvider(ByVal inputPath As String, ByVal outputPath As String)
        writeMessage("Extracting provider")
        Dim inputFileType As String = Path.GetExtension(inputPath).ToLower.Replace(".", "")
        ' The output folder is only checked once the extension is accepted, so an invalid input
        ' creates nothing.
        If inputFileType <> "zip" AndAlso inputFileType <> "mdb" AndAlso inputFileType <> "accdb" Then
            Throw New Exception("Invalid mdb2csv input file extension: (" & inputFileType & ") for input path:" & inputPath)
        ElseIf Not Directory.Exists(outputPath) Then
            Directory.CreateDirectory(outputPath)
        End If

        Dim actualMdbPath As String = inputPath
        If inputFileType = "zip" Then
            actualMdbPath = mdbPathFromZip(inputPath)
        End If

        writeMessage("Opening connection2")
        Using mdbConn As OleDbConnection = MDBFileConnection(actualMdbPath)
            mdbConn.Open()

            ' WriteCsvRow writes a header only when the file does not exist yet, so an
            ' exp_provider.csv already in outputPath gets no new header line.
            WriteCSVTable(mdbConn, "exp_provider", Path.Combine(outputPath, "exp_provider.csv"), "")
            writeMessage("File written: " & Path.Combine(outputPath, "exp_provider.csv"))

            mdbConn.Close()
            mdbConn.Dispose()
        End Using
        writeMessage("Cleaning up Extract provider")
        If inputFileType = "zip" Then
            'Clean up the actual mdb folder
            CleanUpDir(Path.GetDirectoryName(actualMdbPath))
        End If
    End Sub


    ''' <summary>
    ''' Exports every exp_ and mtd_ table except exp_client and exp_provider through the loop, plus
    ''' exp_client written first, into a temporary folder under the application directory. That
    ''' folder is zipped to outputPath and then deleted. The input may be a zip holding an .mdb, or
    ''' an .mdb or .accdb file.
    ''' </summary>
    Public Sub MdbToCsv(ByVal inputPath As String, ByVal outputPath As String, ByVal matchIDField As String)
        Dim inputFileType As String = Path.GetExtension(inputPath).ToLower.Replace(".", "")
        If inputFileType <> "zip" AndAlso inputFileType <> "mdb" AndAlso inputFileType <> "accdb" Then
            Throw New Exception("Invalid mdb2csv input file extension: (" & inputFileType & ") for input path:" & inputPath)
        End If


        Dim actualMdbPath As String = inputPath
        If inputFileType = "zip" Then
            actualMdbPath = mdbPathFromZip(inputPath)
        End If


        ' A new GUID-named folder so that each run writes into an empty directory and WriteCsvRow
        ' starts every file with its header.
        Dim tempDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Guid.NewGuid.ToString)
        Dim tableNames As List(Of String)
        Using mdbConn As OleDbConnection = MDBFileConnection(actualMdbPath)
            mdbConn.Open()
            ' Table names are read while the connection is open; they come back lowercased, which
            ' the skip list and ClientFkName rely on.
            tableNames = PDITableNames(mdbConn)
            Directory.CreateDirectory(tempDir)

            ' exp_client is written explicitly and then listed in tablesToSkip, so it is exported
            ' exactly once.
            WriteCSVTable(mdbConn, "exp_client", Path.Combine(tempDir, "exp_client.csv"), matchIDField)
            Dim tablesToSkip As New List(Of String)
            ' exp_provider is left out of this export; only extractexp_provider mode writes it.
            tablesToSkip.AddRange({"exp_client", "exp_provider"})

            For Each tbl As String In tableNames
                If Not tablesToSkip.Contains(tbl.ToLower) Then
                    writeMessage("Writing table: " & tbl)
                    WriteCSVTable(mdbConn, tbl, Path.Combine(tempDir, tbl & ".csv"), matchIDField)
                End If
            Next

            mdbConn.Close()
            mdbConn.Dispose()
        End Using

        writeMessage("Data processing complete.")

        ' ZipFile.CreateFromDirectory raises if the target exists, so a previous output is deleted
        ' first.
        If File.Exists(outputPath) Then
            writeMessage("Destination file exists, deleting existing file.")
            File.Delete(outputPath)
        End If
        ZipFile.CreateFromDirectory(tempDir, outputPath)
        writeMessage("Zip file created.")

        CleanUpDir(tempDir)
        writeMessage("Clean up complete.")

        ' For zip input the extracted folder from mdbPathFromZip is deleted last, after the
        ' connection to its database has been closed.
        If inputFileType = "zip" Then
            'Clean up the actual mdb folder
            CleanUpDir(Path.GetDirectoryName(actualMdbPath))
        End If
    End Sub

    ''' <summary>
    ''' Maps one database row to CSV columns for mdb2csv, returning Nothing for a row whose client
    ''' no longer exists. Client-linked tables get the client's identity columns from
    ''' AddCsvClientData instead of the foreign key, columns with coded values usually export the
    ''' label, and after the per-table mapping every remaining reader column is appended under its
    ''' own name. Key order becomes CSV column order.
    ''' </summary>
    Public Function TranslateMDBData(ByVal tableName As String, ByVal mdbReader As OleDbDataReader, ByVal mdbConn As OleDbConnection, ByVal matchIDField As String) As Dictionary(Of String, String)
        Dim csvData As New Dictionary(Of String, String)
        Dim clientData As Dictionary(Of String, String)

        ' Providers get a new GUID key and the fixed source text "Default MDB" on every export; no
        ' other provider columns are written.
        If tableName.ToLower = "exp_provider" Then
            csvData.Add("prv_pk", Guid.NewGuid.ToString)
            csvData.Add("prv_name", mdbReader("prv_name").ToString)
            csvData.Add("prv_source", "Default MDB")
            Return csvData
        Else
            ' The client row is fetched once per record, using the foreign key column named by
            ' ClientFkName.
            If ClientFkName(tableName) <> "" Then
                clientData = MdbClientRow(mdbConn, mdbReader(ClientFkName(tableName)).ToString)
                ' Returning Nothing tells WriteCsvRow to skip the row without reporting an error.
                If IsNothing(clientData) Then
                    Return Nothing
                End If
            End If

            Select Case tableName.ToLower
                ' The exp_client mapping is the reverse of TranslateClientCsvData: coded gender
                ' and ethnicity go under their _cs_def_code names with blank _cs columns, and race
                ' is packed into one flag string.
                Case "exp_client"
                    'task_logic_key code is not added to this table
                    csvData.Add("cln_pk", mdbReader("cln_pk").ToString)
                    csvData.Add("cln_eurn", mdbReader("cln_eurn").ToString)
                    csvData.Add("cln_urn_suffix", mdbReader("cln_urn_suffix").ToString)
                    csvData.Add("cln_client_id", mdbReader("cln_client_id").ToString)
                    csvData.Add("cln_last_name", mdbReader("cln_last_name").ToString)
                    csvData.Add("cln_first_name", mdbReader("cln_first_name").ToString)
                    csvData.Add("cln_middle_name", mdbReader("cln_middle_name").ToString)
                    csvData.Add("cln_street", mdbReader("cln_street").ToString)
                    csvData.Add("cln_city", mdbReader("cln_city").ToString)
                    csvData.Add("cln_state", mdbReader("cln_state").ToString)
                    csvData.Add("cln_county", mdbReader("cln_county").ToString)
                    csvData.Add("cln_zip", mdbReader("cln_zip").ToString)
                    csvData.Add("cln_phone", mdbReader("cln_phone").ToString)
                    csvData.Add("cln_dob", mdbReader("cln_dob").ToString)
                    csvData.Add("cln_dob_estimated", mdbReader("cln_dob_estimated").ToString)
                    ' Because the CSV names differ from the table names, the original cln_gender,
                    ' cln_hispanic and race flag columns are not keys here and are appended again
                    ' by the loop at the end of this method.
                    csvData.Add("cln_gender_cs", "")
                    csvData.Add("cln_gender_cs_def_code", mdbReader("cln_gender").ToString)
                    csvData.Add("cln_ethnicity_cs", "")
                    csvData.Add("cln_ethnicity_cs_def_code", mdbReader("cln_hispanic").ToString)
                    csvData.Add("cln_risk_msm", mdbReader("cln_risk_msm").ToString)
                    csvData.Add("cln_risk_idu", mdbReader("cln_risk_idu").ToString)
                    csvData.Add("cln_risk_hetero", mdbReader("cln_risk_hetero").ToString)
                    csvData.Add("cln_risk_hemo", mdbReader("cln_risk_hemo").ToString)
                    csvData.Add("cln_risk_perinatal", mdbReader("cln_risk_perinatal").ToString)
                    csvData.Add("cln_risk_transfusion", mdbReader("cln_risk_transfusion").ToString)
                    csvData.Add("cln_risk_other", mdbReader("cln_risk_other").ToString)
                    csvData.Add("cln_risk_other_description", mdbReader("cln_risk_other_description").ToString)
                    csvData.Add("cln_risk_unknown", mdbReader("cln_risk_unknown").ToString)
                    csvData.Add("cln_vital_status", mdbReader("cln_vital_status").ToString)
                    csvData.Add("cln_date_of_death", mdbReader("cln_date_of_death").ToString)
                    csvData.Add("cln_enrollment_status", mdbReader("cln_enrollment_status").ToString)
                    csvData.Add("cln_enrollment_date", mdbReader("cln_enrollment_date").ToString)
                    csvData.Add("cln_date_case_closed", mdbReader("cln_date_case_closed").ToString)
                    csvData.Add("cln_hiv_status", mdbReader("cln_hiv_status").ToString)
                    csvData.Add("cln_hiv_date", mdbReader("cln_hiv_date").ToString)
                    csvData.Add("cln_hiv_date_est", mdbReader("cln_hiv_date_est").ToString)
                    csvData.Add("cln_aids_date", mdbReader("cln_aids_date").ToString)
                    csvData.Add("cln_aids_date_est", mdbReader("cln_aids_date_est").ToString)
                    csvData.Add("cln_date_art_first_prescribed", mdbReader("cln_date_art_first_prescribed").ToString)
                    csvData.Add("cln_pre_art_reason", mdbReader("cln_pre_art_reason").ToString)
                    csvData.Add("cln_med_allergies", mdbReader("cln_med_allergies").ToString)
                    csvData.Add("cln_notes", mdbReader("cln_notes").ToString)
                    csvData.Add("cln_encrypted_UCI", mdbReader("cln_encrypted_UCI").ToString)
                    csvData.Add("cln_adap_application_date", mdbReader("cln_adap_application_date").ToString)
                    csvData.Add("cln_race_cs_1", "")
                    ' CBool on each of the seven race flags; the packed string goes under
                    ' cln_race_cs_1_def_code, which TranslateClientCsvData splits back on import.
                    csvData.Add("cln_race_cs_1_def_code", CreateRaceFlagString(CBool(mdbReader("cln_race_white")), CBool(mdbReader("cln_race_black")), CBool(mdbReader("cln_race_asian")), CBool(mdbReader("cln_race_pacific")), CBool(mdbReader("cln_race_indian")), CBool(mdbReader("cln_race_other")), CBool(mdbReader("cln_race_unknown"))))
                    csvData.Add("cln_hiv_risk_label", mdbReader("cln_risk_label").ToString)
                    csvData.Add("cln_birth_gender", mdbReader("cln_birth_gender").ToString)
                    csvData.Add("cln_hispanic_subgroup", mdbReader("cln_hispanic_subgroup").ToString)
                    csvData.Add("cln_pacific_subgroup", mdbReader("cln_pacific_subgroup").ToString)
                    csvData.Add("cln_asian_subgroup", mdbReader("cln_asian_subgroup").ToString)
                    csvData.Add("cln_phone_type", mdbReader("cln_phone_type").ToString)
                    csvData.Add("cln_mailing_street", mdbReader("cln_mailing_street").ToString)
                    csvData.Add("cln_mailing_city", mdbReader("cln_mailing_city").ToString)
                    csvData.Add("cln_mailing_state", mdbReader("cln_mailing_state").ToString)
                    csvData.Add("cln_mailing_zip", mdbReader("cln_mailing_zip").ToString)
                    csvData.Add("cln_mailing_phone_1", mdbReader("cln_mailing_phone_1").ToString)
                    csvData.Add("cln_mailing_phone_1_type", mdbReader("cln_mailing_phone_1_type").ToString)
                    csvData.Add("cln_mailing_phone_2", mdbReader("cln_mailing_phone_2").ToString)
                    csvData.Add("cln_mailing_phone_2_type", mdbReader("cln_mailing_phone_2_type").ToString)
                    csvData.Add("cln_primary_diagnosis_code", mdbReader("cln_primary_diagnosis_code").ToString)
                    csvData.Add("cln_primary_diagnosis_date", mdbReader("cln_primary_diagnosis_date").ToString)
                    csvData.Add("cln_common_notes", mdbReader("cln_common_notes").ToString)
                    csvData.Add("cln_preferred_name", "")

                Case "exp_adap_enrollment_history"
                    'These columns are just the columns in "exp_adap_enrollment_bak" and are deprecated however
                    'they are being exported by the PDI exporter and are currently the only way we can get records
                    'that didn't originate with IPM to come over in the transfer. 
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("adp_en_hs_pk", mdbReader("adp_en_hs_pk").ToString)
                    csvData.Add("adp_en_hs_date", mdbReader("adp_en_hs_date").ToString)
                    csvData.Add("adp_en_hs_status_code", MDBCodeOrLabelField(mdbReader, "adp_en_hs_status_label", "adp_en_hs_status_code"))
                    csvData.Add("adp_en_hs_disenroll_code", MDBCodeOrLabelField(mdbReader, "adp_en_hs_disenroll_label", "adp_en_hs_disenroll_code"))
                    csvData.Add("adp_en_hs_other_disenroll_code", MDBCodeOrLabelField(mdbReader, "adp_en_hs_other_disenroll_label", "adp_en_hs_other_disenroll_code"))
                    csvData.Add("adp_en_hs_delete", mdbReader("adp_en_hs_delete").ToString)


                    '''currently this collection is 2 types of records. It's both A and E records. All the A records
                    '''are recorded in here as 100% date of enrollment. Then we have E records that need to be added
                    '''either cancelled or disenrolled. If an A record is changed to some other action type.
                    '''can that come up? A record is cancelled. A record is disenrolled. Many E records are enrolled
                    '''without a corresponding A record.
                Case "exp_annual_review"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("ann_rv_pk", mdbReader("ann_rv_pk").ToString)
                    csvData.Add("ann_rv_year", mdbReader("ann_rv_year").ToString)
                    csvData.Add("ann_rv_q1_substance_abuse_hst_code", mdbReader("ann_rv_q1_substance_abuse_history").ToString)
                    csvData.Add("ann_rv_q1_substance_abuse_trt_status", mdbReader("ann_rv_q1_substance_abuse_treatment").ToString)
                    csvData.Add("ann_rv_q2_substance_abuse_hst_code", mdbReader("ann_rv_q2_substance_abuse_history").ToString)
                    csvData.Add("ann_rv_q2_substance_abuse_trt_status", mdbReader("ann_rv_q2_substance_abuse_treatment").ToString)
                    csvData.Add("ann_rv_q3_substance_abuse_hst_code", mdbReader("ann_rv_q3_substance_abuse_history").ToString)
                    csvData.Add("ann_rv_q3_substance_abuse_trt_status", mdbReader("ann_rv_q3_substance_abuse_treatment").ToString)
                    csvData.Add("ann_rv_q4_substance_abuse_hst_code", mdbReader("ann_rv_q4_substance_abuse_history").ToString)
                    csvData.Add("ann_rv_q4_substance_abuse_trt_status", mdbReader("ann_rv_q4_substance_abuse_treatment").ToString)
                    csvData.Add("ann_rv_q1_mental_health_hst_code", mdbReader("ann_rv_q1_mental_health_history").ToString)
                    csvData.Add("ann_rv_q1_mental_health_trt_status", mdbReader("ann_rv_q1_mental_health_treatment").ToString)
                    csvData.Add("ann_rv_q2_mental_health_hst_code", mdbReader("ann_rv_q2_mental_health_history").ToString)
                    csvData.Add("ann_rv_q2_mental_health_trt_status", mdbReader("ann_rv_q2_mental_health_treatment").ToString)
                    csvData.Add("ann_rv_q3_mental_health_hst_code", mdbReader("ann_rv_q3_mental_health_history").ToString)
                    csvData.Add("ann_rv_q3_mental_health_trt_status", mdbReader("ann_rv_q3_mental_health_treatment").ToString)
                    csvData.Add("ann_rv_q4_mental_health_hst_code", mdbReader("ann_rv_q4_mental_health_history").ToString)
                    csvData.Add("ann_rv_q4_mental_health_trt_status", mdbReader("ann_rv_q4_mental_health_treatment").ToString)

                Case "exp_appointment"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("app_pk", mdbReader("app_pk").ToString)
                    csvData.Add("app_delete", mdbReader("app_delete").ToString)
                    csvData.Add("app_date", mdbReader("app_date").ToString)
                    csvData.Add("app_amount", mdbReader("app_amount").ToString)
                    csvData.Add("app_employee", mdbReader("app_employee").ToString)
                    csvData.Add("app_comment", mdbReader("app_comment").ToString)
                    csvData.Add("app_sent_to_employee", mdbReader("app_sent_to_employee").ToString)
                    csvData.Add("app_subservice", mdbReader("app_subservice").ToString)
                    'no app_subservice_code added
                Case "exp_attachments"
                    csvData.Add("att_pk", mdbReader("att_pk").ToString)
                    csvData.Add("att_file_name", mdbReader("att_file_name").ToString)
                    csvData.Add("att_cnt_tp_label", mdbReader("att_cnt_tp_label").ToString)
                    csvData.Add("att_comment", mdbReader("att_comment").ToString)
                    csvData.Add("att_file_date", mdbReader("att_file_date").ToString)
                    csvData.Add("att_attach_date", mdbReader("att_attach_date").ToString)
                    csvData.Add("att_file_type", mdbReader("att_file_type").ToString)
                    csvData.Add("att_record_fk", mdbReader("att_record_fk").ToString)
                    csvData.Add("att_field_location_rfk", mdbReader("att_field_location_rfk").ToString)
                    csvData.Add("att_custom_field_name", mdbReader("att_custom_field_name").ToString)
                Case "exp_case_note"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("cas_nt_pk", mdbReader("cas_nt_pk").ToString)
                    csvData.Add("cas_nt_date", mdbReader("cas_nt_date").ToString)
                    csvData.Add("cas_nt_note", mdbReader("cas_nt_note").ToString)
                    'no cas_nt_category_code
                    csvData.Add("cas_nt_employee", mdbReader("cas_nt_employee").ToString)
                    csvData.Add("cas_nt_delete", mdbReader("cas_nt_delete").ToString)
                Case "exp_counseling_testing"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("cns_ts_pk", mdbReader("cns_ts_pk").ToString)
                    ' Counseling and testing codes are exported as labels when a label is present,
                    ' and the import writes them back into the code columns under the same names.
                    csvData.Add("cns_ts_pre_counsel_code", MDBCodeOrLabelField(mdbReader, "cns_ts_pre_counsel_label", "cns_ts_pre_counsel"))
                    csvData.Add("cns_ts_pre_counsel_date", mdbReader("cns_ts_pre_counsel_date").ToString)
                    csvData.Add("cns_ts_post_counsel_code", MDBCodeOrLabelField(mdbReader, "cns_ts_post_counsel_label", "cns_ts_post_counsel"))
                    csvData.Add("cns_ts_post_counsel_date", mdbReader("cns_ts_post_counsel_date").ToString)
                    csvData.Add("cns_ts_reason_no_post_counsel", mdbReader("cns_ts_reason_no_post_counsel").ToString)
                    csvData.Add("cns_ts_post_counsel_referred", mdbReader("cns_ts_post_counsel_referred").ToString)
                    csvData.Add("cns_ts_hiv_tested", MDBCodeOrLabelField(mdbReader, "cns_ts_hiv_tested_label", "cns_ts_hiv_tested"))
                    csvData.Add("cns_ts_hiv_tested_result", MDBCodeOrLabelField(mdbReader, "cns_ts_hiv_tested_result_label", "cns_ts_hiv_tested_result"))
                    csvData.Add("cns_ts_hiv_tested_date", mdbReader("cns_ts_hiv_tested_date").ToString)
                    csvData.Add("cns_ts_pn_offered", MDBCodeOrLabelField(mdbReader, "cns_ts_pn_offered_label", "cns_ts_pn_offered"))
                    csvData.Add("cns_ts_pn_number", mdbReader("cns_ts_pn_number").ToString)
                    csvData.Add("cns_ts_comment", mdbReader("cns_ts_comment").ToString)
                    csvData.Add("cns_ts_delete", mdbReader("cns_ts_delete").ToString)
                Case "exp_custom_subform"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("cst_sb_pk", mdbReader("cst_sb_pk").ToString)
                    csvData.Add("cst_sb_date", mdbReader("cst_sb_date").ToString)
                    csvData.Add("cst_sb_cst_sb_tb_key", MDBCodeOrLabelField(mdbReader, "cst_sb_cst_sb_tb_label", "cst_sb_cst_sb_tb_key"))
                    csvData.Add("cst_sb_cst_sb_tb_name", mdbReader("cst_sb_cst_sb_tb_label").ToString)
                    csvData.Add("cst_sb_delete", mdbReader("cst_sb_delete").ToString)
                Case "exp_diagnosis"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("dgn_pk", mdbReader("dgn_pk").ToString)
                    csvData.Add("dgn_delete", mdbReader("dgn_delete").ToString)
                    ' An ICD-10 code is marked with the code system ICD10CM in dgn_cs_1; otherwise
                    ' the code system is blank and the definition name, or failing that the code,
                    ' is used.
                    If mdbReader("dgn_icd10_code").ToString <> "" Then
                        csvData.Add("dgn_cs_1", "ICD10CM")
                        csvData.Add("dgn_cs_1_def_code", mdbReader("dgn_icd10_code").ToString)
                    Else
                        csvData.Add("dgn_cs_1", "")
                        csvData.Add("dgn_cs_1_def_code", MDBCodeOrLabelField(mdbReader, "dgn_definition_name", "dgn_definition_code"))
                    End If
                    csvData.Add("dgn_assessment", mdbReader("dgn_assessment").ToString)
                    csvData.Add("dgn_date", mdbReader("dgn_date").ToString)
                    csvData.Add("dgn_comment", mdbReader("dgn_comment").ToString)
                    csvData.Add("dgn_problem", mdbReader("dgn_problem").ToString)
                    csvData.Add("dgn_problem_status", mdbReader("dgn_problem_status").ToString)
                    csvData.Add("dgn_date_resolved", mdbReader("dgn_date_resolved").ToString)
                Case "exp_drug_payment"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("drg_py_pk", mdbReader("drg_py_pk").ToString)
                    csvData.Add("drg_py_delete", mdbReader("drg_py_delete").ToString)
                    csvData.Add("drg_py_ndc", mdbReader("drg_py_ndc").ToString)
                    csvData.Add("drg_py_date", mdbReader("drg_py_date").ToString)
                    csvData.Add("drg_py_quantity", mdbReader("drg_py_quantity").ToString)
                    csvData.Add("drg_py_unit_price", mdbReader("drg_py_unit_price").ToString)
                    csvData.Add("drg_py_total", mdbReader("drg_py_total").ToString)
                    csvData.Add("drg_py_dispenser_code", MDBCodeOrLabelField(mdbReader, "drg_py_dispenser_label", "drg_py_dispenser_code"))
                    csvData.Add("drg_py_funding_code", MDBCodeOrLabelField(mdbReader, "drg_py_funding_label", "drg_py_funding_code"))
                    csvData.Add("drg_py_insurance_code", MDBCodeOrLabelField(mdbReader, "drg_py_insurance_label", "drg_py_insurance_code"))
                    csvData.Add("drg_py_comments", mdbReader("drg_py_comments").ToString)
                    csvData.Add("drg_py_dispense_fee", mdbReader("drg_py_dispense_fee").ToString)
                    csvData.Add("drg_py_duration", mdbReader("drg_py_duration").ToString)
                Case "exp_eligibility"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("elg_pk", mdbReader("elg_pk").ToString)
                    csvData.Add("elg_date", mdbReader("elg_date").ToString)
                    csvData.Add("elg_yes_no_code", MDBCodeOrLabelField(mdbReader, "elg_yes_no_label", "elg_yes_no_code"))
                    csvData.Add("elg_elg_cs_code", MDBCodeOrLabelField(mdbReader, "elg_elg_cs_label", "elg_elg_cs_code"))
                    csvData.Add("elg_comment", mdbReader("elg_comment").ToString)
                    csvData.Add("elg_delete", mdbReader("elg_delete").ToString)
                    csvData.Add("elg_fnd_sr_code", MDBCodeOrLabelField(mdbReader, "elg_fnd_sr_label", "elg_fnd_sr_code"))
                Case "exp_form_design_data"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("frm_ds_pk", mdbReader("frm_ds_pk").ToString)
                    csvData.Add("frm_ds_data_date", mdbReader("frm_ds_data_date").ToString)
                    csvData.Add("frm_ds_form_data_pk", mdbReader("frm_ds_form_data_pk").ToString)
                    csvData.Add("frm_ds_form_design_name", mdbReader("frm_ds_form_design_name").ToString)
                    csvData.Add("frm_ds_mapping_table_name", mdbReader("frm_ds_mapping_table_name").ToString)
                    csvData.Add("frm_ds_map_record_fk", mdbReader("frm_ds_map_record_fk").ToString)
                    csvData.Add("frm_ds_delete", mdbReader("frm_ds_delete").ToString)
                    csvData.Add("frm_ds_control_id", mdbReader("frm_ds_control_id").ToString)
                    'no frm_ds_date, frm_ds_form_data_fk
                Case "exp_immunization"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("imm_pk", mdbReader("imm_pk").ToString)
                    csvData.Add("imm_delete", mdbReader("imm_delete").ToString)
                    csvData.Add("imm_cs_1", "")
                    csvData.Add("imm_cs_1_def_code", MDBCodeOrLabelField(mdbReader, "imm_label", "imm_definition_code"))
                    csvData.Add("imm_received_code", mdbReader("imm_received_code").ToString)
                    csvData.Add("imm_date", mdbReader("imm_date").ToString)
                    csvData.Add("imm_immunity_code", mdbReader("imm_immunity_code").ToString)
                    csvData.Add("imm_admin_amount", mdbReader("imm_admin_amount").ToString)
                    csvData.Add("imm_admin_units", mdbReader("imm_admin_units").ToString)
                    csvData.Add("imm_manufacturer_name", mdbReader("imm_manufacturer_name").ToString)
                    csvData.Add("imm_manufacturer_code", mdbReader("imm_manufacturer_code").ToString)
                    csvData.Add("imm_lot_number", mdbReader("imm_lot_number").ToString)
                Case "exp_insurance_assessment"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("ins_as_pk", mdbReader("ins_as_pk").ToString)
                    Dim insuranceCodeList As List(Of String) = GetInsuranceCodes(mdbReader)

                    ' The primary code is moved or added to the front of the flag codes, so each
                    ' code appears once and the import finds the primary code in the first slot. A
                    ' Null primary code becomes "" and is not added.
                    If mdbReader("ins_as_primary_insurance_code").ToString <> "" Then
                        insuranceCodeList.Remove(mdbReader("ins_as_primary_insurance_code").ToString)
                        insuranceCodeList.Insert(0, mdbReader("ins_as_primary_insurance_code").ToString)
                    End If

                    ' The export always writes 13 pairs of ins_as_cs_N (blank) and
                    ' ins_as_cs_N_def_code. For example, private and medicare flags with primary
                    ' code 3 give cs_1=3, cs_2=1, cs_3=2 and cs_4 to cs_13 empty. Codes past the
                    ' thirteenth are not written.
                    For i As Integer = 1 To 13
                        csvData.Add("ins_as_cs_" & i.ToString, "")
                        If insuranceCodeList.Count >= i Then
                            csvData.Add("ins_as_cs_" & i.ToString & "_def_code", insuranceCodeList(i - 1))
                        Else

                            csvData.Add("ins_as_cs_" & i.ToString & "_def_code", "")
                        End If
                    Next
                    csvData.Add("ins_as_other_insurance", mdbReader("ins_as_other_insurance").ToString)
                    csvData.Add("ins_as_date", mdbReader("ins_as_date").ToString)
                    csvData.Add("ins_as_delete", mdbReader("ins_as_delete").ToString)
                    csvData.Add("ins_as_full_lis", mdbReader("ins_as_full_lis").ToString)
                    csvData.Add("ins_as_high_risk_pool", mdbReader("ins_as_high_risk_pool").ToString)
                    'no ins_as_cln_fk, ins_as_ins_tp_free_clinic
                Case "exp_medication"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("mdc_pk", mdbReader("mdc_pk").ToString)
                    csvData.Add("mdc_delete", mdbReader("mdc_delete").ToString)
                    csvData.Add("mdc_cs_1", "")
                    csvData.Add("mdc_cs_1_def_code", MDBCodeOrLabelField(mdbReader, "mdc_medication_label", "mdc_medication_code"))
                    csvData.Add("mdc_units", mdbReader("mdc_units").ToString)
                    csvData.Add("mdc_strength", mdbReader("mdc_strength").ToString)
                    csvData.Add("mdc_frequency", mdbReader("mdc_frequency").ToString)
                    csvData.Add("mdc_start_date", mdbReader("mdc_start_date").ToString)
                    csvData.Add("mdc_end_date", mdbReader("mdc_end_date").ToString)
                    csvData.Add("mdc_indication", mdbReader("mdc_indication").ToString)
                    csvData.Add("mdc_prophylaxis", mdbReader("mdc_prophylaxis").ToString)
                    csvData.Add("mdc_discontinue_reason", mdbReader("mdc_discontinue_reason").ToString)
                    csvData.Add("mdc_comment", mdbReader("mdc_comment").ToString)
                    csvData.Add("mdc_instructions", mdbReader("mdc_instructions").ToString)
                    'no med_cln_fk
                Case "exp_message"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("mss_pk", mdbReader("mss_pk").ToString)
                    csvData.Add("mss_to_provider", mdbReader("mss_to_provider").ToString)
                    csvData.Add("mss_from_user", mdbReader("mss_from_user").ToString)
                    csvData.Add("mss_to_user", mdbReader("mss_to_user").ToString)
                    csvData.Add("mss_send_date", mdbReader("mss_send_date").ToString)
                    csvData.Add("mss_message", mdbReader("mss_message").ToString)
                    csvData.Add("mss_received", mdbReader("mss_received").ToString)
                    csvData.Add("mss_received_date", mdbReader("mss_received_date").ToString)
                    csvData.Add("mss_resolved", mdbReader("mss_resolved").ToString)
                    csvData.Add("mss_resolved_date", mdbReader("mss_resolved_date").ToString)
                    'no mss_from_name, mss_to_name
                Case "exp_out_of_pocket_expense"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("out_pc_pk", mdbReader("out_pc_pk").ToString)
                    csvData.Add("out_pc_description", mdbReader("out_pc_description").ToString)
                    csvData.Add("out_pc_amount", mdbReader("out_pc_amount").ToString)
                    csvData.Add("out_pc_date", mdbReader("out_pc_date").ToString)
                    csvData.Add("out_pc_delete", mdbReader("out_pc_delete").ToString)
                Case "exp_poverty_level_assessment"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("pvr_lv_pk", mdbReader("pvr_lv_pk").ToString)
                    csvData.Add("pvr_lv_household_income", mdbReader("pvr_lv_household_income").ToString)
                    csvData.Add("pvr_lv_household_size", mdbReader("pvr_lv_household_size").ToString)
                    csvData.Add("pvr_lv_date", mdbReader("pvr_lv_date").ToString)
                    csvData.Add("pvr_lv_delete", mdbReader("pvr_lv_delete").ToString)
                    csvData.Add("pvr_lv_individual_income", mdbReader("pvr_lv_individual_income").ToString)
                    'no pvr_lv_cln_fk
                Case "exp_pregnancy"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("prg_pk", mdbReader("prg_pk").ToString)
                    csvData.Add("prg_delete", mdbReader("prg_delete").ToString)
                    csvData.Add("prg_est_conception_date", mdbReader("prg_est_conception_date").ToString)
                    csvData.Add("prg_pn_care_date", mdbReader("prg_pn_care_date").ToString)
                    csvData.Add("prg_pn_visits", mdbReader("prg_pn_visits").ToString)
                    csvData.Add("prg_pn_art_counsel", mdbReader("prg_pn_art_counsel").ToString)
                    csvData.Add("prg_pn_art_offered", mdbReader("prg_pn_art_offered").ToString)
                    csvData.Add("prg_pn_art_taken", mdbReader("prg_pn_art_taken").ToString)
                    csvData.Add("prg_pn_art_date", mdbReader("prg_pn_art_date").ToString)
                    csvData.Add("prg_outcome", mdbReader("prg_outcome").ToString)
                    csvData.Add("prg_delivery_date", mdbReader("prg_delivery_date").ToString)
                    csvData.Add("prg_newborn_status", mdbReader("prg_newborn_status").ToString)
                    'no prg_hiv_test_date
                Case "exp_referral"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("rfr_pk", mdbReader("rfr_pk").ToString)
                    csvData.Add("rfr_delete", mdbReader("rfr_delete").ToString)
                    csvData.Add("rfr_referred_to", MDBCodeOrLabelField(mdbReader, "rfr_referred_to_label", "rfr_referred_to"))
                    csvData.Add("rfr_service_category", MDBCodeOrLabelField(mdbReader, "rfr_service_category_label", "rfr_service_category"))
                    csvData.Add("rfr_cs_1", "")
                    csvData.Add("rfr_cs_1_def_code", MDBCodeOrLabelField(mdbReader, "rfr_class_label", "rfr_class"))
                    csvData.Add("rfr_date_referred", mdbReader("rfr_date_referred").ToString)
                    csvData.Add("rfr_status", MDBCodeOrLabelField(mdbReader, "rfr_status_label", "rfr_status"))
                    csvData.Add("rfr_date_received", mdbReader("rfr_date_received").ToString)
                    csvData.Add("rfr_class", MDBCodeOrLabelField(mdbReader, "rfr_class_label", "rfr_class"))
                    'no rfr_referred_to_id
                    csvData.Add("rfr_comment", mdbReader("rfr_comment").ToString)
                Case "exp_relations"
                    ' The dependant is looked up by its own key and exported by identity, like the
                    ' index client, so the import can resolve it through clientRefs.
                    Dim dependantData As Dictionary(Of String, String) = MdbClientRow(mdbConn, mdbReader("rlt_dependant_cln_fk").ToString)
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("rlt_pk", mdbReader("rlt_pk").ToString)
                    csvData.Add("rlt_dependant_first_name", dependantData("cln_first_name"))
                    csvData.Add("rlt_dependant_last_name", dependantData("cln_last_name"))
                    csvData.Add("rlt_dependant_gender_cs", "")
                    csvData.Add("rlt_dependant_gender_cs_def_code", dependantData("cln_gender"))
                    csvData.Add("rlt_dependant_dob", dependantData("cln_dob"))
                    csvData.Add("rlt_dependant_urn_suffix", dependantData("cln_urn_suffix"))
                    ' The dependant's match id follows the same rule as AddCsvClientData, with an
                    ' empty match field giving a blank value.
                    If matchIDField = "" Then
                        csvData.Add("rlt_dependant match_id", "")
                    Else
                        csvData.Add("rlt_dependant match_id", dependantData(matchIDField))
                    End If
                    csvData.Add("rlt_relation_type", mdbReader("rlt_relation_label").ToString)
                    csvData.Add("rlt_delete", mdbReader("rlt_delete").ToString)
                    'no rlt_relation_fk
                Case "exp_service"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("srv_pk", mdbReader("srv_pk").ToString)
                    csvData.Add("srv_delete", mdbReader("srv_delete").ToString)
                    csvData.Add("srv_cs_1", "")
                    ' The subservice label, or code when the label is empty, goes under
                    ' srv_cs_1_def_code, which the import writes back to srv_subservice.
                    csvData.Add("srv_cs_1_def_code", MDBCodeOrLabelField(mdbReader, "srv_subservice_label", "srv_subservice"))
                    csvData.Add("srv_date", mdbReader("srv_date").ToString)
                    csvData.Add("srv_quantity", mdbReader("srv_quantity").ToString)
                    csvData.Add("srv_price", mdbReader("srv_price").ToString)
                    csvData.Add("srv_contract_name", mdbReader("srv_contract_name").ToString)
                    csvData.Add("srv_category", mdbReader("srv_category").ToString)
                    csvData.Add("srv_billing_employee", mdbReader("srv_billing_employee").ToString)
                    csvData.Add("srv_billing_start_time", mdbReader("srv_billing_start_time").ToString)
                    csvData.Add("srv_billing_end_time", mdbReader("srv_billing_end_time").ToString)
                    'no srv_price_class
                    'no srv_receipt_1_date, srv_receipt_1_amount, srv_receipt_1_source
                Case "exp_sharing_request"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("shr_rq_pk", mdbReader("shr_rq_pk").ToString)
                    'no shr_rq_cln_pk
                    csvData.Add("shr_rq_from_provider", mdbReader("shr_rq_from_provider").ToString)
                    csvData.Add("shr_rq_to_provider", mdbReader("shr_rq_to_provider").ToString)
                    csvData.Add("shr_rq_start_date", mdbReader("shr_rq_start_date").ToString)
                    csvData.Add("shr_rq_end_date", mdbReader("shr_rq_end_date").ToString)
                    csvData.Add("shr_rq_sharing_type", mdbReader("shr_rq_sharing_type").ToString)
                    csvData.Add("shr_rq_delete", mdbReader("shr_rq_delete").ToString)
                    'no shr_rq_from_provider_id, shr_rq_to_provider_id, shr_rq_sharing_type_id
                Case "exp_test"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("tst_pk", mdbReader("tst_pk").ToString)
                    'no tst_cln_fk
                    csvData.Add("tst_delete", mdbReader("tst_delete").ToString)
                    csvData.Add("tst_cs_1", "")
                    ' The test definition's label, or code, goes under tst_cs_1_def_code and the
                    ' result under tst_cs_1_val_code; the import maps these back to the label and
                    ' result columns.
                    csvData.Add("tst_cs_1_def_code", MDBCodeOrLabelField(mdbReader, "tst_test_definition_label", "tst_test_definition_code"))
                    csvData.Add("tst_cs_1_val_code", mdbReader("tst_result").ToString)
                    csvData.Add("tst_date", mdbReader("tst_date").ToString)
                    csvData.Add("tst_comment", mdbReader("tst_comment").ToString)
                    csvData.Add("tst_titer", mdbReader("tst_titer").ToString)
                    csvData.Add("tst_action_code", MDBCodeOrLabelField(mdbReader, "tst_action_label", "tst_action_code"))
                    csvData.Add("tst_score", mdbReader("tst_score").ToString)
                    'no tst_action_id, tst_test_definition_id
                Case "exp_vital_sign"
                    AddCsvClientData(csvData, clientData, matchIDField)
                    csvData.Add("vtl_sg_pk", mdbReader("vtl_sg_pk").ToString)
                    'no vtl_sg_cln_fk
                    csvData.Add("vtl_sg_delete", mdbReader("vtl_sg_delete").ToString)
                    csvData.Add("vtl_sg_date", mdbReader("vtl_sg_date").ToString)
                    csvData.Add("vtl_sg_vital_name", mdbReader("vtl_sg_vital_name").ToString)
                    csvData.Add("vtl_sg_value", mdbReader("vtl_sg_value").ToString)
                    csvData.Add("vtl_sg_notes", mdbReader("vtl_sg_notes").ToString)
                    'no vtl_sg_vital_id
            End Select
            'Handle columns that aren't specifically translated by adding them if they're missing.
            For Each k As String In MDBTableColNames(mdbReader.GetSchemaTable())
                If Not csvData.ContainsKey(k) Then
                    csvData.Add(k, mdbReader(k).ToString)
                End If
            Next
        End If

        Return csvData
    End Function

    ''' <summary>
    ''' Reads the ColumnName of each schema row, in the reader's column order.
    ''' </summary>
    Public Function MDBTableColNames(ByVal schemaTable As DataTable) As List(Of String)
        Dim retval As New List(Of String)

        For Each row As DataRow In schemaTable.Rows
            retval.Add(row!ColumnName.ToString)
        Next

        Return retval
    End Function

    ''' <summary>
    ''' Writes one table to csvOutputPath row by row. WriteCsvRow reopens the file for each row.
    ''' </summary>
    Public Sub WriteCSVTable(ByVal mdbConn As OleDbConnection, ByVal tableName As String, ByVal csvOutputPath As String, ByVal matchIDField As String)
        Dim cmd As OleDbCommand = mdbConn.CreateCommand()
        ' The table name is bracketed so names containing spaces or reserved words still parse.
        cmd.CommandText = "SELECT * FROM [" & tableName & "]"
        Using rdr As OleDbDataReader = cmd.ExecuteReader
            While rdr.Read
                WriteCsvRow(rdr, tableName, csvOutputPath, mdbConn, matchIDField)
            End While
            rdr.Close()
        End Using

        ' A zero-length output file holds no header or rows and is removed; a table with no
        ' written rows normally leaves no file at all, because WriteCsvRow creates the file on its
        ' first row.
        Dim fileExists As Boolean = File.Exists(csvOutputPath)
        Dim fileSize As Long = 0
        If fileExists Then
            fileSize = New FileInfo(csvOutputPath).Length
        End If

        If fileExists AndAlso fileSize = 0 Then
            writeMessage("Deleting empty file: " & csvOutputPath)
            File.Delete(csvOutputPath)
        End If
    End Sub

    ''' <summary>
    ''' Returns the header names of an existing CSV, or an empty list when the file does not exist.
    ''' </summary>
    Public Function HeadersInCsvFile(ByVal fileName As String) As List(Of String)
        Dim retval As New List(Of String)

        If File.Exists(fileName) Then
            Dim reader As New CwCsvReader(fileName, ",")
            retval.AddRange(reader.Headers)
            reader.Finish()
        End If

        Return retval
    End Function

    ''' <summary>
    ''' True when every translated header appears among the file's headers. A file with fewer
    ''' headers is rejected before checking names, e.g. file {a,b,c} and translated {b,c} give True,
    ''' while file {a} and translated {a,b} give False.
    ''' </summary>
    Public Function AllTranslatedHeadersInFileHeaders(ByVal fileHeaders As IEnumerable(Of String), ByVal translatedHeaders As IEnumerable(Of String)) As Boolean
        If fileHeaders.Count < translatedHeaders.Count Then
            Return False
        Else
            For Each k As String In translatedHeaders
                If Not fileHeaders.Contains(k) Then Return False
            Next

            Return True
        End If
    End Function

    ''' <summary>
    ''' Rewrites a CSV so its header is the union of its headers and the new ones, filling the new
    ''' columns with empty values in every existing row, then replaces the original and returns the
    ''' combined header list.
    ''' </summary>
    Public Function RewriteCsvFileWithMissingHeaders(ByVal csvOutputPath As String, ByVal headersFromDataToAdd As IEnumerable(Of String)) As List(Of String)
        Dim existingReader As New CwCsvReader(csvOutputPath, ",")
        Dim allHeaders As List(Of String) = HeaderUnion(existingReader.Headers, headersFromDataToAdd)

        ' Only a file name is built, with no directory, so the copy is created in the process's
        ' current directory before being moved over the original; e.g. "x.csv" gives
        ' "x-temp_copy.csv".
        Dim tempFilePath As String = Path.GetFileNameWithoutExtension(csvOutputPath) & "-temp_copy." & Path.GetExtension(csvOutputPath).Replace(".", "")
        Using tempWriter As New CwCsvDiskWriter(tempFilePath, CsvWriterBufferSize)
            For Each k As String In allHeaders
                tempWriter.WriteField(k)
            Next
            tempWriter.NextRow()

            ' Each row is written in the combined header order, so old columns keep their values
            ' and new columns get "".
            Do While existingReader.ReadRow()
                For Each k As String In allHeaders
                    If existingReader.Headers.Contains(k) Then
                        tempWriter.WriteField(existingReader.GetField(k))
                    Else
                        tempWriter.WriteField("")
                    End If
                Next
                tempWriter.NextRow()
            Loop

            existingReader.Finish()
        End Using

        ' The original is deleted first because File.Move does not overwrite an existing target.
        File.Delete(csvOutputPath)
        File.Move(tempFilePath, csvOutputPath)
        Return allHeaders
    End Function

    ''' <summary>
    ''' Joins two header lists keeping first-seen order and dropping duplicates, e.g. {a,b} and
    ''' {b,c} give {a,b,c}.
    ''' </summary>
    Public Function HeaderUnion(ByVal headers1 As IEnumerable(Of String), ByVal headers2 As IEnumerable(Of String)) As List(Of String)
        Dim retval As New List(Of String)

        For Each k As String In headers1
            If Not retval.Contains(k) Then retval.Add(k)
        Next

        For Each k As String In headers2
            If Not retval.Contains(k) Then retval.Add(k)
        Next

        Return retval
    End Function

    Public Sub WriteCsvRow(ByVal mdbReader As OleDbDataReader, ByVal tableName As String, ByVal csvOutputPath As String, ByVal mdbConn As OleDbConnection, ByVal matchIDField As String)
        ' Any failure while translating or writing a row is caught below and reported, and the row
        ' is missing from the CSV. This includes a missing column, a CBool on Null, or a lookup on
        ' a dependant that is not found.
        Try
            ' TranslateMDBData builds the column map; Nothing means the row's client was not found
            ' and the row is silently skipped.
            Dim csvData As Dictionary(Of String, String) = TranslateMDBData(tableName, mdbReader, mdbConn, matchIDField)
            If IsNothing(csvData) Then
                Exit Sub
            End If

            ' A header line is written only when the file does not exist yet, so the first written
            ' row of a table fixes the column order; later rows write their values in their own
            ' key order, which TranslateMDBData keeps the same for every row of a table.
            Dim fileExists As Boolean = File.Exists(csvOutputPath)
            Using w As New CwCsvDiskWriter(csvOutputPath, CsvWriterBufferSize, fileExists)
                If Not fileExists Then
                    For Each k As String In csvData.Keys
                        w.WriteField(k)
                    Next
                    w.NextRow()
                End If

                For Each k As String In csvData.Keys
                    w.WriteField(csvData(k))
                Next

                w.NextRow()
                w.Dispose()
            End Using
        Catch ex As Exception
            reportError("Error writing record in export table: " & tableName & " Error Details: " & ex.Message)
        End Try
    End Sub

    Public Function MDBFileConnection(ByVal filePath As String) As OleDbConnection
        ' The ACE OLE DB 12.0 provider opens the file with the Admin user and an empty password;
        ' the path is quoted in single quotes so it may contain spaces.
        Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0; Data Source='" & filePath & "';User Id=Admin; Password=; OLE DB Services=0; Persist Security Info=False;")
    End Function

    Public Function PDITemplatePath() As String
        ' The template database is looked for in the application's base directory, next to the
        ' executable.
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PDI Template.mdb")
    End Function

    ''' <summary>
    ''' Deletes a folder recursively, subfolders first, then files, then the folder itself.
    ''' </summary>
    Public Sub CleanUpDir(ByVal dirPath As String)
        Try
            For Each p In Directory.GetDirectories(dirPath)
                CleanUpDir(p)
            Next

            For Each p In Directory.GetFiles(dirPath)
                ' Attributes are reset so read-only files can be deleted.
                File.SetAttributes(p, FileAttributes.Normal)
                File.Delete(p)
            Next

            Directory.Delete(dirPath)
        Catch ex As Exception
            ' Any failure is rethrown with the folder path added to the message, so the caller
            ' sees which cleanup failed.
            Throw New Exception("Failed to clean up directory (" & dirPath & "): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Errors go to standard error and are queued as error entries in the XML log; they reach the
    ''' log file only when flushLog runs.
    ''' </summary>
    Public Sub reportError(ByVal errorText As String)
        Console.Error.WriteLine(errorText)
        XMLLog.Instance.QueueMessage(errorText, EventLogEntryType.Error, "")
    End Sub

    ''' <summary>
    ''' Progress messages go to standard output and are queued as information entries in the XML
    ''' log.
    ''' </summary>
    Public Sub writeMessage(ByVal msgText As String)
        Console.WriteLine(msgText)
        XMLLog.Instance.QueueMessage(msgText, EventLogEntryType.Information, "")
    End Sub

    ''' <summary>
    ''' Writes out the queued log messages; Main calls it in its Finally block.
    ''' </summary>
    Public Sub flushLog()
        XMLLog.Instance.Flush()
    End Sub

#Region "Enum procesing Functions"

    ''' <summary>
    ''' Fills the map from the OLE DB DATA_TYPE numbers reported in the Columns schema to the type
    ''' names used by MdbFieldDataType. A number not listed here makes MdbFieldDataType log it and
    ''' return "".
    ''' </summary>
    Public Sub InitMDBDataTypes()
        _MDBDataTypes = New Dictionary(Of Integer, String)
        _MDBDataTypes.Add(202, "TEXT")
        _MDBDataTypes.Add(130, "CHAR")
        _MDBDataTypes.Add(203, "MEMO")
        _MDBDataTypes.Add(17, "BYTE")
        _MDBDataTypes.Add(2, "SHORT")
        _MDBDataTypes.Add(3, "LONG")
        _MDBDataTypes.Add(4, "SINGLE")
        _MDBDataTypes.Add(5, "DOUBLE")
        _MDBDataTypes.Add(72, "GUID")
        _MDBDataTypes.Add(131, "DECIMAL")
        _MDBDataTypes.Add(7, "DATETIME")
        _MDBDataTypes.Add(6, "CURRENCY")
        _MDBDataTypes.Add(11, "YESNO")
        _MDBDataTypes.Add(205, "LONGBINARY")
        _MDBDataTypes.Add(204, "BINARY")
    End Sub

    ''' <summary>
    ''' Gives the type-name map, building it on first access.
    ''' </summary>
    Public ReadOnly Property MDBDataTypes() As Dictionary(Of Integer, String)
        Get
            ' Built lazily so the map exists on first use without any explicit setup call in Main.
            If IsNothing(_MDBDataTypes) Then InitMDBDataTypes()

            Return _MDBDataTypes
        End Get
    End Property

#End Region

End Module
