' Builds a combined contacts database. It copies a chosen SQLite contacts database to a temporary
' file, adds rows taken from a second file, and then copies the result to a chosen output path.
' Choosing the source file reads its heading names from a SQLite Contacts table, a comma- or
' tab-separated file, an Excel workbook or an OpenDocument spreadsheet, matches them to
' DestinationFields, and shows a dropdown row for each heading that did not match. Automatic
' matches live in AutomaticFieldMappings and manual choices live in the dropdown rows, and
' GetCurrentFieldMappings merges both when Append is pressed. Each Append*Records function turns a
' source row into a name-to-value dictionary, BuildMappedRecord renames it to destination fields,
' and InsertContactRecord writes it inside one transaction per append. The schema upgrade must run
' on the temporary copy before any insert, because the insert names every destination column.
Imports System.IO
Imports System.Text
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Data.Sqlite
Imports Microsoft.VisualBasic.FileIO
Imports ExcelDataReader
Imports Microsoft.Win32

''' <summary>
''' The window keeps little state of its own: AutomaticFieldMappings and the dropdown rows in
''' FieldMappingPanel, while the three path text boxes carry the chosen files from the browse
''' handlers to Append_Click.
''' </summary>
Public Class AppendDatabase

    ''' <summary>
    ''' Stores automatically assigned field mappings.
    ''' The key is the incoming file's field name, and the value is the matching Custom Contacts Database field.
    ''' </summary>
    Private ReadOnly AutomaticFieldMappings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' AUTOMATIC FIELD MATCHING
    ' ------------------------
    ' These are the fields in the Custom Contacts Database.
    ' The incoming file header is compared against these names.
    ' Matching is not case-sensitive.
    ' If the incoming field name matches one of these names, the AppendDatabase
    ' program automatically assigns that field.
    ' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private ReadOnly DestinationFields As String() = {
        "Name", "Role", "Company", "AddressLine1", "AddressLine2",
        "CityStateZip", "Email", "Phone", "Website", "WhereMet",
        "HowWellKnown", "WhatTheyDo", "LastContact", "FollowUp", "FollowUpDate",
        "AboutWhat"}
        ' Use only real field names from the database files.
        ' Do not include fancy labels such as "First Name | Last Name"
        ' or "City | State | Zip Code".

    Private Sub HomeButton_Click(sender As Object, e As RoutedEventArgs)
        ' Closes the window with no further checks; nothing is written until Append_Click runs, so
        ' closing loses only the on-screen choices.
        Me.Close()
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' FILE SELECTION CONTROLS
    ' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub BrowseDestination_Click(sender As Object, e As RoutedEventArgs)
        ' Only .db files can be picked, and CheckFileExists keeps the dialog from returning a path
        ' that does not exist.
        Dim dialog As New OpenFileDialog()
        dialog.Title = "Select the Database You Want to Add To"
        dialog.Filter = "Database Files (*.db)|*.db"
        dialog.CheckFileExists = True
        dialog.Multiselect = False

        ' ShowDialog returns a nullable Boolean, so Cancel or closing the dialog compares as not
        ' True and leaves everything as it was.
        If dialog.ShowDialog() = True Then
            ' Mappings are cleared on every confirmed pick, even when the chosen file is then
            ' rejected, while the source path box keeps its text; Append_Click stops on the
            ' resulting empty mapping set.
            ClearFieldMapping()
            ' A file passes only when it has a Contacts table holding both ContactID and Name
            ' columns.
            If IsValidContactsDatabase(dialog.FileName) Then
                txtDestinationDatabase.Text = dialog.FileName
            Else
                ' An empty destination box makes Append_Click refuse to run until a valid database
                ' is chosen.
                txtDestinationDatabase.Clear()
                MessageBox.Show(
                    "The selected file does not appear to be a Contacts database created by this application.",
                    "Invalid Database",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning)
            End If
        End If
    End Sub

    Private Sub BrowseSource_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog()
        dialog.Title = "Select the File You Want to Add"
        ' Each label pairs with extensions that both ReadIncomingFieldNames and Append_Click
        ' dispatch on, so a new file type needs a case in both Select statements.
        dialog.Filter = "Supported Files (*.db;*.csv;*.tsv;*.xls;*.xlsx;*.ods)|*.db;*.csv;*.tsv;*.xls;*.xlsx;*.ods|Database Files (*.db)|*.db|CSV Files (*.csv)|*.csv|TSV Files (*.tsv)|*.tsv|Excel Files (*.xls;*.xlsx)|*.xls;*.xlsx|OpenDocument Spreadsheets (*.ods)|*.ods"
        dialog.CheckFileExists = True
        dialog.Multiselect = False

        If dialog.ShowDialog() = True Then
            ' Old mappings are dropped before the new file is read. If the read then fails, the
            ' path is still shown but nothing is mapped, and Append_Click stops with Field Mapping
            ' Required.
            ClearFieldMapping()
            txtSourceFile.Text = dialog.FileName
            ReadIncomingFieldNames(dialog.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the lower-cased extension, so "DATA.CSV" is read as a comma file; every reader
    ''' returns headings already trimmed and with ContactID removed.
    ''' </summary>
    Private Sub ReadIncomingFieldNames(filePath As String)
        Try
            Dim extension = Path.GetExtension(filePath).ToLowerInvariant()
            Dim fieldNames As List(Of String) = Nothing

            Select Case extension
                Case ".db"
                    fieldNames = ReadDatabaseFieldNames(filePath)

                Case ".csv"
                    fieldNames = ReadDelimitedFieldNames(filePath, ",")

                Case ".tsv"
                    fieldNames = ReadDelimitedFieldNames(filePath, vbTab)

                Case ".xls", ".xlsx"
                    fieldNames = ReadExcelFieldNames(filePath)

                Case ".ods"
                    fieldNames = ReadOdsFieldNames(filePath)

                Case Else
                    MessageBox.Show(
                        "This file type is not supported.",
                        "Unsupported File Type",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning)
                    Return
            End Select

            ' An empty list leaves the mapping panel in the cleared state set by the caller, so
            ' Append stays blocked.
            If fieldNames Is Nothing OrElse fieldNames.Count = 0 Then
                MessageBox.Show(
                    "No field names could be found in the selected file.",
                    "No Fields Found",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning)
                Return
            End If

            DisplayFieldMapping(fieldNames)

        Catch ex As Exception
            ' Any failure inside a reader ends here and is only reported, including the exception
            ' thrown when a database has no usable Contacts table; the mapping panel stays empty.
            MessageBox.Show(
                "The selected file could not be read." & vbCrLf & vbCrLf & ex.Message,
                "Unable to Read File",
                MessageBoxButton.OK,
                MessageBoxImage.Error)
        End Try
    End Sub

    Private Function ReadDatabaseFieldNames(filePath As String) As List(Of String)
        Dim fields As New List(Of String)()

        ' ReadOnly mode opens the source without allowing writes, so listing its headings cannot
        ' alter it.
        Using connection As New SqliteConnection("Data Source=" & filePath & ";Mode=ReadOnly")
            connection.Open()

            Dim command As SqliteCommand = connection.CreateCommand()
            command.CommandText = "PRAGMA table_info(Contacts);"

            Using reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim fieldName As String = reader("name").ToString().Trim()
                    ' ContactID is left out because the destination assigns its own key on insert.
                    If Not String.Equals(fieldName, "ContactID", StringComparison.OrdinalIgnoreCase) Then
                        fields.Add(fieldName)
                    End If
                End While
            End Using
        End Using

        ' A missing Contacts table yields zero columns here, and ReadIncomingFieldNames shows this
        ' message to the user.
        If fields.Count = 0 Then
            Throw New Exception("No Contacts table with readable fields was found in the selected database.")
        End If

        Return fields
    End Function

    ''' <summary>
    ''' The heading row is the first record with at least two non-blank cells, the same rule as
    ''' AppendDelimitedRecords, so a one-cell title row above it is skipped. Blank headings and
    ''' ContactID are dropped. A file with no such row returns an empty list, which the caller
    ''' reports as "No Fields Found".
    ''' </summary>
    Private Function ReadDelimitedFieldNames(filePath As String, delimiter As String) As List(Of String)
        Dim fields As New List(Of String)()

        Using parser As New TextFieldParser(filePath)
            parser.TextFieldType = FieldType.Delimited
            parser.SetDelimiters(delimiter)
            ' Quoted fields may contain the delimiter, so a quoted heading "Lee, Ann" stays one
            ' heading.
            parser.HasFieldsEnclosedInQuotes = True

            Dim values As String() = Nothing

            Do While Not parser.EndOfData
                values = parser.ReadFields()

                ' Example: a first line "Client List,," has one filled cell and is passed over,
                ' while "Name,Email,Notes" has three and becomes the heading row.
                If values IsNot Nothing AndAlso values.Count(Function(value) Not String.IsNullOrWhiteSpace(value)) >= 2 Then
                    Exit Do
                End If

                ' Resetting here means that if the file ends without a qualifying row, values is
                ' Nothing and the empty list is returned.
                values = Nothing
            Loop

            If values Is Nothing Then
                Return fields
            End If

            ' Blank heading cells are dropped, so "Name,,Email" yields two names;
            ' AppendDelimitedRecords instead keeps positions by index and skips the blank column
            ' there.
            For Each value As String In values
                If value IsNot Nothing Then
                    Dim fieldName As String = value.Trim()
                    If Not String.IsNullOrWhiteSpace(fieldName) AndAlso
                       Not String.Equals(fieldName, "ContactID", StringComparison.OrdinalIgnoreCase) Then
                        fields.Add(fieldName)
                    End If
                End If
            Next
        End Using

        Return fields
    End Function

    ''' <summary>
    ''' Uses only the first table of the DataSet loaded by the ODS reader. A heading is returned
    ''' only when at least one later row has a value in its column.
    ''' </summary>
    Private Function ReadOdsFieldNames(filePath As String) As List(Of String)
        Dim fields As New List(Of String)()

        Dim reader As New Zaretto.ODS.ODSReaderWriter()
        Dim spreadsheetData As DataSet = reader.ReadOdsFile(filePath)

        ' A spreadsheet with no tables gives an empty list, which the caller reports as No Fields
        ' Found.
        If spreadsheetData.Tables.Count = 0 Then
            Return fields
        End If

        Dim sourceTable As DataTable = spreadsheetData.Tables(0)

        Dim storedFieldNames As New List(Of String)()
        ' usedColumns runs parallel to storedFieldNames with one flag per heading cell; a flag is
        ' set once any data row fills that column.
        Dim usedColumns As New List(Of Boolean)()
        Dim foundHeader As Boolean = False

        For Each row As DataRow In sourceTable.Rows
            Dim filledCellCount = 0

            For Each item In row.ItemArray
                If item IsNot Nothing AndAlso item IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(item.ToString()) Then
                    filledCellCount += 1
                End If
            Next

            ' Wholly blank rows are skipped both before and after the heading row, so they neither
            ' become headings nor mark columns as used.
            If filledCellCount = 0 Then
                Continue For
            End If

            If Not foundHeader Then
                ' Before the heading is found, a row with a single filled cell is treated as a
                ' title and skipped, the same rule the delimited reader uses.
                If filledCellCount >= 2 Then
                    foundHeader = True
                    storedFieldNames.Clear()
                    usedColumns.Clear()

                    ' Null and DBNull cells keep their position as empty strings, so later column
                    ' indexes still line up with storedFieldNames.
                    For Each item In row.ItemArray
                        If item IsNot Nothing AndAlso item IsNot DBNull.Value Then
                            storedFieldNames.Add(item.ToString().Trim())
                        Else
                            storedFieldNames.Add("")
                        End If

                        usedColumns.Add(False)
                    Next
                End If
            Else
                For i As Integer = 0 To row.ItemArray.Length - 1
                    ' Cells beyond the heading row's width are ignored, because they have no
                    ' heading or flag to update.
                    If i < usedColumns.Count Then
                        Dim item = row.ItemArray(i)

                        If item IsNot Nothing AndAlso item IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(item.ToString()) Then
                            usedColumns(i) = True
                        End If
                    End If
                Next
            End If
        Next

        ' Example: with headings Name, Email and Notes, and data only ever under Name and Email,
        ' the result is Name and Email. Notes is dropped because its flag stayed False, and a
        ' blank heading is dropped the same way.
        For i As Integer = 0 To storedFieldNames.Count - 1
            If usedColumns(i) AndAlso Not String.IsNullOrWhiteSpace(storedFieldNames(i)) Then
                Dim fieldName As String = storedFieldNames(i).Trim()

                If Not String.Equals(fieldName, "ContactID", StringComparison.OrdinalIgnoreCase) Then
                    fields.Add(fieldName)
                End If
            End If
        Next

        Return fields
    End Function

    ''' <summary>
    ''' Applies the same heading and used-column rules as ReadOdsFieldNames, row by row through
    ''' ExcelDataReader, which tells .xls from .xlsx by the file contents.
    ''' </summary>
    Private Function ReadExcelFieldNames(filePath As String) As List(Of String)
        ' Registers the code-page encodings that .NET does not supply by default, which
        ' ExcelDataReader can need for older .xls files; AppendExcelRecords registers them again
        ' before reading rows.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

        Dim fields As New List(Of String)()
        Dim storedFieldNames As New List(Of String)()
        Dim usedColumns As New List(Of Boolean)()
        Dim foundHeader As Boolean = False

        ' FileShare.ReadWrite lets the workbook be read while another program still has it open
        ' for editing.
        Using stream As FileStream = File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)

                ' Read advances through the rows of the first worksheet only, since NextResult is
                ' never called.
                While reader.Read()
                    Dim filledCellCount = 0

                    For i As Integer = 0 To reader.FieldCount - 1
                        Dim item = reader.GetValue(i)

                        ' GetValue returns Nothing for an empty cell, so empty cells and
                        ' whitespace-only text both count as unfilled.
                        If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.ToString()) Then
                            filledCellCount += 1
                        End If
                    Next

                    If filledCellCount = 0 Then
                        Continue While
                    End If

                    If Not foundHeader Then
                        If filledCellCount >= 2 Then
                            foundHeader = True
                            storedFieldNames.Clear()
                            usedColumns.Clear()

                            For i As Integer = 0 To reader.FieldCount - 1
                                Dim item = reader.GetValue(i)

                                ' An empty heading cell is kept as an empty string to hold its
                                ' position for the used-column flags.
                                If item IsNot Nothing Then
                                    storedFieldNames.Add(item.ToString().Trim())
                                Else
                                    storedFieldNames.Add("")
                                End If

                                usedColumns.Add(False)
                            Next
                        End If
                    Else
                        For i As Integer = 0 To reader.FieldCount - 1
                            If i < usedColumns.Count Then
                                Dim item = reader.GetValue(i)

                                If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.ToString()) Then
                                    usedColumns(i) = True
                                End If
                            End If
                        Next
                    End If
                End While
            End Using
        End Using

        ' Headings are kept only when their column had data below them, and ContactID is removed
        ' last.
        For i As Integer = 0 To storedFieldNames.Count - 1
            If usedColumns(i) AndAlso Not String.IsNullOrWhiteSpace(storedFieldNames(i)) Then
                Dim fieldName As String = storedFieldNames(i).Trim()

                If Not String.Equals(fieldName, "ContactID", StringComparison.OrdinalIgnoreCase) Then
                    fields.Add(fieldName)
                End If
            End If
        Next

        Return fields
    End Function

    ''' <summary>
    ''' Accepts a database only if it opens read-only, has a table named Contacts, and that table
    ''' lists both ContactID and Name among its columns, compared without regard to case.
    ''' </summary>
    Private Function IsValidContactsDatabase(databasePath As String) As Boolean
        Try
            ' A blank or missing path fails early, without opening a connection.
            If String.IsNullOrWhiteSpace(databasePath) Then Return False
            If Not File.Exists(databasePath) Then Return False

            Using connection As New SqliteConnection("Data Source=" & databasePath & ";Mode=ReadOnly")
                connection.Open()

                Dim tableCheckCommand As SqliteCommand = connection.CreateCommand()
                tableCheckCommand.CommandText =
                    "SELECT name FROM sqlite_master WHERE type='table' AND name='Contacts';"

                ' ExecuteScalar returns Nothing when the query finds no row, which means there is
                ' no Contacts table.
                If tableCheckCommand.ExecuteScalar() Is Nothing Then
                    Return False
                End If

                Dim fieldsCommand As SqliteCommand = connection.CreateCommand()
                fieldsCommand.CommandText = "PRAGMA table_info(Contacts);"

                Dim existingFields As New List(Of String)()

                Using reader As SqliteDataReader = fieldsCommand.ExecuteReader()
                    While reader.Read()
                        existingFields.Add(reader("name").ToString().Trim())
                    End While
                End Using

                If existingFields.Count = 0 Then
                    Return False
                End If

                ' Example: a Contacts table with ContactID and FullName but no Name column is
                ' rejected, and BrowseDestination then clears the path box.
                Dim hasContactID As Boolean = existingFields.Any(
                    Function([field]) String.Equals([field], "ContactID", StringComparison.OrdinalIgnoreCase))

                Dim hasName As Boolean = existingFields.Any(
                    Function([field]) String.Equals([field], "Name", StringComparison.OrdinalIgnoreCase))

                If Not hasContactID OrElse Not hasName Then
                    Return False
                End If
            End Using

            Return True

        Catch ex As SqliteException
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds each DestinationFields column that Contacts lacks, so the fixed column list in
    ''' InsertContactRecord does not fail on an older table. Append_Click calls it only on the
    ''' temporary copy.
    ''' </summary>
    Private Sub UpgradeContactsDatabaseSchema(databasePath As String)
        ' Without a Mode setting the connection can write, which the ALTER statements need.
        Using connection As New SqliteConnection("Data Source=" & databasePath)
            connection.Open()

            Dim existingFields As New List(Of String)()

            Dim infoCommand As SqliteCommand = connection.CreateCommand()
            infoCommand.CommandText = "PRAGMA table_info(Contacts);"

            Using infoReader As SqliteDataReader = infoCommand.ExecuteReader()
                While infoReader.Read()
                    existingFields.Add(infoReader("name").ToString().Trim())
                End While
            End Using

            ' Add any standard destination field that is missing.
            ' This allows the append function to work with databases created
            ' when the application had fewer fields.
            For Each destinationField As String In DestinationFields

                ' The comparison ignores case, so an existing "email" column counts as Email and
                ' is not added again.
                Dim fieldExists As Boolean = existingFields.Any(
                    Function(existingField) String.Equals(existingField, destinationField, StringComparison.OrdinalIgnoreCase))

                ' Example: a table missing Website and FollowUp gets two ALTER statements. Website
                ' becomes TEXT, and FollowUp becomes INTEGER with default 0, so existing rows also
                ' read 0.
                If Not fieldExists Then
                    Dim addFieldCommand As SqliteCommand = connection.CreateCommand()

                    ' FollowUp is stored as an integer checkbox value.
                    ' Other newer fields are ordinary text fields.
                    If String.Equals(destinationField, "FollowUp", StringComparison.OrdinalIgnoreCase) Then
                        addFieldCommand.CommandText =
                            "ALTER TABLE Contacts ADD COLUMN FollowUp INTEGER DEFAULT 0;"
                    Else
                        ' The name is wrapped in double quotes, SQLite's identifier quoting, and
                        ' is taken from the fixed DestinationFields array.
                        addFieldCommand.CommandText =
                            "ALTER TABLE Contacts ADD COLUMN """ & destinationField & """ TEXT;"
                    End If

                    addFieldCommand.ExecuteNonQuery()
                End If

            Next
        End Using
    End Sub

    Private Sub BrowseOutput_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New SaveFileDialog()
        dialog.Title = "Save Combined Database As"
        dialog.Filter = "Contacts Database (*.db)|*.db"
        dialog.DefaultExt = ".db"
        dialog.AddExtension = True
        ' The dialog's own overwrite prompt is off because Append_Click asks its own replace
        ' question at the moment of appending.
        dialog.OverwritePrompt = False

        If dialog.ShowDialog() = True Then
            txtOutputDatabase.Text = dialog.FileName
        End If
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' APPEND COMMAND
    ' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub Append_Click(sender As Object, e As RoutedEventArgs)
        ' The three paths are read and trimmed at click time, and the checks below stop at the
        ' first one that is missing.
        Dim destinationDatabase As String = txtDestinationDatabase.Text.Trim()
        Dim sourceFile As String = txtSourceFile.Text.Trim()
        Dim outputDatabase As String = txtOutputDatabase.Text.Trim()

        If String.IsNullOrWhiteSpace(destinationDatabase) Then
            MessageBox.Show(
                "Please select the database you want to add to.",
                "Destination Database Required",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
            Return
        End If

        If String.IsNullOrWhiteSpace(sourceFile) Then
            MessageBox.Show(
                "Please select the file you want to add.",
                "Source File Required",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
            Return
        End If

        If String.IsNullOrWhiteSpace(outputDatabase) Then
            MessageBox.Show(
                "Please choose a name for the combined database.",
                "Output Database Required",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
            Return
        End If

        ' Nothing means a dropdown still shows the placeholder, and the user has already been told
        ' which field; an empty dictionary means nothing is mapped at all.
        Dim fieldMappings As Dictionary(Of String, String) = GetCurrentFieldMappings()

        If fieldMappings Is Nothing Then
            Return
        End If

        ' Choosing a destination or clearing the assigned fields removes every mapping while the
        ' source path stays. Without this stop, each source row would be added as an empty contact.
        If fieldMappings.Count = 0 Then
            MessageBox.Show(
                "No fields are assigned for the file you want to add." & vbCrLf & vbCrLf &
                "Please select the file you want to add again, so that its fields can be assigned.",
                "Field Mapping Required",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
            Return
        End If

        ' The question defaults to No, so pressing Enter keeps the existing output file.
        If File.Exists(outputDatabase) Then
            Dim replaceAnswer = MessageBox.Show(
                "A database with this filename already exists." & vbCrLf & vbCrLf &
                "If you continue, the existing database will be replaced by the combined database." & vbCrLf & vbCrLf &
                "Are you sure you want to continue?",
                "Replace Existing Database?",
                MessageBoxButton.YesNo,
                MessageBoxImage.Warning,
                MessageBoxResult.No)

            If replaceAnswer <> MessageBoxResult.Yes Then
                Return
            End If
        End If

        ' Important safety step:
        ' The original destination database must never be changed.
        ' The program first creates a temporary working copy, upgrades that copy,
        ' appends the incoming records to that copy, and only then copies the
        ' completed copy to the selected Output Database file.
        Dim temporaryDatabasePath As String = ""

        Try
            ' A fresh GUID in "N" form (32 hex digits, no hyphens) gives each run its own file in
            ' the user's temp folder, so separate runs do not collide.
            temporaryDatabasePath = Path.Combine(
                Path.GetTempPath(),
                "ContactsAppend_" & Guid.NewGuid().ToString("N") & ".db")

            File.Copy(destinationDatabase, temporaryDatabasePath, overwrite:=True)

            ' The temporary working copy may need extra fields before records
            ' are appended. This correction is done on the temporary copy only.
            UpgradeContactsDatabaseSchema(temporaryDatabasePath)

            Dim addedCount As Integer = 0
            ' Dispatch uses the source path's extension again, matching ReadIncomingFieldNames, so
            ' headings and records come from the same kind of reader.
            Select Case Path.GetExtension(sourceFile).ToLowerInvariant()
                Case ".csv"
                    addedCount = AppendDelimitedRecords(sourceFile, temporaryDatabasePath, ",", fieldMappings)
                Case ".tsv"
                    addedCount = AppendDelimitedRecords(sourceFile, temporaryDatabasePath, vbTab, fieldMappings)
                Case ".xlsx", ".xls"
                    addedCount = AppendExcelRecords(sourceFile, temporaryDatabasePath, fieldMappings)
                Case ".ods"
                    addedCount = AppendOdsRecords(sourceFile, temporaryDatabasePath, fieldMappings)
                Case ".db"
                    addedCount = AppendSQLiteRecords(sourceFile, temporaryDatabasePath, fieldMappings)
                Case Else
                    Throw New Exception("The selected source file type is not supported.")
            End Select

            ' The output is written only after every insert has committed. If any step above
            ' throws, this copy is skipped and an existing output file stays as it was.
            File.Copy(temporaryDatabasePath, outputDatabase, overwrite:=True)

            ' addedCount counts inserted rows only, so blank rows skipped by the file readers are
            ' not included.
            MessageBox.Show(
                "The combined database was created successfully." & vbCrLf & vbCrLf &
                addedCount.ToString() & " records were added." & vbCrLf & vbCrLf &
                outputDatabase,
                "Append Complete",
                MessageBoxButton.OK,
                MessageBoxImage.Information)

        Catch ex As Exception
            MessageBox.Show(
                "The files could not be appended." & vbCrLf & vbCrLf &
                "The original database has not been changed." & vbCrLf & vbCrLf &
                ex.Message,
                "Append Failed",
                MessageBoxButton.OK,
                MessageBoxImage.Error)
        Finally
            ' The temporary file is removed whether the append succeeded or failed; the path check
            ' covers a failure before the path was built.
            If Not String.IsNullOrWhiteSpace(temporaryDatabasePath) AndAlso File.Exists(temporaryDatabasePath) Then
                ' Pooled connections keep the temporary file open after they are disposed, which
                ' would make the delete fail, so the pools are closed first.
                SqliteConnection.ClearAllPools()

                Try
                    ' A failed delete is ignored so that cleanup cannot override the message
                    ' already shown; in that case the file stays in the temp folder.
                    File.Delete(temporaryDatabasePath)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Merges the automatic matches with the user's dropdown choices into one case-insensitive map
    ''' from source heading to destination field.
    ''' </summary>
    Private Function GetCurrentFieldMappings() As Dictionary(Of String, String)
        Dim mappings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' Automatic matches go in first, so a dropdown choice for the same heading name overwrites
        ' them.
        For Each item In AutomaticFieldMappings
            mappings(item.Key) = item.Value
        Next

        ' Each row is a Grid built by DisplayFieldMapping, whose ComboBox carries the source
        ' heading in Tag; children that are not Grids and boxes without a tag are skipped.
        For Each child As UIElement In FieldMappingPanel.Children
            Dim row As Grid = TryCast(child, Grid)

            If row Is Nothing Then
                Continue For
            End If

            For Each rowChild As UIElement In row.Children
                Dim mappingBox As ComboBox = TryCast(rowChild, ComboBox)

                If mappingBox Is Nothing Then
                    Continue For
                End If

                Dim sourceField As String = TryCast(mappingBox.Tag, String)

                If String.IsNullOrWhiteSpace(sourceField) Then
                    Continue For
                End If

                ' The check compares against the literal text of the first item added in
                ' DisplayFieldMapping, so the two strings must stay identical.
                If mappingBox.SelectedItem Is Nothing OrElse
                   mappingBox.SelectedItem.ToString() = "-- Choose Database Field --" Then
                    MessageBox.Show(
                        "Please choose a database field or Do Not Import for:" & vbCrLf & vbCrLf &
                        sourceField,
                        "Field Mapping Required",
                        MessageBoxButton.OK,
                        MessageBoxImage.Information)
                    ' Stops at the first unchosen row; later rows are checked only on the next
                    ' click.
                    Return Nothing
                End If

                Dim destinationField As String = mappingBox.SelectedItem.ToString()

                ' Do Not Import leaves the heading out of the map, so BuildMappedRecord never
                ' reads its values.
                If destinationField <> "-- Do Not Import --" Then
                    mappings(sourceField) = destinationField
                End If
            Next
        Next

        Return mappings
    End Function

    ''' <summary>
    ''' Converts one source row, keyed by source heading, into a row keyed by destination field.
    ''' Only headings present in mappings are used, so unmapped source columns are dropped.
    ''' </summary>
    Private Function BuildMappedRecord(sourceValues As Dictionary(Of String, String), mappings As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Dim record As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        For Each mapping In mappings
            Dim sourceField As String = mapping.Key
            Dim destinationField As String = mapping.Value

            ' The incoming files should not provide a ContactID.
            ' SQLite will automatically create one for each new record.
            If String.Equals(destinationField, "ContactID", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            ' A mapped heading that is absent from this row's values contributes nothing to the
            ' record.
            If Not sourceValues.ContainsKey(sourceField) Then
                Continue For
            End If

            Dim value As String = sourceValues(sourceField).Trim()

            ' Blank values are skipped so that they never overwrite or pad a value already placed
            ' in the same destination.
            If String.IsNullOrWhiteSpace(value) Then
                Continue For
            End If

            ' Several headings may map to one field, and their values are joined with a space in
            ' the order the mappings are enumerated. Example: First "Ann" and Last "Lee", both
            ' mapped to Name, give "Ann Lee".
            If record.ContainsKey(destinationField) AndAlso Not String.IsNullOrWhiteSpace(record(destinationField)) Then
                record(destinationField) = record(destinationField).Trim() & " " & value
            Else
                record(destinationField) = value
            End If
        Next

        ' Destination fields with no value are absent from the result, and InsertContactRecord
        ' writes them as empty strings.
        Return record
    End Function

    ''' <summary>
    ''' Writes one Contacts row with all sixteen DestinationFields columns, binding one $-prefixed
    ''' parameter per array entry, so the command text and the array must list the same names.
    ''' </summary>
    Private Sub InsertContactRecord(connection As SqliteConnection, values As Dictionary(Of String, String))
        Dim command As SqliteCommand = connection.CreateCommand()

        command.CommandText =
            "INSERT INTO Contacts " &
            "(Name, Role, Company, AddressLine1, AddressLine2, CityStateZip, Email, Phone, Website, WhereMet, HowWellKnown, WhatTheyDo, LastContact, FollowUp, FollowUpDate, AboutWhat) " &
            "VALUES " &
            "($Name, $Role, $Company, $AddressLine1, $AddressLine2, $CityStateZip, $Email, $Phone, $Website, $WhereMet, $HowWellKnown, $WhatTheyDo, $LastContact, $FollowUp, $FollowUpDate, $AboutWhat)"

        ' A field missing from the record is stored as an empty string, not NULL; lookups ignore
        ' case because BuildMappedRecord builds the dictionary with OrdinalIgnoreCase.
        For Each [field] In DestinationFields
            Dim value As String = ""

            If values.ContainsKey([field]) Then
                value = values([field])
            End If

            If String.Equals([field], "FollowUp", StringComparison.OrdinalIgnoreCase) Then
                Dim followUpValue As Integer = 0
                ' Trims spaces, then any surrounding braces or brackets, then lower-cases the
                ' value. Example: " [Yes] " becomes "yes" and stores 1, while "no", "2" or an
                ' empty value store 0.
                Dim cleanedFollowUpValue As String = value.Trim().Trim("{"c, "}"c, "["c, "]"c).ToLowerInvariant()

                If cleanedFollowUpValue = "1" OrElse
                   cleanedFollowUpValue = "true" OrElse
                   cleanedFollowUpValue = "yes" OrElse
                   cleanedFollowUpValue = "y" OrElse
                   cleanedFollowUpValue = "checked" Then
                    followUpValue = 1
                Else
                    followUpValue = 0
                End If

                command.Parameters.AddWithValue("$" & [field], followUpValue)
            Else
                command.Parameters.AddWithValue("$" & [field], value)
            End If
        Next

        command.ExecuteNonQuery()
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' FIELD MAPPING CONTROLS
    ' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub DisplayFieldMapping(incomingFields As List(Of String))
        FieldMappingPanel.Children.Clear()
        AutomaticFieldMappings.Clear()

        Dim matchedFieldCount As Integer = 0
        Dim unmatchedFields As New List(Of String)()

        For Each incomingField As String In incomingFields
            ' FirstOrDefault returns the name in its DestinationFields spelling, so "EMAIL" maps
            ' to "Email", and it returns Nothing when there is no match.
            Dim matchedDestinationField = DestinationFields.
                FirstOrDefault(Function(destinationField) String.Equals(
                    incomingField.Trim(),
                    destinationField,
                    StringComparison.OrdinalIgnoreCase))

            If matchedDestinationField IsNot Nothing Then
                matchedFieldCount += 1
                ' Duplicate headings share one key here, so a second "Email" replaces the first
                ' entry while still adding to the matched count.
                AutomaticFieldMappings(incomingField) = matchedDestinationField
            Else
                unmatchedFields.Add(incomingField)
            End If
        Next

        ' Example: headings Name, Email, Mobile and Notes give "2 of 4 incoming fields
        ' matched...", and dropdown rows appear for Mobile and Notes.
        txtFieldMatchStatus.Text =
            matchedFieldCount.ToString() & " of " &
            incomingFields.Count.ToString() &
            " incoming fields matched the Custom Contacts Database structure and were automatically assigned."
        txtFieldMatchStatus.Visibility = Visibility.Visible

        ' If every incoming field was matched, do not show the unmatched-field
        ' instructions or exception rows.
        If unmatchedFields.Count = 0 Then
            pnlUnmatchedFieldInstructions.Visibility = Visibility.Collapsed
            Return
        End If

        pnlUnmatchedFieldInstructions.Visibility = Visibility.Visible

        For Each sourceField As String In unmatchedFields

            Dim row As New Grid()
            row.Margin = New Thickness(10, 5, 10, 5)
            ' The columns are the source heading, an 80-pixel arrow column and the dropdown, and
            ' the two outer columns share the remaining width equally.
            row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
            row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(80)})
            row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

            Dim sourceText As New TextBlock()
            sourceText.Text = sourceField
            sourceText.VerticalAlignment = VerticalAlignment.Center
            sourceText.HorizontalAlignment = HorizontalAlignment.Stretch
            sourceText.TextAlignment = TextAlignment.Center
            sourceText.TextWrapping = TextWrapping.Wrap
            sourceText.Margin = New Thickness(5, 2, 5, 2)

            ' Put the source text in the first column.
            Grid.SetColumn(sourceText, 0)

            Dim arrowText As New TextBlock()
            arrowText.Text = "→"
            arrowText.FontSize = 16
            arrowText.VerticalAlignment = VerticalAlignment.Center
            arrowText.HorizontalAlignment = HorizontalAlignment.Center

            ' Put the arrow in the second column.
            Grid.SetColumn(arrowText, 1)

            Dim mappingBox As New ComboBox()
            mappingBox.Width = 220
            mappingBox.Height = 28
            mappingBox.HorizontalAlignment = HorizontalAlignment.Center

            ' The two fixed entries come first and every DestinationFields name follows, so index
            ' 0 is the placeholder that GetCurrentFieldMappings rejects.
            mappingBox.Items.Add("-- Choose Database Field --")
            mappingBox.Items.Add("-- Do Not Import --")

            For Each destinationField In DestinationFields
                mappingBox.Items.Add(destinationField)
            Next

            ' Starting on the placeholder forces an explicit choice for every unmatched heading
            ' before Append can run.
            mappingBox.SelectedIndex = 0
            ' Tag is how GetCurrentFieldMappings learns which source heading this dropdown belongs
            ' to.
            mappingBox.Tag = sourceField

            ' Put the matching dropdown menu in the third column.
            Grid.SetColumn(mappingBox, 2)

            row.Children.Add(sourceText)
            row.Children.Add(arrowText)
            row.Children.Add(mappingBox)

            FieldMappingPanel.Children.Add(row)

        Next
    End Sub

    ''' <summary>
    ''' Resets all mapping state and hides the status and instructions, but leaves the three path
    ''' boxes unchanged.
    ''' </summary>
    Private Sub ClearFieldMapping()
        FieldMappingPanel.Children.Clear()
        AutomaticFieldMappings.Clear()
        txtFieldMatchStatus.Text = ""
        txtFieldMatchStatus.Visibility = Visibility.Collapsed
        pnlUnmatchedFieldInstructions.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ClearFields_Click(sender As Object, e As RoutedEventArgs)
        ClearFieldMapping()
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' FUNCTIONS TO READ, PROCESS, AND APPEND THE FILES
    ' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function AppendDelimitedRecords(sourcePath As String, databasePath As String, delimiter As String, mappings As Dictionary(Of String, String)) As Integer
        Dim addedCount As Integer = 0

        Using connection As New SqliteConnection("Data Source=" & databasePath)
            connection.Open()

            Using transaction As SqliteTransaction = connection.BeginTransaction()
                Using parser As New TextFieldParser(sourcePath)
                    parser.TextFieldType = FieldType.Delimited
                    parser.SetDelimiters(delimiter)
                    parser.HasFieldsEnclosedInQuotes = True

                    Dim headings As String() = Nothing

                    ' Find the field-heading row.
                    ' The field-heading row is the first non-empty row that has at least two filled cells.
                    ' This allows blank rows before the heading row and allows the field
                    ' heading row to contain extra blank cells in empty columns.
                    Do While Not parser.EndOfData
                        Dim possibleHeadingRow As String() = parser.ReadFields()

                        If possibleHeadingRow Is Nothing Then
                            Continue Do
                        End If

                        Dim filledCellCount = 0

                        For Each value In possibleHeadingRow
                            If Not String.IsNullOrWhiteSpace(value) Then
                                filledCellCount += 1
                            End If
                        Next

                        If filledCellCount >= 2 Then
                            headings = possibleHeadingRow

                            For i As Integer = 0 To headings.Length - 1
                                headings(i) = headings(i).Trim()
                            Next

                            Exit Do
                        End If
                    Loop

                    If headings Is Nothing Then
                        ' ReadDelimitedFieldNames returns an empty list in this case, but here a
                        ' missing heading row is an error that Append_Click reports.
                        Throw New Exception("No field-heading row could be found.")
                    End If

                    ' Parsing continues from the line after the heading row, so lines above it are
                    ' never read as data.
                    Do While Not parser.EndOfData
                        Dim values As String() = parser.ReadFields()

                        If values Is Nothing Then
                            Continue Do
                        End If

                        Dim sourceValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        Dim hasRecordData As Boolean = False

                        ' Create a source record from the mapped columns only.
                        ' Empty columns in the spreadsheet are ignored.
                        ' Blank rows are ignored.
                        For i As Integer = 0 To headings.Length - 1
                            ' Blank heading cells mark columns that have no name, and their values
                            ' are not collected.
                            If String.IsNullOrWhiteSpace(headings(i)) Then
                                Continue For
                            End If

                            Dim value As String = ""

                            ' Short rows are padded with empty values, and cells beyond the last
                            ' heading are ignored. Example: with headings Name and Email, a row
                            ' "Ann" gives Name "Ann" and Email "".
                            If i < values.Length AndAlso values(i) IsNot Nothing Then
                                value = values(i).Trim()
                            End If

                            If Not String.IsNullOrWhiteSpace(value) Then
                                ' Any filled headed column marks the row as data, whether or not
                                ' that heading is mapped.
                                hasRecordData = True
                            End If

                            ' If two headings share a name, the later column's value replaces the
                            ' earlier one for this row.
                            sourceValues(headings(i)) = value
                        Next

                        ' Rows with nothing under any heading are skipped and are not counted.
                        If hasRecordData Then
                            InsertContactRecord(connection, BuildMappedRecord(sourceValues, mappings))
                            addedCount += 1
                        End If
                    Loop
                End Using

                ' Nothing from this file reaches the temporary copy until this commit.
                transaction.Commit()
            End Using
        End Using

        Return addedCount
    End Function

    ''' <summary>
    ''' Appends rows from the first worksheet that sit below the first row with two or more filled
    ''' cells, with the same skip and pad rules as AppendDelimitedRecords. Unlike
    ''' ReadExcelFieldNames, it keeps headings of empty columns, which only adds blank values.
    ''' </summary>
    Private Function AppendExcelRecords(sourcePath As String, databasePath As String, mappings As Dictionary(Of String, String)) As Integer
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim addedCount As Integer = 0
        Dim headingRowFound As Boolean = False
        Dim storedFieldNames As New List(Of String)()

        Using connection As New SqliteConnection("Data Source=" & databasePath)
            connection.Open()

            Using transaction As SqliteTransaction = connection.BeginTransaction()
                Using stream As FileStream = File.Open(sourcePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)

                        While reader.Read()
                            ' Check whether the row contains material.
                            Dim filledCellCount = 0

                            For i As Integer = 0 To reader.FieldCount - 1
                                Dim item = reader.GetValue(i)

                                If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.ToString()) Then
                                    filledCellCount += 1
                                End If
                            Next

                            ' Skip completely blank rows before the header.
                            If filledCellCount = 0 Then
                                Continue While
                            End If

                            If Not headingRowFound Then
                                ' Look for a row containing at least two non-empty cells.
                                If filledCellCount >= 2 Then
                                    headingRowFound = True
                                    storedFieldNames.Clear()

                                    ' Headings are stored by position, with empty strings for
                                    ' empty cells, so index i here matches column i in later rows.
                                    For i As Integer = 0 To reader.FieldCount - 1
                                        Dim item = reader.GetValue(i)

                                        If item Is Nothing Then
                                            storedFieldNames.Add("")
                                        Else
                                            storedFieldNames.Add(item.ToString().Trim())
                                        End If
                                    Next
                                End If
                            Else
                                Dim sourceValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                Dim hasRecordData As Boolean = False

                                ' The loop runs over the heading count, not the row width, so
                                ' cells to the right of the last heading are ignored.
                                For i As Integer = 0 To storedFieldNames.Count - 1
                                    If String.IsNullOrWhiteSpace(storedFieldNames(i)) Then
                                        Continue For
                                    End If

                                    Dim value As String = ""

                                    If i < reader.FieldCount AndAlso reader.GetValue(i) IsNot Nothing Then
                                        ' Cell values become text through ToString, so numbers and
                                        ' dates arrive in their default .NET string form.
                                        value = reader.GetValue(i).ToString().Trim()
                                    End If

                                    If Not String.IsNullOrWhiteSpace(value) Then
                                        hasRecordData = True
                                    End If

                                    sourceValues(storedFieldNames(i)) = value
                                Next

                                If hasRecordData Then
                                    InsertContactRecord(connection, BuildMappedRecord(sourceValues, mappings))
                                    addedCount += 1
                                End If
                            End If
                        End While
                    End Using
                End Using

                transaction.Commit()
            End Using
        End Using

        Return addedCount
    End Function

    ''' <summary>
    ''' Applies the same heading and row rules as AppendExcelRecords to the first table, which the
    ''' ODS reader loads fully into memory; DBNull cells count as empty.
    ''' </summary>
    Private Function AppendOdsRecords(sourcePath As String, databasePath As String, mappings As Dictionary(Of String, String)) As Integer
        Dim addedCount As Integer = 0
        Dim headingRowFound As Boolean = False
        Dim storedFieldNames As New List(Of String)()

        Dim reader As New Zaretto.ODS.ODSReaderWriter()
        Dim spreadsheetData As DataSet = reader.ReadOdsFile(sourcePath)

        ' A spreadsheet with no tables adds nothing and returns 0, so Append_Click still writes
        ' the output copy and reports 0 records.
        If spreadsheetData.Tables.Count = 0 Then
            Return 0
        End If

        Dim sourceTable As DataTable = spreadsheetData.Tables(0)

        Using connection As New SqliteConnection("Data Source=" & databasePath)
            connection.Open()

            Using transaction As SqliteTransaction = connection.BeginTransaction()

                For Each row As DataRow In sourceTable.Rows
                    Dim filledCellCount = 0

                    For Each item In row.ItemArray
                        If item IsNot Nothing AndAlso item IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(item.ToString()) Then
                            filledCellCount += 1
                        End If
                    Next

                    If filledCellCount = 0 Then
                        Continue For
                    End If

                    If Not headingRowFound Then
                        If filledCellCount >= 2 Then
                            headingRowFound = True
                            storedFieldNames.Clear()

                            For Each item In row.ItemArray
                                If item IsNot Nothing AndAlso item IsNot DBNull.Value Then
                                    storedFieldNames.Add(item.ToString().Trim())
                                Else
                                    storedFieldNames.Add("")
                                End If
                            Next
                        End If
                    Else
                        Dim sourceValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        Dim hasRecordData = False

                        For i As Integer = 0 To storedFieldNames.Count - 1
                            If String.IsNullOrWhiteSpace(storedFieldNames(i)) Then
                                Continue For
                            End If

                            Dim value As String = ""

                            ' Row widths can differ from the heading count, and missing cells
                            ' become empty values.
                            If i < row.ItemArray.Length Then
                                Dim item = row.ItemArray(i)

                                If item IsNot Nothing AndAlso item IsNot DBNull.Value Then
                                    value = item.ToString().Trim()
                                End If
                            End If

                            If Not String.IsNullOrWhiteSpace(value) Then
                                hasRecordData = True
                            End If

                            sourceValues(storedFieldNames(i)) = value
                        Next

                        If hasRecordData Then
                            InsertContactRecord(connection, BuildMappedRecord(sourceValues, mappings))
                            addedCount += 1
                        End If
                    End If

                Next

                transaction.Commit()
            End Using
        End Using

        Return addedCount
    End Function

    ''' <summary>
    ''' Copies every row of the source Contacts table through the mappings into the destination,
    ''' reading on one connection and writing inside a transaction on a second.
    ''' </summary>
    Private Function AppendSQLiteRecords(sourcePath As String, databasePath As String, mappings As Dictionary(Of String, String)) As Integer
        Dim addedCount As Integer = 0

        ' The source is opened read-only, so only the destination connection can write.
        Using sourceConnection As New SqliteConnection("Data Source=" & sourcePath & ";Mode=ReadOnly")
            sourceConnection.Open()

            Using destinationConnection As New SqliteConnection("Data Source=" & databasePath)
                destinationConnection.Open()

                Using transaction As SqliteTransaction = destinationConnection.BeginTransaction()
                    Dim readCommand As SqliteCommand = sourceConnection.CreateCommand()
                    ' SELECT * returns the source columns by name, the same names
                    ' ReadDatabaseFieldNames offered for mapping.
                    readCommand.CommandText = "SELECT * FROM Contacts;"

                    Using reader As SqliteDataReader = readCommand.ExecuteReader()
                        While reader.Read()
                            Dim sourceValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                            For i As Integer = 0 To reader.FieldCount - 1
                                Dim fieldName As String = reader.GetName(i)

                                ' The source's own key is ignored, and the destination assigns a
                                ' new ContactID to each inserted row.
                                If String.Equals(fieldName, "ContactID", StringComparison.OrdinalIgnoreCase) Then
                                    Continue For
                                End If

                                Dim value As String = ""

                                ' NULL columns become empty strings, which BuildMappedRecord then
                                ' skips.
                                If Not reader.IsDBNull(i) Then
                                    value = reader.GetValue(i).ToString().Trim()
                                End If

                                sourceValues(fieldName) = value
                            Next

                            ' There is no blank-row check here, so every source row is inserted
                            ' and counted, even one whose mapped columns are all empty.
                            InsertContactRecord(destinationConnection, BuildMappedRecord(sourceValues, mappings))
                            addedCount += 1
                        End While
                    End Using

                    transaction.Commit()
                End Using
            End Using
        End Using

        Return addedCount
    End Function
End Class
