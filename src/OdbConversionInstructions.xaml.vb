' Closes the instructions window when its close button is clicked.
Imports System.Windows
Imports System.Windows.Controls

Public Class OdbConversionInstructions

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

End Class
