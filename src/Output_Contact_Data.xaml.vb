' Shows contact records from the SQLite database whose path is held in
' DatabaseState.CurrentDatabasePath, either on screen or as a paged fixed document passed to a
' print preview window. When the window first renders, it makes sure a database path exists,
' asking for a file if needed, and then loads every contact. After that, the Generate button runs
' one of four queries chosen by the radio buttons: all contacts, an ID range, follow-ups, or a
' keyword in two text columns. Each query opens its own connection, clears ReportContent and adds
' one bordered three-column record per row, built from the reader's current row. Printing reruns
' the chosen query and stacks the same records on 8.5 by 11 inch FixedPages, at most five per
' page.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports Microsoft.Data.Sqlite

''' <summary>
''' Every report method reads DatabaseState.CurrentDatabasePath when it is called, so switching the
''' database affects the next query with no other state to reset.
''' </summary>
Public Class Output_Contact_Data

    ' ===== FIELD TO TRACK WHETHER THE INITIAL DATABASE CHECK HAS BEEN COMPLETED =====
    Private _initialDatabaseCheckDone As Boolean = False

    ' ===== MAIN GUI LOGIC =====
    Private Sub GenerateReportButton_Click(sender As Object, e As RoutedEventArgs)
        ' This guards every report choice below, so a blank or whitespace path stops before any
        ' connection is made.
        If String.IsNullOrWhiteSpace(DatabaseState.CurrentDatabasePath) Then
            MessageBox.Show("No contact database is currently open.", "No Database Open", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' The radio buttons are tested in order and the first checked one runs; if none is
        ' checked, the click does nothing. IsChecked is a nullable Boolean, and comparing it with
        ' True treats Nothing as unchecked.
        If rbAllContacts.IsChecked = True Then
            LoadAllContacts()
            Return
        End If

        If rbIDRange.IsChecked = True Then
            Dim fromID As Integer
            Dim toID As Integer

            ' Both boxes must hold whole numbers in Integer range. Text such as 12a, an empty box
            ' or a value past 2147483647 fails TryParse and ends the click with a message.
            If Not Integer.TryParse(txtFromID.Text, fromID) OrElse _
               Not Integer.TryParse(txtToID.Text, toID) Then

                MessageBox.Show("Please enter valid Contact ID numbers in both From and To.", "Invalid Contact ID Range", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If

            ' Equal bounds are allowed and select a single ID. For example, From 7 and To 7
            ' reports contact 7 alone, while From 10 and To 3 is refused.
            If fromID > toID Then
                MessageBox.Show("The From Contact ID cannot be greater than the To Contact ID.", "Invalid Contact ID Range", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If

            LoadContactsByIDRange(fromID, toID)
            Return
        End If

        If rbFollowUps.IsChecked = True Then
            LoadFollowUpContacts()
            Return
        End If

        If rbKeyword.IsChecked = True Then
            ' Trimming first means a keyword made only of spaces counts as empty, and the trimmed
            ' text is what reaches the LIKE pattern.
            Dim keyword As String = txtKeyword.Text.Trim()

            If String.IsNullOrWhiteSpace(keyword) Then
                MessageBox.Show("Please enter a keyword to search for.", "Keyword Required", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If

            LoadContactsByKeyword(keyword)
            Return
        End If
    End Sub

    ''' <summary>
    ''' Fills the report with contacts whose ContactID lies within fromID to toID, inclusive. It
    ''' first reads the table's lowest and highest IDs. A request wholly outside that span gets a
    ''' message naming the real span, while a request that overlaps the span but hits only gaps gets
    ''' a separate not-found message.
    ''' </summary>
    Private Sub LoadContactsByIDRange(fromID As Integer, toID As Integer)
        ' The report is cleared before the database is touched, so every early Return below leaves
        ' it empty.
        ReportContent.Children.Clear()

        Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
            connection.Open()

            ' First, determine the available Contact ID range in the selected database.
            Dim existingMin As Integer
            Dim existingMax As Integer

            ' MIN and MAX over an empty table return one row of NULLs rather than no row, which is
            ' why the NULL checks below are what detect an empty table.
            Dim minMaxCommand As SqliteCommand = connection.CreateCommand()
            minMaxCommand.CommandText = "SELECT MIN(ContactID), MAX(ContactID) FROM Contacts"

            Using minMaxReader As SqliteDataReader = minMaxCommand.ExecuteReader()
                If Not minMaxReader.Read() OrElse _
                   minMaxReader.IsDBNull(0) OrElse _
                   minMaxReader.IsDBNull(1) Then

                    MessageBox.Show("This contact database contains no records.", "No Contacts", MessageBoxButton.OK, MessageBoxImage.Information)
                    ' Returning from inside the Using blocks still disposes the reader and the
                    ' connection.
                    Return
                End If

                ' SQLite hands these values back as 64-bit integers, which Convert.ToInt32 narrows
                ' to match the Integer bounds.
                existingMin = Convert.ToInt32(minMaxReader(0))
                existingMax = Convert.ToInt32(minMaxReader(1))
            End Using

            ' If the requested range has no possible overlap with the existing range,
            ' stop immediately instead of generating a misleading empty report.
            If toID < existingMin OrElse fromID > existingMax Then
                ' Example: with IDs 5 through 40 stored, a request of 50 to 60 fails the fromID >
                ' existingMax test and 1 to 3 fails toID < existingMin. A request of 1 to 6
                ' overlaps and goes on to the query.
                MessageBox.Show("The requested Contact ID range is outside the database." & Environment.NewLine & Environment.NewLine & _
                                "The current database contains Contact IDs from " & existingMin.ToString() & _
                                " through " & existingMax.ToString() & ".", _
                                "Contact ID Range Not Found", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If

            Dim command As SqliteCommand = connection.CreateCommand()
            ' Named $ parameters carry the bounds as values, and ORDER BY gives ascending ID
            ' order, the same order every report query in this window uses.
            command.CommandText = "SELECT * FROM Contacts WHERE ContactID >= $fromID AND ContactID <= $toID ORDER BY ContactID ASC"
            command.Parameters.AddWithValue("$fromID", fromID)
            command.Parameters.AddWithValue("$toID", toID)

            ' The reader is consumed in a single pass, so counting rows as they are added is how
            ' an empty result is detected afterwards.
            Dim matchCount As Integer = 0

            Using reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    ' CreateContactReportRecord reads the row through the reader itself, so it
                    ' must be called inside the loop before the next Read moves on.
                    Dim contactRecord As UIElement = CreateContactReportRecord(reader)
                    ReportContent.Children.Add(contactRecord)
                    matchCount += 1
                End While
            End Using

            ' This is reached when the range overlaps the stored span but no row falls inside it.
            ' For example, a request of 12 to 14 finds nothing when IDs 11 and 15 exist but
            ' nothing between them.
            If matchCount = 0 Then
                MessageBox.Show("No contacts were found between Contact ID " & fromID.ToString() & _
                                " and " & toID.ToString() & ".", _
                                "No Contacts Found", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Lists the rows selected by FollowUp = 1, cleared and refilled the same way as the ID range
    ''' report, with a message instead of a blank report when nothing matches.
    ''' </summary>
    Private Sub LoadFollowUpContacts()
        ReportContent.Children.Clear()

        Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
            connection.Open()

            Dim command As SqliteCommand = connection.CreateCommand()
            command.CommandText = "SELECT * FROM Contacts WHERE FollowUp = 1 ORDER BY ContactID ASC"

            Dim matchCount As Integer = 0

            Using reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim contactRecord As UIElement = CreateContactReportRecord(reader)
                    ReportContent.Children.Add(contactRecord)
                    matchCount += 1
                End While
            End Using

            If matchCount = 0 Then
                MessageBox.Show("There are currently no contacts marked for follow-up.", "No Follow-Ups", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Searches the WhatTheyDo and AboutWhat columns for the keyword anywhere in the text; a row
    ''' matches if either column does. COLLATE NOCASE makes ASCII letters match regardless of case.
    ''' </summary>
    Private Sub LoadContactsByKeyword(keyword As String)
        ReportContent.Children.Clear()

        Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
            connection.Open()

            Dim command As SqliteCommand = connection.CreateCommand()
            command.CommandText = "SELECT * " & _
                                  "FROM Contacts " & _
                                  "WHERE WhatTheyDo LIKE $keyword COLLATE NOCASE " & _
                                  "OR AboutWhat LIKE $keyword COLLATE NOCASE " & _
                                  "ORDER BY ContactID ASC"

            ' Wrapping the keyword in % makes it a substring match, so sales becomes %sales% and
            ' matches Regional sales lead. One parameter serves both LIKE clauses. A NULL column
            ' never satisfies LIKE, so a row with both columns NULL is left out.
            command.Parameters.AddWithValue("$keyword", "%" & keyword & "%")

            Dim matchCount As Integer = 0

            Using reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim contactRecord As UIElement = CreateContactReportRecord(reader)
                    ReportContent.Children.Add(contactRecord)
                    matchCount += 1
                End While
            End Using

            If matchCount = 0 Then
                MessageBox.Show("No contacts were found containing the keyword """ & _
                                keyword & """ in What They Do or About What.", _
                                "No Matches Found", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Using
    End Sub

    ' ===== LOAD ALL CONTACTS ON WINDOW OPEN =====
    Private Sub Output_Contact_Data_ContentRendered(sender As Object, e As EventArgs)
        ' The flag makes the prompt and the initial load run only for the first render.
        If _initialDatabaseCheckDone Then Return

        ' The flag is set before any dialog appears, so a second ContentRendered raise returns at
        ' the guard instead of prompting again.
        _initialDatabaseCheckDone = True

        ' When a path is already set, the prompt and file dialog are skipped and the code goes
        ' straight to loading every contact.
        If String.IsNullOrWhiteSpace(DatabaseState.CurrentDatabasePath) Then
            Dim result As MessageBoxResult =
                MessageBox.Show("No contact database is currently open." & Environment.NewLine & Environment.NewLine &
                                "Would you like to open one now?",
                                "No Database Open",
                                MessageBoxButton.YesNo,
                                MessageBoxImage.Question)

            ' Answering No brings the owner window back to normal size and focus, then closes this
            ' window without loading anything.
            If result = MessageBoxResult.No Then
                ' Cancel generating a report if no database is open.
                If Me.Owner IsNot Nothing Then
                    Me.Owner.Show()
                    Me.Owner.WindowState = WindowState.Normal
                    Me.Owner.Activate()
                End If

                Me.Close()
                Return
            End If

            ' The filter offers *.db first but also allows any file, so a file that is not a
            ' contact database can reach the load below, where the Try block deals with it.
            Dim dialog As New Microsoft.Win32.OpenFileDialog() With {
                .Title = "Open Contact Database",
                .Filter = "Contacts Database (*.db)|*.db|All Files (*.*)|*.*"
            }

            If dialog.ShowDialog() = True Then
                ' The chosen path becomes the shared current database at once, before it has been
                ' read, which is why the Catch below has to clear it on failure.
                DatabaseState.CurrentDatabasePath = dialog.FileName
            Else
                ' Cancel generating a report if the user cancels the
                ' database selection dialog.
                If Me.Owner IsNot Nothing Then
                    Me.Owner.Show()
                    Me.Owner.WindowState = WindowState.Normal
                    Me.Owner.Activate()
                End If

                Me.Close()
                Return
            End If
        End If

        ' A file that is not a contact database is not kept, and the window closes as when no
        ' database is chosen.
        Try
            ' Any exception from opening the file, querying the Contacts table or reading a named
            ' column while building a record lands in the Catch.
            LoadAllContacts()
        Catch ex As Exception
            ' Clearing the path makes later checks of DatabaseState see no database open rather
            ' than the unreadable file. This also happens when the path was already set before the
            ' window opened.
            DatabaseState.CurrentDatabasePath = ""
            MessageBox.Show("The selected file could not be read as a contact database." & Environment.NewLine & Environment.NewLine & ex.Message,
                            "Unable to Open Database", MessageBoxButton.OK, MessageBoxImage.Warning)
            ' Reuses the Home button steps to restore the owner window and close this one. That
            ' handler does not read its arguments, so Nothing is passed.
            HomeButton_Click(Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Shows every contact in ascending ID order. Unlike the filtered loaders, it shows no message
    ''' when the table is empty and catches no errors. The callers that load a newly chosen file
    ''' wrap it in Try.
    ''' </summary>
    Private Sub LoadAllContacts()
        ' Clear any previously loaded report records before loading this database.
        ReportContent.Children.Clear()

        Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
            connection.Open()

            ' Load every contact record from the currently selected database.
            Dim cmd As SqliteCommand = connection.CreateCommand()
            cmd.CommandText = "SELECT * FROM Contacts ORDER BY ContactID ASC"

            Using reader As SqliteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim contactRecord As UIElement = CreateContactReportRecord(reader)
                    ReportContent.Children.Add(contactRecord)
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Choosing the keyword option clears both ID boxes so stale range values do not sit beside a
    ''' keyword search. The null checks let this run if Checked is raised before the text boxes
    ''' exist, as can happen while the XAML is loading.
    ''' </summary>
    Private Sub KeywordRadioButton_Checked(sender As Object, e As RoutedEventArgs)
        If txtFromID IsNot Nothing Then
            txtFromID.Clear()
        End If

        If txtToID IsNot Nothing Then
            txtToID.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Shared by the non-keyword options. It clears the keyword box. It clears the ID boxes only
    ''' when ID Range is not the option now checked, so choosing All Contacts or Follow-Ups clears
    ''' the range while choosing ID Range keeps what was typed.
    ''' </summary>
    Private Sub NonKeywordRadioButton_Checked(sender As Object, e As RoutedEventArgs)
        If txtKeyword IsNot Nothing Then
            txtKeyword.Clear()
        End If

        If rbIDRange IsNot Nothing AndAlso rbIDRange.IsChecked <> True Then
            If txtFromID IsNot Nothing Then
                txtFromID.Clear()
            End If

            If txtToID IsNot Nothing Then
                txtToID.Clear()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes without showing the owner window again, unlike HomeButton_Click.
    ''' </summary>
    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Same as the Back button: closes without restoring the owner window.
    ''' </summary>
    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds a FixedDocument from the same query the Generate button would run for the current
    ''' radio choice, then shows it modally in a PrintPreview window owned by this one. It reads the
    ''' database again rather than copying what is on screen, so changes to the filter boxes after
    ''' generating still change the printout.
    ''' </summary>
    Private Sub PrintButton_Click(sender As Object, e As RoutedEventArgs)
        ' ===== BUILD FIXED PRINT/XPS DOCUMENT =====
        Dim document As New FixedDocument()

        ' ===== PRINTABLE AREA INSIDE THE PAGE MARGINS =====
        Const pageMargin As Double = 96.0
        ' Pages are 816 by 1056 device-independent units, which is 8.5 by 11 inches at 96 per
        ' inch, with a 96-unit (one inch) margin. The width is 816 - 2 x 96 = 648, and the height
        ' is 1056 - 2 x 96 = 864.
        Dim printableWidth As Double = 648.0
        Dim printableHeight As Double = 864.0

        ' ===== LOAD CONTACTS FROM THE CURRENTLY SELECTED DATABASE =====
        Using connection As New SqliteConnection("Data Source=" & DatabaseState.CurrentDatabasePath)
            connection.Open()

            Dim cmd As SqliteCommand = connection.CreateCommand()

            ' ===== USE THE CURRENTLY SELECTED CONTACT REPORTING RADIO BUTTONS =====
            If rbAllContacts.IsChecked = True Then
                cmd.CommandText = "SELECT * FROM Contacts ORDER BY ContactID ASC"
            ElseIf rbIDRange.IsChecked = True Then
                Dim fromID As Integer
                Dim toID As Integer

                If Not Integer.TryParse(txtFromID.Text, fromID) OrElse _
                    Not Integer.TryParse(txtToID.Text, toID) Then

                        MessageBox.Show("Please enter valid Contact ID numbers in both From and To.", "Invalid Contact ID Range", MessageBoxButton.OK, MessageBoxImage.Information)
                        ' Returning here leaves the Using block and disposes the connection before
                        ' any page or preview is created.
                        Return

                End If

                If fromID > toID Then
                    MessageBox.Show("The From Contact ID cannot be greater than the To Contact ID.", "Invalid Contact ID Range", MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If

                cmd.CommandText = "SELECT * FROM Contacts WHERE ContactID >= $fromID AND ContactID <= $toID ORDER BY ContactID ASC"
                cmd.Parameters.AddWithValue("$fromID", fromID)
                cmd.Parameters.AddWithValue("$toID", toID)
            ElseIf rbFollowUps.IsChecked = True Then
                cmd.CommandText = "SELECT * FROM Contacts WHERE FollowUp = 1 ORDER BY ContactID ASC"
            ElseIf rbKeyword.IsChecked = True Then
                Dim keyword As String = txtKeyword.Text.Trim()

                If String.IsNullOrWhiteSpace(keyword) Then
                    MessageBox.Show("Please enter a keyword to search for.", "Keyword Required", MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If

                cmd.CommandText = "SELECT * " & _
                                  "FROM Contacts " & _
                                  "WHERE WhatTheyDo LIKE $keyword COLLATE NOCASE " & _
                                  "OR AboutWhat LIKE $keyword COLLATE NOCASE " & _
                                  "ORDER BY ContactID ASC"

                ' This is the same substring pattern as LoadContactsByKeyword, so the screen and
                ' the printout select the same rows.
                cmd.Parameters.AddWithValue("$keyword", "%" & keyword & "%")
            End If

            Using reader As SqliteDataReader = cmd.ExecuteReader()
                ' ===== MANUALLY PAGINATE BY SPACE, NOT JUST BY RECORD COUNT =====
                Dim currentPage As FixedPage = Nothing
                Dim currentPageRecordCount As Integer = 0
                Dim currentPageHeight As Double = 0.0

                While reader.Read()
                    ' A new element is built for each row from the on-screen builder, because a
                    ' WPF element can have only one parent and cannot be shared with the window's
                    ' report.
                    Dim contactRecord As UIElement = CreateFixedPrintableContactRecord(reader)

                    ' Allow this printable record to wrap and flow down the page.
                    contactRecord.Measure(New Size(printableWidth, Double.PositiveInfinity))

                    ' Use the fully wrapped desired height to determine available space.
                    Dim contactRecordHeight As Double = contactRecord.DesiredSize.Height

                    ' Create the first page when no page has been initialized yet.
                    If currentPage Is Nothing Then
                        ' Each page is 816 by 1056 units with a white background. Records are
                        ' placed on it at absolute positions rather than flowing.
                        currentPage = New FixedPage() With {
                            .Width = 816,
                            .Height = 1056,
                            .Background = Brushes.White
                        }
                    End If

                    ' If this is not the first contact on the page and the record
                    ' will not fit in the remaining printable space, begin a new page.
                    If currentPageRecordCount > 0 Then
                        ' A page is closed once it already holds five records or the next
                        ' record would push the stacked height past printableHeight. The check
                        ' is skipped for the first record on a page, so an oversize record
                        ' still gets a page of its own and no page is ever left empty.
                        ' Example: heights of 300, 300 and 300 give 600 + 300 = 900 > 864, so
                        ' the third record starts page two.
                        If currentPageRecordCount >= 5 OrElse currentPageHeight + contactRecordHeight > printableHeight Then
                            ' A finished page has to be wrapped in a PageContent through IAddChild
                            ' before FixedDocument.Pages accepts it.
                            Dim completedPageContent As New PageContent()
                            CType(completedPageContent, System.Windows.Markup.IAddChild).AddChild(currentPage)
                            document.Pages.Add(completedPageContent)

                            ' The new page starts with zero height and count, so the record that
                            ' forced the break becomes its first record, placed at the top margin.
                            currentPage = New FixedPage() With {
                                .Width = 816,
                                .Height = 1056,
                                .Background = Brushes.White
                            }

                            currentPageRecordCount = 0
                            currentPageHeight = 0.0
                        End If
                    End If

                    ' Size and position the record inside the printable area.
                    If TypeOf contactRecord Is FrameworkElement Then
                        ' Fixing Width to the printable width keeps the record's star columns
                        ' spread across exactly 648 units.
                        DirectCast(contactRecord, FrameworkElement).Width = printableWidth
                    End If

                    ' Arrange uses the measured height, so the element's final layout matches the
                    ' height already counted toward the page.
                    contactRecord.Arrange(New Rect(0, 0, printableWidth, contactRecordHeight))

                    ' Left is the one-inch margin, and top is the margin plus the heights stacked
                    ' so far. With records of 300 and 250, the third starts at 96 + 550 = 646.
                    FixedPage.SetLeft(contactRecord, pageMargin)
                    FixedPage.SetTop(contactRecord, pageMargin + currentPageHeight)

                    currentPage.Children.Add(contactRecord)

                    currentPageHeight += contactRecordHeight
                    currentPageRecordCount += 1
                End While

                ' Add the final partially filled page, if any records were added.
                If currentPageRecordCount > 0 AndAlso currentPage IsNot Nothing Then
                    ' The last page is added here because the loop adds a page only when a
                    ' following record forces a break.
                    Dim finalPageContent As New PageContent()
                    CType(finalPageContent, System.Windows.Markup.IAddChild).AddChild(currentPage)
                    document.Pages.Add(finalPageContent)
                End If
            End Using
        End Using

        Dim previewWindow As New PrintPreview() With {
            .Owner = Me
        }
        previewWindow.ShowDocument(document)
        ' ShowDialog blocks until the preview closes, with this window as its owner.
        previewWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Builds one on-screen record from the reader's current row: a bordered three-column grid of
    ''' labelled values. Address lines and follow-up details appear only when the row's values call
    ''' for them. The lambdas below close over the reader, so the element must be built while that
    ''' row is current. A column name absent from the result makes GetOrdinal throw.
    ''' </summary>
    Private Function CreateContactReportRecord(reader As SqliteDataReader) As UIElement
        ' Returns a Fixed-Document-safe visual contact record for the GUI report.
        ' Unlike the flow-document printed record, this control is allowed to be larger
        ' and does not need to defensively fit inside the printable area.

        Dim GetValue As Func(Of String, String) =
            Function(fieldName As String) As String
                ' NULL becomes an empty string, so every value below can be shown or tested for
                ' blankness without a null check.
                If reader.IsDBNull(reader.GetOrdinal(fieldName)) Then
                    Return ""
                End If

                Return reader(fieldName).ToString()
            End Function

        Dim FieldLabel As Func(Of String, TextBlock) =
            Function(text As String) As TextBlock
                ' Labels are bold at size 11. Values are size 12, wrap within their column and
                ' carry an 8-unit bottom gap that separates them from the next label.
                Return New TextBlock() With {
                    .Text = text,
                    .FontWeight = FontWeights.Bold,
                    .FontSize = 11
                }
            End Function

        Dim FieldValue As Func(Of String, TextBlock) =
            Function(text As String) As TextBlock
                Return New TextBlock() With {
                    .Text = text,
                    .FontSize = 12,
                    .TextWrapping = TextWrapping.Wrap,
                    .Margin = New Thickness(0, 0, 0, 8)
                }
            End Function

        ' ===== OUTER RECORD BORDER =====
        Dim outerBorder As New Border() With {
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(0, 0, 0, 1),
            .Padding = New Thickness(0, 0, 0, 15),
            .Margin = New Thickness(0, 0, 0, 15)
        }

        ' ===== THREE-COLUMN MAIN LAYOUT =====
        Dim mainGrid As New Grid()
        ' Star widths split the grid in the ratio 1.05 : 1.15 : 1.35, which on a 648-unit width is
        ' about 192, 210 and 246. The right-hand margins of the first two columns make the gaps
        ' between them.
        mainGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
            .Width = New GridLength(1.05, GridUnitType.Star)
        })
        mainGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
            .Width = New GridLength(1.15, GridUnitType.Star)
        })
        mainGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
            .Width = New GridLength(1.35, GridUnitType.Star)
        })

        ' ===== COLUMN 1: CONTACT INFORMATION =====
        Dim leftColumn As New StackPanel() With {
            .Margin = New Thickness(0, 0, 18, 0)
        }
        leftColumn.Children.Add(FieldLabel("Name"))
        leftColumn.Children.Add(FieldValue(GetValue("Name")))
        leftColumn.Children.Add(FieldLabel("Role"))
        leftColumn.Children.Add(FieldValue(GetValue("Role")))
        leftColumn.Children.Add(FieldLabel("Company"))
        leftColumn.Children.Add(FieldValue(GetValue("Company")))

        ' ===== ADDRESS =====
        Dim addressLines As New List(Of String)()
        ' Blank or whitespace address parts are dropped and the rest are joined by line breaks.
        ' With only AddressLine1 and CityStateZip filled, the block is two lines; with none
        ' filled, no block is added. The address has no label of its own.
        If Not String.IsNullOrWhiteSpace(GetValue("AddressLine1")) Then
            addressLines.Add(GetValue("AddressLine1"))
        End If
        If Not String.IsNullOrWhiteSpace(GetValue("AddressLine2")) Then
            addressLines.Add(GetValue("AddressLine2"))
        End If
        If Not String.IsNullOrWhiteSpace(GetValue("CityStateZip")) Then
            addressLines.Add(GetValue("CityStateZip"))
        End If

        If addressLines.Count > 0 Then
            leftColumn.Children.Add(FieldValue(String.Join(Environment.NewLine, addressLines)))
        End If

        leftColumn.Children.Add(FieldLabel("Contact ID"))
        Dim contactIDTextBlock As TextBlock = FieldValue(GetValue("ContactID"))
        ' The last value in each column gets zero margin so the column ends flush with the
        ' border's bottom padding.
        contactIDTextBlock.Margin = New Thickness(0)
        leftColumn.Children.Add(contactIDTextBlock)

        Grid.SetColumn(leftColumn, 0)
        mainGrid.Children.Add(leftColumn)

        ' ===== COLUMN 2: CONTACT DETAILS =====
        Dim middleColumn As New StackPanel() With {
            .Margin = New Thickness(0, 0, 18, 0)
        }
        middleColumn.Children.Add(FieldLabel("Email"))
        middleColumn.Children.Add(FieldValue(GetValue("Email")))
        middleColumn.Children.Add(FieldLabel("Phone Number"))
        middleColumn.Children.Add(FieldValue(GetValue("Phone")))
        middleColumn.Children.Add(FieldLabel("Website"))
        middleColumn.Children.Add(FieldValue(GetValue("Website")))
        middleColumn.Children.Add(FieldLabel("Where You Met Them"))
        middleColumn.Children.Add(FieldValue(GetValue("WhereMet")))
        middleColumn.Children.Add(FieldLabel("How Well You Know Them"))
        Dim howWellTextBlock As TextBlock = FieldValue(GetValue("HowWellKnown"))
        ' Zero margin for the same reason as the Contact ID value: this is the last item in the
        ' middle column.
        howWellTextBlock.Margin = New Thickness(0)
        middleColumn.Children.Add(howWellTextBlock)

        Grid.SetColumn(middleColumn, 1)
        mainGrid.Children.Add(middleColumn)

        ' ===== COLUMN 3: RELATIONSHIP INFORMATION =====
        Dim rightColumn As New StackPanel()
        rightColumn.Children.Add(FieldLabel("What They Do"))
        rightColumn.Children.Add(FieldValue(GetValue("WhatTheyDo")))

        ' ===== FOLLOW-UP STATUS / LAST CONTACT AREA =====
        Dim statusGrid As New Grid() With {
            .Margin = New Thickness(0, 0, 0, 10)
        }
        ' A nested grid with its own 1.1 : 0.8 : 1.2 ratio places Last Contact, the Yes flag and
        ' the follow-up date side by side. The last two cells stay empty unless the row is
        ' flagged.
        statusGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
            .Width = New GridLength(1.1, GridUnitType.Star)
        })
        statusGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
            .Width = New GridLength(0.8, GridUnitType.Star)
        })
        statusGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
            .Width = New GridLength(1.2, GridUnitType.Star)
        })

        Dim lastContactPanel As New StackPanel() With {
            .Margin = New Thickness(0, 0, 8, 0)
        }
        lastContactPanel.Children.Add(FieldLabel("Last Contact"))
        Dim lastContactDisplayValue As String = GetValue("LastContact")
        Dim parsedLastContactDate As DateTime

        ' TryParse uses the current culture. A parsed date is shown as MM/dd/yyyy, where the slash
        ' becomes the culture's date separator, while unparseable text is shown unchanged and an
        ' empty value stays empty.
        If DateTime.TryParse(lastContactDisplayValue, parsedLastContactDate) Then
            lastContactDisplayValue = parsedLastContactDate.ToString("MM/dd/yyyy")
        End If

        lastContactPanel.Children.Add(FieldValue(lastContactDisplayValue))
        Grid.SetColumn(lastContactPanel, 0)
        statusGrid.Children.Add(lastContactPanel)

        Dim followUpFlagValue As Boolean = False

        If Not reader.IsDBNull(reader.GetOrdinal("FollowUp")) Then
            Dim rawFollowUpValue As String = reader("FollowUp").ToString().Trim()
            ' Whitespace is trimmed first and then surrounding braces and brackets, so " [1] "
            ' reduces to 1. Trim removes these characters only at the ends.
            rawFollowUpValue = rawFollowUpValue.Trim("{"c, "}"c, "["c, "]"c)

            Dim numericFollowUpValue As Integer

            ' A whole number counts as set only when it is exactly 1, so 0 and 2 are both off.
            ' Other text counts as set when it is True or Yes in any letter case. A NULL leaves
            ' the flag off.
            If Integer.TryParse(rawFollowUpValue, numericFollowUpValue) Then
                followUpFlagValue = (numericFollowUpValue = 1)
            Else
                followUpFlagValue = _
                    String.Equals(rawFollowUpValue, "True", StringComparison.OrdinalIgnoreCase) OrElse _
                    String.Equals(rawFollowUpValue, "Yes", StringComparison.OrdinalIgnoreCase)
            End If
        End If

        ' Only a flagged row shows Follow Up? Yes and its date; an unflagged row shows no
        ' follow-up date even if one is stored.
        If followUpFlagValue Then
            Dim pendingFollowUpPanel As New StackPanel() With {
                .Margin = New Thickness(0, 0, 8, 0)
            }
            pendingFollowUpPanel.Children.Add(FieldLabel("Follow Up?"))
            pendingFollowUpPanel.Children.Add(FieldValue("Yes"))
            Grid.SetColumn(pendingFollowUpPanel, 1)
            statusGrid.Children.Add(pendingFollowUpPanel)

            Dim followUpDatePanel As New StackPanel()
            followUpDatePanel.Children.Add(FieldLabel("Follow Up Date"))
            Dim followUpDateDisplayValue As String = GetValue("FollowUpDate")
            Dim parsedFollowUpDate As DateTime

            ' Uses the same date handling as Last Contact.
            If DateTime.TryParse(followUpDateDisplayValue, parsedFollowUpDate) Then
                followUpDateDisplayValue = parsedFollowUpDate.ToString("MM/dd/yyyy")
            End If

            followUpDatePanel.Children.Add(FieldValue(followUpDateDisplayValue))
            Grid.SetColumn(followUpDatePanel, 2)
            statusGrid.Children.Add(followUpDatePanel)
        End If

        ' The status grid sits between What They Do and About What in the right column.
        rightColumn.Children.Add(statusGrid)

        ' ===== ABOUT WHAT =====
        rightColumn.Children.Add(FieldLabel("About What"))
        Dim aboutWhatTextBlock As TextBlock = FieldValue(GetValue("AboutWhat"))
        aboutWhatTextBlock.Margin = New Thickness(0)
        rightColumn.Children.Add(aboutWhatTextBlock)
        Grid.SetColumn(rightColumn, 2)
        mainGrid.Children.Add(rightColumn)

        outerBorder.Child = mainGrid

        Return outerBorder
    End Function

    ''' <summary>
    ''' Builds a flow-document Table version of the same record for use in a FlowDocument rather
    ''' than on a FixedPage. It reads the same columns and applies the same NULL, address and
    ''' follow-up rules. Unlike the on-screen record, it always prints the follow-up status and
    ''' date, showing No for an unflagged row.
    ''' </summary>
    Private Function CreatePrintableContactRecord(reader As SqliteDataReader) As Block
        ' Returns a table-based printable record that mimics the main GUI contact display.

        Dim GetValue As Func(Of String, String) =
            Function(fieldName As String) As String
                If reader.IsDBNull(reader.GetOrdinal(fieldName)) Then
                    Return ""
                End If

                Return reader(fieldName).ToString()
            End Function

        ' Unlike the inline parsing in CreateContactReportRecord, blank input returns an empty
        ' string before TryParse is tried.
        Dim FormatDate As Func(Of String, String) =
            Function(value As String) As String
                If String.IsNullOrWhiteSpace(value) Then
                    Return ""
                Else
                    Dim parsedDate As DateTime

                    If DateTime.TryParse(value, parsedDate) Then
                        Return parsedDate.ToString("MM/dd/yyyy")
                    Else
                        Return value
                    End If
                End If
            End Function

        ' The flag text starts as No and turns to Yes by the same rules used on screen: exactly 1
        ' after trimming, or True or Yes in any letter case.
        Dim followUpFlagText As String = "No"

        If Not reader.IsDBNull(reader.GetOrdinal("FollowUp")) Then
            Dim rawFollowUpValue As String = reader("FollowUp").ToString().Trim()
            rawFollowUpValue = rawFollowUpValue.Trim("{"c, "}"c, "["c, "]"c)

            Dim numericFollowUpValue As Integer

            If Integer.TryParse(rawFollowUpValue, numericFollowUpValue) Then
                If numericFollowUpValue = 1 Then
                    followUpFlagText = "Yes"
                End If
            ElseIf String.Equals(rawFollowUpValue, "True", StringComparison.OrdinalIgnoreCase) OrElse _
                   String.Equals(rawFollowUpValue, "Yes", StringComparison.OrdinalIgnoreCase) Then
                followUpFlagText = "Yes"
            End If
        End If

        Dim addressLines As New List(Of String)()

        If Not String.IsNullOrWhiteSpace(GetValue("AddressLine1")) Then
            addressLines.Add(GetValue("AddressLine1"))
        End If

        If Not String.IsNullOrWhiteSpace(GetValue("AddressLine2")) Then
            addressLines.Add(GetValue("AddressLine2"))
        End If

        If Not String.IsNullOrWhiteSpace(GetValue("CityStateZip")) Then
            addressLines.Add(GetValue("CityStateZip"))
        End If

        ' An empty list joins to an empty string, which the check in column 1 uses to skip the
        ' address paragraph.
        Dim addressText As String = String.Join(Environment.NewLine, addressLines)

        ' ===== SINGLE LARGER PRINTABLE RECORD TABLE =====
        Dim recordTable As New Table() With {
            .CellSpacing = 0
        }

        recordTable.Margin = New Thickness(0, 0, 0, 12)
        ' With BreakPageBefore set to False, consecutive record tables can share a page when
        ' placed in a paginated flow document.
        recordTable.BreakPageBefore = False

        ' Column proportions for the GUI-style three-column contact record layout.
        recordTable.Columns.Add(New TableColumn() With {
            .Width = New GridLength(1.05, GridUnitType.Star)
        })

        recordTable.Columns.Add(New TableColumn() With {
            .Width = New GridLength(1.15, GridUnitType.Star)
        })

        recordTable.Columns.Add(New TableColumn() With {
            .Width = New GridLength(1.35, GridUnitType.Star)
        })

        ' A single row of three cells holds the whole record.
        Dim rowGroup As New TableRowGroup()
        recordTable.RowGroups.Add(rowGroup)

        Dim dataRow As New TableRow()
        rowGroup.Rows.Add(dataRow)

        ' ===== COLUMN 1 =====
        Dim basicInfoCell As New TableCell()
        basicInfoCell.Padding = New Thickness(0, 0, 12, 8)

        AddPrintField(basicInfoCell, "Name", GetValue("Name"))
        AddPrintField(basicInfoCell, "Role", GetValue("Role"))
        AddPrintField(basicInfoCell, "Company", GetValue("Company"))

        If Not String.IsNullOrWhiteSpace(addressText) Then
            Dim addressParagraph As New Paragraph(New Run(addressText))
            addressParagraph.FontSize = 10
            addressParagraph.Margin = New Thickness(0, 0, 0, 7)
            basicInfoCell.Blocks.Add(addressParagraph)
        End If

        AddPrintField(basicInfoCell, "Contact ID", GetValue("ContactID"))

        dataRow.Cells.Add(basicInfoCell)

        ' ===== COLUMN 2 =====
        Dim contactDetailsCell As New TableCell()
        contactDetailsCell.Padding = New Thickness(0, 0, 12, 8)

        AddPrintField(contactDetailsCell, "Email", GetValue("Email"))
        AddPrintField(contactDetailsCell, "Phone Number", GetValue("Phone"))
        AddPrintField(contactDetailsCell, "Website", GetValue("Website"))
        AddPrintField(contactDetailsCell, "Where You Met Them", GetValue("WhereMet"))
        AddPrintField(contactDetailsCell, "How Well You Know Them", GetValue("HowWellKnown"))

        dataRow.Cells.Add(contactDetailsCell)

        ' ===== COLUMN 3 =====
        Dim relationshipCell As New TableCell()
        relationshipCell.Padding = New Thickness(0, 0, 0, 8)

        AddPrintField(relationshipCell, "What They Do", GetValue("WhatTheyDo"))

        Dim statusParagraph As New Paragraph()
        statusParagraph.Margin = New Thickness(0, 0, 0, 7)

        ' The status block is one paragraph of runs. The Last Contact label and value sit on two
        ' lines, then Follow Up? and Follow Up Date share a third line, separated by spaces.
        Dim lastContactLabelRun As New Run("Last Contact" & Environment.NewLine)
        lastContactLabelRun.FontWeight = FontWeights.Bold
        lastContactLabelRun.FontSize = 9
        statusParagraph.Inlines.Add(lastContactLabelRun)

        Dim lastContactValueRun As New Run(FormatDate(GetValue("LastContact")) & Environment.NewLine)
        lastContactValueRun.FontSize = 10
        statusParagraph.Inlines.Add(lastContactValueRun)

        Dim followUpLabelRun As New Run("Follow Up?  ")
        followUpLabelRun.FontWeight = FontWeights.Bold
        followUpLabelRun.FontSize = 9
        statusParagraph.Inlines.Add(followUpLabelRun)

        Dim followUpValueRun As New Run(followUpFlagText & "     ")
        followUpValueRun.FontSize = 10
        statusParagraph.Inlines.Add(followUpValueRun)

        Dim followUpDateLabelRun As New Run("Follow Up Date  ")
        followUpDateLabelRun.FontWeight = FontWeights.Bold
        followUpDateLabelRun.FontSize = 9
        statusParagraph.Inlines.Add(followUpDateLabelRun)

        Dim followUpDateValueRun As New Run(FormatDate(GetValue("FollowUpDate")))
        followUpDateValueRun.FontSize = 10
        statusParagraph.Inlines.Add(followUpDateValueRun)

        relationshipCell.Blocks.Add(statusParagraph)

        AddPrintField(relationshipCell, "About What", GetValue("AboutWhat"))

        dataRow.Cells.Add(relationshipCell)

        ' ===== THIN BORDER LINE UNDER EACH PRINTED RECORD =====
        basicInfoCell.BorderBrush = Brushes.LightGray
        contactDetailsCell.BorderBrush = Brushes.LightGray
        relationshipCell.BorderBrush = Brushes.LightGray

        ' Each cell draws a 0.5-unit bottom border, and with cell spacing of 0 the three segments
        ' read as one line under the record.
        basicInfoCell.BorderThickness = New Thickness(0, 0, 0, 0.5)
        contactDetailsCell.BorderThickness = New Thickness(0, 0, 0, 0.5)
        relationshipCell.BorderThickness = New Thickness(0, 0, 0, 0.5)

        Return recordTable
    End Function

    ''' <summary>
    ''' Printed records reuse the on-screen builder, so a printed record has the same layout as the
    ''' one shown in the window.
    ''' </summary>
    Private Function CreateFixedPrintableContactRecord(reader As SqliteDataReader) As UIElement
        Return CreateContactReportRecord(reader)
    End Function

    ''' <summary>
    ''' Adds one field paragraph to a cell: a bold size-9 label, a line break, then the size-10
    ''' value. KeepTogether asks the flow paginator not to split the label from its value across
    ''' pages, and the 7-unit bottom margin spaces successive fields.
    ''' </summary>
    Private Sub AddPrintField(cell As TableCell, labelText As String, valueText As String)
        Dim fieldParagraph As New Paragraph()
        fieldParagraph.Margin = New Thickness(0, 0, 0, 7)
        fieldParagraph.KeepTogether = True

        Dim labelRun As New Run(labelText & Environment.NewLine)
        labelRun.FontWeight = FontWeights.Bold
        labelRun.FontSize = 9
        fieldParagraph.Inlines.Add(labelRun)

        Dim valueRun As New Run(valueText)
        valueRun.FontSize = 10
        fieldParagraph.Inlines.Add(valueRun)

        cell.Blocks.Add(fieldParagraph)
    End Sub

    Private Sub HomeButton_Click(sender As Object, e As RoutedEventArgs)
        ' Brings the owner window back to normal state and focus, if there is one, before this
        ' window closes. The first-render checks repeat these steps when the user declines to open
        ' a database.
        If Me.Owner IsNot Nothing Then
            Me.Owner.Show()
            Me.Owner.WindowState = WindowState.Normal
            Me.Owner.Activate()
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Lets the user pick a different database while the window is open, then reloads every contact
    ''' from it. Cancelling the dialog changes nothing.
    ''' </summary>
    Private Sub SwitchDatabaseButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog() With {
            .Title = "Switch Contact Database",
            .Filter = "Contacts Database (*.db)|*.db|All Files (*.*)|*.*"
        }

        If dialog.ShowDialog() = True Then
            ' The previous path is kept so a failed load can put it back.
            Dim previousDatabasePath As String = DatabaseState.CurrentDatabasePath
            ' The new path must be in DatabaseState before loading because LoadAllContacts reads
            ' it from there.
            DatabaseState.CurrentDatabasePath = dialog.FileName

            ' A file that is not a contact database leaves the current database in use.
            Try
                LoadAllContacts()
            Catch ex As Exception
                ' Only the path is restored. LoadAllContacts cleared the report before failing, so
                ' the window shows no records, or only those read before the failure, until the
                ' next report is generated.
                DatabaseState.CurrentDatabasePath = previousDatabasePath
                MessageBox.Show("The selected file could not be read as a contact database." & Environment.NewLine & Environment.NewLine & ex.Message,
                                "Unable to Open Database", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try
        End If
    End Sub

End Class
