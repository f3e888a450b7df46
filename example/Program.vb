Imports System.ComponentModel
Imports Activation
Imports LicenseRuntime
Imports Licensing

''' <summary>
''' The host program: the runtime is compiled into it, and each verb runs one job.
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        ' With no arguments the verb is "status", which reads the licence info and prints it after
        ' the wait below.
        Dim verb As String = If(args.Length > 0, args(0), "status")
        ' The handlers are attached before any verb runs, so events raised during the first check
        ' are printed too.
        AddHandler LicenseController.Initialized, Sub() Console.WriteLine("Event: Initialized")
        AddHandler LicenseController.Validated, Sub() Console.WriteLine("Event: Validated")
        AddHandler LicenseController.Lapsed, Sub() Console.WriteLine("Event: Lapsed")
        AddHandler LicenseController.Revoked, Sub() Console.WriteLine("Event: Revoked")
        AddHandler LicenseController.ConnectionOpened, Sub(id) Console.WriteLine("Event: ConnectionOpened " & id)
        AddHandler LicenseController.ConnectionClosed, Sub(id) Console.WriteLine("Event: ConnectionClosed " & id)
        Dim info As LicenseInfo = Nothing
        ' Verbs that read args(1) need at least two arguments. With fewer they become "help",
        ' which falls to Case Else, prints the usage and returns 2. For example, "activate" on its
        ' own never indexes args(1).
        If args.Length < 2 AndAlso Array.IndexOf({"activate", "register", "store", "server"}, verb) >= 0 Then verb = "help"
        Select Case verb
            Case "status"
                info = LicenseController.GetLicense()
            Case "code"
                ' Exactly seven arguments means the verb plus six flags. A flag counts as set only
                ' when its text is exactly "1", so "true" reads as clear. Any other count uses
                ' ActivateAndGetResult instead.
                If args.Length = 7 Then
                    Console.WriteLine("Code: " & ActivationHelper.ActivateWithFlags(args(1) = "1", args(2) = "1", args(3) = "1", args(4) = "1", args(5) = "1", args(6) = "1"))
                Else
                    Console.WriteLine("Code: " & ActivationHelper.ActivateAndGetResult())
                End If
            Case "activate"
                Console.WriteLine("Activated: " & ActivationHelper.TryActivate(args(1)).ToString())
            Case "register"
                LicenseController.RegisterLicenseKey(args(1))
                info = LicenseController.GetLicense()
            Case "store"
                Try
                    LicenseController.ActivateLicenseKey(args(1))
                Catch ex As FormatException
                    ' A key that cannot be parsed ends the run with code 2 before the stored
                    ' licence is read.
                    Console.WriteLine("Not a key: " & args(1))
                    Return 2
                End Try
                Dim stored As Byte() = LicenseController.GetLicenseBytes()
                ' Nothing prints as "none". Otherwise the bytes print as dash-separated hex pairs,
                ' such as "0A-FF".
                Console.WriteLine("Stored; licence in force: " & If(stored Is Nothing, "none", BitConverter.ToString(stored)))
            Case "deny"
                Console.WriteLine("Denied: " & ActivationHelper.ShowFirstMessageDenied().ToString() & " " & ActivationHelper.ShowSecondMessageDenied().ToString())
            Case "server"
                ' The policy is shared, so the remote check flag and edition, here the URL
                ' argument, must be set before GetLicense for the check to see them.
                TrialLicenseProvider.Policy.AllowRemoteCheck = True
                TrialLicenseProvider.Policy.ProductEdition = args(1)
                Console.WriteLine("Checking the licence at " & args(1))
                info = LicenseController.GetLicense()
            Case "component"
                ' LicenseManager.Validate throws a LicenseException when no valid licence is
                ' granted, so the next line prints only on success.
                LicenseManager.Validate(GetType(LicensedComponent))
                Console.WriteLine("Component licensed")
            Case Else
                Console.WriteLine("Verbs: status, code [six flags 0/1], activate KEY, register KEY, store KEY, deny, server URL, component")
                Return 2
        End Select
        ' The trial checks run on the thread pool once a check has let go of its lock: give them
        ' time before the status is read and the process ends.
        Threading.Thread.Sleep(2000)
        ' The info stays Nothing for every verb except status, register and server, so only those
        ' three print a status line.
        If info IsNot Nothing Then Console.WriteLine("Status: " & info.Status.ToString() & ", TrialDays: " & info.TrialDays & ", UsageCount: " & info.UsageCount)
        Return 0
    End Function

End Module

''' <summary>
''' A component that asks the licence provider for its licence, the .NET way.
''' </summary>
<LicenseProvider(GetType(TrialLicenseProvider))>
Friend Class LicensedComponent
End Class
