' Stand-in for the Zaretto ODS reader, which no package registry serves. It holds only the member
' that Contacts Custom Database calls, ReadOdsFile, and reads the sheets of an OpenDocument
' spreadsheet into a DataSet.

''' <summary>
''' Reads an .ods file (a zip archive) through its content.xml.
''' </summary>
Public Class ODSReaderWriter

    Private Shared ReadOnly TableNamespace As XNamespace = "urn:oasis:names:tc:opendocument:xmlns:table:1.0"
    Private Shared ReadOnly TextNamespace As XNamespace = "urn:oasis:names:tc:opendocument:xmlns:text:1.0"

    ''' <summary>
    ''' Each sheet becomes one DataTable named after the sheet, in document order, and each row one
    ''' DataRow of string columns. A cell with no text is DBNull. Repeated cells and rows are
    ''' repeated, except the empty runs at the end of a row or a sheet, which are left out.
    ''' </summary>
    Public Function ReadOdsFile(filePath As String) As DataSet
        Dim contentDocument As XDocument

        Using archive As ZipArchive = ZipFile.OpenRead(filePath)
            Dim contentEntry As ZipArchiveEntry = archive.GetEntry("content.xml")

            If contentEntry Is Nothing Then
                Throw New InvalidDataException("The file has no content.xml.")
            End If

            Using contentStream As Stream = contentEntry.Open()
                contentDocument = XDocument.Load(contentStream)
            End Using
        End Using

        Dim spreadsheetData As New DataSet()

        For Each sheet As XElement In contentDocument.Descendants(TableNamespace + "table")
            Dim sheetTable As New DataTable(CStr(sheet.Attribute(TableNamespace + "name")))
            ' Empty rows are only counted until a row with text follows them, so trailing runs
            ' are never built.
            Dim pendingEmptyRows As Integer = 0

            For Each rowElement As XElement In sheet.Descendants(TableNamespace + "table-row")
                Dim cells As New List(Of Object)()
                Dim pendingEmptyCells As Integer = 0

                For Each cellElement As XElement In rowElement.Elements()
                    If cellElement.Name <> TableNamespace + "table-cell" AndAlso
                       cellElement.Name <> TableNamespace + "covered-table-cell" Then
                        Continue For
                    End If

                    Dim repeatCount As Integer = RepeatAttribute(cellElement, "number-columns-repeated")
                    Dim cellText As String = String.Join(Environment.NewLine,
                        cellElement.Elements(TextNamespace + "p").Select(Function(paragraph) ParagraphText(paragraph)))

                    If cellText.Length = 0 Then
                        pendingEmptyCells += repeatCount
                        Continue For
                    End If

                    cells.AddRange(Enumerable.Repeat(Of Object)(DBNull.Value, pendingEmptyCells))
                    pendingEmptyCells = 0
                    cells.AddRange(Enumerable.Repeat(Of Object)(cellText, repeatCount))
                Next

                Dim rowRepeatCount As Integer = RepeatAttribute(rowElement, "number-rows-repeated")

                If cells.Count = 0 Then
                    pendingEmptyRows += rowRepeatCount
                    Continue For
                End If

                ' Columns added without a name or type are named Column1, Column2 and so on, and
                ' hold strings. Rows already added, and rows shorter than the table, get DBNull.
                While sheetTable.Columns.Count < cells.Count
                    sheetTable.Columns.Add()
                End While

                For i As Integer = 1 To pendingEmptyRows
                    sheetTable.Rows.Add()
                Next

                pendingEmptyRows = 0

                For i As Integer = 1 To rowRepeatCount
                    sheetTable.Rows.Add(cells.ToArray())
                Next
            Next

            spreadsheetData.Tables.Add(sheetTable)
        Next

        Return spreadsheetData
    End Function

    Private Shared Function RepeatAttribute(element As XElement, attributeName As String) As Integer
        Dim repeatValue As XAttribute = element.Attribute(TableNamespace + attributeName)
        Return If(repeatValue Is Nothing, 1, CInt(repeatValue.Value))
    End Function

    ''' <summary>
    ''' The text of a paragraph with its spans and links, where text:s stands for one or more
    ''' spaces (text:c gives the count), text:tab for a tab and text:line-break for a line break.
    ''' </summary>
    Private Shared Function ParagraphText(element As XElement) As String
        Dim builder As New Text.StringBuilder()

        For Each node As XNode In element.Nodes()
            Dim childElement As XElement = TryCast(node, XElement)

            If childElement Is Nothing Then
                If TypeOf node Is XText Then builder.Append(CType(node, XText).Value)
            ElseIf childElement.Name = TextNamespace + "s" Then
                Dim spaceCount As XAttribute = childElement.Attribute(TextNamespace + "c")
                builder.Append(" "c, If(spaceCount Is Nothing, 1, CInt(spaceCount.Value)))
            ElseIf childElement.Name = TextNamespace + "tab" Then
                builder.Append(vbTab)
            ElseIf childElement.Name = TextNamespace + "line-break" Then
                builder.Append(Environment.NewLine)
            Else
                builder.Append(ParagraphText(childElement))
            End If
        Next

        Return builder.ToString()
    End Function

End Class
