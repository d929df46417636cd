' Handles the main window's buttons: each opens a new child window owned by this one, hyperlinks
' open externally, and exit asks first. Import, append and about windows are modal; input/edit and
' reports are not.
Imports System.Windows
Imports System.Windows.Navigation
Imports System.Windows.Controls

Partial Public Class MainWindow

    Private Sub Hyperlink_RequestNavigate(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        ' UseShellExecute lets the shell open the URI in the default browser instead of treating
        ' it as an executable.
        Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True})
        ' Marking it handled stops WPF from also navigating the link itself.
        e.Handled = True
    End Sub

    Private Sub InputEditData_Click(sender As Object, e As RoutedEventArgs)

        Dim InputEditWindow As New Input_Edit_Contact_Data
        InputEditWindow.Owner = Me
        ' Show returns at once, so several of these windows can be open together.
        InputEditWindow.Show()

    End Sub

    Private Sub GenerateReports_Click(sender As Object, e As RoutedEventArgs)

        Dim generateReportsWindow As New Output_Contact_Data
        generateReportsWindow.Owner = Me
        generateReportsWindow.Show()

    End Sub

    Private Sub ImportDatabase_Click(sender As Object, e As RoutedEventArgs)

        Dim ImportDatabaseWindow As New ImportDatabase
        ImportDatabaseWindow.Owner = Me
        ImportDatabaseWindow.ShowDialog()

    End Sub

    Private Sub About_Click(sender As Object, e As RoutedEventArgs)

        Dim aboutWindow As New AboutWindow1
        aboutWindow.Owner = Me
        aboutWindow.ShowDialog()

    End Sub

    Private Sub ExitApplicationButton_Click(sender As Object, e As RoutedEventArgs)

        ' No is the default button, so pressing Enter does not quit.
        Dim doYouWantToQuitMessage As MessageBoxResult = MessageBox.Show("Have you saved all your work?" & vbCrLf & vbCrLf & "Are you sure you want to exit the application?", "Exit Application", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)

        If doYouWantToQuitMessage = MessageBoxResult.Yes Then
            Application.Current.Shutdown()
        End If

    End Sub

    Private Sub AppendDatabase_Click(sender As Object, e As RoutedEventArgs)

        Dim appendDatabaseWindow As New AppendDatabase
        appendDatabaseWindow.Owner = Me
        appendDatabaseWindow.ShowDialog()

    End Sub

End Class
