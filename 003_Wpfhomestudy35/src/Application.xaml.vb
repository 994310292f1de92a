''' <summary>
''' The program's WPF Application class, to which MyWpfExtension adds the Info property.
''' </summary>
Class Application

End Class
