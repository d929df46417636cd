' Runs a contact-record form over a SQLite file whose path is kept in
' DatabaseState.CurrentDatabasePath, and each database action opens a fresh connection to that
' path and disposes it when done. The Contact ID box holds the form's record state: when it is
' empty the next save inserts a row and reads back the new ID, and when it holds a number the save
' updates that row and navigation moves relative to it. Open and Save As set the shared path, and
' EnsureDatabaseOpen sends the record buttons through those same two handlers when no path is set.
' Prior and Next wrap around through LoadLastContact and LoadFirstContact, and all three loading
' paths fill the form through LoadContact.
Imports System.Windows
Imports Microsoft.Data.Sqlite
Imports Microsoft.Win32

Public Class Input_Edit_Contact_Data

    ''' <summary>
    ''' Points the shared path at the chosen file, then lets CreateContactsTable test it.
    ''' EnsureDatabaseOpen also calls this handler with Nothing for both arguments, and the handler
    ''' never reads them.
    ''' </summary>
    Private Sub OpenDatabaseButton_Click(sender As Object, e As RoutedEventArgs)
        Dim openDialog As New OpenFileDialog()

        openDialog.Title = "Open Contact Database"
        ' Each filter is a description|pattern pair, and the All Files entry allows any file to be
        ' picked, so the table creation below must cope with files that are not databases.
        openDialog.Filter = "Contacts Database (*.db)|*.db|All Files (*.*)|*.*"

        ' Cancelling the dialog returns False, which leaves the current path and the form as they
        ' were.
        If openDialog.ShowDialog() = True Then
            Dim previousDatabasePath As String = DatabaseState.CurrentDatabasePath
            ' The path is set before CreateContactsTable runs because that method reads it from
            ' DatabaseState, not from a parameter.
            DatabaseState.CurrentDatabasePath = openDialog.FileName

            ' Ensure the Contacts table exists. A file that is not a SQLite database leaves the
            ' previous database open.
            Try
                CreateContactsTable()
            Catch ex As SqliteException
                DatabaseState.CurrentDatabasePath = previousDatabasePath
                MessageBox.Show("The selected file could not be opened as a contact database." & vbCrLf & vbCrLf & ex.Message,
                                "Unable to Open Database",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)
                Exit Sub
            End Try

            ' A shown ID from a different database is cleared, so the next save inserts a new row
            ' instead of overwriting the row with that ID here.
            If Not String.Equals(previousDatabasePath, openDialog.FileName, StringComparison.OrdinalIgnoreCase) Then
                ' The paths are compared without regard to case, so picking the same file again
                ' under different letter case keeps the shown ID, and that record stays editable.
                ContactIDTextBox.Clear()
            End If

            MessageBox.Show("You selected:" & vbCrLf & openDialog.FileName)
        End If

    End Sub

    ''' <summary>
    ''' Has two branches. With no database open, it creates a new file at the chosen name. With one
    ''' open, it copies the open file to the new name and switches to the copy. EnsureDatabaseOpen
    ''' calls it when the user chooses Yes.
    ''' </summary>
    Private Sub SaveDatabaseAsButton_Click(sender As Object, e As RoutedEventArgs)
        Dim saveDialog As New SaveFileDialog()

        saveDialog.Title = "Save Contact Database As"
        saveDialog.Filter = "Contacts Database (*.db)|*.db"
        saveDialog.DefaultExt = ".db"
        saveDialog.AddExtension = True

        ' Suggests only the current file's name, without its folder, or a default name when
        ' nothing is open yet.
        If Not String.IsNullOrEmpty(DatabaseState.CurrentDatabasePath) Then
            saveDialog.FileName = System.IO.Path.GetFileName(DatabaseState.CurrentDatabasePath)
        Else
            saveDialog.FileName = "My Contacts.db"
        End If

        If saveDialog.ShowDialog() = False Then
            Exit Sub
        End If

        Dim newDatabasePath As String = saveDialog.FileName

        If String.IsNullOrEmpty(DatabaseState.CurrentDatabasePath) Then
            DatabaseState.CurrentDatabasePath = newDatabasePath

            ' Opening the connection creates the empty file if it is absent, and
            ' CreateContactsTable then adds the Contacts table to it.
            Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
                connection.Open()
            End Using

            CreateContactsTable()
        Else
            ' Copying a file onto itself is skipped, and the case-insensitive comparison treats
            ' names that differ only in letter case as the same file.
            If Not String.Equals(DatabaseState.CurrentDatabasePath, newDatabasePath, StringComparison.OrdinalIgnoreCase) Then
                ' The third argument allows replacing an existing file at the destination. The
                ' copy keeps every row with its ContactID, so the ID on the form still names the
                ' same record in the new file, which is why it is not cleared here as it is on
                ' open.
                System.IO.File.Copy(DatabaseState.CurrentDatabasePath, newDatabasePath, True)
            End If

            DatabaseState.CurrentDatabasePath = newDatabasePath
        End If

        MessageBox.Show("Database saved successfully:" & vbCrLf & DatabaseState.CurrentDatabasePath)

    End Sub

    ''' <summary>
    ''' Inserts or updates one row from the form fields, choosing by whether the Contact ID box is
    ''' empty. Validation runs before the connection opens, so a rejected email writes nothing.
    ''' </summary>
    Private Sub SaveRecordButton_Click(sender As Object, e As RoutedEventArgs)
        If Not EnsureDatabaseOpen() Then
            Exit Sub
        End If

        If Not IsValidEmail(EmailTextBox.Text) Then
            MessageBox.Show("The email address does not appear to be valid.",
                            "Check Email Address",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)

            EmailTextBox.Focus()
            Exit Sub
        End If

        Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
            connection.Open()

            Dim command = connection.CreateCommand()
            ' An ID box holding only whitespace also counts as empty and leads to an insert.
            Dim isNewRecord As Boolean = String.IsNullOrWhiteSpace(ContactIDTextBox.Text)

            If isNewRecord Then
                ' One command carries two statements: the INSERT, then SELECT last_insert_rowid().
                ' The INSERT returns no rows, so ExecuteScalar returns the new row's ContactID
                ' from the SELECT.
                command.CommandText =
                    "INSERT INTO Contacts (Name, Role, Company, AddressLine1, AddressLine2, CityStateZip, Email, Phone, Website, WhereMet, HowWellKnown, WhatTheyDo, LastContact, FollowUp, FollowUpDate, AboutWhat) " &
                    "VALUES ($Name, $Role, $Company, $AddressLine1, $AddressLine2, $CityStateZip, $Email, $Phone, $Website, $WhereMet, $HowWellKnown, $WhatTheyDo, $LastContact, $FollowUp, $FollowUpDate, $AboutWhat); " &
                    "SELECT last_insert_rowid();"
            Else
                command.CommandText =
                    "UPDATE Contacts SET " &
                    "Name=$Name, Role=$Role, Company=$Company, AddressLine1=$AddressLine1, AddressLine2=$AddressLine2, CityStateZip=$CityStateZip, " &
                    "Email=$Email, Phone=$Phone, Website=$Website, WhereMet=$WhereMet, HowWellKnown=$HowWellKnown, " &
                    "WhatTheyDo=$WhatTheyDo, LastContact=$LastContact, FollowUp=$FollowUp, FollowUpDate=$FollowUpDate, AboutWhat=$AboutWhat " &
                    "WHERE ContactID=$ContactID"

                ' The ID is read back from the box, where LoadContact or an earlier insert wrote
                ' it.
                command.Parameters.AddWithValue("$ContactID", Integer.Parse(ContactIDTextBox.Text))
            End If

            ' Parameters are bound by name, so their order here need not match the SQL. Both
            ' statements use the same sixteen field names, and only the UPDATE adds $ContactID
            ' above.
            command.Parameters.AddWithValue("$Name", NameTextBox.Text)
            command.Parameters.AddWithValue("$Role", RoleTextBox.Text)
            command.Parameters.AddWithValue("$Company", CompanyTextBox.Text)
            command.Parameters.AddWithValue("$AddressLine1", AddressLine1TextBox.Text)
            command.Parameters.AddWithValue("$AddressLine2", AddressLine2TextBox.Text)
            command.Parameters.AddWithValue("$CityStateZip", CityStateZipTextBox.Text)
            command.Parameters.AddWithValue("$Email", EmailTextBox.Text)
            command.Parameters.AddWithValue("$Phone", PhoneTextBox.Text)
            command.Parameters.AddWithValue("$Website", WebsiteTextBox.Text)
            command.Parameters.AddWithValue("$WhereMet", WhereMetTextBox.Text)
            command.Parameters.AddWithValue("$HowWellKnown", HowWellKnownTextBox.Text)
            command.Parameters.AddWithValue("$WhatTheyDo", WhatTheyDoTextBox.Text)

            ' An unset date is stored as an empty string, not NULL. A set date is stored as
            ' yyyy-MM-dd text, so stored dates sort correctly as text, and LoadContact parses them
            ' back.
            command.Parameters.AddWithValue("$LastContact",
                If(LastContactDatePicker.SelectedDate Is Nothing, "", LastContactDatePicker.SelectedDate.Value.ToString("yyyy-MM-dd")))

            ' IsChecked is nullable, so an unchecked or indeterminate box both save as 0.
            ' LoadContact treats only 1 as checked.
            command.Parameters.AddWithValue("$FollowUp", If(FollowUpCheckBox.IsChecked = True, 1, 0))
            command.Parameters.AddWithValue("$FollowUpDate",
                If(FollowUpDatePicker.SelectedDate Is Nothing, "", FollowUpDatePicker.SelectedDate.Value.ToString("yyyy-MM-dd")))

            command.Parameters.AddWithValue("$AboutWhat", AboutWhatTextBox.Text)

            If isNewRecord Then
                ' last_insert_rowid comes back as a 64-bit value, so it is converted with ToInt64.
                ' Writing it into the box turns the form into an edit of the new row, so saving
                ' again updates that row instead of inserting a duplicate.
                Dim newID As Long = Convert.ToInt64(command.ExecuteScalar())
                ContactIDTextBox.Text = newID.ToString()
            Else
                ' If no row has the given ID, the UPDATE changes nothing and raises no error.
                command.ExecuteNonQuery()
            End If
        End Using

        MessageBox.Show("Record saved successfully.")

    End Sub

    ''' <summary>
    ''' Removes the row whose ID the form shows, but only after a Yes confirmation, and then shows
    ''' the first remaining record.
    ''' </summary>
    Private Sub DeleteRecordButton_Click(sender As Object, e As RoutedEventArgs)
        If Not EnsureDatabaseOpen() Then
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(ContactIDTextBox.Text) Then
            MessageBox.Show("There is no saved record to delete.",
                            "Delete Record",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Exit Sub
        End If

        ' The trimmed name only chooses the wording of the prompt, and a blank name falls back to
        ' a generic question.
        Dim contactName As String = NameTextBox.Text.Trim()
        Dim message As String

        If String.IsNullOrWhiteSpace(contactName) Then
            message = "Are you sure you want to permanently delete the current record?"
        Else
            message = "Are you sure you want to permanently delete the record for:" & vbCrLf & vbCrLf & contactName & "?"
        End If

        ' The last argument makes No the default button, so pressing Enter at the prompt does not
        ' delete.
        Dim result = MessageBox.Show(
            message,
            "Confirm Delete",
            MessageBoxButton.YesNo,
            MessageBoxImage.Warning,
            MessageBoxResult.No
        )

        If result <> MessageBoxResult.Yes Then
            Exit Sub
        End If

        Dim contactID As Integer = Integer.Parse(ContactIDTextBox.Text)

        Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
            connection.Open()

            Dim command = connection.CreateCommand()
            command.CommandText = "DELETE FROM Contacts WHERE ContactID = $ContactID"
            command.Parameters.AddWithValue("$ContactID", contactID)
            command.ExecuteNonQuery()
        End Using

        MessageBox.Show("Record deleted successfully.",
                    "Delete Record",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information)

        ' After a delete, the form shows the first remaining record. The deleted ID is cleared
        ' first, so with no record left the next save inserts a row instead of updating none.
        ContactIDTextBox.Clear()
        LoadFirstContact()

    End Sub

    ''' <summary>
    ''' Returns True at once when a path is set. Otherwise it offers three choices: Yes runs Save
    ''' As, No runs Open, and Cancel returns False. After either dialog it checks the shared path
    ''' again, so cancelling the file dialog, or a failed open that restores an empty path, returns
    ''' False and the caller stops.
    ''' </summary>
    Private Function EnsureDatabaseOpen() As Boolean
        If Not String.IsNullOrEmpty(DatabaseState.CurrentDatabasePath) Then
            Return True
        End If

        Dim result = MessageBox.Show(
            "No database is currently open." & vbCrLf & vbCrLf &
            "Would you like to create a new database?" & vbCrLf & vbCrLf &
            "Choose Yes to create a new database." & vbCrLf &
            "Choose No to open an existing database.",
            "No Database Open",
            MessageBoxButton.YesNoCancel,
            MessageBoxImage.Question
        )

        If result = MessageBoxResult.Yes Then
            SaveDatabaseAsButton_Click(Nothing, Nothing)
        ElseIf result = MessageBoxResult.No Then
            OpenDatabaseButton_Click(Nothing, Nothing)
        Else
            Return False
        End If

        Return Not String.IsNullOrEmpty(DatabaseState.CurrentDatabasePath)
    End Function

    ''' <summary>
    ''' Steps to the highest ID below the shown one, or to the highest ID overall when the box is
    ''' empty. With IDs 3, 7 and 9 and ID 3 shown, no ID is lower, so the query finds nothing and
    ''' LoadLastContact wraps around to 9.
    ''' </summary>
    Private Sub PriorRecordButton_Click(sender As Object, e As RoutedEventArgs)
        If Not EnsureDatabaseOpen() Then
            Exit Sub
        End If

        Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
            connection.Open()

            Dim command = connection.CreateCommand()

            If String.IsNullOrWhiteSpace(ContactIDTextBox.Text) Then
                command.CommandText = "SELECT * FROM Contacts ORDER BY ContactID DESC LIMIT 1"
            Else
                command.CommandText = "SELECT * FROM Contacts WHERE ContactID < $ContactID ORDER BY ContactID DESC LIMIT 1"
                command.Parameters.AddWithValue("$ContactID", Integer.Parse(ContactIDTextBox.Text))
            End If

            Using reader = command.ExecuteReader()
                If reader.Read() Then
                    LoadContact(reader)
                    ' Exit Sub inside the Using blocks still disposes the reader and the
                    ' connection, and it skips the wrap-around call below.
                    Exit Sub
                End If
            End Using
        End Using

        ' This line is reached only when the query found no row. If the table is empty,
        ' LoadLastContact reports that there are no records.
        LoadLastContact()

    End Sub

    ''' <summary>
    ''' Works like Prior in the other direction: with IDs 3, 7 and 9 and ID 9 shown, nothing is
    ''' higher, so LoadFirstContact loads 3. Gaps left by deletes are skipped because the query asks
    ''' for the next larger ID, not ID plus one.
    ''' </summary>
    Private Sub NextRecordButton_Click(sender As Object, e As RoutedEventArgs)
        If Not EnsureDatabaseOpen() Then
            Exit Sub
        End If

        Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
            connection.Open()

            Dim command = connection.CreateCommand()

            If String.IsNullOrWhiteSpace(ContactIDTextBox.Text) Then
                command.CommandText = "SELECT * FROM Contacts ORDER BY ContactID ASC LIMIT 1"
            Else
                command.CommandText = "SELECT * FROM Contacts WHERE ContactID > $ContactID ORDER BY ContactID ASC LIMIT 1"
                command.Parameters.AddWithValue("$ContactID", Integer.Parse(ContactIDTextBox.Text))
            End If

            Using reader = command.ExecuteReader()
                If reader.Read() Then
                    LoadContact(reader)
                    Exit Sub
                End If
            End Using
        End Using

        LoadFirstContact()

    End Sub

    ''' <summary>
    ''' Leaves an existing Contacts table and its rows unchanged because of IF NOT EXISTS. It reads
    ''' the path from DatabaseState, so callers must set the path first, and with no path it does
    ''' nothing. If the file is not a SQLite database this method throws SqliteException, which the
    ''' Open handler catches.
    ''' </summary>
    Private Sub CreateContactsTable()
        If String.IsNullOrEmpty(DatabaseState.CurrentDatabasePath) Then
            Exit Sub
        End If

        Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
            connection.Open()

            Dim command = connection.CreateCommand()
            ' AUTOINCREMENT stops SQLite from reusing the IDs of deleted rows, so an old ID can
            ' never come to name a different, later record.
            command.CommandText =
                "CREATE TABLE IF NOT EXISTS Contacts (" &
                "ContactID INTEGER PRIMARY KEY AUTOINCREMENT, " &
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

    ''' <summary>
    ''' Blanks every field, including the Contact ID, so the next save takes the insert path.
    ''' Nothing is written to the database here, but an open database is still required first.
    ''' </summary>
    Private Sub NewRecordButton_Click(sender As Object, e As RoutedEventArgs)
        If Not EnsureDatabaseOpen() Then
            Exit Sub
        End If

        NameTextBox.Clear()
        RoleTextBox.Clear()
        CompanyTextBox.Clear()
        AddressLine1TextBox.Clear()
        AddressLine2TextBox.Clear()
        CityStateZipTextBox.Clear()
        EmailTextBox.Clear()
        PhoneTextBox.Clear()
        WebsiteTextBox.Clear()
        WhereMetTextBox.Clear()
        HowWellKnownTextBox.Clear()
        ContactIDTextBox.Clear()
        WhatTheyDoTextBox.Clear()
        LastContactDatePicker.SelectedDate = Nothing
        FollowUpCheckBox.IsChecked = False
        FollowUpDatePicker.SelectedDate = Nothing
        AboutWhatTextBox.Clear()

        NameTextBox.Focus()

    End Sub

    ''' <summary>
    ''' Copies the reader's current row into the form, so callers must have called Read and got
    ''' True. Columns are fetched by name, so the column order of SELECT * does not matter. A NULL
    ''' column is DBNull, and its ToString is an empty string, so NULL text fields show as blank.
    ''' </summary>
    Private Sub LoadContact(reader As SqliteDataReader)
        ContactIDTextBox.Text = reader("ContactID").ToString()
        NameTextBox.Text = reader("Name").ToString()
        RoleTextBox.Text = reader("Role").ToString()
        CompanyTextBox.Text = reader("Company").ToString()
        AddressLine1TextBox.Text = reader("AddressLine1").ToString()
        AddressLine2TextBox.Text = reader("AddressLine2").ToString()
        CityStateZipTextBox.Text = reader("CityStateZip").ToString()
        EmailTextBox.Text = reader("Email").ToString()
        PhoneTextBox.Text = reader("Phone").ToString()
        WebsiteTextBox.Text = reader("Website").ToString()
        WhereMetTextBox.Text = reader("WhereMet").ToString()
        HowWellKnownTextBox.Text = reader("HowWellKnown").ToString()
        WhatTheyDoTextBox.Text = reader("WhatTheyDo").ToString()

        Dim lastContactText As String = reader("LastContact").ToString()

        If String.IsNullOrWhiteSpace(lastContactText) Then
            LastContactDatePicker.SelectedDate = Nothing
        Else
            Dim lastContactDate As Date

            ' Text that cannot be parsed clears the picker instead of raising an error, and empty
            ' or whitespace text was already handled above.
            If Date.TryParse(lastContactText, lastContactDate) Then
                LastContactDatePicker.SelectedDate = lastContactDate
            Else
                LastContactDatePicker.SelectedDate = Nothing
            End If
        End If

        ' NULL is checked first because Convert.ToInt32 fails on DBNull. Only the value 1 checks
        ' the box, so 0 or any other number leaves it clear.
        If reader.IsDBNull(reader.GetOrdinal("FollowUp")) Then
            FollowUpCheckBox.IsChecked = False
        Else
            FollowUpCheckBox.IsChecked = (Convert.ToInt32(reader("FollowUp")) = 1)
        End If

        Dim followUpDateText As String = reader("FollowUpDate").ToString()

        If String.IsNullOrWhiteSpace(followUpDateText) Then
            FollowUpDatePicker.SelectedDate = Nothing
        Else
            Dim followUpDate As Date

            If Date.TryParse(followUpDateText, followUpDate) Then
                FollowUpDatePicker.SelectedDate = followUpDate
            Else
                FollowUpDatePicker.SelectedDate = Nothing
            End If
        End If

        AboutWhatTextBox.Text = reader("AboutWhat").ToString()
    End Sub

    ''' <summary>
    ''' Shows the lowest-ID row. If the table is empty it shows a message and leaves the form as it
    ''' was. Next uses it to wrap around, and Delete uses it after a delete.
    ''' </summary>
    Private Sub LoadFirstContact()
        Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
            connection.Open()

            Dim command = connection.CreateCommand()
            command.CommandText = "SELECT * FROM Contacts ORDER BY ContactID ASC LIMIT 1"

            Using reader = command.ExecuteReader()
                If reader.Read() Then
                    LoadContact(reader)
                Else
                    MessageBox.Show("There are no records in this database.")
                End If
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Shows the highest-ID row, or the same empty-table message. Prior uses it to wrap around.
    ''' </summary>
    Private Sub LoadLastContact()
        Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
            connection.Open()

            Dim command = connection.CreateCommand()
            command.CommandText = "SELECT * FROM Contacts ORDER BY ContactID DESC LIMIT 1"

            Using reader = command.ExecuteReader()
                If reader.Read() Then
                    LoadContact(reader)
                Else
                    MessageBox.Show("There are no records in this database.")
                End If
            End Using
        End Using

    End Sub

    Private Function IsValidEmail(email As String) As Boolean
        If String.IsNullOrWhiteSpace(email) Then
            Return True
        End If

        Dim atIndex = email.IndexOf("@"c)
        If atIndex <= 0 Then Return False

        If atIndex <> email.LastIndexOf("@"c) Then Return False

        Dim dotIndex = email.LastIndexOf("."c)

        If dotIndex < atIndex + 2 Then Return False
        If dotIndex = email.Length - 1 Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Closes the window without saving, so any edits not yet saved are lost.
    ''' </summary>
    Private Sub HomeButton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

End Class
