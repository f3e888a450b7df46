' Stand-in for the Windows API (kernel32 and user32) that TrialLicenseProvider calls; no Windows
' DLL can be had here, so these do the same work through .NET.
Namespace Licensing
Partial Friend Class TrialLicenseProvider
    Friend Shared Function GetCurrentProcess() As IntPtr
        Return Process.GetCurrentProcess().Handle
    End Function

    ''' <summary>
    ''' Ends this process with the exit code.
    ''' </summary>
    Friend Shared Function TerminateProcess(ByVal hProcess As IntPtr, ByVal exitCode As UInteger) As Boolean
        Environment.Exit(CInt(exitCode))
        Return True
    End Function

    ''' <summary>
    ''' Enables or disables the Windows Forms control of the handle; False when there is none.
    ''' </summary>
    Friend Shared Function EnableWindow(ByVal hWnd As IntPtr, ByVal enable As Boolean) As Boolean
        If hWnd = IntPtr.Zero Then Return False
        Dim window As Control = Control.FromHandle(hWnd)
        If window Is Nothing Then Return False
        window.Enabled = enable
        Return True
    End Function

    ''' <summary>
    ''' Puts the running executable's path, cut to size, into the buffer and returns its length.
    ''' </summary>
    Friend Shared Function GetModuleFileName(ByVal hModule As IntPtr, ByVal lpFilename As System.Text.StringBuilder, ByVal nSize As Integer) As Integer
        Dim path As String = Process.GetCurrentProcess().MainModule.FileName
        If path.Length > nSize Then path = path.Substring(0, nSize)
        lpFilename.Length = 0
        lpFilename.Append(path)
        Return path.Length
    End Function
End Class
End Namespace
