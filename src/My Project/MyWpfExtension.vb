Namespace My

    ''' <summary>
    ''' Gives access to My.Application and My.Computer for this WPF application.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MyWpfExtension

        Private ReadOnly s_Computer As New Global.Microsoft.VisualBasic.Devices.Computer

        ''' <summary>
        ''' Returns the running application.
        ''' </summary>
        Friend ReadOnly Property Application As Global.GaldeLio.MyriadPlayoutRemote6.Application
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                Return CType(Global.System.Windows.Application.Current, Global.GaldeLio.MyriadPlayoutRemote6.Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.Computer
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                Return s_Computer
            End Get
        End Property

    End Module

End Namespace

Partial Class Application

    Private Shared ReadOnly s_Info As New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())

    ''' <summary>
    ''' Returns information about the application's assembly.
    ''' </summary>
    Friend ReadOnly Property Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()>
        Get
            Return s_Info
        End Get
    End Property

End Class
