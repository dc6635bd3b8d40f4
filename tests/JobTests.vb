''' <summary>
''' xUnit facts for the program's shared helpers: form registration, phone-prefix country lookup,
''' profile folder, id formats, MAC encoding, encryption round trip, server date with local
''' fallback, drive serial and licence checks. The date test repoints the shared ServerURL at a
''' DateServer stub on a free port, and closes it before checking the fallback.
''' </summary>
Public Class JobTests

    <Fact>
    Public Sub ShownMainWindowBecomesMainForm()
        Dim window As New Form1
        window.Show()
        Assert.Same(window, MainForm)
        window.Close()
    End Sub

    <Fact>
    Public Sub CountryIsThatOfTheLongestMatchingPrefix()
        ' "+12425551234" matches both "+1" and "+1242"; the longer prefix wins, giving Bahamas.
        Assert.Equal("Bahamas", GetCountryFromMobileNumber("+12425551234"))
        Assert.Equal("EE. UU./Canadá", GetCountryFromMobileNumber("+15551234567"))
        Assert.Equal("España", GetCountryFromMobileNumber("+34600111222"))
        Assert.Equal("Sáhara Occidental", GetCountryFromMobileNumber("+2702345"))
        ' Both a null number and one starting "00" instead of "+" must fall back to Unknown.
        Assert.Equal("Unknown", GetCountryFromMobileNumber(Nothing))
        Assert.Equal("Unknown", GetCountryFromMobileNumber("0034600"))
    End Sub

    <Fact>
    Public Sub ProfilesPathIsTheAccountsFolderOfTheDataProfile()
        Dim profile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SuperFilter")
        Assert.Equal(profile & "\Accounts\", GetProfilesPath())
        ' GetProfilesPath must also create the Accounts folder.
        Assert.True(Directory.Exists(Path.Combine(profile, "Accounts")))
    End Sub

    <Fact>
    Public Sub TransactionIdsAreTimeThenRandomDigits()
        ' GetTx returns 14 digits, an underscore and 6 digits, while TxtID returns 18 digits with
        ' no separator.
        Assert.Matches("^\d{14}_\d{6}$", GetTx())
        Assert.Matches("^\d{18}$", TxtID())
    End Sub

    <Fact>
    Public Sub LongMacJoinsTheCharacterCodesOfTheMac()
        Dim mac = GetMacAddress()
        Assert.NotEmpty(mac)
        ' Each MAC character becomes its code, e.g. "0A" gives "48" & "65" = "4865".
        Assert.Equal(String.Concat(mac.Select(Function(c) AscW(c))), GetLongMac())
    End Sub

    <Fact>
    Public Sub DecryptUndoesEncryptAndRefusesBadInput()
        Assert.Equal("cuenta: José||||1", Decrypt(Encrypt("cuenta: José||||1")))
        Assert.ThrowsAny(Of Exception)(Function() Decrypt("not base64!"))
        ' Valid Base64 that Encrypt did not produce must also throw rather than decrypt.
        Assert.ThrowsAny(Of Exception)(Function() Decrypt("AAAAAAAAAAAAAAAAAAAAAA=="))
    End Sub

    <Fact>
    Public Sub DateComesFromTheDateServerElseToday()
        ' HttpListener prefixes need a trailing slash, which is appended when the stub starts.
        ServerURL = "http://127.0.0.1:" & FreePort() & "/bws/ver/getdateex2.ashx"
        ' A fixed future date tells the server's answer apart from today.
        Dim server = DateServer.Start(ServerURL & "/", "20300115")
        Try
            Assert.Equal(20300115L, GetDate())
            Assert.Equal(#1/15/2030#, GetServerDate())
        Finally
            ' Closing the server frees the listener before the fallback half runs.
            server.Close()
        End Try
        ' No server listens on this new port, so GetDate must fall back to the local date.
        ServerURL = "http://127.0.0.1:" & FreePort() & "/bws/ver/getdateex2.ashx"
        Assert.Equal(CLng(Now.ToString("yyyyMMdd")), GetDate())
    End Sub

    <Fact>
    Public Sub DriveSerialIsTheHexSerialOfTheProgramsDrive()
        Dim fso As New FileSystemObject
        Dim serial = fso.GetDrive(fso.GetDriveName(Windows.Forms.Application.StartupPath)).SerialNumber
        ' "X2" gives uppercase hex with at least two digits, and repeated calls must agree.
        Assert.Equal(serial.ToString("X2"), GetDriveSerialNumber())
        Assert.Equal(GetDriveSerialNumber(), GetDriveSerialNumber())
    End Sub

    <Fact>
    Public Sub MissingOrGarbledLicenceIsExpired()
        ' Covers a missing, an empty, a non-Base64 and an encrypted but malformed licence.
        For Each licence In {CheckCurrentLicence(), CheckCurrentLicence(""), CheckCurrentLicence("garbled"), CheckCurrentLicence(Encrypt("garbled"))}
            Assert.False(licence.valid)
            Assert.Equal("Expired", licence.Validtill)
        Next
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port, which is released again for the stub to bind.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function
End Class
