' The My extension of a WPF program (MyType Custom): My.Application is the running WPF Application,
' with Info for the program's assembly, and My.Computer the Visual Basic computer (audio, file system).
Namespace My
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        Private ReadOnly computerObject As New Global.Microsoft.VisualBasic.Devices.Computer

        Friend ReadOnly Property Application() As Global.Wpfhomestudy35.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.Wpfhomestudy35.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return computerObject
            End Get
        End Property
    End Module
End Namespace

Partial Class Application
    Private infoObject As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo

    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            If infoObject Is Nothing Then infoObject = New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(GetType(Application).Assembly)
            Return infoObject
        End Get
    End Property
End Class
