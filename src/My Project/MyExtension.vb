' The My extension of a WPF program: with MyType Custom the compiler leaves My.Application and
' My.Computer to the project.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MyWpfExtension
        Private ReadOnly ComputerInstance As New Global.Microsoft.VisualBasic.Devices.Computer

        ''' <summary>
        ''' The running Application, as this program's own class.
        ''' </summary>
        Friend ReadOnly Property Application As Global.Challenge.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.Challenge.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return ComputerInstance
            End Get
        End Property
    End Module

End Namespace

Partial Class Application
    Private Shared ReadOnly AssemblyInfo As New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())

    ''' <summary>
    ''' Product, title, version and copyright, as the project file sets them.
    ''' </summary>
    Public ReadOnly Property Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return AssemblyInfo
        End Get
    End Property
End Class
