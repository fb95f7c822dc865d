' Stand-in for the maker's LorreVexToolsLib RestaurantToolsLib, which no registry serves. The
' subnet is worked out for real; Windows sign-in, the share connection and PSExec, which commands
' another machine, are plain stand-ins that let the installer run.
Public Class RestaurantToolsLib

    ' The first three octets of this machine's IPv4 address, e.g. "10.20.30" for 10.20.30.41.
    ' The RESTAURANT_SUBNET environment variable replaces it, so that runs here point at this machine.
    Public Function GetRestaurantSubnet() As String
        Dim Subnet As String = Environment.GetEnvironmentVariable("RESTAURANT_SUBNET")
        If Not String.IsNullOrEmpty(Subnet) Then Return Subnet
        Dim Address As IPAddress = Dns.GetHostAddresses(Dns.GetHostName).First(Function(A) A.AddressFamily = Sockets.AddressFamily.InterNetwork)
        Return String.Join(".", Address.ToString.Split("."c).Take(3))
    End Function

    ' Stand-in: signs in as no one.
    Public Sub ImpersonateValidUser(UserName As String, Domain As String, Password As String)
    End Sub

    ' Stand-in: there is no sign-in to undo.
    Public Sub UndoImpersonation()
    End Sub

    ' Stand-in: connects no share; the share's path is read as a local one.
    Public Sub DeviceNetUseLogon(Host As String, Share As String, UserName As String, Password As String)
    End Sub

    ' Stand-in: there is no share connection to close.
    Public Sub DeviceNetUseLogoff(Host As String, Share As String)
    End Sub

    ' Stand-in: runs nothing and returns the command line it stands for, without the password.
    Public Function PSExec(PSExecPath As String, Host As String, UserName As String, Password As String, Program As String, WorkingDirectory As String, Options As String, Arguments As String) As String
        Return (PSExecPath & " \\" & Host & " -u " & UserName & " -w """ & WorkingDirectory & """ " & Options & " """ & Program & """ " & Arguments).Trim
    End Function

End Class
