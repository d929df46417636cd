' A window that shows a FixedDocument and prints it. ShowDocument must be called first: it stores
' the document for the print handler and gives it to the viewer. Printing asks for portrait and
' sizes the paginator's pages to the printer's printable area.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Printing

Partial Public Class PrintPreview
    Inherits Window
    ''' <summary>
    ''' This is set only by ShowDocument; until then the print button does nothing.
    ''' </summary>
    Private currentDocument As FixedDocument

    Public Sub New()
        InitializeComponent()

    End Sub

    Public Sub ShowDocument(ByVal document As FixedDocument)
        currentDocument = document
        PreviewViewer.Document = document

    End Sub

    Private Sub PrintPreviewButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If currentDocument IsNot Nothing Then
            Dim printDlg As New PrintDialog()
            ' If ShowDialog returns Nothing, this counts as confirmed and printing goes ahead.
            If printDlg.ShowDialog().GetValueOrDefault(True) Then

                'Set print portrait
                If printDlg.PrintTicket IsNot Nothing Then
                    printDlg.PrintTicket.PageOrientation = PageOrientation.Portrait
                End If

                'Setup page dimensions
                Dim paginator As DocumentPaginator = currentDocument.DocumentPaginator
                ' With a printable area of 1056 by 816, the width becomes 816 and the height 1056.
                ' The page is portrait-shaped whichever way the dialog reports the two sides.
                Dim printWidth As Double = Math.Min(printDlg.PrintableAreaWidth, printDlg.PrintableAreaHeight)
                Dim printHeight As Double = Math.Max(printDlg.PrintableAreaWidth, printDlg.PrintableAreaHeight)
                paginator.PageSize = New System.Windows.Size(printWidth, printHeight)

                'Print
                printDlg.PrintDocument(paginator, "Contact Database Report")

            End If

        End If
    End Sub

    Private Sub ClosePreviewButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        'Close Preview Window
        Close()

    End Sub
End Class
