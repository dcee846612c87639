' Binds the factory settings window to the shared main view model on load.
Imports System.Windows

Public Class wndFactorySettings

    Private Sub wndFactorySettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.DataContext = mainVM
    End Sub

End Class
