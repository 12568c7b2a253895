Namespace My

    ''' <summary>
    ''' The My members that a WPF project (MyType Custom) uses: My.Application is the running WPF
    ''' Application, My.Computer gives the registry, and My.Windows holds one instance of each
    ''' secondary window, made on first use.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MyWpfExtension
        Private ReadOnly m_Computer As New Global.Microsoft.VisualBasic.Devices.Computer
        Private ReadOnly m_Windows As New MyWindows

        Friend ReadOnly Property Application As Global.PienSupport.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.PienSupport.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return m_Computer
            End Get
        End Property

        Friend ReadOnly Property Windows As MyWindows
            Get
                Return m_Windows
            End Get
        End Property
    End Module

    Friend NotInheritable Class MyWindows
        ''' <summary>
        ''' The backing fields stay Nothing until the window is first asked for, so callers can
        ''' test them without creating a window.
        ''' </summary>
        Friend m_windowAbout As Global.PienSupport.windowAbout
        Friend m_WindowSettings As Global.PienSupport.WindowSettings

        Friend ReadOnly Property windowAbout As Global.PienSupport.windowAbout
            Get
                If m_windowAbout Is Nothing Then m_windowAbout = New Global.PienSupport.windowAbout
                Return m_windowAbout
            End Get
        End Property

        Friend ReadOnly Property WindowSettings As Global.PienSupport.WindowSettings
            Get
                If m_WindowSettings Is Nothing Then m_WindowSettings = New Global.PienSupport.WindowSettings
                Return m_WindowSettings
            End Get
        End Property
    End Class

End Namespace
