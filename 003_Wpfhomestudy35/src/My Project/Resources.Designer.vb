'------------------------------------------------------------------------------
' Strongly typed access to My Project\Resources.resx, as the VB resource generator lays it out.
'------------------------------------------------------------------------------

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Wpfhomestudy35.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property right() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("right", Culture)
            End Get
        End Property

        Friend ReadOnly Property wrong() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("wrong", Culture)
            End Get
        End Property

        Friend ReadOnly Property pageflip() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("pageflip", Culture)
            End Get
        End Property

        Friend ReadOnly Property tothwvocacomplete() As String
            Get
                Return ResourceManager.GetString("tothwvocacomplete", Culture)
            End Get
        End Property

        Friend ReadOnly Property jsonhowework() As String
            Get
                Return ResourceManager.GetString("jsonhowework", Culture)
            End Get
        End Property

        Friend ReadOnly Property tothwbccomplete() As String
            Get
                Return ResourceManager.GetString("tothwbccomplete", Culture)
            End Get
        End Property

        Friend ReadOnly Property sqlAllOnlyStuRank() As String
            Get
                Return ResourceManager.GetString("sqlAllOnlyStuRank", Culture)
            End Get
        End Property
    End Module
End Namespace
