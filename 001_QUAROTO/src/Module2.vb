' Answers license requests against the Windows registry: each product has a key under
' HKEY_LOCAL_MACHINE named by the product, and its "Pkey" value names a companion key under
' HKEY_CLASSES_ROOT. Functions read these values with "Nil" standing for a missing value, tell
' local, borrowed and lent-out licenses apart, hand the real work to the shared
' LicenseManagerClass instance and flatten its results into comma-separated strings. Failures come
' back as strings that start with "Error," instead of as exceptions. The six-argument CheckLicense
' overwrites the shared MACAddress and MachineIP that later calls read. main starts the socket
' listener, and client registrations go to a Jet database file and are answered by email.
Imports Microsoft.Win32
Imports Manager
Imports System.Net
Imports System.Threading
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Net.Mail
Imports Microsoft.VisualBasic.Compatibility


Module Module2

    ''' <summary>
    ''' One license engine instance is shared by every function here, so any state it holds, such as
    ''' the current date and time set by CheckLicense, carries over between requests.
    ''' </summary>
    Public License As New Manager.LicenseManagerClass()
    ''' <summary>
    ''' These initializers run when the module is first used, so the DNS lookups and the MAC query
    ''' happen once, at startup.
    ''' </summary>
    Public ipHostInfo As System.Net.IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
    Public ipAdd As IPAddress
    Public MachineIP As String
    ''' <summary>
    ''' This starts as the local adapter address, but the six-argument CheckLicense replaces it with
    ''' the caller's value, and every later Validate, Install or Diagnose call uses whatever was
    ''' stored last.
    ''' </summary>
    Public MACAddress As String = License.MACAdd()
    Public MachineName As String = Dns.GetHostName()
    Public hid As String
    Public Product As String
    Public ProductDesc As String = "DALTATO License Manager"
    Public ProductVersion As String = "10.xx"


    'Mode
    Public Const TERM As Integer = -49999
    ''' <summary>
    ''' These are request mode codes. Within this module only CHECK_PRODUCT, INSTALL_LICENSE,
    ''' REGISTER_BORROW and RETURN_BORROW are used, and each is offset by 1 or 2 before it is passed
    ''' to Encode.
    ''' </summary>
    Public Const RELEASE_LICENSE As Integer = 0
    Public Const CHECK_CONNECTION As Integer = 10
    Public Const CHECK_PRODUCT As Integer = 20
    Public Const GENERATE_PRODUCTKEY As Integer = 30
    Public Const INSTALL_LICENSE As Integer = 40
    Public Const CHECK_LICENSE As Integer = 50
    Public Const GETLICENSE_INFO As Integer = 60
    Public Const RENEW_LICENSE As Integer = 70
    Public Const GETPRODUCTKEY As Integer = 80
    Public Const ANALYZELICENSE As Integer = 90
    Public Const LICENSE_USAGE_DETAILS As Integer = 100
    Public Const DELETE_LICENSE As Integer = 110
    Public Const VIEWLOG As Integer = 120
    Public Const MACHINE_INFO As Integer = 130
    Public Const DELETE_REMOTE_LICENSE As Integer = 140
    Public Const REGISTER_CLIENT_INFO As Integer = 150
    Public Const ISSUE_REGID As Integer = 160
    Public Const IS_RENEW_POSSIBLE As Integer = 170

    'BorrowLicense
    Public Const CHECK_BORROWED As Integer = 1000
    Public Const BORROW_LICENSE As Integer = 2000
    Public Const REGISTER_BORROW As Integer = 3000
    Public Const RETURN_BORROW As Integer = 4000
    Public Const BORROW_LICENSE_DETAILS As Integer = 2600
    Public Const IS_BORROWED As Integer = 1600
    Public Const REGISTER_BORROW_DETAILS As Integer = 3600
    Public Const RETURN_BORROWED_LICENSE As Integer = 4600
    Public Const INSTALL_BORROWED_LICENSE As Integer = 4700
    Public Const DELETE_BORROWED_LICENSE As Integer = 4800
    Public Const GET_BORROWED_INFO As Integer = 4900
    Public Const GET_BORROWED_LIST As Integer = 4950
    Public Const GET_ANALYSIS_RESULTS As Integer = 5000

    'Licrelease.vb
    Public Const GET_FULL_DETAILS As Integer = 9000
    Public Const DELETE_LOG As Integer = 9001

    'Licdiagnose.vb
    Public Const TROUBLE_SHOOT_INFO As Integer = 9100
    Public Const DIAGNOSE As Integer = 9110


    ''' <summary>
    ''' App is the application folder, where the log, config.ini and License.mdb are read. SysPath
    ''' is the Windows system folder, where the hidden borrow marker files are kept.
    ''' </summary>
    Public App As String = VB6.GetPath
    Public SysPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.System)


   
    ''' <summary>
    ''' Validates a license using a date and time supplied by the caller instead of the local clock.
    ''' If the companion key has a BrIPAd value, the license counts as borrowed and goes to
    ''' ValidateBorrowed; otherwise it goes to Validate.
    ''' </summary>
    Function CheckLicense(ByVal ProductName As String, ByVal ProductCode As Int16, ByVal CurrentDate As String, ByVal CurrentTime As String, ByVal IPAd As String, ByVal MacAd As String) As String
        Try
            Dim Dt() As String
            Dim sep As Char = ":"
            ' Both strings are colon-separated and parsed as year:month:day and
            ' hour:minute:second. For example, "10:30:15" becomes TimeSerial(10, 30, 15). If a
            ' string has fewer than three parts, the array index throws and the Catch returns the
            ' message.
            Dt = CurrentDate.Split(sep)
            License.CurrentDate = DateSerial(Dt(0), Dt(1), Dt(2))
            Dim Tmt() As String
            Tmt = CurrentTime.Split(sep)
            License.CurrentTime = TimeSerial(Tmt(0), Tmt(1), Tmt(2))
            License.CurrentDateTime = CDate(License.CurrentDate & " " & License.CurrentTime)
            ' These assignments overwrite module-wide state, so the two-argument overload and all
            ' later calls use this caller's addresses until they are overwritten again.
            MACAddress = MacAd
            MachineIP = IPAd
            Dim hid As String
            ' OpenSubKey returns Nothing for an unknown product, so the GetValue chained onto it
            ' throws and the Catch turns that into an "Error, ..." string.
            hid = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString
            Dim ActivationKey As String
            ActivationKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            Dim Pkey As String
            Pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            If ActivationKey = "Nil" Then Return ("Error, " & "Activation Key not installed yet.")
            ' VB's Or evaluates both sides. The HKEY_CLASSES_ROOT lookup therefore runs even when
            ' Pkey is "Nil", and either condition alone reports the product data as damaged.
            If Pkey = "Nil" Or IsNothing(Registry.ClassesRoot.OpenSubKey(Pkey)) Then Return ("Error, " & "Product Information altered/damaged. Use Diagnose to produce report")
            Dim BrIPAd As String
            BrIPAd = Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("BrIPAd", "Nil").ToString
            If BrIPAd <> "Nil" Then
                Return (License.ValidateBorrowed(ProductName, ProductCode))
            Else
                Return (License.Validate(ProductName, MACAddress, MachineIP, ProductCode))
            End If
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Does the same as the overload above, but it does not set a date and time on the engine and
    ''' it uses the MACAddress and MachineIP left by the last caller or by startup.
    ''' </summary>
    Function CheckLicense(ByVal ProductName As String, ByVal ProductCode As Int16) As String
        Try
            Dim hid As String
            hid = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString
            Dim ActivationKey As String
            ActivationKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            Dim Pkey As String
            Pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            If ActivationKey = "Nil" Then Return ("Error, " & "Activation Key not installed yet.")
            If Pkey = "Nil" Or IsNothing(Registry.ClassesRoot.OpenSubKey(Pkey)) Then Return ("Error, " & "Product Information altered/damaged. Use Diagnose to produce report")
            Dim BrIPAd As String
            BrIPAd = Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("BrIPAd", "Nil").ToString
            If BrIPAd <> "Nil" Then
                Return (License.ValidateBorrowed(ProductName, ProductCode))
            Else
                Return (License.Validate(ProductName, MACAddress, MachineIP, ProductCode))
            End If
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns Encode(21) when the product key exists and holds an Activation Key, and Encode(22)
    ''' when either is missing. Because Encode adds a random part, the caller has to decode the
    ''' first hex digits instead of comparing whole strings.
    ''' </summary>
    Function CheckProduct(ByVal ProductName As String) As String
        Try
            Dim ActivationKey As String
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then Return (Encode(CHECK_PRODUCT + 2))
            ActivationKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            If ActivationKey = "Nil" Then Return (Encode(CHECK_PRODUCT + 2))
            Return (Encode(CHECK_PRODUCT + 1))
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Calling this more than once returns the same result: an existing Host ID is returned as it
    ''' is, and a new one is generated only when none is stored yet.
    ''' </summary>
    Function GenerateProductKey(ByVal ProductName As String, ByVal ProductCode As Int16) As String
        Try
            Dim hid As String
            If Not IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then
                hid = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString
                Dim ActivationKey As String
                ActivationKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
                If hid <> "Nil" Then 'Return the product key if it is already generated
                    Return (hid)
                End If
            End If
            ' The engine returns the literal "True" on success and writes the new Host ID to the
            ' registry itself, so the ID is read back from there. Any other reply is passed to the
            ' caller unchanged.
            Dim ret_hid As String = License.GenerateProductKey(ProductName, MACAddress, MachineIP, MachineName, ProductCode)
            If ret_hid = "True" Then
                Dim Pkey As String
                Pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("pkey", "Nil").ToString
                ' Registry value names are not case-sensitive, so "pkey" reads the same value as
                ' "Pkey". The product version is stamped into the companion key only when that key
                ' is named.
                If Pkey <> "Nil" Then Registry.ClassesRoot.OpenSubKey(Pkey, True).SetValue("Version", ProductVersion)
                hid = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString
                Return (hid)
            Else
                Return (ret_hid)
            End If
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Installs an activation key only for a locally generated product key. Products that are
    ''' missing, products without a Host ID and borrowed products are refused before the engine is
    ''' called.
    ''' </summary>
    Function InstallLicense(ByVal ProductName As String, ByVal ActivationKey As String) As String
        Try
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then
                Return ("Error, " & "Product info is not available. Cannot install Activation Key.")
            End If
            Dim ProductKey As String
            ProductKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString
            Dim pkey As String
            pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            Dim BrIp As String
            ' If Pkey is "Nil" or the companion key is missing, OpenSubKey returns Nothing and
            ' GetValue throws. That exception ends up as an "Error, ..." reply.
            BrIp = Registry.ClassesRoot.OpenSubKey(pkey).GetValue("BrIpad", "Nil").ToString
            Dim AcKey As String
            AcKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            If ProductKey = "Nil" Then
                Return ("Error, " & "ProductKey is not available. Cannot install Activation Key.")
            End If
            ' And binds tighter than Or, and a missing Host ID has already returned above, so in
            ' practice only a BrIpad value reaches this refusal.
            If (ProductKey = "Nil") And AcKey <> "Nil" Or BrIp <> "Nil" Then
                Return ("Error, " & "Cannot install activation key for borrowed license")
            End If
            Dim InstallFlag As String
            InstallFlag = License.Install(MACAddress, MachineIP, ProductName, ActivationKey, ProductKey)
            ' The engine's success reply is compared without regard to case. Any other text,
            ' including its own error messages, is sent back to the caller unchanged.
            If InstallFlag.ToUpper = "TRUE" Then
                Return (Encode(INSTALL_LICENSE + 1))
            Else
                Return (InstallFlag)
            End If
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Hides a status code in a short hex string. For example, x = 21 gives Hex(44) = "2C", a
    ''' random value of 15 gives "F", and the length of "2C" gives "2", so the result is "2CF2". The
    ''' random part is 1 to 60, so it takes one or two hex digits. The final digit tells a decoder
    ''' how many leading characters hold the code.
    ''' </summary>
    Function Encode(ByVal x As Integer) As String
        ' Randomize reseeds the generator from the system timer on every call, so the middle part
        ' changes between calls.
        Randomize()
        Dim code As Integer = Int(60 * Rnd() + 1)
        Dim code1 As String = Hex(x + 23)
        Dim code2 As String = Hex(code)
        Dim code3 As String = Len(code1)
        Return (code1 & code2 & code3)
    End Function

    ''' <summary>
    ''' Returns the stored user-count string without decoding it. The value is read from the
    ''' companion key when the product is borrowed or lent out (BrIPAd, Borrowed or QidBin is
    ''' present), and from the product key otherwise.
    ''' </summary>
    Function GetNumUsers(ByVal ProductName As String) As String
        Try
            Dim hid As String
            hid = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString
            Dim ActivationKey As String
            ActivationKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            Dim Pkey As String
            Pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            Dim BrIPAd As String
            BrIPAd = Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("BrIPAd", "Nil").ToString
            Dim Borrowed As String
            Borrowed = Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("Borrowed", "Nil").ToString
            Dim QidBin As String
            QidBin = Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("QidBin", "Nil").ToString
            If BrIPAd <> "Nil" Or Borrowed <> "Nil" Or QidBin <> "Nil" Then
                Dim MpUsr As String
                MpUsr = Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("MPUSr", "Nil").ToString
                Return (MpUsr)
            Else
                Dim MpUsr As String
                MpUsr = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("MPUSr", "Nil").ToString
                Return (MpUsr)
            End If
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Both the Borrowed registry value and the hidden marker file must exist for "1001". Either
    ''' one alone, or neither, gives "1002".
    ''' </summary>
    Function IsBorrowed5xx(ByVal ProductName As String) As String
        Try
            Dim Pkey As String
            Pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            Dim Bor As String
            Bor = Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("Borrowed", "Nil").ToString
            If Bor <> "Nil" And IO.File.Exists(SysPath & "\" & Pkey & ".ini") Then
                Return ("1001")
            Else
                Return ("1002")
            End If
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Collects what another machine needs to borrow from this license. It returns five
    ''' comma-separated fields: activation key, Pkey, Plicense, Busr and the decoded user count.
    ''' Borrowed licenses and licenses without an activation key cannot be lent.
    ''' </summary>
    Function BorrowLicenseDetails(ByVal ProductName As String) As String
        Try
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then
                Return ("Error, Product information not available to borrow")
            End If
            Dim ActivationKey As String
            ActivationKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            Dim HostId As String
            HostId = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host Id", "Nil").ToString
            Dim Pkey As String
            Pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            Dim Plicense As String
            Plicense = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Plicense", "Nil").ToString
            Dim Busr As String
            Busr = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Busr", "Nil").ToString
            Dim QidBin As String
            QidBin = Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("QidBIn", "Nil").ToString

            ' A product that has an activation key but no Host ID is treated as borrowed, both
            ' here and elsewhere in this module. Only a locally generated license can be lent
            ' onward.
            If (HostId = "Nil") And ActivationKey <> "Nil" Then
                Return ("Error, Cannot borrow from borrowed license")
            End If
            If ActivationKey = "Nil" Then
                Return ("Error, Activation Key is not available. Cannot borrow.")
            End If
            If Plicense = "Nil" Or Pkey = "Nil" Then
                Return ("Error, " & "Product Information altered/damaged. Use Diagnose to produce report")
            End If

            Dim FmUsers As Long
            Dim UserStr As String
            ' After a first loan, the companion key holds the current user count. Before any loan,
            ' the count is taken from the product key.
            If QidBin <> "Nil" Then
                UserStr = Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("Mpusr", "Nil").ToString
            Else
                UserStr = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Mpusr", "Nil").ToString
            End If
            ' The stored hex count is decoded by subtracting 4844, since -(1234 + 4844) + 1234
            ' equals -4844. For example, "12F6" is 4854, which gives 10. A "Nil" count does not
            ' parse as hex, so it throws and ends up as an error string.
            FmUsers = CLng("&H" & UserStr) - (1234 + 4844) + 1234

            Return (ActivationKey & "," & Pkey & "," & Plicense & "," & Busr & "," & FmUsers)
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates an empty hidden marker file named after the given key and backdates its timestamps.
    ''' The creation time is set to 55 days ago and the last write time to 53 days, 2 hours, 30
    ''' minutes and 22 seconds ago. The return value is always an empty string.
    ''' </summary>
    Function CreateTempBorrowFile(ByVal pkey As String) As String
        Dim NowDt As Date = Now
        Dim newspan As New TimeSpan(55, 0, 0, 0)
        NowDt = NowDt.Subtract(newspan)
        ' File number 1 is also used by SendEmail. The file is closed right away, so the number is
        ' free again before anything else runs.
        FileOpen(1, SysPath & "\" & pkey & ".ini", OpenMode.Output, OpenAccess.Write)
        FileClose(1)
        IO.File.SetAttributes(SysPath & "\" & pkey & ".ini", IO.FileAttributes.Hidden)
        IO.File.SetAttributes(SysPath & "\" & pkey & ".ini", IO.FileAttributes.System)
        IO.File.SetCreationTime(SysPath & "\" & pkey & ".ini", NowDt)
        newspan = New TimeSpan(53, 2, 30, 22)
        NowDt = Now.Subtract(newspan)
        IO.File.SetLastWriteTime(SysPath & "\" & pkey & ".ini", NowDt)
        Return ("")
    End Function

    ''' <summary>
    ''' Records, on the lending machine, one loan to a client in slot IQid. It writes the slot's
    ''' BorrowedTo, ExpDt and NUsers values, appends a flag to QidBin, stores the remaining user
    ''' count and Busr, and creates the slot's marker file.
    ''' </summary>
    Function RegisterBorrowDetails(ByVal ProductName As String, ByVal ExpDt As String, ByVal ModUsers As String, ByVal ClientMachineName As String, ByVal RemoteBusr As String, ByVal RemoteBrQID As String, ByVal BrUsers As String) As String
        Try
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then
                Return ("Error, Product information not available to borrow")
            End If
            Dim Pkey As String
            Pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            If Pkey = "Nil" Then Return ("Error, " & "Product Information altered/damaged. Use Diagnose to produce report")
            Dim QidBin As String
            QidBin = Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("QidBin", "Nil").ToString
            ' On the first loan QidBin is absent, so it starts from an empty string. After that,
            ' each loan appends one "1" character.
            If QidBin = "Nil" Then QidBin = ""
            Dim IQid As Int16
            ' The slot number is decoded the same way as the user count. For example, "12EE" is
            ' 4846, which gives slot 2, so the values become "BorrowedTo2", "ExpDt2" and "NUsers2"
            ' and the file becomes "<Pkey>2.ini". A slot above 32767 overflows Int16 and throws.
            IQid = CLng("&H" & RemoteBrQID) - (1234 + 4844) + 1234
            Registry.ClassesRoot.OpenSubKey(Pkey, True).SetValue("BorrowedTo" & IQid, ClientMachineName)
            Registry.ClassesRoot.OpenSubKey(Pkey, True).SetValue("ExpDt" & IQid, ExpDt)
            Registry.ClassesRoot.OpenSubKey(Pkey, True).SetValue("NUsers" & IQid, BrUsers)
            ' GetBorrowedList and ReturnBorrowedLicense read slot n from character n of QidBin, so
            ' slot numbers are expected to match the flag's 1-based position in this string.
            Registry.ClassesRoot.OpenSubKey(Pkey, True).SetValue("QIdBin", QidBin & "1")
            Registry.ClassesRoot.OpenSubKey(Pkey, True).SetValue("MPusr", ModUsers)
            Registry.LocalMachine.OpenSubKey(ProductName, True).SetValue("Busr", RemoteBusr)
            CreateTempBorrowFile(Pkey & IQid)
            Return (Encode(REGISTER_BORROW + 1))
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Undoes a borrow on the machine that holds the borrowed copy. It removes the Register and
    ''' Borrowed values, the "Borrowed To" value and the marker file, then lets the engine update
    ''' the returned user count.
    ''' </summary>
    Function ReturnBorrowed5xx(ByVal ProductName As String, ByVal NUsrRet As String) As String
        Try
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then
                Return ("Error, Product information not available to return license")
            End If
            Dim pkey As String
            pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            If pkey = "Nil" Then Return ("Error, " & "Product Information altered/damaged. Use Diagnose to produce report")
            Dim IsReg As String
            ' The key is opened writable on every access because DeleteValue fails on a read-only
            ' RegistryKey. Each value is checked first because DeleteValue throws when the name
            ' does not exist.
            IsReg = Registry.ClassesRoot.OpenSubKey(pkey, True).GetValue("Register", "Nil").ToString
            If IsReg <> "Nil" Then Registry.ClassesRoot.OpenSubKey(pkey, True).DeleteValue("Register")
            Dim Bor As String
            Bor = Registry.ClassesRoot.OpenSubKey(pkey, True).GetValue("Borrowed", "Nil").ToString
            If Bor <> "Nil" Then Registry.ClassesRoot.OpenSubKey(pkey, True).DeleteValue("Borrowed")
            Dim ChkBor As String
            ChkBor = Registry.LocalMachine.OpenSubKey(ProductName, True).GetValue("Borrowed To", "Nil").ToString
            If ChkBor <> "Nil" Then Registry.LocalMachine.OpenSubKey(ProductName, True).DeleteValue("Borrowed To")
            If IO.File.Exists(SysPath & "\" & pkey & ".ini") Then IO.File.Delete(SysPath & "\" & pkey & ".ini")
            Dim RetVal As String
            RetVal = License.UpdateRetLic(ProductName, NUsrRet)
            ' Any reply that contains "Error" stops here, after the local markers are already
            ' gone. A "Remove" reply also clears the lending state: QidBin, Busr and the stored
            ' user count.
            If RetVal.IndexOf("Error") <> -1 Then
                Return (RetVal)

            ElseIf RetVal = "Remove" Then
                Dim QidBin As String
                QidBin = Registry.ClassesRoot.OpenSubKey(pkey, True).GetValue("QidBin", "Nil").ToString
                If QidBin <> "Nil" Then Registry.ClassesRoot.OpenSubKey(pkey, True).DeleteValue("QidBin")
                Dim Busr As String
                Busr = Registry.LocalMachine.OpenSubKey(ProductName, True).GetValue("Busr", "Nil").ToString
                If Busr <> "Nil" Then Registry.LocalMachine.OpenSubKey(ProductName, True).DeleteValue("Busr")
                Dim MpUsr As String
                MpUsr = Registry.ClassesRoot.OpenSubKey(pkey, True).GetValue("MPusr", "Nil").ToString
                If MpUsr <> "Nil" Then Registry.ClassesRoot.OpenSubKey(pkey, True).DeleteValue("Mpusr")
            End If
            Return (Encode(RETURN_BORROW + 1))
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Frees one loan slot on the lending machine. It deletes the slot's three values, sets that
    ''' slot's QidBin flag to "0", removes the slot's marker file and lets the engine take back the
    ''' returned users.
    ''' </summary>
    Function ReturnBorrowedLicense(ByVal ProductName As String, ByVal NUsrRet As String, ByVal BrQid As String) As String
        Try
            Dim Iqid As Int16
            ' The slot is decoded from hex minus 4844, as in RegisterBorrowDetails. For example,
            ' "12ED" gives slot 1.
            Iqid = CLng("&H" & BrQid) - (1234 + 4844) + 1234
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then
                Return ("Error, Product information not available to return license")
            End If
            Dim pkey As String
            pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            If pkey = "Nil" Then Return ("Error, " & "Product Information altered/damaged. Use Diagnose to produce report")
            Dim QidBin As String
            QidBin = Registry.ClassesRoot.OpenSubKey(pkey).GetValue("QidBin", "Nil").ToString
            If QidBin = "Nil" Then Return ("Error, " & "Borrowed Product Information altered/damaged. Use Diagnose to produce report")
            Dim BrTo As String
            BrTo = Registry.ClassesRoot.OpenSubKey(pkey, True).GetValue("BorrowedTo" & Iqid, "Nil").ToString
            If BrTo <> "Nil" Then Registry.ClassesRoot.OpenSubKey(pkey, True).DeleteValue("BorrowedTo" & Iqid)
            Dim BrTill As String
            BrTill = Registry.ClassesRoot.OpenSubKey(pkey, True).GetValue("ExpDt" & Iqid, "Nil").ToString
            If BrTill <> "Nil" Then Registry.ClassesRoot.OpenSubKey(pkey, True).DeleteValue("ExpDt" & Iqid)
            Dim NUsers As String
            NUsers = Registry.ClassesRoot.OpenSubKey(pkey, True).GetValue("NUsers" & Iqid, "Nil").ToString
            If NUsers <> "Nil" Then Registry.ClassesRoot.OpenSubKey(pkey, True).DeleteValue("NUsers" & Iqid)
            ' These two lines replace the flag for this slot with "0" while keeping the string
            ' length. For example, "111" with slot 2 becomes "101". A slot of 0 or one beyond the
            ' string throws here, after the slot's values have already been deleted.
            QidBin = QidBin.Remove(Iqid - 1, 1)
            QidBin = QidBin.Insert(Iqid - 1, "0")
            Registry.ClassesRoot.OpenSubKey(pkey, True).SetValue("QIdBin", QidBin)
            If IO.File.Exists(SysPath & "\" & pkey & Iqid & ".ini") Then IO.File.Delete(SysPath & "\" & pkey & Iqid & ".ini")
            Dim RetVal As String
            RetVal = License.UpdateRetLic(ProductName, NUsrRet)
            If RetVal.IndexOf("Error") <> -1 Then
                Return (RetVal)

            ElseIf RetVal = "Remove" Then
                QidBin = Registry.ClassesRoot.OpenSubKey(pkey, True).GetValue("QidBin", "Nil").ToString
                If QidBin <> "Nil" Then Registry.ClassesRoot.OpenSubKey(pkey, True).DeleteValue("QidBin")
                Dim Busr As String
                Busr = Registry.LocalMachine.OpenSubKey(ProductName, True).GetValue("Busr", "Nil").ToString
                If Busr <> "Nil" Then Registry.LocalMachine.OpenSubKey(ProductName, True).DeleteValue("Busr")
                Dim MpUsr As String
                MpUsr = Registry.ClassesRoot.OpenSubKey(pkey, True).GetValue("MPusr", "Nil").ToString
                If MpUsr <> "Nil" Then Registry.ClassesRoot.OpenSubKey(pkey, True).DeleteValue("Mpusr")
            End If
            Return (Encode(RETURN_BORROW + 1))
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The product name is ignored. The reply is the current MAC, the IP and the local date and
    ''' time, formatted by the current culture.
    ''' </summary>
    Function GetLicenseInfo(ByVal ProductName As String) As String
        Try
            Return (MACAddress & "," & MachineIP & "," & Now)
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This is the program entry point. All further work is driven by the socket listener once
    ''' StartListening is called.
    ''' </summary>
    Sub main()
        Dim thd As System.Threading.Thread
        thd = Thread.CurrentThread
        Dim thdName = thd.Name
        Dim listenerObj As New slistener
        listenerObj.StartListening()
    End Sub


    ''' <summary>
    ''' Returns "Nil" when the product is missing, has no activation key or Host ID, or is borrowed
    ''' (BRIPAD is set). It also returns "Nil" when the engine answers "false". Otherwise it returns
    ''' the engine's error or the Host ID.
    ''' </summary>
    Function RenewLicense(ByVal ProductName As String) As String
        Try
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then Return ("Nil")
            Dim AcKey As String
            AcKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            Dim Pkey As String
            ' Despite its name, Pkey holds the Host ID here. PKey1 holds the companion key name.
            Pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString
            Dim PKey1 As String
            PKey1 = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            Dim BrIpad As String
            BrIpad = Registry.ClassesRoot.OpenSubKey(PKey1).GetValue("BRIPAD", "Nil").ToString
            If AcKey = "Nil" Or BrIpad <> "Nil" Or Pkey = "Nil" Then Return ("Nil")
            Dim ret As String = License.RenewLicense(ProductName)
            If ret.IndexOf("Error") <> -1 Then
                Return (ret)
            ElseIf ret.ToLower = "false" Then
                Return ("Nil")
            Else
                Return (Pkey)
            End If
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds a display string from the engine's analysis. Entries 1 to UBound-1 are kept, so the
    ''' first and last are dropped. From each entry, only the text after the first colon is taken.
    ''' The result starts with a space and ends with a comma.
    ''' </summary>
    Function AnalyseLicense(ByVal ProductName As String) As String
        Try
            Dim str() As String
            Dim AnRes(9) As String
            Dim RemStr As String = " "
            Dim Pkey As String
            Dim AcKey As String
            Pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString
            AcKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            If Pkey = "Nil" Or AcKey = "Nil" Then Return ("Error, " & "ProductKey or Activation Key not available")
            AnRes = License.Analyse(ProductName)
            ' Unlike GetAnalysisResults, only the word "Error" is returned here, without the
            ' engine's detail text.
            If AnRes(0) = "Error" Then Return (AnRes(0))
            Dim Item As Integer
            For Item = 1 To UBound(AnRes) - 1
                ' Only part 1 of the split is used, so any text after a second colon is dropped.
                ' For example, "Users:5" contributes "5".
                str = AnRes(Item).Split(":")
                ' When the listener's BlockAccessFLg is set, the last kept entry is masked as
                ' "XXX". For example, if UBound is 5, entries 1 to 4 are kept and entry 4 is
                ' masked.
                If slistener.BlockAccessFLg And Item = UBound(AnRes) - 1 Then str(1) = "XXX"
                ' Entry 3 is expected to parse as a date and is rewritten in dd-MMM-yyyy form. If
                ' it cannot be parsed, Convert.ToDateTime throws and the whole call returns an
                ' error.
                If Item = 3 Then
                    Dim dayDt As Long
                    Dim ConvDt As String
                    dayDt = DateDiff(DateInterval.Day, Today, Convert.ToDateTime(str(1)))
                    ConvDt = Convert.ToDateTime(str(1)).ToString("MMM dd, yyyy")
                    str(1) = Convert.ToDateTime(str(1)).ToString("dd-MMM-yyyy")
                End If
                RemStr = RemStr & str(1) & ","
            Next Item
            Return (RemStr)
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole log as a single line, with "| " after every line. If the log file does not
    ''' exist, it returns an empty string.
    ''' </summary>
    Function view_log_file() As String
        Try
            Dim tline() As String
            Dim t As Integer
            Dim content As String = ""
            If (IO.File.Exists(App & "\QUAROTO.log")) Then
                tline = IO.File.ReadAllLines(App & "\QUAROTO.log")
                For t = 0 To tline.GetUpperBound(0)
                    content = content & tline(t) & "| "
                Next t
            End If
            Return (content)
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Removes a locally generated license completely, deleting the companion key first and then
    ''' the product key. Borrowed licenses, and licenses that still have loans out (QidBin present),
    ''' are refused.
    ''' </summary>
    Function DeleteLicense(ByVal ProductName As String) As String
        Try
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then
                Return ("Error, License for the selected product not available")
            End If
            Dim pkey As String
            Dim hostid As String
            hostid = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString
            Dim AcKey As String
            AcKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            Dim QidBin As String
            ' The companion key has to exist for this read to succeed. If it is missing, GetValue
            ' throws and the delete is reported as an error.
            QidBin = Registry.ClassesRoot.OpenSubKey(pkey).GetValue("QidBin", "Nil").ToString
            If (hostid = "Nil") And AcKey <> "Nil" Then
                Return ("Error, Cannot delete borrowed license. Use Return License from Borrow License dialog")
            ElseIf QidBin <> "Nil" Then
                Return ("Error, License Borrowed To other machine(s). Cannot delete the license until they are returned")
            End If
            ' DeleteSubKey throws when the key has child subkeys or does not exist. If the first
            ' delete succeeds and the second fails, the product key is left behind.
            Registry.ClassesRoot.DeleteSubKey(pkey)
            Registry.LocalMachine.DeleteSubKey(ProductName)
            Return ("TRUE")
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Always returns 11 comma-separated fields: Host ID, activation key, Pkey, QidBin, BRIPAD,
    ''' Borrowed From, machine name, MAC, IP, user count and BrQid.
    ''' </summary>
    Function GetFullDetails(ByVal ProductName As String) As String
        Try
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then
                ' When the product is unknown, the first six fields are "Nil", the machine fields
                ' are filled in and the last two are empty, so the field count stays at 11.
                Return ("Nil,Nil,Nil,Nil,Nil,Nil," & MachineName & "," & MACAddress & "," & MachineIP & ",,")
            End If
            Dim AcKey As String
            AcKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            Dim BorFrom As String
            BorFrom = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Borrowed From", "Nil").ToString
            Dim HostId As String
            HostId = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString
            Dim Mpusr As String
            Mpusr = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Mpusr", "Nil").ToString
            Dim pkey As String
            pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            Dim Iprem As String
            Dim QidbinR As String
            Dim BrQid As String
            ' Unlike most functions here, this one tolerates a missing companion key and reports
            ' its three fields as "Nil" instead of failing.
            If IsNothing(Registry.ClassesRoot.OpenSubKey(pkey)) Then
                Iprem = "Nil"
                QidbinR = "Nil"
                BrQid = "Nil"
            Else
                Iprem = Registry.ClassesRoot.OpenSubKey(pkey).GetValue("BRIPAD", "Nil").ToString
                QidbinR = Registry.ClassesRoot.OpenSubKey(pkey).GetValue("QidBin", "Nil").ToString
                BrQid = Registry.ClassesRoot.OpenSubKey(pkey).GetValue("BrQid", "Nil").ToString
            End If
            Return (HostId & "," & AcKey & "," & pkey & "," & QidbinR & "," & Iprem & "," & BorFrom & "," & MachineName & "," & MACAddress & "," & MachineIP & "," & Mpusr & "," & BrQid)
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    '-------------------------Diagnose Directory interface functions--------------------------
    Function TroubleShootInfo(ByVal ProductName As String) As String
        ' Collects troubleshooting data from the engine's SaveInfo. Borrowed licenses are refused.
        ' On success, entries 1 to UBound-1 are joined with trailing commas. On failure, "Error,"
        ' and the engine's detail are returned.
        Try
            Dim Hostid As String
            Hostid = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString
            Dim ActK As String
            ActK = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            If (Hostid = "Nil") And ActK <> "Nil" Then
                Return ("Error, Cannot save borrowed license.")
            End If
            Dim SaveRet() As String
            SaveRet = License.SaveInfo(ProductName, 1)
            If SaveRet(0) = "Error" Then Return (SaveRet(0) & "," & SaveRet(1))
            Dim DiRet As String = ""
            Dim m As Integer
            For m = 1 To UBound(SaveRet) - 1
                DiRet = DiRet & SaveRet(m) & ","
            Next m
            Return (DiRet)
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the engine's raw analysis entries, 1 to UBound-1, each followed by a comma. Before
    ''' calling the engine, it rejects a missing product key, a missing license, a missing
    ''' activation key and a borrowed license, each with its own message.
    ''' </summary>
    Function GetAnalysisResults(ByVal ProductName As String) As String
        Try
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then
                Return ("Error, License for the selected product not available")
            End If
            Dim ActivationKey As String
            ActivationKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            Dim HostId As String
            HostId = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString

            If ((HostId = "Nil") And ActivationKey = "Nil") Then
                Return ("Error, License for the selected product not available")
            ElseIf (HostId <> "Nil") And ActivationKey = "Nil" Then
                Return ("Error, Activation Key is not available for the selected product")
            ElseIf (HostId = "Nil") And ActivationKey <> "Nil" Then
                Return ("Error, Cannot analyse borrowed license. Press 'Borrowed Info' to see the details")
            End If
            Dim AnRes() As String
            AnRes = License.Analyse(ProductName)

            If AnRes(0) = "Error" Then Return (AnRes(0) & "," & AnRes(1))
            Dim Anstr As String = ""
            Dim p As Integer
            For p = 1 To UBound(AnRes) - 1
                Anstr = Anstr & AnRes(p) & ","
            Next p
            Return (Anstr)
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' No renewal check is made here. Any product that exists and is not borrowed gets "Nil", the
    ''' initial value of RenewFlag.
    ''' </summary>
    Function IsRenewPossible(ByVal ProductName As String) As String
        Try
            Dim RenewFlag As String = "Nil"
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then
                Return ("Error, License for the selected product not available")
            End If
            Dim ActivationKey As String
            ActivationKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            Dim HostId As String
            HostId = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString

            If (HostId = "Nil") And ActivationKey <> "Nil" Then
                Return ("Error, Cannot renew borrowed license.")
            End If
            Return (RenewFlag)
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs the engine's diagnosis for a locally generated license and joins entries 1 to UBound-1
    ''' of the result with trailing commas. It returns "Error," and the detail when the engine
    ''' reports a failure.
    ''' </summary>
    Function DiagnoseProduct(ByVal ProductName As String, ByVal ProductCode As String) As String
        Try
            License.setCurrentDateTime() 'Set date time at the time of diagnose to cover the case where, datetime was altered to renew license
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then
                Return ("Error, License for the selected product not available")
            End If
            Dim HostId As String
            HostId = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Host ID", "Nil").ToString
            Dim ActivationKey As String
            ActivationKey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Activation Key", "Nil").ToString
            If (HostId = "Nil") And ActivationKey <> "Nil" Then
                Return ("Error, Cannot diagnose borrowed license. Press 'Borrowed Info' to see the details")
            End If
            Dim DiRet() As String
            DiRet = License.Diagnose(ProductName, MACAddress, MachineIP, ProductCode)
            If DiRet(0) = "Error" Then Return (DiRet(0) & "," & DiRet(1))
            Dim RemStr As String = ""
            Dim u As Integer
            For u = 1 To UBound(DiRet) - 1
                RemStr = RemStr & DiRet(u) & ","
            Next u
            Return (RemStr)
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Installs a license borrowed from another machine. It returns the expiry date as yyyyMMdd
    ''' followed by engine entries 2 to 5.
    ''' </summary>
    Function InstallBorrowedLicense(ByVal RemActivationKey As String, ByVal ProductName As String, ByVal RemoteMac As String, ByVal ExpiryDt As String, ByVal ExpiryTime As String, ByVal RemEProductCode As String, ByVal RemEDProductCode As String, ByVal NBrUsr As Int16, ByVal remBusr As String, ByVal remUsrAva As Int16) As String
        Try
            Dim ProdDt As Date
            ' ExpiryDt must be eight digits, split as four-digit year, two-digit month and
            ' two-digit day. ExpiryTime must be six digits, as hours, minutes and seconds. Shorter
            ' strings make Substring throw.
            ProdDt = DateSerial(Int32.Parse(ExpiryDt.Substring(0, 4)), Int32.Parse(ExpiryDt.Substring(4, 2)), Int32.Parse(ExpiryDt.Substring(6, 2)))
            Dim ProdTime As Date
            ProdTime = TimeSerial(Int32.Parse(ExpiryTime.Substring(0, 2)), Int32.Parse(ExpiryTime.Substring(2, 2)), Int32.Parse(ExpiryTime.Substring(4, 2)))
            ' The uppercase form is normalised to the "Nil" sentinel that the rest of the code
            ' compares against.
            If remBusr = "NIL" Then remBusr = "Nil"
            Dim ProdTurn() As String
            ProdTurn = License.InstallBorrow(RemActivationKey, ProductName, RemoteMac, ProdDt, ProdTime, RemEProductCode, RemEDProductCode, NBrUsr, remBusr, remUsrAva)
            If ProdTurn(0) = "Error" Then Return ("Error," & ProdTurn(1))
            ' The engine is expected to create the product key. If the key is still absent, the
            ' reply assumes the registry write was refused.
            If IsNothing(Registry.LocalMachine.OpenSubKey(ProductName)) Then
                Return ("Error, Borrow not successful. Login with a user that has administrative right")
            Else
                Dim CnvExpDate As Date = Convert.ToDateTime(ProdTurn(1))
                ' The three Format calls together produce yyyyMMdd. For example, year 2030, month
                ' 1 and day 9 give "20300109".
                Dim ExpDateStr As String = Format(CnvExpDate, "yyyy") & Format(CnvExpDate, "MM") & Format(CnvExpDate, "dd")
                Return (ExpDateStr & "," & ProdTurn(2) & "," & ProdTurn(3) & "," & ProdTurn(4) & "," & ProdTurn(5))
            End If
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Removes a borrowed copy without the checks DeleteLicense makes. Pkey is read first because
    ''' it is stored in the product key that is deleted next.
    ''' </summary>
    Function DeleteBorrowedLicense(ByVal ProductName As String) As String
        Try
            Dim pkey As String
            pkey = Registry.LocalMachine.OpenSubKey(ProductName).GetValue("Pkey", "Nil").ToString
            Registry.LocalMachine.DeleteSubKey(ProductName)
            Registry.ClassesRoot.DeleteSubKey(pkey)
            Return ("True")
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns only the date from the engine's borrowed info, formatted as dd-MMM-yyyy. An engine
    ''' failure gives "Error," and the detail.
    ''' </summary>
    Function GetBorrowedInfo(ByVal ProductName As String) As String
        Try
            Dim ReturnDt() As String
            ReturnDt = License.GetBorrowedInfo(ProductName)
            If ReturnDt(0) = "Error" Then Return ("Error," & ReturnDt(1))
            Return (Convert.ToDateTime(ReturnDt(1)).ToString("dd-MMM-yyyy"))
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists active loans from QidBin. Each "1" at position k reports slot k's BorrowedTo, ExpDt
    ''' and NUsers values. For example, "101" lists slots 1 and 3 as detail #1 and #2. Each entry is
    ''' a run of comma-terminated lines.
    ''' </summary>
    Public Function GetBorrowedList(ByVal QidBin As String, ByVal Pkey As String) As String
        Try
            Dim k As Integer
            Dim RemList As String = ""
            Dim QuidNumFound As Int16 = 0
            For k = 1 To Len(QidBin)
                Dim EachQid As Int16
                ' Every character must be a digit. Any other character makes Convert.ToInt16
                ' throw, and the whole list is returned as an error.
                EachQid = Convert.ToInt16(QidBin.Substring(k - 1, 1))
                If EachQid = 1 Then
                    QuidNumFound = QuidNumFound + 1 'Make Borrowedto, Expires and NUsers and display in the string
                    RemList = RemList & "Borrowed detail #" & QuidNumFound & ","
                    RemList = RemList & "------------------------------------,"
                    ' A flagged slot whose value is missing makes GetValue return Nothing, so
                    ' ToString throws and the list fails with an error.
                    RemList = RemList & "Borrowed To: " & Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("BorrowedTo" & k).ToString & ","
                    RemList = RemList & "Expires On: " & Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("ExpDt" & k).ToString & ","
                    RemList = RemList & "No. of Users:" & Registry.ClassesRoot.OpenSubKey(Pkey).GetValue("NUsers" & k).ToString & ","
                    RemList = RemList & ""
                End If
            Next k
            Return (RemList)
        Catch ex As Exception
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Turns a numeric registration ID into an authorization code. The first 13 characters are
    ''' split into five two-digit groups and one three-digit group. Four of the groups are scaled,
    ''' and each group is zero-padded to two digits except the last. Characters after the thirteenth
    ''' are ignored.
    ''' </summary>
    Function GenerateAuthCode(ByVal RegID As String) As String
        Try
            If RegID.Length < 13 Then Return ("Error, Invalid Registration ID")
            Dim ret_AP As String
            Dim Aph As String = RegID.Substring(0, 2)
            Dim Up As String = RegID.Substring(2, 2)
            Dim Uyear As String = RegID.Substring(4, 2)
            Dim Utotal As String = RegID.Substring(6, 2)
            Dim Pd As String = RegID.Substring(8, 2)
            Dim Runtime As String = RegID.Substring(10, 3)

            ' The division produces a Double, and assigning it to Int16 rounds half to even. For
            ' example, "05" becomes 7.5, then 8, and "03" becomes 4.5, then 4. A full example:
            ' "0504213007120" gives "08", "04", "21", "45", "18" and "80", so the code is
            ' "080421451880".
            Dim Aph_noenc As Int16 = Convert.ToInt16(Aph) * 3 / 2
            Dim Up_noenc As Int16 = Convert.ToInt16(Up)
            Dim Uyear_noenc As Int16 = Convert.ToInt16(Uyear)
            Dim Utotal_noenc As Int16 = Convert.ToInt16(Utotal) * 3 / 2
            Dim Pd_noenc As Int16 = Convert.ToInt16(Pd) * 5 / 2
            Dim Runtime_noenc As Int16 = Convert.ToInt16(Runtime) * 2 / 3

            ' Values of 100 or more are not trimmed. The code's length can therefore grow past 12
            ' characters, so it has no fixed layout.
            If Aph_noenc < 10 Then
                Aph = "0" & Aph_noenc
            Else
                Aph = Aph_noenc.ToString
            End If
            If Up_noenc < 10 Then
                Up = "0" & Up_noenc
            Else
                Up = Up_noenc.ToString
            End If
            If Uyear_noenc < 10 Then
                Uyear = "0" & Uyear_noenc
            Else
                Uyear = Uyear_noenc.ToString
            End If
            If Utotal_noenc < 10 Then
                Utotal = "0" & Utotal_noenc
            Else
                Utotal = Utotal_noenc.ToString
            End If
            If Pd_noenc < 10 Then
                Pd = "0" & Pd_noenc
            Else
                Pd = Pd_noenc.ToString
            End If
            Runtime = Runtime_noenc.ToString

            ret_AP = Aph & Up & Uyear & Utotal & Pd & Runtime
            Return (ret_AP)
        Catch ex As Exception
            ' Every exception gets this message, whether the cause is a letter in the ID or an
            ' Int16 overflow.
            Return ("Error, RegID cannot have letters")
        End Try
    End Function

    ''' <summary>
    ''' Appends a positional Unicode text input parameter. ADO binds parameters to the ?
    ''' placeholders in the order they are added, so callers must add values in placeholder order.
    ''' Nothing becomes an empty string, and the size is never below 1.
    ''' </summary>
    Private Sub AddTextParam(ByVal Cmd As ADODB.Command, ByVal Value As String)
        If Value Is Nothing Then Value = ""
        Cmd.Parameters.Append(Cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(Value.Length, 1), Value))
    End Sub

    ''' <summary>
    ''' Registers an evaluation client in License.mdb. A new client gets a fresh authorization code,
    ''' which is inserted and emailed. A known client (same name, company, phone and remote IP) has
    ''' its stored code emailed again. Both outcomes are reported with the "Error, " prefix.
    ''' </summary>
    Function RegisterClientInfo(ByVal Name As String, ByVal CompanyName As String, ByVal phone As String, ByVal email As String, ByVal Country As String, ByVal Regid As String, ByVal Version As String) As String
        Dim Conn As New ADODB.Connection
        Dim Rs As New ADODB.Recordset
        Dim SQL As String
        Dim Ret As String = ""
        Try
            Dim Msg As String
            Dim DBpath As String = VB6.GetPath & "\License.mdb"
            If Conn.State = ADODB.ObjectStateEnum.adStateClosed Then
                Conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBpath & ";Persist Security Info=True")
            End If

            SQL = "SELECT AuthorizationCode from CAEPIPE_LEAD where ClientName=? and CompanyName=? and PhoneNumber=? and Ipaddress=?"
            Dim Cmd As New ADODB.Command
            Cmd.ActiveConnection = Conn
            Cmd.CommandText = SQL
            AddTextParam(Cmd, Name)
            AddTextParam(Cmd, CompanyName)
            AddTextParam(Cmd, phone)
            ' The lookup key includes the requesting client's IP as recorded by the listener. The
            ' same person calling from another address is therefore treated as new.
            AddTextParam(Cmd, slistener.RemoteIpAdd)
            Rs = Cmd.Execute()
            If Rs.BOF Or Rs.EOF Then
                ' Msg is the code from GenerateAuthCode. If the ID is invalid, Msg is an error
                ' text, and that text is still inserted and emailed as it is.
                Msg = GenerateAuthCode(Regid)
                SQL = "INSERT into CAEPIPE_LEAD (SerialNo, ClientName,CompanyName,PhoneNumber, Email, Country, IPAddress, AuthorizationCode, ProductVersion) values (?,?,?,?,?,?,?,?,?);"
                Dim InsCmd As New ADODB.Command
                InsCmd.ActiveConnection = Conn
                InsCmd.CommandText = SQL
                AddTextParam(InsCmd, Regid)
                AddTextParam(InsCmd, Name)
                AddTextParam(InsCmd, CompanyName)
                AddTextParam(InsCmd, phone)
                AddTextParam(InsCmd, email)
                AddTextParam(InsCmd, Country)
                AddTextParam(InsCmd, slistener.RemoteIpAdd)
                AddTextParam(InsCmd, Msg)
                AddTextParam(InsCmd, Version)
                Rs = InsCmd.Execute()
                ' The row is inserted before sending. If SendEmail throws, the registration stays
                ' stored and the caller gets the exception message.
                SendEmail(Msg, email)
                Ret = "Error, Authorization Code is sent to " & email.ToLower
            Else
                ' If the stored code is null, no email is sent and the reply is an empty string.
                If Not IsDBNull(Rs.Fields(0).Value) Then
                    SendEmail(Rs.Fields(0).Value.ToString, email)
                    Ret = "Error, User info is already registered. Hence, existing Authorization Code is sent to " & email.ToLower
                End If
            End If
            Conn.Close()
            Return (Ret)
        Catch ex As Exception
            Conn.Close()
            Return ("Error, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Looks up a stored authorization code by serial number and returns it in hex. For example, a
    ''' stored code of 255 returns "FF". Unknown serials give an error, and a null code gives an
    ''' empty string.
    ''' </summary>
    Function IssueRegId(ByVal SerialNo As String) As String
        Dim Conn As New ADODB.Connection
        Dim Rs As New ADODB.Recordset
        Dim SQL As String
        Dim Ret As String = ""
        Try
            ' Only numeric serials get past this check, which matters because the serial is
            ' concatenated straight into the SQL text below.
            If Not IsNumeric(SerialNo) Then
                Return ("Error, Invalid Registration ID")
            End If

            Dim DBpath As String = VB6.GetPath & "\License.mdb"
            If Conn.State = ADODB.ObjectStateEnum.adStateClosed Then
                Conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBpath & ";Persist Security Info=True")
            End If

            SQL = "SELECT AuthorizationCode from CAEPIPE_LEAD where SerialNo=" & SerialNo
            Rs = Conn.Execute(SQL)
            If Rs.BOF Or Rs.EOF Then
                Return ("Error, Invalid Registration ID")
            Else
                If Not IsDBNull(Rs.Fields(0).Value) Then Ret = Hex(Rs.Fields(0).Value)
            End If
            Conn.Close()
            Return (Ret)
        Catch ex As Exception
            Conn.Close()
            Return ("Error, " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Emails an authorization code to the client, with a CC. The built-in sender, CC and SMTP
    ''' server are replaced by any values set in config.ini. The body is the greeting and code,
    ''' followed by either the [message] section of config.ini or a default text. Failures propagate
    ''' to the caller.
    ''' </summary>
    Function SendEmail(ByVal _
            Msg As String, ByVal ToAdd As String) As String
        Dim SMTPSvr As String = "mail.vendor.example"
        Dim CCAdd As String = "sales@vendor.example"
        Dim FromAdd As String = "support@vendor.example"
        Dim email As MailMessage
        Dim smtp As SmtpClient
        Dim fileContent() As String
        Dim fileLine As String
        Dim remMsg As String = ""
        Dim msgFlg As Boolean = False
        Dim remMsg1 As String = "Hello, " & vbCrLf & vbCrLf & "Authorization Code for CAEPIPE evaluation is " & Msg & vbCrLf & vbCrLf

        ' config.ini must exist in the application folder. If it does not, FileOpen throws before
        ' any mail is built. File number 1 is shared with CreateTempBorrowFile.
        FileOpen(1, VB6.GetPath & "\config.ini", OpenMode.Input)

        While Not EOF(1)
            fileLine = LineInput(1)
            ' Matching is a case-insensitive substring test, and the value is the text after the
            ' first "=". Every line is tested, so a message line containing "smtp", "mailcc" or
            ' "mailfrom" also overrides that setting.
            If fileLine.ToLower.IndexOf("mailfrom") <> -1 Then
                fileContent = fileLine.Trim.Split("=") : FromAdd = fileContent(1)
            End If
            If fileLine.ToLower.IndexOf("mailcc") <> -1 Then
                fileContent = fileLine.Trim.Split("=") : CCAdd = fileContent(1)
            End If
            If fileLine.ToLower.IndexOf("smtp") <> -1 Then
                fileContent = fileLine.Trim.Split("=") : SMTPSvr = fileContent(1)
            End If

            ' The line after the [message] header is read straight away and becomes the first body
            ' line. Every line from there to the end of the file is appended with a CRLF.
            If fileLine.ToLower.IndexOf("[message]") <> -1 Then msgFlg = True : fileLine = LineInput(1)
            If msgFlg Then remMsg = remMsg & fileLine & vbCrLf
        End While
        FileClose(1)

        ' Addresses are lowercased before use. MailMessage throws on an empty or malformed
        ' address, and that exception reaches the caller.
        email = New MailMessage(FromAdd.ToLower, ToAdd.ToLower)
        email.CC.Add(CCAdd.ToLower)
        email.Subject = "Authorization Code for CAEPIPE Evaluation"
        If remMsg <> "" Then 'Replace default with the message in config.ini file, if exists
            email.Body = remMsg1 & remMsg
        Else
            email.Body = remMsg1 & "Please copy the numerical code above, and paste inside the CAEPIPE Help menu > Register dialog > Authorization code field." & vbCrLf &
                        "Click on 'Activate now' to register your copy so we can provide you technical support" & vbCrLf & vbCrLf &
                        "Regards, " & vbCrLf & "DALTATO Systems, Inc. " & vbCrLf
        End If

        smtp = New SmtpClient(SMTPSvr)
        email.IsBodyHtml = False
        email.BodyEncoding = System.Text.Encoding.UTF8

        ' Send blocks until the SMTP server accepts or rejects the message. The return value is
        ' always an empty string.
        smtp.Send(email)
        Return ("")
    End Function

End Module
