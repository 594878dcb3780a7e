' Stand-in for the licence-manager library (Manager.LicenseManagerClass). That library is a licence
' server that cannot be had here, so this stand-in always refuses: it validates, generates, installs,
' renews and analyses nothing, makes no key and writes nothing to the registry. Only MACAdd does real
' work: it reads this machine's MAC address from its network interfaces.
Imports System.Net.NetworkInformation

Namespace Manager
    Public Class LicenseManagerClass
        Private Const Refusal As String = "The licence server refused the request: no licence can be granted on this machine."

        Public CurrentDate As Date
        Public CurrentTime As Date
        Public CurrentDateTime As Date

        Public Function MACAdd() As String
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                Dim mac() As Byte = nic.GetPhysicalAddress().GetAddressBytes()
                If nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso mac.Any(Function(b) b <> 0) Then
                    Return String.Join("-", mac.Select(Function(b) b.ToString("X2")))
                End If
            Next
            Return ""
        End Function

        Public Sub setCurrentDateTime()
            CurrentDateTime = Now
        End Sub

        Private Function Refuse() As String()
            Return New String() {"Error", Refusal}
        End Function

        Public Function Validate(ByVal ProductName As String, ByVal MACAddress As String, ByVal IPAddress As String, ByVal ProductCode As Short) As String
            Return "Error, " & Refusal
        End Function

        Public Function ValidateBorrowed(ByVal ProductName As String, ByVal ProductCode As Short) As String
            Return "Error, " & Refusal
        End Function

        Public Function GenerateProductKey(ByVal ProductName As String, ByVal MACAddress As String, ByVal IPAddress As String, ByVal MachineName As String, ByVal ProductCode As Short) As String
            Return "Error, " & Refusal
        End Function

        Public Function Install(ByVal MACAddress As String, ByVal IPAddress As String, ByVal ProductName As String, ByVal ActivationKey As String, ByVal ProductKey As String) As String
            Return "Error, " & Refusal
        End Function

        Public Function UpdateRetLic(ByVal ProductName As String, ByVal NUsrRet As String) As String
            Return "Error, " & Refusal
        End Function

        Public Function RenewLicense(ByVal ProductName As String) As String
            Return "Error, " & Refusal
        End Function

        Public Function Analyse(ByVal ProductName As String) As String()
            Return Refuse()
        End Function

        Public Function SaveInfo(ByVal ProductName As String, ByVal Mode As Integer) As String()
            Return Refuse()
        End Function

        Public Function Diagnose(ByVal ProductName As String, ByVal MACAddress As String, ByVal IPAddress As String, ByVal ProductCode As String) As String()
            Return Refuse()
        End Function

        Public Function InstallBorrow(ByVal ActivationKey As String, ByVal ProductName As String, ByVal RemoteMac As String, ByVal ExpiryDate As Date, ByVal ExpiryTime As Date, ByVal EProductCode As String, ByVal EDProductCode As String, ByVal NBrUsr As Short, ByVal Busr As String, ByVal UsrAva As Short) As String()
            Return Refuse()
        End Function

        Public Function GetBorrowedInfo(ByVal ProductName As String) As String()
            Return Refuse()
        End Function
    End Class
End Namespace
