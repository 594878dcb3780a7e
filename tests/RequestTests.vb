Imports Xunit

' The client requests (jobs 5-11) against an installed product in the registry; what reaches the licence
' manager is refused by its stand-in.
Public Class RequestTests
    Private Const Product As String = ProgramFolder.Product
    Private Const Refused As String = ProgramFolder.Refused

    <Fact>
    Public Sub ProductCheckKeyAndInstall()
        Using p As New ProgramFolder()
            p.LayProduct()
            p.Start()
            Assert.StartsWith("2C", p.Send("20," & Product))    ' Encode(21): installed, with an activation key
            Assert.StartsWith("2D", p.Send("20,SOFTWARE\GADGET")) ' Encode(22): not installed
            Assert.Equal("HID1", p.Send("30," & Product & ",3"))  ' a product key once generated is handed back
            Assert.Contains(Refused, p.Send("30,SOFTWARE\GADGET,3"))
            Assert.Contains(Refused, p.Send("40," & Product & ",KEY,PC1"))
            Assert.Equal("Error, Product info is not available. Cannot install Activation Key.", p.Send("40,SOFTWARE\GADGET,KEY,PC1"))
        End Using
    End Sub

    <Fact>
    Public Sub TakeReleaseAndUsageOfALicence()
        Using p As New ProgramFolder()
            p.LayProduct()
            p.Start()
            Assert.Contains(Refused, p.Send("50," & Product & ",3,ALICE"))
            Assert.StartsWith("17", p.Send("0," & Product & ",ALICE")) ' Encode(0): no licence to release
            Assert.Equal(";0", p.Send("100," & Product))
        End Using
    End Sub

    <Fact>
    Public Sub BlockAccessAndRestrictUsersReadTheProductsTableInLicenseMdb()
        For Each setting As String In {"blockaccess=yes", "restrictusers=yes"}
            Using p As New ProgramFolder(setting)
                p.LayProduct()
                p.AddProductTable("WIDGET", "bob")
                p.Start()
                Dim bob As String = p.Send("50," & Product & ",3,BOB"), alice As String = p.Send("50," & Product & ",3,ALICE")
                If setting = "blockaccess=yes" Then
                    Assert.Equal("Error, License Access restricted for BOB with IPAddress 127.0.0.1. Contact Product Support for details.", bob)
                    Assert.Contains(Refused, alice)
                    Assert.StartsWith("Error, This information Is Not available as 'BlockAccess'", p.Send("60," & Product))
                Else
                    Assert.Contains(Refused, bob)
                    Assert.Equal("Error, License Access is not available for ALICE with IPAddress 127.0.0.1. Contact Product Support for details.", alice)
                End If
            End Using
        Next
    End Sub

    <Fact>
    Public Sub LicenceInfoRenewAndAnalyse()
        Using p As New ProgramFolder()
            p.LayProduct()
            p.Start()
            Assert.Equal("127.0.0.1", p.Send("60," & Product).Split(","c)(1))
            Assert.Contains(Refused, p.Send("70," & Product))
            Assert.Equal("Nil", p.Send("170," & Product))
            Assert.Equal("Error", p.Send("90," & Product))
            Assert.Contains(Refused, p.Send("5000," & Product))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteLicenceAndLogAndTheirBlocksForRemoteClients()
        Using p As New ProgramFolder("blockremotedelete=yes", "blockremotelogdelete=yes")
            p.LayProduct()
            p.Start()
            ' A client on another loopback address than the service's own is a remote one.
            Assert.StartsWith("Error, Remote Delete is blocked. Hence, 127.0.0.2 cannot delete license", p.Send("140," & Product & ",ALICE", "127.0.0.2"))
            Assert.StartsWith("Error, Remote Log Delete is blocked", p.Send("9001,X,ALICE", "127.0.0.2"))
            Assert.True(p.KeyExists("LocalMachine", Product))
            Assert.Equal("TRUE", p.Send("110," & Product & ",ALICE"))
            Assert.False(p.KeyExists("LocalMachine", Product))
            Assert.False(p.KeyExists("ClassesRoot", "WPKEY"))
            Assert.Contains("License Deleted", p.Log("QUAROTO.log"))
            Assert.Equal("TRUE", p.Send("9001,X,ALICE"))
            Assert.DoesNotContain("License Deleted", p.Log("QUAROTO.log"))
            Assert.Contains("Log file deleted", p.Log("QUAROTO.log"))
        End Using
    End Sub

    <Fact>
    Public Sub RegisterAClientMailsItsCodeAndIssuesItsRegistrationId()
        Using p As New ProgramFolder("mailfrom=licences@example.org", "mailcc=office@example.org", "[message]", "Welcome aboard.")
            p.Start()
            Dim request As String = "150,ALICE,ACME,555,ALICE@EXAMPLE.ORG,UK,1002030405123,10.1"
            Using smtp As New SmtpCatcher()
                Assert.Equal("Error, Authorization Code is sent to alice@example.org", p.Send(request))
                Dim mail As String = smtp.Message()
                Assert.Contains("MAIL FROM:<licences@example.org>", mail)
                Assert.Contains("RCPT TO:<alice@example.org>", mail)
                Assert.Contains("RCPT TO:<office@example.org>", mail)
                Assert.Contains("150203061282", mail)
                Assert.Contains("Welcome aboard.", mail)
            End Using
            Assert.Equal(150203061282L, p.Query("SELECT AuthorizationCode FROM CAEPIPE_LEAD WHERE SerialNo = ?", 1002030405123L))
            Assert.Equal(Hex(150203061282L), p.Send("160,1002030405123"))
            Assert.Equal("Error, Invalid Registration ID", p.Send("160,999"))
            Using smtp As New SmtpCatcher()
                Assert.Equal("Error, User info is already registered. Hence, existing Authorization Code is sent to alice@example.org", p.Send(request))
                Assert.Contains("150203061282", smtp.Message())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BorrowingRequestsAndBlockBorrow()
        Using p As New ProgramFolder()
            p.LayProduct()
            p.Start()
            Assert.Equal("1002", p.Send("1600," & Product))
            Assert.Equal("AK1,WPKEY,PL1,Nil,1234", p.Send("2600," & Product))
            Assert.Contains(Refused, p.Send("4900," & Product))
        End Using
        Using p As New ProgramFolder("blockborrow=yes")
            p.LayProduct()
            p.Start()
            Assert.StartsWith("Error, Licenses cannot be borrowed as 'BlockBorrow'", p.Send("2600," & Product))
        End Using
    End Sub

    <Fact>
    Public Sub FullDetailsTroubleshootAndDiagnose()
        Using p As New ProgramFolder()
            p.LayProduct()
            p.Start()
            Dim details() As String = p.Send("9000," & Product).Split(","c)
            Assert.Equal({"HID1", "AK1", "WPKEY", "Nil", "Nil", "Nil"}, details.Take(6))
            Assert.Equal("127.0.0.1", details(8))
            Assert.Contains(Refused, p.Send("9100," & Product))
            Assert.Contains(Refused, p.Send("9110," & Product & ",3"))
        End Using
    End Sub
End Class
