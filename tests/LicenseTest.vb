Imports System.IO
Imports System.Reflection
Imports LicenseRuntime
Imports Licensing
Imports Xunit

' The runtime keeps its state in Shared fields and in one all-users folder, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests: points the application-data folder at a temporary one, starts each test from
''' a fresh policy and licence state with diagnostics off (so no check ends this process), and
''' removes what a test wrote under the all-users folder.
''' </summary>
Public MustInherit Class LicenseTest
    Implements IDisposable

    Protected Shared ReadOnly AppData As String = Path.Combine(Path.GetTempPath(), "security-tests-" & Process.GetCurrentProcess().Id)

    Protected Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", AppData)
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
        Dispose()
        TrialLicenseProvider.Policy = New TrialLicenseProvider.LicenseOptions()
        TrialLicenseProvider.Policy.AllowDiagnostics = False
        TrialLicenseProvider.CurrentKey = Nothing
        LicenseController._isEvaluated = False
        LicenseController._isLocked = False
        GetType(LicenseController).GetField("Instance", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, New LicenseInfo())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each folder As String In {AppData, TrialLicenseProvider.GetLicensePath(True)}
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
    End Sub

    ''' <summary>
    ''' Writes the trial state that the next check of the program will load.
    ''' </summary>
    Protected Shared Sub WriteTrial(ByVal days As Integer, ByVal uses As Integer)
        Dim state As New TrialLicenseProvider.LicenseDateState()
        state.TrialDays = days
        state.MajorVersion = uses
        TrialLicenseProvider.SaveState(state, GetType(LicenseController), True, Nothing)
    End Sub

    ''' <summary>
    ''' Runs the example host with the given verb in a child process, with no screen.
    ''' </summary>
    Protected Shared Function RunExample(ByVal ParamArray args() As String) As (Code As Integer, Out As String, Err As String)
        Using child As Process = Start("example", "Example.exe", args)
            Dim err = child.StandardError.ReadToEndAsync()
            Dim out As String = child.StandardOutput.ReadToEnd()
            Assert.True(child.WaitForExit(60000))
            Return (child.ExitCode, out, err.Result)
        End Using
    End Function

    Protected Shared Function Start(ByVal project As String, ByVal program As String, ByVal args() As String) As Process
        ' This assembly runs from tests/bin/<configuration>/net48, beside the other projects' bin.
        Dim output As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        Dim root As String = output.Parent.Parent.Parent.Parent.FullName
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(root, project, "bin", output.Parent.Name, "net48", program) & """ " & String.Join(" ", args))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.EnvironmentVariables("XDG_CONFIG_HOME") = AppData
        info.EnvironmentVariables.Remove("DISPLAY")
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' Waits, a few seconds at most, for a check that runs on another thread.
    ''' </summary>
    Protected Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As Date = Date.Now.AddSeconds(10)
        While Not condition() AndAlso Date.Now < deadline
            Threading.Thread.Sleep(50)
        End While
    End Sub

End Class
