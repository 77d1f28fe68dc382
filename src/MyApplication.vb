Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' The running WPF application's main window.
        ''' </summary>
        Public ReadOnly Property MainWindow As System.Windows.Window
            Get
                Return System.Windows.Application.Current.MainWindow
            End Get
        End Property
    End Class
End Namespace
