Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO

Partial Public Class slistener
    Public Shared data As String = Nothing
    Public Shared sto As Boolean = True
    Public Shared ex As Boolean = False
    Public Shared LicenseCount(0) As String
    Public Shared Counter As Integer
    Public Shared App As String = Compatibility.VB6.Support.GetPath
    Public Shared RemoteIpAdd As String
    Public Shared BlockAccessFLg As Boolean = False
    Public Shared BlockBorrowFlg As Boolean = False
    Public Shared BlockRemoteDelFlg As Boolean = False
    Public Shared BlockRemoteDelLogFlg As Boolean = False
    Public Shared TraceRequest As Boolean = False
    Public Shared Port As Integer = 12000
    Public Shared AutoRecovery As Boolean = False
    Public Shared UserIPS As String
    Public Shared LogMsg As String
    Public Shared Sport As Array
    Public Shared bckLog As Array
    Public Shared ipAddress As IPAddress
    Public Shared RestrictUsersFlg As Boolean = False
    Public Shared BackLog As Integer = 128 'default backlog value
    Public Shared RecoveryAttempt As Integer = 0
    Public Shared bytes(1024) As Byte
    Public Shared result As String
    Public Shared RemoteIP As String
    Public Shared ValidIp As Boolean = False
    Public Shared handler As Socket
    Public Shared ClientRequest() As String
    Public Shared ActNtWrk As Boolean = False

    Public Shared UDPListener As UdpClient
    Public Shared UDP As Boolean
    Public Shared localEndPoint As IPEndPoint
    Public Shared listener As Socket

    Public Sub ReadConfigini()
        Dim MyPort, MyUserIPS, MytPort As String
        Dim i As Integer
        Dim ipAddress1 As IPAddress
        Dim AddList() As IPAddress
        Dim UIPS As IPAddress

        Dim SRead As Integer
        Try 'Read the config.ini file properly to know the administered settings.
            UDP = False
            SRead = FreeFile()
            Dim ConfigFile As String
            ConfigFile = App & "\config.ini"
            FileOpen(SRead, ConfigFile, OpenMode.Input, OpenAccess.Read)
            Dim xRead As String
            While Not EOF(SRead)
                xRead = LineInput(SRead)
                If xRead.ToLower.IndexOf("blockaccess") <> -1 Then
                    If xRead.ToLower.IndexOf("yes") <> -1 Then
                        BlockAccessFLg = True
                    End If
                End If
                If xRead.ToLower.IndexOf("blockborrow") <> -1 Then
                    If xRead.ToLower.IndexOf("yes") <> -1 Then
                        BlockBorrowFlg = True
                    End If
                End If
                If xRead.ToLower.IndexOf("blockremotedelete") <> -1 Then
                    If xRead.ToLower.IndexOf("yes") <> -1 Then
                        BlockRemoteDelFlg = True
                    End If
                End If
                If xRead.ToLower.IndexOf("useip") <> -1 Then
                    Dim vRet() As String = xRead.Trim.Split("=")
                    If UBound(vRet) > 0 Then
                        UserIPS = vRet(1)
                    End If
                End If
                If xRead.ToLower.IndexOf("trace") <> -1 Then
                    If xRead.ToLower.IndexOf("on") <> -1 Then
                        TraceRequest = True
                    End If
                End If
                If xRead.ToLower.IndexOf("blockremotelogdelete") <> -1 Then
                    If xRead.ToLower.IndexOf("yes") <> -1 Then
                        BlockRemoteDelLogFlg = True
                    End If
                End If
                If xRead.ToLower.IndexOf("autorecovery") <> -1 Then
                    If xRead.ToLower.IndexOf("yes") <> -1 Then
                        AutoRecovery = True
                    End If
                End If
                If xRead.ToLower.IndexOf("restrictusers") <> -1 Then
                    If xRead.ToLower.IndexOf("yes") <> -1 Then
                        RestrictUsersFlg = True
                    End If
                End If

                If xRead.ToLower.IndexOf("useport") <> -1 Then
                    Sport = xRead.Split("=")
                    If UBound(Sport) > 0 Then
                        Dim pValue As Integer
                        If Integer.TryParse(Sport(1), pValue) Then
                            Integer.TryParse(Sport(1), Port)
                            LogMsg = "User defined port " & Port & " is set through Config.ini"
                        Else
                            Port = 12000
                            LogMsg = "Default port " & Port & " will be used to listen"
                        End If
                        LogListnerDetails(LogMsg)
                    End If


                End If
                If xRead.ToLower.IndexOf("port_type") <> -1 Then
                    If xRead.ToLower.IndexOf("udp") <> -1 Then
                        UDP = True
                    End If
                End If
                If xRead.ToLower.IndexOf("backlog") <> -1 Then
                    bckLog = xRead.Split("=")
                    If UBound(bckLog) > 0 Then
                        Dim bckValue As Integer
                        If Integer.TryParse(bckLog(1), bckValue) Then
                            Integer.TryParse(bckLog(1), BackLog)
                            LogMsg = "Backlog is defined as " & BackLog & " through Config.ini"
                        Else
                            BackLog = 128
                            LogMsg = "BackLog is set to its default value as " & BackLog
                        End If
                        LogListnerDetails(LogMsg)
                    End If
                End If
            End While

            FileClose(SRead)

        Catch ex As Exception
            FileClose(SRead)
            LogMsg = "Config.ini is NOT read properly or NOT available. Everything is OPEN for Remote users."
            LogListnerDetails(LogMsg)
        End Try 'Reading config.ini file ends here.
        'Reading Environmental Variable starts here.

        MyUserIPS = (Environ("USEIP"))
        If MyUserIPS <> "" Then
            UserIPS = MyUserIPS
            LogMsg = "User defined IP " & UserIPS & " is set through Environmental Variable. Hence, value defined via Environmental variable takes precedence."
            LogListnerDetails(LogMsg)
        End If
        MyPort = (Environ("USEPORT"))
        If MyPort <> "" Then
            Dim pValue As Integer
            If Integer.TryParse(MyPort, pValue) Then
                Integer.TryParse(MyPort, Port)
                LogMsg = "User defined port " & Port & " is set through Environmental Variable. Hence, value defined via Environmental variable takes precedence."
                LogListnerDetails(LogMsg)

            End If
        End If
        MytPort = (Environ("PORT_TYPE"))
        If MytPort <> "" Then
            If MytPort.ToLower = "udp" Then
                UDP = True
                LogMsg = "Port Type is defined as UDP through Environmental Variable. Hence, value defined via Environmental variable takes precedence."
                LogListnerDetails(LogMsg)
            End If
        End If

        'Gets the first IPv4 address assigned in the operating system.
        Try
            For i = 0 To ipHostInfo.AddressList.GetUpperBound(0)
                ipAddress1 = ipHostInfo.AddressList(i)
                If ipAddress1.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                    'Just returns the first "usable" IPv4 address:
                    ipAddress = ipHostInfo.AddressList(i)
                    MachineIP = ipAddress.ToString
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogMsg = "ipHostInfo.AddressList loop from Server.vb generated exception as " & ex.Message
            LogListnerDetails(LogMsg)
        End Try
        LogMsg = "QUAROTO Service Is listening through Default IP Address " & ipAddress.ToString
        If UDP Then
            LogMsg = LogMsg & " via UDP Port: " & Port
        Else
            LogMsg = LogMsg & " via TCP Port: " & Port
        End If


        'Checking if USEIP is a valid IP address assigned within the machine. If not, started listening via default one.
        AddList = ipHostInfo.AddressList
        For i = 0 To AddList.GetUpperBound(0)
            Try
                UIPS = IPAddress.Parse(UserIPS)      'An Exception is generated if USEIP is not a valid IP address.
                If (AddList(i).Equals(IPAddress.Parse(UserIPS))) Then
                    ValidIp = True
                    Exit For
                End If
            Catch ex As Exception
                ValidIp = False
                Exit For
            End Try
        Next
        If ValidIp = False And UserIPS <> "" Then
            LogMsg = "IP Address " & UserIPS & " defined via variable USEIP is invalid." & vbCrLf & "Hence, started listening through default IP " & ipAddress.ToString & "."
        End If

        If ValidIp = True Then
            UIPS = IPAddress.Parse(UserIPS)
            localEndPoint = New IPEndPoint(UIPS, Port)
            LogMsg = "QUAROTO Service is configured to listen through IP Address " & UserIPS
            If UDP Then
                LogMsg = LogMsg & " via UDP Port: " & Port
            Else
                LogMsg = LogMsg & " via TCP Port: " & Port
            End If
        Else
            localEndPoint = New IPEndPoint(ipAddress, Port)
        End If
        LogListnerDetails(LogMsg)
        LogServerStartDetails()
    End Sub
    Public Function ProcessRequest(ByVal data As String) As String

        Dim RCounter As Integer
        Dim LicCount As Integer 'Total no. of licenses for a product
        Dim LicForUse As Integer ' no. of licenses presently in use
        Dim CurrInd As Integer

        LicCount = 0


        ClientRequest = Split(UCase(data), ",")

        Dim pRequest As Int64 = Convert.ToInt64(ClientRequest(0))
        Select Case pRequest
            Case TERM
                If Array.IndexOf(ipHostInfo.AddressList, IPAddress.Parse(RemoteIP)) = -1 Then
                    result = "Error, Remote Terminate is blocked. Hence, " & RemoteIP & " cannot terminate QUAROTO Service at " & ipAddress.ToString
                    Exit Select
                End If
                result = "Terminated"
                LogServerShutDetails()
                Dim sendBuf As Byte() = Encoding.ASCII.GetBytes(result)
                If UDP Then
                    UDPListener.Client.SendTo(sendBuf, localEndPoint)
                    UDPListener.Close()
                Else
                    handler.Send(sendBuf)
                    handler.Shutdown(SocketShutdown.Both)
                    handler.Close()
                End If
                End
            Case CHECK_CONNECTION '10; check whether client and product manager connection flows OK
                result = Encode(CHECK_CONNECTION + 1)

            Case CHECK_PRODUCT '20; Check whether the product is a valid product
                result = CheckProduct(ClientRequest(1))

            Case RELEASE_LICENSE
                '0; Log off the client
                Dim UName As String
                UName = "Not AVAILABLE"
                If UBound(LicenseCount) < 1 Then
                    result = Encode(0)
                    Exit Select
                Else
                    If ClientRequest.Length > 3 Then
                        UName = UCase(ClientRequest(2))
                    End If
                    RCounter = Array.IndexOf(LicenseCount, RemoteIP & "," & UCase(ClientRequest(1)) & "," & UName)

                    If Not RCounter = -1 Then
                        Array.Clear(LicenseCount, RCounter, 1)
                        LogLicDetails(UName, RemoteIP, ClientRequest(1), "Stop")
                        result = Encode(RELEASE_LICENSE + 1) 'License released
                    Else
                        result = Encode(0) 'License was not there for release
                    End If

                End If

            Case GENERATE_PRODUCTKEY 'Generate Product Key
                result = GenerateProductKey(ClientRequest(1), Convert.ToInt32(ClientRequest(2)))

            Case GETPRODUCTKEY 'Get Product Key
                result = GenerateProductKey(ClientRequest(1), Convert.ToInt32(ClientRequest(2)))

            Case GETLICENSE_INFO
                '60; Return license info
                If (BlockAccessFLg And Not RestrictUsersFlg) = True Then
                    result = "Error, This information Is Not available as 'BlockAccess' env. variable is defined at QUAROTO Server."
                Else
                    result = GetLicenseInfo(ClientRequest(1))
                End If

            Case DELETE_LOG
                If (BlockRemoteDelLogFlg = True) And Not (RemoteIP = ipAddress.ToString) Then
                    result = "Error, Remote Log Delete is blocked. Hence, " & RemoteIP & " cannot delete Logfile from " & ipAddress.ToString
                Else
                    result = "FALSE"
                    If (File.Exists(App & "\QUAROTO.log")) Then
                        File.Delete(App & "\QUAROTO.log")
                        result = "TRUE"
                    End If
                    Dim Uname As String = ClientRequest(2)
                    If result = "TRUE" Then
                        LogLicDetails(Uname, RemoteIP, ClientRequest(1), "Log file deleted")
                    End If

                End If
            Case INSTALL_LICENSE
                result = InstallLicense(ClientRequest(1), ClientRequest(2))
                Dim Machine As String = "Not Available"
                If Not ClientRequest(3) = "" Then
                    Machine = ClientRequest(3)
                End If
                If Not result.IndexOf("Error") <> -1 Then
                    LogLicDetails(Machine, RemoteIP, ClientRequest(1), "License Installed")
                End If

            Case CHECK_LICENSE
                Dim UserName As String = "NOT AVAILABLE"
                If ClientRequest.Length > 4 Then
                    UserName = UCase(ClientRequest(3))
                End If
                '50; Return a value: 1- valid period is going on; 0- license expired
                result = ""
                If RestrictUsersFlg = True And BlockAccessFLg = False Then
                    result = RestrictUsers(UserName, ClientRequest(1), RemoteIP)
                    If result.IndexOf("Error") <> -1 Then
                        Exit Select
                    End If
                End If
                If BlockAccessFLg = True And RestrictUsersFlg = False Then
                    result = BlockAccess(UserName, ClientRequest(1), RemoteIP)
                    If result.IndexOf("Error") <> -1 Then
                        Exit Select
                    End If
                End If
                result = CheckLicense(ClientRequest(1), Convert.ToInt16(ClientRequest(2)))
                If Not result.IndexOf("Error") <> -1 Then
                    If IsNumeric(Right(result, 1)) Then
                        Dim ObservedResult As String = GetNumUsers(ClientRequest(1))
                        If Not ObservedResult.IndexOf("Error") <> -1 Then
                            LicCount = CLng("&H" & ObservedResult) - 6078 + 1234
                            If LicCount = 0 Then
                                result = "Error, All licenses are borrowed. Licenses are available only after it is returned."
                                Exit Select
                            End If
                        Else
                            result = ObservedResult
                            Exit Select
                        End If
                        If UBound(LicenseCount) <> 0 Then
                            Dim RetVal() As String
                            LicForUse = 0
                            For CurrInd = 1 To UBound(LicenseCount)
                                If Not IsNothing(LicenseCount(CurrInd)) Then
                                    RetVal = Split(LicenseCount(CurrInd), ",")
                                    If RetVal(1) = UCase(ClientRequest(1)) Then
                                        LicForUse = LicForUse + 1
                                    End If
                                End If
                            Next
                        End If

                        RCounter = Array.IndexOf(LicenseCount, RemoteIP & "," & UCase(ClientRequest(1)) & "," & UserName)
                        If Not RCounter = -1 Then
                            'Most Probably a repeat call for a License request. Lets just leave it be!
                        Else
                            If LicForUse >= LicCount Then
                                'No licenses available.
                                result = "Error, No more license available"
                            Else
                                If LicForUse < LicCount Then
                                    If Array.IndexOf(LicenseCount, RemoteIP & "," & UCase(ClientRequest(1)) & "," & UCase(UserName)) = -1 Then
                                        Counter = UBound(LicenseCount) + 1
                                        ReDim Preserve LicenseCount(Counter)
                                        LicenseCount(Counter) = RemoteIP & "," & UCase(ClientRequest(1)) & "," & UCase(UserName)
                                        LogLicDetails(UserName, RemoteIP, ClientRequest(1), "Start")
                                    End If


                                End If
                            End If
                        End If

                    End If
                End If
            Case RENEW_LICENSE
                result = RenewLicense(ClientRequest(1))

            Case ANALYZELICENSE
                result = AnalyseLicense(ClientRequest(1))
            Case LICENSE_USAGE_DETAILS
                result = GetLicenseUsageDetails(ClientRequest(1))
            Case IS_BORROWED
                result = IsBorrowed5xx(ClientRequest(1))
            Case CHECK_BORROWED
                result = "Error, Unknown request CHECK_BORROWED for DALTATO License Manager version " & Module2.ProductVersion
            Case BORROW_LICENSE
                result = "Error, Unknown request BORROW_LICENSE for DALTATO License Manager version " & Module2.ProductVersion
            Case BORROW_LICENSE_DETAILS
                If BlockBorrowFlg Then
                    result = "Error, Licenses cannot be borrowed as 'BlockBorrow' env. variable is defined in QUAROTO server."
                Else
                    result = BorrowLicenseDetails(ClientRequest(1))
                End If
            Case REGISTER_BORROW
                result = "Error, Unknown request REGISTER_BORROW for DALTATO License Manager version " & Module2.ProductVersion
            Case REGISTER_BORROW_DETAILS
                result = Module2.RegisterBorrowDetails(ClientRequest(1), ClientRequest(2), ClientRequest(3), ClientRequest(4), ClientRequest(5), ClientRequest(6), ClientRequest(7))
                Dim BorrowedUser As String = "Not available"
                If ClientRequest.Length > 9 Then
                    BorrowedUser = ClientRequest(8)
                End If
                LogBorrowDetails(BorrowedUser, ClientRequest(4), ClientRequest(1), ClientRequest(7), "License Borrowed to ")
            Case RETURN_BORROW
                result = "Error, Unknown request RETURN_LICENSE for DALTATO License Manager version " & Module2.ProductVersion
            Case RETURN_BORROWED_LICENSE
                Dim Licen As String = IsBorrowed5xx(ClientRequest(1))
                If Not Licen.IndexOf("Error") <> -1 And Licen = "1001" Then
                    result = Module2.ReturnBorrowed5xx(ClientRequest(1), ClientRequest(2))
                Else
                    result = Module2.ReturnBorrowedLicense(ClientRequest(1), ClientRequest(2), ClientRequest(3))
                    MachineName = RemoteIP
                    Dim Machine As String = "Not Available"
                    Dim pLicCount As Integer = CLng("&H" & ClientRequest(2)) - 6078 + 1234
                    If ClientRequest.Length > 5 Then
                        Machine = ClientRequest(4)
                    End If
                    LogBorrowDetails(Machine, MachineName, ClientRequest(1), pLicCount, "License Returned from ")
                End If
            Case GET_BORROWED_INFO
                result = GetBorrowedInfo(ClientRequest(1))
            Case GET_BORROWED_LIST
                result = GetBorrowedList(ClientRequest(1), ClientRequest(2))
            Case DELETE_LICENSE
                result = DeleteLicense(ClientRequest(1))
                Dim Uname As String = ClientRequest(2)
                If result = "TRUE" Then
                    LogLicDetails(Uname, RemoteIP, ClientRequest(1), "License Deleted")
                End If
            Case DELETE_REMOTE_LICENSE
                If BlockRemoteDelFlg = True And Not (RemoteIP = ipAddress.ToString) Then
                    result = "Error, Remote Delete is blocked. Hence, " & RemoteIP & " cannot delete license for " & ClientRequest(1) & " from " & ipAddress.ToString
                    Exit Select
                Else
                    result = DeleteLicense(ClientRequest(1))
                    Dim Uname As String = ClientRequest(2)
                    If result = "TRUE" Then
                        LogLicDetails(Uname, RemoteIP, ClientRequest(1), "License Deleted")
                    End If
                End If
            Case GET_ANALYSIS_RESULTS
                result = GetAnalysisResults(ClientRequest(1))
            Case GET_FULL_DETAILS
                result = GetFullDetails(ClientRequest(1))
            Case TROUBLE_SHOOT_INFO
                result = TroubleShootInfo(ClientRequest(1))
            Case DIAGNOSE
                result = DiagnoseProduct(ClientRequest(1), ClientRequest(2))
            Case INSTALL_BORROWED_LICENSE
                result = InstallBorrowedLicense(ClientRequest(1), ClientRequest(2), ClientRequest(3), ClientRequest(4), ClientRequest(5), ClientRequest(6), ClientRequest(7), ClientRequest(8), ClientRequest(9), ClientRequest(10))
            Case DELETE_BORROWED_LICENSE
                result = DeleteBorrowedLicense(ClientRequest(1))
            Case MACHINE_INFO
                result = MachineName & "," & MachineIP & "," & MACAddress
            Case REGISTER_CLIENT_INFO
                result = RegisterClientInfo(ClientRequest(1), ClientRequest(2), ClientRequest(3), ClientRequest(4), ClientRequest(5), ClientRequest(6), ClientRequest(7))
            Case ISSUE_REGID
                result = IssueRegId(ClientRequest(1))
            Case IS_RENEW_POSSIBLE 'Is Renew Possible
                result = IsRenewPossible(ClientRequest(1))

            Case Else
                result = "Error, Unknown request " & ClientRequest(0) & ", for DALTATO License Manager Version " & Module2.ProductVersion

        End Select

        Return result
    End Function


    Public Sub StartUDP()

        While True
            Try
                Array.Clear(LicenseCount, 0, UBound(LicenseCount))
                UDPListener = New UdpClient(Port)

                Do

                    bytes = UDPListener.Receive(localEndPoint)
                    RemoteIP = localEndPoint.Address.ToString
                    RemoteIpAdd = RemoteIP
                    data = Nothing
                    data += Encoding.ASCII.GetString(bytes, 0, bytes.Length)

                    If RecoveryAttempt > 0 Then
                        RecoveryAttempt = 0
                        LogMsg = "Recovered from Exception and listening again via UDP Port " & Port
                        LogListnerDetails(LogMsg)
                    End If

                    If TraceRequest Then
                        LogRequest(data, True)
                    End If

                    result = ProcessRequest(data)
                    Dim sendBuf As Byte() = Encoding.ASCII.GetBytes(result)
                    UDPListener.Client.SendTo(sendBuf, localEndPoint)
                    LogMsg = CStr(Convert.ToInt32(ClientRequest(0)) + 1) & "," & result & ",<EOF>"
                    If TraceRequest Then
                        LogRequest(LogMsg, False)
                    End If
                Loop
            Catch ex As Exception

                result = "Error, " & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.GetType.ToString & vbCrLf & ex.StackTrace
                LogServerException(result)
                Dim sendBuf As Byte() = Encoding.ASCII.GetBytes(result)

                If UDPListener IsNot Nothing AndAlso UDPListener.Client IsNot Nothing Then
                    UDPListener.Client.SendTo(sendBuf, localEndPoint)
                    UDPListener.Close()
                End If


                If TraceRequest AndAlso ClientRequest IsNot Nothing Then
                    LogMsg = "Exception: " & CStr(Convert.ToInt32(ClientRequest(0)) + 1) & result & " With Error code " & ex.Data.ToString & ". Restarted,<EOF>"
                    LogRequest(LogMsg, True)
                End If

                If AutoRecovery Then

                    RecoveryAttempt = RecoveryAttempt + 1

                    result = "Recovery attempt " & RecoveryAttempt & "..."
                    LogServerException(result)
                    If RecoveryAttempt > 3 Then
                        result = "Recovery attempts not successful for UDP Connection. Hence, terminating the program."
                        LogServerException(result)
                        End
                    Else
                        Continue While
                    End If
                Else
                    Exit While
                End If
            End Try

        End While


    End Sub
    Public Sub StartListening()

        ipAddress = ipHostInfo.AddressList(0)
        ReadConfigini()

        If UDP Then
            StartUDP()

        Else
            StartTCP()
        End If
    End Sub

    Public Shared Function LogLicDetails(ByVal User As String, ByVal IP As String, ByVal Product As String, ByVal Action As String) As String
        'Action= Start, Stop, Shut Down, ...
        Dim objlog As System.IO.TextWriter = File.AppendText(App & "\QUAROTO.log")
        Dim MachineName2 As String

        Try
            MachineName2 = IP
            Dim ProductName As String = Product.Substring(Product.IndexOf("\") + 1)
            objlog.WriteLine(Action & ": " & Now.ToLongTimeString & "," & Today.ToLongDateString)
            objlog.WriteLine("User: " & User)
            objlog.WriteLine("Machine Name: " & MachineName2)
            objlog.WriteLine("IP Address: " & IP)
            objlog.WriteLine("Product: " & ProductName)
            objlog.WriteLine("-------------------------------------------------------------------------------")
            objlog.Close()

            'Lets enter into the csv file.
            If BlockAccessFLg Or RestrictUsersFlg Then
                Dim csvLog As System.IO.TextWriter = File.AppendText(App & "\QUAROTO.csv")
                csvLog.WriteLine(Action & ": " & Now.ToLongTimeString & "," & Today.ToLongDateString & "," & User & "," & MachineName2 & "," & IP & "," & ProductName)
                csvLog.Close()
            End If

            Return ""
        Catch ex As Exception
            objlog.WriteLine("Exception in LogLicDetails function in server.vb." & ex.ToString)
            objlog.Close()
            Exit Function
        End Try

    End Function
    Public Shared Function LogListnerDetails(ByVal msg As String) As String

        Dim objLog As System.IO.TextWriter = File.AppendText(App & "\QUAROTO.log")
        Try


            objLog.WriteLine(msg)
            objLog.WriteLine("-------------------------------------------------------------------------------")

            objLog.Close()


            Return ""
        Catch ex As Exception
            objLog.Close()
            Dim ExpLog As System.IO.TextWriter = File.AppendText(App & "\Exception.log")
            ExpLog.WriteLine("Exception in LogListnerDetails function in server.vb." & ex.ToString)
            ExpLog.Close()
            Exit Function
        End Try

    End Function

    Public Shared Function LogServerStartDetails() As String

        Dim strName As String = System.Net.Dns.GetHostName
        Dim objLog As System.IO.TextWriter = File.AppendText(App & "\QUAROTO.log")
        Try

            objLog.WriteLine("QUAROTO Server Started: " & Now.ToLongTimeString & " on " & Today.ToLongDateString & " at " & strName)
            objLog.WriteLine("-------------------------------------------------------------------------------")

            objLog.Close()


            Return ""
        Catch ex As Exception
            objLog.Close()
            Dim ExpLog As System.IO.TextWriter = File.AppendText(App & "\Exception.log")
            ExpLog.WriteLine("Exception in LogServerStartDetails function in server.vb." & ex.ToString)
            ExpLog.Close()
            Exit Function
        End Try

    End Function

    Public Shared Function LogServerShutDetails() As String
        Dim strName As String = System.Net.Dns.GetHostName
        Dim objLog As System.IO.TextWriter = File.AppendText(App & "\QUAROTO.log")
        Try

            objLog.WriteLine("QUAROTO Shut-down: " & Now.ToLongTimeString & ", on " & Today.ToLongDateString & " at " & strName)
            objLog.WriteLine("-------------------------------------------------------------------------------")

            objLog.Close()

            'Log every license still in use as shut down.
            Dim iLcnt As Short
            For iLcnt = 1 To LicenseCount.Length() - 1
                Dim vals() As String
                If Not LicenseCount(iLcnt) = "" Then
                    vals = LicenseCount(iLcnt).Split(",")
                    LogLicDetails(vals(2), vals(0), vals(1), "Shut Down")
                End If
            Next

            Return ""
        Catch ex As Exception
            objLog.Close()
            Dim ExpLog As System.IO.TextWriter = File.AppendText(App & "\Exception.log")
            ExpLog.WriteLine("Exception in LogServerShutDetails function in server.vb." & ex.ToString)
            ExpLog.Close()
            Exit Function
        End Try
    End Function

    Public Shared Function GetLicenseUsageDetails(ByVal ProductName As String) As String
        Dim vals As String
        Dim result As String
        Dim CurrInd As Integer
        Dim licCount As Integer = 0 'no. of licenses presently in use
        'Now lets get the licenses currently in use for this product.
        result = ""
        Dim pvals() As String
        Try
            If UBound(LicenseCount) = 0 Then
                result = ";" & licCount
            End If
            For CurrInd = 1 To LicenseCount.Length() - 1
                vals = LicenseCount(CurrInd)
                If Not vals = "" Then
                    pvals = vals.Split(",")
                    If UBound(pvals) > 1 And pvals(1) = ProductName Then
                        If result.IndexOf(LicenseCount(CurrInd)) = -1 Then
                            result = result & LicenseCount(CurrInd) & ";"
                            licCount = licCount + 1
                        End If
                    End If
                End If
            Next

            If licCount = 0 Then
                result = ";" & licCount

            Else

                result = result & licCount

            End If
        Catch ex As Exception
            result = "Error, Exception in GetLicenseUsageDetails function in server.vb. " & ex.ToString
        End Try
        Return (result)
    End Function

    Public Shared Function LogBorrowDetails(ByVal User As String, ByVal MachineName As String, ByVal Product As String, ByVal Nusers As String, ByVal Action As String) As String
        'Logs license borrowing related actions in the server.
        'Action has value:
        '   License Returned from: after a borrowed license is returned
        '   License Borrowed to: after a license is borrowed

        Dim objBorrowLogger As System.IO.TextWriter = File.AppendText(App & "\QUAROTO.log")
        Try
            Dim ProductName As String = Product.Substring(Product.IndexOf("\") + 1)
            objBorrowLogger.WriteLine(Action & MachineName & " at " & Now.ToLongTimeString & " on " & Today.ToLongDateString)
            objBorrowLogger.WriteLine("User: " & User)
            objBorrowLogger.WriteLine("Product: " & ProductName)
            objBorrowLogger.WriteLine("No. of License(s): " & Nusers)
            objBorrowLogger.WriteLine("-------------------------------------------------------------------------------")
            objBorrowLogger.Close()

            Return ""
        Catch ex As Exception
            objBorrowLogger.Close()
            Dim ExpLog As System.IO.TextWriter = File.AppendText(App & "\Exception.log")
            ExpLog.WriteLine("Exception in LogBorrowDetails function in server.vb." & ex.ToString)
            ExpLog.Close()
            Exit Function
        End Try
    End Function
    Public Shared Function BlockAccess(ByVal UserName As String, ByVal ProductName As String, ByVal IPAddress As String) As String
        Dim cn As New ADODB.Connection
        Dim rs As New ADODB.Recordset

        Dim strPath As String
        Try
            ProductName = ProductName.Substring(ProductName.IndexOf("\") + 1)
            strPath = Compatibility.VB6.Support.GetPath() & "\License.mdb"
            If cn.State = 0 Then cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath & ";Persist Security Info=True", "", "", -1)
            Dim SQL As String
            SQL = "select ClientName, IPAddress, StartDate, ExpiryDate from [" & ProductName.Replace("]", "]]") & "] where ClientName = ? and IPAddress = ?"

            Dim cmd As New ADODB.Command
            cmd.ActiveConnection = cn
            cmd.CommandText = SQL
            cmd.Parameters.Append(cmd.CreateParameter("ClientName", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(UserName)), UserName))
            cmd.Parameters.Append(cmd.CreateParameter("IPAddress", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(IPAddress)), IPAddress))
            rs = cmd.Execute()

            If rs.BOF And rs.EOF Then
                rs.Close()
                cn.Close()
                Return ("OK")

            Else
                rs.Close()
                cn.Close()
                Return "Error, License Access restricted for " & UserName & " with IPAddress " & IPAddress & ". Contact Product Support for details."
            End If

        Catch ex As Exception
            rs.Close()
            cn.Close()
            Return "Error, " & ex.Message
        End Try
    End Function
    Public Shared Function RestrictUsers(ByVal UserName As String, ByVal ProductName As String, ByVal IPAddress As String) As String
        Dim cn As New ADODB.Connection
        Dim rs As New ADODB.Recordset

        Dim strPath As String
        Try
            ProductName = ProductName.Substring(ProductName.IndexOf("\") + 1)
            strPath = Compatibility.VB6.Support.GetPath() & "\License.mdb"
            If cn.State = 0 Then cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath & ";Persist Security Info=True", "", "", -1)
            Dim SQL As String
            SQL = "select ClientName, IPAddress, StartDate, ExpiryDate from [" & ProductName.Replace("]", "]]") & "] where ClientName = ? and IPAddress = ?"

            Dim cmd As New ADODB.Command
            cmd.ActiveConnection = cn
            cmd.CommandText = SQL
            cmd.Parameters.Append(cmd.CreateParameter("ClientName", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(UserName)), UserName))
            cmd.Parameters.Append(cmd.CreateParameter("IPAddress", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(IPAddress)), IPAddress))
            rs = cmd.Execute()

            If rs.BOF And rs.EOF Then
                rs.Close()
                cn.Close()
                Return "Error, License Access is not available for " & UserName & " with IPAddress " & IPAddress & ". Contact Product Support for details."
            Else
                rs.Close()
                cn.Close()
                Return ("OK")
            End If

        Catch ex As Exception
            rs.Close()
            cn.Close()
            Return "Error, " & ex.Message
        End Try
    End Function
    Public Shared Function LogServerException(ByVal msg As String)
        Dim strName As String
        Dim objLog As System.IO.TextWriter = File.AppendText(App & "\QUAROTO.log")
        Try
            strName = System.Net.Dns.GetHostName

            objLog.WriteLine("QUAROTO Exception: " & Now.ToLongTimeString & ", on " & Today.ToLongDateString & " at " & strName)
            objLog.WriteLine("-------------------------------------------------------------------------------")
            objLog.WriteLine(msg)
            objLog.WriteLine("-------------------------------------------------------------------------------")

            objLog.Close()
        Catch ex As Exception
            objLog.Close()
            Dim ExpLog As System.IO.TextWriter = File.AppendText(App & "\Exception.log")
            ExpLog.WriteLine("Exception in LogServerException function in server.vb." & ex.ToString)
            ExpLog.Close()
        End Try

    End Function

    Public Shared Function GetDesc(ByVal RCode As Integer) As String
        If RCode = TERM Then
            Return "Terminate"
        ElseIf RCode = TERM + 1 Then
            Return "Ternimated"
        ElseIf RCode = RELEASE_LICENSE Then
            Return "Release License"
        ElseIf RCode = RELEASE_LICENSE + 1 Then
            Return "License released"
        ElseIf RCode = CHECK_CONNECTION Then
            Return "Check Connection"
        ElseIf RCode = CHECK_CONNECTION + 1 Then
            Return "Connected"
        ElseIf RCode = CHECK_PRODUCT Then
            Return "Check Product"
        ElseIf RCode = CHECK_PRODUCT + 1 Then
            Return "Product checked"
        ElseIf RCode = GENERATE_PRODUCTKEY Then
            Return "Generate Product Key"
        ElseIf RCode = GENERATE_PRODUCTKEY + 1 Then
            Return "Generated"
        ElseIf RCode = INSTALL_LICENSE Then
            Return "Install License start"
        ElseIf RCode = INSTALL_LICENSE + 1 Then
            Return "Insall License end"
        ElseIf RCode = CHECK_LICENSE Then
            Return "Check License"
        ElseIf RCode = CHECK_LICENSE + 1 Then
            Return "Checked"
        ElseIf RCode = GETLICENSE_INFO Then
            Return "License Info"
        ElseIf RCode = GETLICENSE_INFO + 1 Then
            Return "Info provided"
        ElseIf RCode = RENEW_LICENSE Then
            Return "Renew start"
        ElseIf RCode = RENEW_LICENSE + 1 Then
            Return "Renew end"
        ElseIf RCode = GETPRODUCTKEY Then
            Return "Get Product Key"
        ElseIf RCode = GETPRODUCTKEY + 1 Then
            Return "Product Key sent"
        ElseIf RCode = ANALYZELICENSE Then
            Return "Analyze License"
        ElseIf RCode = ANALYZELICENSE + 1 Then
            Return "Analyzed"
        ElseIf RCode = LICENSE_USAGE_DETAILS Then
            Return "Get usage details"
        ElseIf RCode = LICENSE_USAGE_DETAILS + 1 Then
            Return "Usage details sent"
        ElseIf RCode = DELETE_LICENSE Then
            Return "Delete License"
        ElseIf RCode = DELETE_LICENSE + 1 Then
            Return "License deleted"
        ElseIf RCode = VIEWLOG Then
            Return "View log start"
        ElseIf RCode = VIEWLOG + 1 Then
            Return "View log end"
        ElseIf RCode = MACHINE_INFO Then
            Return "Machine Info"
        ElseIf RCode = MACHINE_INFO + 1 Then
            Return "Machine Info sent"
        ElseIf RCode = DELETE_REMOTE_LICENSE Then
            Return "Delete Remote License"
        ElseIf RCode = DELETE_REMOTE_LICENSE + 1 Then
            Return "Remote License deleted"
        ElseIf RCode = REGISTER_CLIENT_INFO Then
            Return "Register Client Info"
        ElseIf RCode = REGISTER_CLIENT_INFO + 1 Then
            Return "Client info registered"
        ElseIf RCode = ISSUE_REGID Then
            Return "Issue Reg. ID"
        ElseIf RCode = ISSUE_REGID + 1 Then
            Return "Reg. Id issued"
        ElseIf RCode = IS_RENEW_POSSIBLE Then
            Return "Is Renew Possible"
        ElseIf RCode = IS_RENEW_POSSIBLE + 1 Then
            Return "Renewed"
        ElseIf RCode = CHECK_BORROWED Then
            Return "Check Borrow"
        ElseIf RCode = CHECK_BORROWED + 1 Then
            Return "Borrow checked"
        ElseIf RCode = BORROW_LICENSE Then
            Return "Borrow License"
        ElseIf RCode = BORROW_LICENSE + 1 Then
            Return "License Borrowed"
        ElseIf RCode = REGISTER_BORROW Then
            Return "Register Borrow"
        ElseIf RCode = REGISTER_BORROW + 1 Then
            Return "Registered"
        ElseIf RCode = RETURN_BORROW Then
            Return "Return License Borrowed"
        ElseIf RCode = RETURN_BORROW + 1 Then
            Return "Returned"
        ElseIf RCode = BORROW_LICENSE_DETAILS Then
            Return "Borrowed Info"
        ElseIf RCode = BORROW_LICENSE_DETAILS + 1 Then
            Return "Info sent"
        ElseIf RCode = IS_BORROWED Then
            Return "Is borrwed"
        ElseIf RCode = IS_BORROWED + 1 Then
            Return "Responded"
        ElseIf RCode = REGISTER_BORROW_DETAILS Then
            Return "Register Borrow info"
        ElseIf RCode = REGISTER_BORROW_DETAILS + 1 Then
            Return "Registered info"
        ElseIf RCode = RETURN_BORROWED_LICENSE Then
            Return "Return Borrowed license"
        ElseIf RCode = RETURN_BORROWED_LICENSE + 1 Then
            Return "Returned Borrowed license"
        ElseIf RCode = INSTALL_BORROWED_LICENSE Then
            Return "Install Borrowed"
        ElseIf RCode = INSTALL_BORROWED_LICENSE + 1 Then
            Return "Installed Borrowed"
        ElseIf RCode = DELETE_BORROWED_LICENSE Then
            Return "Delete Borrowed license"
        ElseIf RCode = DELETE_BORROWED_LICENSE + 1 Then
            Return "Response sent"
        ElseIf RCode = GET_BORROWED_INFO Then
            Return "Get Borrowed Info"
        ElseIf RCode = GET_BORROWED_INFO + 1 Then
            Return "Borrowed Info sent"
        ElseIf RCode = GET_BORROWED_LIST Then
            Return "Borrow List"
        ElseIf RCode = GET_BORROWED_LIST + 1 Then
            Return "Borrow list sent"
        ElseIf RCode = GET_ANALYSIS_RESULTS Then
            Return "Analyze results"
        ElseIf RCode = GET_ANALYSIS_RESULTS + 1 Then
            Return "Results sent"
        ElseIf RCode = GET_FULL_DETAILS Then
            Return "Get Complete Details"
        ElseIf RCode = GET_FULL_DETAILS + 1 Then
            Return "Details sent"
        ElseIf RCode = DELETE_LOG Then
            Return "Delete log start"
        ElseIf RCode = DELETE_LOG + 1 Then
            Return "Delete log end"
        ElseIf RCode = TROUBLE_SHOOT_INFO Then
            Return "Troubleshoot start"
        ElseIf RCode = TROUBLE_SHOOT_INFO + 1 Then
            Return "Troubleshoot end"
        ElseIf RCode = DIAGNOSE Then
            Return "Diagnose start"
        ElseIf RCode = DIAGNOSE + 1 Then
            Return "Diagnose end"
        Else
            Return "Unknown command"
        End If

    End Function

    Public Shared Function LogRequest(ByVal data As String, ByVal PrintStamp As Boolean)
        Dim objLog As System.IO.TextWriter = File.AppendText(App & "\Trace.log")
        Dim strName As String = System.Net.Dns.GetHostName

        Try
            Dim result As String = data.Substring(0, data.IndexOf("<EOF>"))
            Dim RCode As Integer = Convert.ToInt32(data.Substring(0, data.IndexOf(",")))
            Dim ReqDesc As String = GetDesc(RCode)
            If Not result.IndexOf(",") = -1 Then
                ReqDesc = ReqDesc & "," & result.Substring(result.IndexOf(",") + 1)
            End If
            If PrintStamp = True Then
                objLog.WriteLine("-------------------------------------------------------------------------------")
                objLog.WriteLine(Now.ToLongTimeString & ", " & Today.ToLongDateString & " at " & strName)
                objLog.WriteLine("-------------------------------------------------------------------------------")
            End If
            objLog.WriteLine(ReqDesc)
            objLog.Close()
        Catch ex As Exception
            objLog.Close()
            Dim ExpLog As System.IO.TextWriter = File.AppendText(App & "\Exception.log")
            ExpLog.WriteLine("Exception in LogRequest function in server.vb." & ex.ToString)
            ExpLog.Close()
        End Try
    End Function

    Public Function Main() As Integer
        StartListening()

        Return 0
    End Function

End Class
