' Joins the program's command-line arguments into one string at startup and exposes assembly
' metadata for the running program.
Imports System
Imports System.Windows

Partial Public Class Application
    Inherits System.Windows.Application

    Dim m_strCommand As String

    Private Sub Application_Startup(ByVal sender As System.Object, ByVal e As System.Windows.StartupEventArgs) Handles MyBase.Startup
        'Command Line Arguments ophalen
        Dim i As Int32

        m_strCommand = ""

        ' Create string separated by spaces.
        For i = 1 To System.Environment.GetCommandLineArgs().Length - 1
            ' Element 0 is the program path, so the loop starts at 1. Each trimmed argument goes
            ' through the appending setter, so arguments "a" and "b" yield " a b" with a leading
            ' space, and no arguments leave the empty string.
            MijnCommand = Microsoft.VisualBasic.Trim(System.Environment.GetCommandLineArgs()(i))
        Next i

    End Sub

    Friend Property MijnCommand() As String
        Get
            Return m_strCommand
        End Get
        Set(ByVal value As String)
            'Opbouwend instellen, omdat de eigenschap soms tweemaal kan worden gevuld
            m_strCommand = m_strCommand & " " & value
        End Set
    End Property

    <System.Diagnostics.DebuggerHidden()>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
