' Lets a user pick a contacts source file (a SQLite database, CSV or TSV text, or an Excel or
' OpenDocument spreadsheet), map its columns onto contact fields, and write the records into a new
' SQLite Contacts database. Choosing a file runs a Count function for its type, which shows the
' record total and refills lstSourceFields with the source columns that hold data. The user then
' pairs one or more source fields with each destination field. These pairs live in FieldMappings
' and AvailableDestinationFields, which the assign and remove handlers keep in step with the lists
' on screen. Creating the database builds the Contacts table, then an Import function for the same
' file type re-reads the source, turns each row into a name-to-value dictionary, and passes it
' through BuildMappedRecord and InsertContactRecord inside one transaction. LibreOffice Base files
' are only inspected, never imported.
Imports System.Data
Imports System.Windows
Imports ExcelDataReader
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq
Imports Microsoft.Data.Sqlite

Public Class ImportDatabase
    ''' <summary>
    ''' One entry per assigned destination. AssignFieldButton_Click adds entries,
    ''' RemoveMappingButton_Click takes them out, and BuildMappedRecord reads all of them for every
    ''' imported row. A destination leaves AvailableDestinationFields when it is assigned, so no two
    ''' entries share a destination.
    ''' </summary>
    Private ReadOnly FieldMappings As New List(Of FieldMapping)
    ''' <summary>
    ''' Destination names still free to assign. This list is the combo box's ItemsSource, and a
    ''' plain List raises no change events, so every Add or Remove on it must be followed by
    ''' cboDestinationField.Items.Refresh().
    ''' </summary>
    Private ReadOnly AvailableDestinationFields As New List(Of String)
    ''' <summary>
    ''' Set by BrowseButton_Click and read by CreateDatabaseButton_Click, where its extension
    ''' decides both the no-mapping check and which Import function runs.
    ''' </summary>
    Private SelectedFilePath As String = ""

    ''' <summary>
    ''' Display names offered as destinations; GetDatabaseFieldName turns each one into a Contacts
    ''' column. "Contact ID" can be assigned, but BuildMappedRecord skips it and InsertContactRecord
    ''' never names that column, so the key is always the one SQLite generates.
    ''' </summary>
    Private ReadOnly ImportableDestinationFields As String() = {
        "Name",
        "Role",
        "Company",
        "Address Line 1",
        "Address Line 2",
        "City State Zip",
        "Email",
        "Phone Number",
        "Website",
        "Where You Met Them",
        "Contact ID",
        "What They Do",
        "About What"
    }

    ''' <summary>
    ''' Records the chosen path, shows a file-type label, and for readable types runs the matching
    ''' Count function, which also refills lstSourceFields with the fields the user can map. A read
    ''' failure does not end the handler: the record total shows "Unable to read" and a message
    ''' gives the reason.
    ''' </summary>
    Private Sub BrowseButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {
            .Title = "Select File to Import",
            .Filter = "Supported Files (*.db;*.odb;*.csv;*.tsv;*.xlsx;*.xls;*.ods)|*.db;*.odb;*.csv;*.tsv;*.xlsx;*.xls;*.ods|Database Files (*.db;*.odb)|*.db;*.odb|Spreadsheet Files (*.xlsx;*.xls;*.ods)|*.xlsx;*.xls;*.ods|Delimited Text Files (*.csv;*.tsv)|*.csv;*.tsv|All Files (*.*)|*.*"
        }

        If dialog.ShowDialog() = True Then
            txtSourceFile.Text = dialog.FileName
            SelectedFilePath = dialog.FileName
            ' Hidden first, so it shows again only when the new file is an .odb that could be
            ' inspected.
            btnOdbInstructions.Visibility = Visibility.Collapsed

            ' Lower-cased so that .CSV and .csv take the same branch; CreateDatabaseButton_Click
            ' repeats the same comparison.
            Dim extension As String = Path.GetExtension(dialog.FileName).ToLowerInvariant()

            Select Case extension
                Case ".db"
                    txtFileType.Text = "SQLite Database"

                    Try
                        Dim recordCount As Integer = CountSQLiteRecords(dialog.FileName)
                        txtRecordsFound.Text = recordCount.ToString()
                    Catch ex As Exception
                        txtRecordsFound.Text = "Unable to read"

                        MessageBox.Show(
                            "This file could not be read as a SQLite database." &
                            vbCrLf & vbCrLf & ex.Message,
                            "Unable to Read Database",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information
                        )
                    End Try

                Case ".odb"
                    Try
                        ' Only a label comes out of this branch. No record count is made,
                        ' lstSourceFields is not refilled, and CreateDatabaseButton_Click has no
                        ' import branch for .odb.
                        txtFileType.Text = DetectOdbDatabaseType(dialog.FileName)
                        txtRecordsFound.Text = "Conversion required"
                        btnOdbInstructions.Visibility = Visibility.Visible
                    Catch ex As Exception
                        ' ZipFile.OpenRead throws on a file that is not a zip archive, and
                        ' XDocument.Load throws on malformed content.xml; both cases arrive here.
                        txtFileType.Text = "LibreOffice Base Database"
                        txtRecordsFound.Text = "Unable to read"
                        btnOdbInstructions.Visibility = Visibility.Collapsed

                        MessageBox.Show(
                            "This LibreOffice Base database could not be inspected." &
                            vbCrLf & vbCrLf & ex.Message,
                            "Unable to Read Database",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information
                        )
                    End Try

                Case ".csv"
                    txtFileType.Text = "CSV File"

                    Try
                        Dim recordCount As Integer = CountDelimitedRecords(dialog.FileName, ",")
                        txtRecordsFound.Text = recordCount.ToString()
                    Catch ex As Exception
                        ' An unbalanced quote, or a file locked by another program, ends up here.
                        txtRecordsFound.Text = "Unable to read"

                        MessageBox.Show(
                            "This file could not be read." &
                            vbCrLf & vbCrLf & ex.Message,
                            "Unable to Read File",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information
                        )
                    End Try

                Case ".tsv"
                    txtFileType.Text = "Tab-Separated File"

                    Try
                        Dim recordCount As Integer = CountDelimitedRecords(dialog.FileName, ControlChars.Tab)
                        txtRecordsFound.Text = recordCount.ToString()
                    Catch ex As Exception
                        txtRecordsFound.Text = "Unable to read"

                        MessageBox.Show(
                            "This file could not be read." &
                            vbCrLf & vbCrLf & ex.Message,
                            "Unable to Read File",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information
                        )
                    End Try

                Case ".xlsx"
                    txtFileType.Text = "Microsoft Excel Workbook"

                    Try
                        Dim recordCount As Integer = CountExcelRecords(dialog.FileName)
                        txtRecordsFound.Text = recordCount.ToString()
                    Catch ex As Exception
                        txtRecordsFound.Text = "Unable to read"

                        MessageBox.Show(
                            "This Excel workbook could not be read." &
                            vbCrLf & vbCrLf & ex.Message,
                            "Unable to Read Excel Workbook",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information
                        )
                    End Try

                Case ".xls"
                    txtFileType.Text = "Microsoft Excel Workbook (Legacy)"

                    Try
                        ' Both .xlsx and .xls go through CountExcelRecords, because
                        ' ExcelReaderFactory.CreateReader chooses the reader from the file's
                        ' content.
                        Dim recordCount As Integer = CountExcelRecords(dialog.FileName)
                        txtRecordsFound.Text = recordCount.ToString()
                    Catch ex As Exception
                        txtRecordsFound.Text = "Unable to read"

                        MessageBox.Show(
                            "This Excel workbook could not be read." &
                            vbCrLf & vbCrLf & ex.Message,
                            "Unable to Read Excel Workbook",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information
                        )
                    End Try

                Case ".ods"
                    txtFileType.Text = "OpenDocument Spreadsheet"

                    Try
                        Dim recordCount As Integer = CountOdsRecords(dialog.FileName)
                        txtRecordsFound.Text = recordCount.ToString()
                    Catch ex As Exception
                        txtRecordsFound.Text = "Unable to read"

                        MessageBox.Show(
                            "This OpenDocument spreadsheet could not be read." &
                            vbCrLf & vbCrLf & ex.Message,
                            "Unable to Read Spreadsheet",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information
                        )
                    End Try

                ' No count runs here, so lstSourceFields keeps whatever the previous file put in
                ' it.
                Case Else
                    txtFileType.Text = "Unsupported File Type"
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Checks that a data file has at least one mapping, asks where to save, creates the Contacts
    ''' table, and then dispatches on the source extension to the Import function that fills it. The
    ''' total shown at the end is that function's return value.
    ''' </summary>
    Private Sub CreateDatabaseButton_Click(sender As Object, e As RoutedEventArgs)
        ' Any other extension, .odb included, passes the mapping check and matches no Case below.
        ' The new file is then created with an empty Contacts table and 0 is reported.
        Dim extension As String = Path.GetExtension(SelectedFilePath).ToLowerInvariant()

        ' Records are filled only through FieldMappings, so a source file with no assigned field
        ' would import every record as a blank contact.
        If FieldMappings.Count = 0 AndAlso
           {".csv", ".tsv", ".xlsx", ".xls", ".ods", ".db"}.Contains(extension) Then
            MessageBox.Show(
                "Please assign at least one source field to a database field.",
                "No Field Assigned",
                MessageBoxButton.OK,
                MessageBoxImage.Information
            )
            Return
        End If

        Dim dialog As New Microsoft.Win32.SaveFileDialog With {
            .Title = "Create New Contacts Database",
            .Filter = "SQLite Database (*.db)|*.db",
            .DefaultExt = ".db",
            .AddExtension = True,
            .FileName = "Contacts.db"
        }

        If dialog.ShowDialog() <> True Then
            Return
        End If

        Dim newDatabasePath As String = dialog.FileName
        Dim recordsImported As Integer = 0

        ' A source or destination file that cannot be read stops the import with a message. Each
        ' import runs in one transaction, so no record of a failed import is added.
        Try
            ' Runs before the import so that the Contacts table exists for InsertContactRecord.
            ' The file and table are written outside the import's transaction, so they remain if
            ' the import fails. If the chosen file already holds a Contacts table, CREATE TABLE IF
            ' NOT EXISTS keeps it and its rows, and the imported rows are added after them.
            CreateNewContactsDatabase(newDatabasePath)

            Select Case extension
                Case ".csv"
                    recordsImported = ImportDelimitedRecords(SelectedFilePath, newDatabasePath, ",")

                Case ".tsv"
                    recordsImported = ImportDelimitedRecords(SelectedFilePath, newDatabasePath, ControlChars.Tab)

                Case ".xlsx", ".xls"
                    recordsImported = ImportExcelRecords(SelectedFilePath, newDatabasePath)

                Case ".ods"
                    recordsImported = ImportOdsRecords(SelectedFilePath, newDatabasePath)

                Case ".db"
                    recordsImported = ImportSQLiteRecords(SelectedFilePath, newDatabasePath)
            End Select
        Catch ex As Exception
            MessageBox.Show(
                "The records could not be imported, and none were added." &
                vbCrLf & vbCrLf & ex.Message,
                "Import Failed",
                MessageBoxButton.OK,
                MessageBoxImage.Error
            )
            Return
        End Try

        MessageBox.Show(
            "The new database was created successfully." &
            vbCrLf & vbCrLf &
            recordsImported.ToString() & " records were imported." &
            vbCrLf & vbCrLf &
            newDatabasePath,
            "Import Complete",
            MessageBoxButton.OK,
            MessageBoxImage.Information
        )
    End Sub

    ''' <summary>
    ''' Undoes the mappings the user ticked in lstFieldMappings. Each mapping's source fields go
    ''' back into lstSourceFields unticked, and its destination goes back into
    ''' AvailableDestinationFields.
    ''' </summary>
    Private Sub RemoveMappingButton_Click(sender As Object, e As RoutedEventArgs)
        ' Ticked rows are gathered first because removing items from lstFieldMappings.Items inside
        ' a For Each over that collection would make the enumerator throw.
        Dim selectedMappings As New List(Of DisplayedFieldMapping)

        For Each item As Object In lstFieldMappings.Items
            Dim displayedMapping As DisplayedFieldMapping = TryCast(item, DisplayedFieldMapping)

            If displayedMapping IsNot Nothing AndAlso displayedMapping.IsSelected Then
                selectedMappings.Add(displayedMapping)
            End If
        Next

        If selectedMappings.Count = 0 Then
            MessageBox.Show(
                "Please check at least one mapping to remove.",
                "No Mapping Selected",
                MessageBoxButton.OK,
                MessageBoxImage.Information
            )
            Return
        End If

        For Each displayedMapping As DisplayedFieldMapping In selectedMappings

            Dim mapping As FieldMapping = displayedMapping.Mapping

            ' Restored fields are appended, so they reappear at the end of the list rather than in
            ' their original column order.
            For Each sourceFieldName As String In mapping.SourceFields
                lstSourceFields.Items.Add(New SourceField With {
                    .Name = sourceFieldName,
                    .IsSelected = False
                })
            Next

            ' Also appended, which moves the freed destination to the bottom of the combo box.
            AvailableDestinationFields.Add(mapping.DestinationField)

            ' Both collections must lose the entry together: FieldMappings drives the import,
            ' while lstFieldMappings only displays it.
            FieldMappings.Remove(mapping)
            lstFieldMappings.Items.Remove(displayedMapping)
        Next

        ' Needed because AvailableDestinationFields is a plain List that sends no change notice to
        ' the combo box.
        cboDestinationField.Items.Refresh()

        If FieldMappings.Count = 0 Then
            grpAssignedMappings.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Seeds the free destinations with all thirteen names and binds the combo box to that same
    ''' list instance, so later Add and Remove calls on the list show up after a Refresh.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        AvailableDestinationFields.AddRange(ImportableDestinationFields)
        cboDestinationField.ItemsSource = AvailableDestinationFields
    End Sub

    ''' <summary>
    ''' Counts data rows in a CSV or TSV file and lists the header names whose columns hold data.
    ''' The header is the first row with at least two non-blank fields. Rows before it, and rows
    ''' with no non-blank field, are ignored; every later row with a non-blank field counts once.
    ''' For example, header "Name,,Email" over the rows "Ann,x," and ",," gives a count of 1 and
    ''' lists only Name: the middle column has data but no header, and Email is never filled.
    ''' </summary>
    Private Function CountDelimitedRecords(filePath As String, delimiter As String) As Integer
        Dim recordCount As Integer = 0
        Dim headerFound As Boolean = False
        Dim foundHeaders As String() = Nothing
        Dim headerColumnKept As Boolean() = Nothing

        Using parser As New FileIO.TextFieldParser(filePath)
            parser.TextFieldType = FileIO.FieldType.Delimited
            parser.SetDelimiters(delimiter)
            ' Lets a quoted field contain the delimiter without being split at it.
            parser.HasFieldsEnclosedInQuotes = True

            While Not parser.EndOfData
                Dim fields As String() = parser.ReadFields()

                If fields Is Nothing Then
                    Continue While
                End If

                Dim nonEmptyValues As Integer = 0

                For Each fieldValue In fields
                    If Not String.IsNullOrWhiteSpace(fieldValue) Then
                        nonEmptyValues += 1
                    End If
                Next

                If nonEmptyValues = 0 Then
                    Continue While
                End If

                If Not headerFound Then
                    ' A single value, such as a title line above the table, is not taken as the
                    ' header.
                    If nonEmptyValues < 2 Then
                        Continue While
                    End If

                    headerFound = True
                    foundHeaders = fields

                    ' ReDim to Length - 1 gives one False flag per header column. The list is
                    ' cleared here but refilled only after every row has been scanned, once it is
                    ' known which columns hold data.
                    ReDim headerColumnKept(foundHeaders.Length - 1)
                    lstSourceFields.Items.Clear()

                    Continue While
                End If

                For i As Integer = 0 To fields.Length - 1
                    ' Values beyond the header's width have no name to list, so they are ignored,
                    ' but the row still counts.
                    If i >= headerColumnKept.Length Then
                        Continue For
                    End If

                    If Not String.IsNullOrWhiteSpace(fields(i)) Then
                        headerColumnKept(i) = True
                    End If
                Next

                recordCount += 1
            End While
        End Using

        If foundHeaders IsNot Nothing AndAlso headerColumnKept IsNot Nothing Then
            For i As Integer = 0 To foundHeaders.Length - 1
                ' Names are trimmed to match the trimmed header names that ImportDelimitedRecords
                ' builds; the mappings store these names and look them up at import time.
                If headerColumnKept(i) AndAlso Not String.IsNullOrWhiteSpace(foundHeaders(i)) Then
                    lstSourceFields.Items.Add(New SourceField With {
                        .Name = foundHeaders(i).Trim(),
                        .IsSelected = False
                    })
                End If
            Next
        End If

        Return recordCount
    End Function

    ''' <summary>
    ''' Returns the row count of the alphabetically first user table and lists the columns of that
    ''' table that hold at least one non-blank value. Names matching LIKE 'sqlite_%' are skipped,
    ''' which covers SQLite's internal tables (in LIKE the underscore matches any single character).
    ''' ImportSQLiteRecords picks its table with the same query, so both functions work on the same
    ''' table.
    ''' </summary>
    Private Function CountSQLiteRecords(filePath As String) As Integer
        Using connection As New SqliteConnection("Data Source=" & filePath)
            connection.Open()

            Dim tableCommand As SqliteCommand = connection.CreateCommand()
            tableCommand.CommandText =
                "SELECT name FROM sqlite_master " &
                "WHERE type = 'table' AND name NOT LIKE 'sqlite_%' " &
                "ORDER BY name;"

            Dim tableNames As New List(Of String)()

            Using reader As SqliteDataReader = tableCommand.ExecuteReader()
                While reader.Read()
                    tableNames.Add(reader.GetString(0))
                End While
            End Using

            If tableNames.Count = 0 Then
                Return 0
            End If

            ' Doubling every double quote keeps the name a valid double-quoted identifier in the
            ' statements below; a table called my"table is written as "my""table".
            Dim tableName As String = tableNames(0).Replace("""", """""")
            lstSourceFields.Items.Clear()

            Dim columnCommand As SqliteCommand = connection.CreateCommand()
            columnCommand.CommandText = "PRAGMA table_info(""" & tableName & """);"

            Using reader As SqliteDataReader = columnCommand.ExecuteReader()
                While reader.Read()
                    Dim columnName As String = reader.GetString(1)
                    Dim safeColumnName As String = columnName.Replace("""", """""")

                    Dim hasDataCommand As SqliteCommand = connection.CreateCommand()

                    ' EXISTS yields 1 as soon as one row has a value that is not NULL and not
                    ' blank after being cast to text and trimmed; otherwise it yields 0. The CAST
                    ' lets numeric and other non-text columns be tested the same way. A column
                    ' whose values are all NULL or spaces is not offered.
                    hasDataCommand.CommandText =
                        "SELECT EXISTS(" &
                        "SELECT 1 FROM """ & tableName & """ " &
                        "WHERE """ & safeColumnName & """ IS NOT NULL " &
                        "AND TRIM(CAST(""" & safeColumnName & """ AS TEXT)) <> '' " &
                        "LIMIT 1" &
                        ");"

                    Dim hasData As Integer = Convert.ToInt32(hasDataCommand.ExecuteScalar())

                    If hasData <> 0 Then
                        lstSourceFields.Items.Add(New SourceField With {
                            .Name = columnName,
                            .IsSelected = False
                        })
                    End If
                End While
            End Using

            Dim countCommand As SqliteCommand = connection.CreateCommand()
            ' COUNT(*) counts every row, including rows with no values at all; ImportSQLiteRecords
            ' likewise inserts every row.
            countCommand.CommandText = "SELECT COUNT(*) FROM """ & tableName & """;"

            Return Convert.ToInt32(countCommand.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Applies the header and column rules of CountDelimitedRecords to the first worksheet of an
    ''' .xlsx or .xls workbook. The reader is never moved on with NextResult, so later sheets are
    ''' not read.
    ''' </summary>
    Private Function CountExcelRecords(filePath As String) As Integer
        ' ExcelDataReader decodes legacy .xls text with code-page encodings, which must be
        ' registered before the reader is created.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        Dim recordCount As Integer = 0
        Dim headerFound As Boolean = False
        Dim foundHeaders As New List(Of String)()
        Dim headerColumnKept As New List(Of Boolean)()

        ' FileShare.ReadWrite lets the workbook be read while another program still holds it open
        ' for writing.
        Using stream As FileStream = File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using reader = ExcelReaderFactory.CreateReader(stream)
                While reader.Read()
                    Dim nonEmptyValues As Integer = 0

                    For i As Integer = 0 To reader.FieldCount - 1
                        ' GetValue gives Nothing for an empty cell and a typed value otherwise.
                        ' ToString() turns the value into text, so numbers and dates are tested as
                        ' text.
                        Dim cellValue = reader.GetValue(i)

                        If cellValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cellValue.ToString()) Then
                            nonEmptyValues += 1
                        End If
                    Next

                    If nonEmptyValues = 0 Then
                        Continue While
                    End If

                    If Not headerFound Then
                        If nonEmptyValues < 2 Then
                            Continue While
                        End If

                        headerFound = True
                        foundHeaders.Clear()
                        headerColumnKept.Clear()
                        lstSourceFields.Items.Clear()

                        ' Every cell of the header row is recorded, blank ones as "", so list
                        ' positions line up with the column indexes of later rows.
                        For i As Integer = 0 To reader.FieldCount - 1
                            Dim cellValue = reader.GetValue(i)

                            If cellValue IsNot Nothing Then
                                foundHeaders.Add(cellValue.ToString().Trim())
                            Else
                                foundHeaders.Add("")
                            End If

                            headerColumnKept.Add(False)
                        Next

                        Continue While
                    End If

                    For i As Integer = 0 To reader.FieldCount - 1
                        ' Cells to the right of the header row's width are ignored.
                        If i < headerColumnKept.Count Then
                            Dim cellValue = reader.GetValue(i)

                            If cellValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cellValue.ToString()) Then
                                headerColumnKept(i) = True
                            End If
                        End If
                    Next

                    recordCount += 1
                End While
            End Using
        End Using

        ' headerColumnKept has the same length as foundHeaders, since both gain one element per
        ' header cell, so indexing it by i stays in range.
        For i As Integer = 0 To foundHeaders.Count - 1
            If headerColumnKept(i) AndAlso Not String.IsNullOrWhiteSpace(foundHeaders(i)) Then
                lstSourceFields.Items.Add(New SourceField With {
                    .Name = foundHeaders(i),
                    .IsSelected = False
                })
            End If
        Next

        Return recordCount
    End Function

    ''' <summary>
    ''' ODS counterpart of CountExcelRecords: only the first table of the DataSet read from the file
    ''' is scanned, under the same header and column rules. Cells in a DataRow can hold
    ''' DBNull.Value, which is why each test checks for it as well as for Nothing.
    ''' </summary>
    Private Function CountOdsRecords(filePath As String) As Integer
        Dim recordCount As Integer = 0
        Dim headerFound As Boolean = False
        Dim foundHeaders As New List(Of String)()
        Dim headerColumnKept As New List(Of Boolean)()
        Dim dataset = New Zaretto.ODS.ODSReaderWriter().ReadOdsFile(filePath)

        ' A file with no tables counts as 0 records and leaves lstSourceFields untouched.
        If dataset.Tables.Count = 0 Then
            Return 0
        End If

        Dim table = dataset.Tables(0)

        For Each row As DataRow In table.Rows
            Dim nonEmptyValues As Integer = 0

            For Each cellValue In row.ItemArray
                If cellValue IsNot Nothing AndAlso
                   cellValue IsNot DBNull.Value AndAlso
                   Not String.IsNullOrWhiteSpace(cellValue.ToString()) Then
                    nonEmptyValues += 1
                End If
            Next

            If nonEmptyValues = 0 Then
                Continue For
            End If

            If Not headerFound Then
                If nonEmptyValues < 2 Then
                    Continue For
                End If

                headerFound = True
                foundHeaders.Clear()
                headerColumnKept.Clear()
                lstSourceFields.Items.Clear()

                For Each cellValue In row.ItemArray
                    If cellValue IsNot Nothing AndAlso cellValue IsNot DBNull.Value Then
                        foundHeaders.Add(cellValue.ToString().Trim())
                    Else
                        foundHeaders.Add("")
                    End If

                    headerColumnKept.Add(False)
                Next

                Continue For
            End If

            For i As Integer = 0 To row.ItemArray.Length - 1
                If i < headerColumnKept.Count Then
                    Dim cellValue = row.ItemArray(i)

                    If cellValue IsNot Nothing AndAlso
                       cellValue IsNot DBNull.Value AndAlso
                       Not String.IsNullOrWhiteSpace(cellValue.ToString()) Then
                        headerColumnKept(i) = True
                    End If
                End If
            Next

            recordCount += 1
        Next

        For i As Integer = 0 To foundHeaders.Count - 1
            If headerColumnKept(i) AndAlso Not String.IsNullOrWhiteSpace(foundHeaders(i)) Then
                lstSourceFields.Items.Add(New SourceField With {
                    .Name = foundHeaders(i),
                    .IsSelected = False
                })
            End If
        Next

        Return recordCount
    End Function

    ''' <summary>
    ''' Names the kind of LibreOffice Base database from the connection URL text in the archive's
    ''' content.xml. An .odb file is a zip archive; the whole XML is lower-cased and searched for
    ''' URL prefixes.
    ''' </summary>
    Private Function DetectOdbDatabaseType(filePath As String) As String
        Using archive As ZipArchive = ZipFile.OpenRead(filePath)
            Dim contentEntry As ZipArchiveEntry = archive.GetEntry("content.xml")

            If contentEntry Is Nothing Then
                Return "Unknown ODB Database"
            End If

            Using contentStream As Stream = contentEntry.Open()
                Dim contentDocument As XDocument = XDocument.Load(contentStream)
                Dim contentText As String = contentDocument.ToString().ToLowerInvariant()

                ' The order of these tests matters. The embedded Firebird and HSQLDB prefixes also
                ' contain "sdbc:", so testing the general prefixes first would label every
                ' embedded database as external.
                If contentText.Contains("sdbc:embedded:firebird") Then
                    Return "LibreOffice Base - Firebird"
                End If

                If contentText.Contains("sdbc:embedded:hsqldb") Then
                    Return "LibreOffice Base - HSQLDB"
                End If

                If contentText.Contains("sdbc:") OrElse contentText.Contains("jdbc:") Then
                    Return "LibreOffice Base - External Database"
                End If

                Return "LibreOffice Base Database"
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Opens the conversion help as an owned, modeless window: it stays above this window, and the
    ''' import window remains usable.
    ''' </summary>
    Private Sub OdbInstructionsButton_Click(sender As Object, e As RoutedEventArgs)
        Dim instructionsWindow As New OdbConversionInstructions
        instructionsWindow.Owner = Me
        instructionsWindow.Show()
    End Sub

    Private Sub HomeButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Turns the ticked source fields and the chosen destination into one FieldMapping. Several
    ''' source fields may feed one destination; BuildMappedRecord joins their values with spaces in
    ''' the order the fields appear in lstSourceFields.
    ''' </summary>
    Private Sub AssignFieldButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedSourceFields As New List(Of SourceField)

        For Each item As Object In lstSourceFields.Items
            Dim sourceField As SourceField = TryCast(item, SourceField)

            If sourceField IsNot Nothing AndAlso sourceField.IsSelected Then
                selectedSourceFields.Add(sourceField)
            End If
        Next

        If selectedSourceFields.Count = 0 Then
            MessageBox.Show(
                "Please select at least one source field.",
                "No Source Field Selected",
                MessageBoxButton.OK,
                MessageBoxImage.Information
            )
            Return
        End If

        If cboDestinationField.SelectedItem Is Nothing Then
            MessageBox.Show(
                "Please select a destination field.",
                "No Destination Field Selected",
                MessageBoxButton.OK,
                MessageBoxImage.Information
            )
            Return
        End If

        Dim mapping As New FieldMapping()

        For Each sourceField In selectedSourceFields
            mapping.SourceFields.Add(sourceField.Name)
        Next

        ' Read before the Refresh below, which drops this item from the combo box.
        mapping.DestinationField = cboDestinationField.SelectedItem.ToString()

        FieldMappings.Add(mapping)

        ' Removing the destination means each destination field can belong to only one mapping at
        ' a time.
        AvailableDestinationFields.Remove(mapping.DestinationField)
        cboDestinationField.Items.Refresh()

        Dim sourceFieldText As String = String.Join(" + ", mapping.SourceFields)
        ' For example, First and Last assigned to Name display as "First + Last   →   Name".
        Dim displayText As String = sourceFieldText & "   →   " & mapping.DestinationField

        lstFieldMappings.Items.Add(New DisplayedFieldMapping With {
            .Mapping = mapping,
            .DisplayText = displayText,
            .IsSelected = False
        })

        grpAssignedMappings.Visibility = Visibility.Visible

        ' Assigned source fields leave the list, so each belongs to at most one mapping until
        ' RemoveMappingButton_Click puts it back.
        For Each sourceField In selectedSourceFields
            lstSourceFields.Items.Remove(sourceField)
        Next

        ' Clears the combo box selection so the next assignment needs a fresh choice.
        cboDestinationField.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Maps a display name from ImportableDestinationFields to its Contacts column. An unknown name
    ''' returns "", which BuildMappedRecord treats as having no column.
    ''' </summary>
    Private Function GetDatabaseFieldName(destinationField As String) As String
        Select Case destinationField
            Case "Name"
                Return "Name"
            Case "Role"
                Return "Role"
            Case "Company"
                Return "Company"
            Case "Address Line 1"
                Return "AddressLine1"
            Case "Address Line 2"
                Return "AddressLine2"
            Case "City State Zip"
                Return "CityStateZip"
            Case "Email"
                Return "Email"
            Case "Phone Number"
                Return "Phone"
            Case "Website"
                Return "Website"
            Case "Where You Met Them"
                Return "WhereMet"
            Case "Contact ID"
                Return "ContactID"
            Case "What They Do"
                Return "WhatTheyDo"
            Case "About What"
                Return "AboutWhat"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Inserts one Contacts row, binding every importable column as a parameter. A column missing
    ''' from values is bound to "", so unmapped text columns hold empty strings rather than NULL.
    ''' ContactID is left out so SQLite assigns it, and HowWellKnown, LastContact, FollowUp and
    ''' FollowUpDate are not named, so they stay NULL.
    ''' </summary>
    Private Sub InsertContactRecord(connection As SqliteConnection, values As Dictionary(Of String, String))
        Dim command As SqliteCommand = connection.CreateCommand()

        command.CommandText =
            "INSERT INTO Contacts " &
            "(Name, Role, Company, AddressLine1, AddressLine2, CityStateZip, Email, Phone, Website, WhereMet, WhatTheyDo, AboutWhat) " &
            "VALUES " &
            "($Name, $Role, $Company, $AddressLine1, $AddressLine2, $CityStateZip, $Email, $Phone, $Website, $WhereMet, $WhatTheyDo, $AboutWhat)"

        Dim fieldNames As String() = {
            "Name",
            "Role",
            "Company",
            "AddressLine1",
            "AddressLine2",
            "CityStateZip",
            "Email",
            "Phone",
            "Website",
            "WhereMet",
            "WhatTheyDo",
            "AboutWhat"
        }

        For Each fieldName In fieldNames
            Dim value As String = ""

            If values.ContainsKey(fieldName) Then
                value = values(fieldName)
            End If

            ' Values are bound as parameters rather than joined into the SQL text, so quotes or
            ' SQL inside a value are stored exactly as written.
            command.Parameters.AddWithValue("$" & fieldName, value)
        Next

        ' The command joins the import's transaction, which CreateCommand takes from the
        ' connection. Rows written before a failure are rolled back with it.
        command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Builds one Contacts row from a source row keyed by header or column name. For each mapping
    ''' it collects the trimmed, non-blank values of its source fields and joins them with single
    ''' spaces; names absent from sourceValues are passed over. With First="Ann", Middle="  " and
    ''' Last="Lee" mapped to Name, the parts are Ann and Lee, so Name becomes "Ann Lee". A mapping
    ''' whose sources are all blank still writes "" for its column.
    ''' </summary>
    Private Function BuildMappedRecord(sourceValues As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Dim mappedRecord As New Dictionary(Of String, String)()

        For Each mapping In FieldMappings
            Dim databaseFieldName As String = GetDatabaseFieldName(mapping.DestinationField)

            ' Skips names that have no column, and Contact ID, which the database numbers itself.
            If String.IsNullOrWhiteSpace(databaseFieldName) OrElse databaseFieldName = "ContactID" Then
                Continue For
            End If

            Dim combinedValueParts As New List(Of String)()

            For Each sourceFieldName In mapping.SourceFields
                If sourceValues.ContainsKey(sourceFieldName) Then
                    Dim sourceValue As String = sourceValues(sourceFieldName)

                    If Not String.IsNullOrWhiteSpace(sourceValue) Then
                        combinedValueParts.Add(sourceValue.Trim())
                    End If
                End If
            Next

            Dim combinedValue As String = String.Join(" ", combinedValueParts)
            mappedRecord(databaseFieldName) = combinedValue
        Next

        Return mappedRecord
    End Function

    ''' <summary>
    ''' Imports a CSV or TSV file. The header is the first row with at least two non-blank fields,
    ''' as in CountDelimitedRecords, and each later row becomes a dictionary from trimmed header
    ''' name to trimmed value. Rows with nothing under any named header are skipped. The rest are
    ''' mapped and inserted into the open transaction, which is committed once the whole file has
    ''' been read.
    ''' </summary>
    Private Function ImportDelimitedRecords(sourceFilePath As String, destinationDatabasePath As String, delimiter As String) As Integer
        Dim recordsImported As Integer = 0

        Using connection As New SqliteConnection("Data Source=" & destinationDatabasePath)
            connection.Open()
            ' Because all inserts share one transaction, SQLite writes them to disk once at Commit
            ' rather than once per row.
            Dim transaction As SqliteTransaction = connection.BeginTransaction()

            Using parser As New FileIO.TextFieldParser(sourceFilePath)
                parser.TextFieldType = FileIO.FieldType.Delimited
                parser.SetDelimiters(delimiter)
                parser.HasFieldsEnclosedInQuotes = True

                Dim headerRow As String() = Nothing

                While Not parser.EndOfData
                    Dim fields As String() = parser.ReadFields()

                    If fields Is Nothing Then
                        Continue While
                    End If

                    Dim nonEmptyValues As Integer = 0

                    For Each fieldValue In fields
                        If Not String.IsNullOrWhiteSpace(fieldValue) Then
                            nonEmptyValues += 1
                        End If
                    Next

                    ' The fewer-than-two test also covers an empty row, so this single check skips
                    ' blank lines and one-value title lines before the header.
                    If nonEmptyValues < 2 Then
                        Continue While
                    End If

                    headerRow = fields

                    For i As Integer = 0 To headerRow.Length - 1
                        ' Trimmed so the keys match the trimmed names CountDelimitedRecords put in
                        ' lstSourceFields, which are the names the mappings store.
                        headerRow(i) = headerRow(i).Trim()
                    Next

                    Exit While
                End While

                If headerRow Is Nothing Then
                    ' Without a header row there is nothing to import: the transaction is never
                    ' committed and 0 is returned.
                    Return 0
                End If

                While Not parser.EndOfData
                    Dim fields As String() = parser.ReadFields()

                    If fields Is Nothing Then
                        Continue While
                    End If

                    Dim sourceValues As New Dictionary(Of String, String)()

                    For i As Integer = 0 To headerRow.Length - 1
                        Dim sourceFieldName As String = headerRow(i)
                        Dim sourceFieldValue As String = ""

                        ' A row shorter than the header gets "" for its missing columns; values
                        ' past the header's width are dropped.
                        If i < fields.Length AndAlso fields(i) IsNot Nothing Then
                            sourceFieldValue = fields(i).Trim()
                        End If

                        ' Blank headers get no key. When a header name repeats, each assignment
                        ' overwrites the last, so the value from the right-most column is kept.
                        If Not String.IsNullOrWhiteSpace(sourceFieldName) Then
                            sourceValues(sourceFieldName) = sourceFieldValue
                        End If
                    Next

                    Dim hasData As Boolean = False

                    ' Only named columns are tested here. A row whose only values sit under blank
                    ' headers is therefore skipped, although CountDelimitedRecords counts it.
                    For Each valueEntry In sourceValues.Values
                        If Not String.IsNullOrWhiteSpace(valueEntry) Then
                            hasData = True
                            Exit For
                        End If
                    Next

                    If Not hasData Then
                        Continue While
                    End If

                    Dim mappedRecord = BuildMappedRecord(sourceValues)
                    InsertContactRecord(connection, mappedRecord)
                    recordsImported += 1
                End While
            End Using
            transaction.Commit()
        End Using

        Return recordsImported
    End Function

    ''' <summary>
    ''' Imports the first worksheet of an .xlsx or .xls workbook using the header rules of
    ''' CountExcelRecords, so the header names match those listed for mapping. Cells are turned into
    ''' text with ToString() and trimmed before mapping.
    ''' </summary>
    Private Function ImportExcelRecords(sourceFilePath As String, destinationDatabasePath As String) As Integer
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        Dim recordsImported As Integer = 0
        Dim headerFound As Boolean = False
        Dim foundHeaders As New List(Of String)()

        Using connection As New SqliteConnection("Data Source=" & destinationDatabasePath)
            connection.Open()
            Dim transaction As SqliteTransaction = connection.BeginTransaction()

            Using stream As FileStream = File.Open(sourceFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using reader = ExcelReaderFactory.CreateReader(stream)
                    While reader.Read()
                        Dim nonEmptyValues As Integer = 0

                        For i As Integer = 0 To reader.FieldCount - 1
                            Dim cellValue = reader.GetValue(i)

                            If cellValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cellValue.ToString()) Then
                                nonEmptyValues += 1
                            End If
                        Next

                        ' Every cell counts in this test, including those under blank headers, so
                        ' any row with at least one non-blank cell is inserted.
                        If nonEmptyValues = 0 Then
                            Continue While
                        End If

                        If Not headerFound Then
                            If nonEmptyValues < 2 Then
                                Continue While
                            End If

                            headerFound = True
                            foundHeaders.Clear()

                            For i As Integer = 0 To reader.FieldCount - 1
                                Dim cellValue = reader.GetValue(i)

                                If cellValue IsNot Nothing Then
                                    foundHeaders.Add(cellValue.ToString().Trim())
                                Else
                                    foundHeaders.Add("")
                                End If
                            Next

                            Continue While
                        End If

                        Dim sourceValues As New Dictionary(Of String, String)()

                        For i As Integer = 0 To foundHeaders.Count - 1
                            Dim sourceFieldName As String = foundHeaders(i)

                            If Not String.IsNullOrWhiteSpace(sourceFieldName) Then
                                Dim sourceFieldValue As String = ""

                                ' When the header is wider than the current row, the cells that
                                ' row lacks give "".
                                If i < reader.FieldCount Then
                                    Dim cellValue = reader.GetValue(i)

                                    If cellValue IsNot Nothing Then
                                        sourceFieldValue = cellValue.ToString().Trim()
                                    End If
                                End If

                                ' When a header name repeats, the value from the right-most column
                                ' is kept.
                                sourceValues(sourceFieldName) = sourceFieldValue
                            End If
                        Next

                        Dim mappedRecord = BuildMappedRecord(sourceValues)
                        InsertContactRecord(connection, mappedRecord)
                        recordsImported += 1
                    End While
                End Using
            End Using
            transaction.Commit()
        End Using

        Return recordsImported
    End Function

    ''' <summary>
    ''' ODS counterpart of ImportExcelRecords. The first table of the DataSet is read before the
    ''' destination is opened. Its rows are then handled with the same header, blank-row and
    ''' trimming rules, with DBNull.Value treated like an empty cell.
    ''' </summary>
    Private Function ImportOdsRecords(sourceFilePath As String, destinationDatabasePath As String) As Integer
        Dim recordsImported As Integer = 0
        Dim headerFound As Boolean = False
        Dim foundHeaders As New List(Of String)()

        Dim dataset = New Zaretto.ODS.ODSReaderWriter().ReadOdsFile(sourceFilePath)

        ' A file with no tables imports nothing and returns before any connection to the new
        ' database is opened.
        If dataset.Tables.Count = 0 Then
            Return 0
        End If

        Dim table = dataset.Tables(0)

        Using connection As New SqliteConnection("Data Source=" & destinationDatabasePath)
            connection.Open()
            Dim transaction As SqliteTransaction = connection.BeginTransaction()

            For Each row As DataRow In table.Rows
                Dim nonEmptyValues As Integer = 0

                For Each cellValue In row.ItemArray
                    If cellValue IsNot Nothing AndAlso
                       cellValue IsNot DBNull.Value AndAlso
                       Not String.IsNullOrWhiteSpace(cellValue.ToString()) Then
                        nonEmptyValues += 1
                    End If
                Next

                If nonEmptyValues = 0 Then
                    Continue For
                End If

                If Not headerFound Then
                    If nonEmptyValues < 2 Then
                        Continue For
                    End If

                    headerFound = True
                    foundHeaders.Clear()

                    For Each cellValue In row.ItemArray
                        If cellValue IsNot Nothing AndAlso cellValue IsNot DBNull.Value Then
                            foundHeaders.Add(cellValue.ToString().Trim())
                        Else
                            foundHeaders.Add("")
                        End If
                    Next

                    Continue For
                End If

                Dim sourceValues As New Dictionary(Of String, String)()

                For i As Integer = 0 To foundHeaders.Count - 1
                    Dim sourceFieldName As String = foundHeaders(i)

                    If Not String.IsNullOrWhiteSpace(sourceFieldName) Then
                        Dim sourceFieldValue As String = ""

                        If i < row.ItemArray.Length Then
                            Dim cellValue = row.ItemArray(i)

                            If cellValue IsNot Nothing AndAlso cellValue IsNot DBNull.Value Then
                                sourceFieldValue = cellValue.ToString().Trim()
                            End If
                        End If

                        sourceValues(sourceFieldName) = sourceFieldValue
                    End If
                Next

                Dim mappedRecord = BuildMappedRecord(sourceValues)
                InsertContactRecord(connection, mappedRecord)
                recordsImported += 1
            Next
            transaction.Commit()
        End Using

        Return recordsImported
    End Function

    ''' <summary>
    ''' Copies every row of the alphabetically first user table, chosen by the same query as in
    ''' CountSQLiteRecords, into the new database. There is no header search and blank rows are not
    ''' skipped. The reader's column names serve as the source field names, so they match the names
    ''' the count listed.
    ''' </summary>
    Private Function ImportSQLiteRecords(sourceFilePath As String, destinationDatabasePath As String) As Integer
        Dim recordsImported As Integer = 0

        Using sourceConnection As New SqliteConnection("Data Source=" & sourceFilePath)
            sourceConnection.Open()

            Dim tableCommand As SqliteCommand = sourceConnection.CreateCommand()
            tableCommand.CommandText =
                "SELECT name FROM sqlite_master " &
                "WHERE type = 'table' AND name NOT LIKE 'sqlite_%' " &
                "ORDER BY name;"

            Dim tableNames As New List(Of String)()

            Using reader As SqliteDataReader = tableCommand.ExecuteReader()
                While reader.Read()
                    tableNames.Add(reader.GetString(0))
                End While
            End Using

            If tableNames.Count = 0 Then
                Return 0
            End If

            Dim sourceTableName As String = tableNames(0).Replace("""", """""")

            ' The source reader stays open while rows are inserted, so two connections are used;
            ' only the destination connection holds a transaction.
            Using destinationConnection As New SqliteConnection("Data Source=" & destinationDatabasePath)
                destinationConnection.Open()
                Dim transaction As SqliteTransaction = destinationConnection.BeginTransaction()

                Dim selectCommand As SqliteCommand = sourceConnection.CreateCommand()
                selectCommand.CommandText = "SELECT * FROM """ & sourceTableName & """;"

                Using reader As SqliteDataReader = selectCommand.ExecuteReader()
                    While reader.Read()
                        Dim sourceValues As New Dictionary(Of String, String)()

                        For i As Integer = 0 To reader.FieldCount - 1
                            Dim sourceFieldName As String = reader.GetName(i)
                            Dim sourceFieldValue As String = ""

                            ' NULL becomes "". Other values are converted with ToString() and
                            ' trimmed, so an integer 42 becomes "42".
                            If Not reader.IsDBNull(i) Then
                                sourceFieldValue = reader.GetValue(i).ToString().Trim()
                            End If

                            sourceValues(sourceFieldName) = sourceFieldValue
                        Next

                        Dim mappedRecord = BuildMappedRecord(sourceValues)
                        InsertContactRecord(destinationConnection, mappedRecord)
                        recordsImported += 1
                    End While
                End Using
                transaction.Commit()
            End Using
        End Using

        Return recordsImported
    End Function

    ''' <summary>
    ''' Creates the database file if it does not exist, and the Contacts table if it is missing.
    ''' ContactID is an AUTOINCREMENT key, so SQLite numbers the imported rows.
    ''' </summary>
    Private Sub CreateNewContactsDatabase(databasePath As String)
        Using connection As New SqliteConnection("Data Source=" & databasePath)
            connection.Open()

            Dim command As SqliteCommand = connection.CreateCommand()
            command.CommandText =
                "CREATE TABLE IF NOT EXISTS Contacts " &
                "(ContactID INTEGER PRIMARY KEY AUTOINCREMENT, " &
                "Name TEXT, " &
                "Role TEXT, " &
                "Company TEXT, " &
                "AddressLine1 TEXT, " &
                "AddressLine2 TEXT, " &
                "CityStateZip TEXT, " &
                "Email TEXT, " &
                "Phone TEXT, " &
                "Website TEXT, " &
                "WhereMet TEXT, " &
                "HowWellKnown TEXT, " &
                "WhatTheyDo TEXT, " &
                "LastContact TEXT, " &
                "FollowUp INTEGER, " &
                "FollowUpDate TEXT, " &
                "AboutWhat TEXT)"
            command.ExecuteNonQuery()
        End Using
    End Sub

End Class
