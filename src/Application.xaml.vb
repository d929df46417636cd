Imports System.Windows

''' <summary>
''' Interakční logika pro Application.xaml
''' </summary>
Partial Public Class Application
    Inherits System.Windows.Application

End Class
