Imports System.Runtime.InteropServices

''' <summary>
''' The system folder and the version of the framework running the program, as the running system
''' reports them.
''' </summary>
Public Class DetectFramework

    Public Shared ReadOnly Property WindowsPath() As String
        Get
            Dim path As String = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
            ' Systems without a Windows folder give the folder of the running framework's files.
            If path = "" Then
                path = RuntimeEnvironment.GetRuntimeDirectory()
            End If
            Return path
        End Get
    End Property

    Public Shared ReadOnly Property FrameworkVersion() As String
        Get
            Return RuntimeInformation.FrameworkDescription & " (CLR " & Environment.Version.ToString() & ")"
        End Get
    End Property

End Class
