' Shared helpers for the application: a dialing-prefix lookup that maps a phone number to a
' Spanish country name, creation of the per-user data folders, timestamp-based identifiers,
' machine fingerprints built from a network adapter and the start-up drive, and a licence check.
' The licence path runs from CheckCurrentLicence through Decrypt applied twice, then compares
' against GetDriveSerialNumber and tests the expiry against GetDate. GetDate downloads text from
' ServerURL and passes it through ServerDecrypt, falling back to the local date. Encrypt and
' Decrypt use the same fixed derivation parameters, so each undoes the other; ServerDecrypt
' differs only in its passphrase.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Module GlobalFunctions

    ''' <summary>
    ''' Module-level form reference shared by the rest of the program; nothing in this module
    ''' assigns it.
    ''' </summary>
    Public MainForm As Form1
    ''' <summary>
    ''' The ServerURL appSetting overrides the built-in address. A missing key yields Nothing, which
    ''' the two-argument If replaces with the default, so GetDate and GetServerDate always have a
    ''' URL to request.
    ''' </summary>
    Public ServerURL As String = If(ConfigurationManager.AppSettings("ServerURL"), "http://www.dateservice.example/bws/ver/getdateex2.ashx")
    Public LicenseMode As Boolean = False

    ''' <summary>
    ''' Result of a licence check. valid is True only when the serial matches and the expiry is
    ''' later than GetDate; Validtill then holds the licence's own "till" text, and otherwise the
    ''' literal "Expired".
    ''' </summary>
    Public Structure AppLicense
        Dim valid As Boolean
        Dim Validtill As String
    End Structure

    ''' <summary>
    ''' Returns the country name for the longest dialing prefix the number starts with, or
    ''' "Unknown". The number must include the leading "+", because a bare "34..." matches no key. A
    ''' null number also returns "Unknown".
    ''' </summary>
    Public Function GetCountryFromMobileNumber(ByVal mobileNumber As String) As String
        Dim countryCodeMap As New Dictionary(Of String, String)() From {
            {"+1", "EE. UU./Canadá"},
            {"+7", "Rusia/Kazajistán"},
            {"+20", "Egipto"},
            {"+27", "Sudáfrica"},
            {"+30", "Grecia"},
            {"+31", "Países Bajos"},
            {"+32", "Bélgica"},
            {"+33", "Francia"},
            {"+34", "España"},
            {"+36", "Hungría"},
            {"+39", "Italia"},
            {"+40", "Rumanía"},
            {"+41", "Suiza"},
            {"+43", "Austria"},
            {"+44", "Reino Unido"},
            {"+45", "Dinamarca"},
            {"+46", "Suecia"},
            {"+47", "Noruega"},
            {"+48", "Polonia"},
            {"+49", "Alemania"},
            {"+51", "Perú"},
            {"+52", "México"},
            {"+53", "Cuba"},
            {"+54", "Argentina"},
            {"+55", "Brasil"},
            {"+56", "Chile"},
            {"+57", "Colombia"},
            {"+58", "Venezuela"},
            {"+60", "Malasia"},
            {"+61", "Australia"},
            {"+62", "Indonesia"},
            {"+63", "Filipinas"},
            {"+64", "Nueva Zelanda"},
            {"+65", "Singapur"},
            {"+66", "Tailandia"},
            {"+81", "Japón"},
            {"+82", "Corea del Sur"},
            {"+84", "Vietnam"},
            {"+86", "China"},
            {"+90", "Turquía"},
            {"+91", "India"},
            {"+92", "Pakistán"},
            {"+93", "Afganistán"},
            {"+94", "Sri Lanka"},
            {"+95", "Myanmar"},
            {"+98", "Irán"},
            {"+212", "Marruecos"},
            {"+213", "Argelia"},
            {"+216", "Túnez"},
            {"+218", "Libia"},
            {"+220", "Gambia"},
            {"+221", "Senegal"},
            {"+222", "Mauritania"},
            {"+223", "Malí"},
            {"+224", "Guinea"},
            {"+225", "Costa de Marfil"},
            {"+226", "Burkina Faso"},
            {"+227", "Níger"},
            {"+228", "Togo"},
            {"+229", "Benín"},
            {"+230", "Mauricio"},
            {"+231", "Liberia"},
            {"+232", "Sierra Leona"},
            {"+233", "Ghana"},
            {"+234", "Nigeria"},
            {"+235", "Chad"},
            {"+236", "República Centroafricana"},
            {"+237", "Camerún"},
            {"+238", "Cabo Verde"},
            {"+239", "Santo Tomé y Príncipe"},
            {"+240", "Guinea Ecuatorial"},
            {"+241", "Gabón"},
            {"+242", "Congo (Brazzaville)"},
            {"+243", "Congo (Kinshasa)"},
            {"+244", "Angola"},
            {"+245", "Guinea-Bisáu"},
            {"+246", "Territorio Británico del Océano Índico"},
            {"+247", "Isla de Ascensión"},
            {"+248", "Seychelles"},
            {"+249", "Sudán"},
            {"+250", "Ruanda"},
            {"+251", "Etiopía"},
            {"+252", "Somalia"},
            {"+253", "Yibuti"},
            {"+254", "Kenia"},
            {"+255", "Tanzania"},
            {"+256", "Uganda"},
            {"+257", "Burundi"},
            {"+258", "Mozambique"},
            {"+260", "Zambia"},
            {"+261", "Madagascar"},
            {"+262", "Isla de la Reunión/Mayotte"},
            {"+263", "Zimbabue"},
            {"+264", "Namibia"},
            {"+265", "Malaui"},
            {"+266", "Lesoto"},
            {"+267", "Botsuana"},
            {"+268", "Suazilandia"},
            {"+269", "Comoras"},
            {"+270", "Sáhara Occidental"},
            {"+290", "Santa Elena"},
            {"+291", "Eritrea"},
            {"+297", "Aruba"},
            {"+298", "Islas Feroe"},
            {"+299", "Groenlandia"},
            {"+350", "Gibraltar"},
            {"+351", "Portugal"},
            {"+352", "Luxemburgo"},
            {"+353", "Irlanda"},
            {"+354", "Islandia"},
            {"+355", "Albania"},
            {"+356", "Malta"},
            {"+357", "Chipre"},
            {"+358", "Finlandia"},
            {"+359", "Bulgaria"},
            {"+370", "Lituania"},
            {"+371", "Letonia"},
            {"+372", "Estonia"},
            {"+373", "Moldavia"},
            {"+374", "Armenia"},
            {"+375", "Bielorrusia"},
            {"+376", "Andorra"},
            {"+377", "Mónaco"},
            {"+378", "San Marino"},
            {"+380", "Ucrania"},
            {"+381", "Serbia"},
            {"+382", "Montenegro"},
            {"+383", "Kosovo"},
            {"+385", "Croacia"},
            {"+386", "Eslovenia"},
            {"+387", "Bosnia y Herzegovina"},
            {"+389", "Macedonia del Norte"},
            {"+420", "República Checa"},
            {"+421", "Eslovaquia"},
            {"+423", "Liechtenstein"},
            {"+500", "Islas Malvinas"},
            {"+501", "Belice"},
            {"+502", "Guatemala"},
            {"+503", "El Salvador"},
            {"+504", "Honduras"},
            {"+505", "Nicaragua"},
            {"+506", "Costa Rica"},
            {"+507", "Panamá"},
            {"+508", "San Pedro y Miquelón"},
            {"+509", "Haití"},
            {"+590", "Guadalupe"},
            {"+591", "Bolivia"},
            {"+592", "Guyana"},
            {"+593", "Ecuador"},
            {"+594", "Guayana Francesa"},
            {"+595", "Paraguay"},
            {"+596", "Martinica"},
            {"+597", "Surinam"},
            {"+598", "Uruguay"},
            {"+599", "Países Bajos Caribeños"},
            {"+670", "Timor Oriental"},
            {"+672", "Territorios Externos de Australia"},
            {"+673", "Brunéi"},
            {"+674", "Nauru"},
            {"+675", "Papúa Nueva Guinea"},
            {"+676", "Tonga"},
            {"+677", "Islas Salomón"},
            {"+678", "Vanuatu"},
            {"+679", "Fiyi"},
            {"+680", "Palau"},
            {"+681", "Wallis y Futuna"},
            {"+682", "Islas Cook"},
            {"+683", "Niue"},
            {"+685", "Samoa"},
            {"+686", "Kiribati"},
            {"+687", "Nueva Caledonia"},
            {"+688", "Tuvalu"},
            {"+689", "Polinesia Francesa"},
            {"+690", "Tokelau"},
            {"+691", "Micronesia"},
            {"+692", "Islas Marshall"},
            {"+850", "Corea del Norte"},
            {"+852", "Hong Kong"},
            {"+853", "Macao"},
            {"+855", "Camboya"},
            {"+856", "Laos"},
            {"+880", "Bangladés"},
            {"+881", "Sistema Global de Satélites Móviles"},
            {"+882", "Redes Internacionales"},
            {"+883", "Redes Internacionales"},
            {"+886", "Taiwán"},
            {"+960", "Maldivas"},
            {"+961", "Líbano"},
            {"+962", "Jordania"},
            {"+963", "Siria"},
            {"+964", "Irak"},
            {"+965", "Kuwait"},
            {"+966", "Arabia Saudita"},
            {"+967", "Yemen"},
            {"+968", "Omán"},
            {"+970", "Palestina"},
            {"+971", "Emiratos Árabes Unidos"},
            {"+972", "Israel"},
            {"+973", "Baréin"},
            {"+974", "Catar"},
            {"+975", "Bután"},
            {"+976", "Mongolia"},
            {"+977", "Nepal"},
            {"+992", "Tayikistán"},
            {"+993", "Turkmenistán"},
            {"+994", "Azerbaiyán"},
            {"+995", "Georgia"},
            {"+996", "Kirguistán"},
            {"+998", "Uzbekistán"},
            {"+1242", "Bahamas"},
            {"+1246", "Barbados"},
            {"+1264", "Anguila"},
            {"+1268", "Antigua y Barbuda"},
            {"+1284", "Islas Vírgenes Británicas"},
            {"+1340", "Islas Vírgenes de los EE. UU."},
            {"+1345", "Islas Caimán"},
            {"+1441", "Bermudas"},
            {"+1473", "Granada"},
            {"+1649", "Islas Turcas y Caicos"},
            {"+1664", "Montserrat"},
            {"+1670", "Islas Marianas del Norte"},
            {"+1671", "Guam"},
            {"+1684", "Samoa Americana"},
            {"+1758", "Santa Lucía"},
            {"+1767", "Dominica"},
            {"+1784", "San Vicente y las Granadinas"},
            {"+1809", "República Dominicana"},
            {"+1829", "República Dominicana"},
            {"+1849", "República Dominicana"},
            {"+1868", "Trinidad y Tobago"},
            {"+1869", "San Cristóbal y Nieves"},
            {"+1876", "Jamaica"}
        }

        ' Longer keys are tried first so specific prefixes beat shorter ones. For example,
        ' "+18765551234" matches "+1876" (Jamaica) before "+1" is reached. OrderByDescending is
        ' stable, so keys of equal length keep their dictionary order, but no two keys of equal
        ' length can both match the same number.
        For Each countryCode As String In countryCodeMap.Keys.OrderByDescending(Function(k) k.Length)
            ' The null test sits inside the loop, so a null number walks every key without
            ' matching and falls through to "Unknown".
            If Not IsNothing(mobileNumber) Then
                If mobileNumber.StartsWith(countryCode) Then
                    Return countryCodeMap(countryCode)
                End If
            End If
        Next

        Return "Unknown"
    End Function


    ''' <summary>
    ''' Builds the SuperFilter folder under the user's local application data, together with its
    ''' Accounts subfolder, and returns the SuperFilter path. If folder creation fails, the user
    ''' sees the error, but the path is still returned, so callers may receive a folder that does
    ''' not exist.
    ''' </summary>
    Public Function GetDataProfile() As String
        Dim profilePath As String
        Dim appDataFolder As String

        appDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        profilePath = Path.Combine(appDataFolder, "SuperFilter")
        Try
            CreateDirectoryIfNotExists(profilePath)
            CreateDirectoryIfNotExists(Path.Combine(profilePath, "Accounts"))
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, Application.ProductName)
        End Try

        Return profilePath
    End Function

    ''' <summary>
    ''' Directory.CreateDirectory already tolerates an existing folder; the Exists test only skips
    ''' the call.
    ''' </summary>
    Private Sub CreateDirectoryIfNotExists(directoryPath As String)
        If Not Directory.Exists(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If
    End Sub

    ''' <summary>
    ''' Returns the Accounts folder with a trailing backslash, ready for a file name to be appended.
    ''' Each of the three GetDataProfile calls re-runs its folder creation. On any exception the
    ''' error is shown and End terminates the whole application, so callers never receive a failed
    ''' result.
    ''' </summary>
    Public Function GetProfilesPath() As String
        Try
            If Not Directory.Exists(GetDataProfile() + "\Accounts") Then
                Directory.CreateDirectory(GetDataProfile() + "\Accounts")
            End If
            Return GetDataProfile() + "\Accounts\"
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Error")
            End
        End Try
    End Function

    ''' <summary>
    ''' Builds an identifier from a 14-digit yyyyMMddHHmmss stamp, an underscore and a random
    ''' number. Rnd() lies in [0,1), so Int(Rnd()*100000)+100000 ranges from 100000 to 199999 and
    ''' always has six digits; Rnd()=0.5 gives 150000.
    ''' </summary>
    Function GetTx() As String
        Dim randomNumber As Integer
        ' Randomize reseeds from the system timer on every call.
        Randomize()
        randomNumber = Int(Rnd() * 100000) + 100000
        Return Now.ToString("yyyyMMddHHmmss") + "_" + randomNumber.ToString
    End Function

    ''' <summary>
    ''' Same scheme as GetTx with no separator and a four-digit random part from 1000 to 1999, so
    ''' the result is always 18 characters. Two calls within the same second differ only in those
    ''' four digits.
    ''' </summary>
    Function TxtID() As String
        Dim randomNumber As Integer
        Randomize()
        randomNumber = Int(Rnd() * 1000) + 1000
        Return Now.ToString("yyyyMMddHHmmss") + randomNumber.ToString
    End Function

    ''' <summary>
    ''' Returns the hardware address of the interface at index 1 of GetAllNetworkInterfaces as
    ''' uppercase hex with no separators. The index throws when fewer than two interfaces exist.
    ''' </summary>
    Function GetMacAddress() As String
        Dim networkInterfaces() As Net.NetworkInformation.NetworkInterface = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
        Return networkInterfaces(1).GetPhysicalAddress.ToString
    End Function

    ''' <summary>
    ''' Replaces each character with its decimal character code and concatenates the codes, so "0A"
    ''' becomes "48" &amp; "65" = "4865". Codes are not padded, so the result's length varies with
    ''' the input and cannot be split back unambiguously.
    ''' </summary>
    Function ConvertMactolong(ByVal mac As String) As String
        Dim longMac As String = ""
        Dim character As Char
        For Each character In mac
            longMac += CStr(AscW(character))
        Next
        Return longMac
    End Function

    ''' <summary>
    ''' Numeric-looking machine fingerprint, formed by running the adapter's hex address through
    ''' ConvertMactolong.
    ''' </summary>
    Function GetLongMac() As String
        Return ConvertMactolong(GetMacAddress)
    End Function

    ''' <summary>
    ''' Returns the remote date as a yyyyMMdd number. The downloaded text is run through
    ''' ServerDecrypt and read by Val; any download, Base64 or decryption failure falls back to the
    ''' local date in the same format. Val returns 0 for text that does not start with digits, and
    ''' the result is not otherwise checked.
    ''' </summary>
    <Obsolete>
    Function GetDate() As Long
        Dim _Date As Long
        Dim WebClient As New WebClient()

        Try
            _Date = Val(ServerDecrypt(WebClient.DownloadString(ServerURL)))
        Catch ex As Exception
            _Date = Val(Now.ToString("yyyyMMdd"))
        End Try

        Return _Date
    End Function

    <Obsolete>
    Public Function Encrypt(ByVal plainText As String) As String
        Dim passPhrase As String = "yourPassPhrase1"
        Dim saltValue As String = "mySaltValue"
        Dim hashAlgorithm As String = "SHA1"
        Dim passwordIterations As Integer = 2
        Dim initVector As String = "@1B2c3D4e5F6g7H8"
        Dim keySize As Integer = 256
        Dim initVectorBytes As Byte()
        initVectorBytes = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte()
        saltValueBytes = Encoding.ASCII.GetBytes(saltValue)
        Dim plainTextBytes As Byte()
        plainTextBytes = Encoding.UTF8.GetBytes(plainText)
        Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)
        Dim keyBytes As Byte()
        ' keySize / 8 is floating division in VB, giving 32.0, which converts implicitly to 32 key
        ' bytes for a 256-bit key.
        keyBytes = password.GetBytes(keySize / 8)
        Dim symmetricKey As New RijndaelManaged With {
            .Mode = CipherMode.CBC
        }
        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)
        Dim memoryStream As New MemoryStream()
        Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
        ' FlushFinalBlock writes the padded last block; without it the MemoryStream would lack the
        ' final block and Decrypt would fail.
        cryptoStream.FlushFinalBlock()

        Dim cipherTextBytes As Byte()

        cipherTextBytes = memoryStream.ToArray()
        memoryStream.Close()
        cryptoStream.Close()
        Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)
        Return cipherText
    End Function

    <Obsolete>
    Public Function Decrypt(ByVal cipherText As String) As String
        Dim passPhrase As String = "yourPassPhrase1"
        Dim saltValue As String = "mySaltValue"
        Dim hashAlgorithm As String = "SHA1"
        Dim passwordIterations As Integer = 2
        Dim initVector As String = "@1B2c3D4e5F6g7H8"
        Dim keySize As Integer = 256
        Dim initVectorBytes As Byte()
        initVectorBytes = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte()
        saltValueBytes = Encoding.ASCII.GetBytes(saltValue)
        '    ' Convert our ciphertext into a byte array.
        Dim cipherTextBytes As Byte()
        cipherTextBytes = Convert.FromBase64String(cipherText)
        Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)
        Dim keyBytes As Byte()
        keyBytes = password.GetBytes(keySize / 8)
        Dim symmetricKey As New RijndaelManaged With {
            .Mode = CipherMode.CBC
        }
        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
        Dim memoryStream As New MemoryStream(cipherTextBytes)
        Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
        ' The buffer is as long as the ciphertext, which is always at least as long as the padded
        ' plaintext, so a single Read has room for everything.
        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length - 1) {}
        ' Read returns the number of bytes actually produced; only that count is decoded below,
        ' which drops the unused tail of the buffer.
        Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
        memoryStream.Close()
        cryptoStream.Close()
        Dim plainText As String = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
        Return plainText
    End Function

    <Obsolete>
    Public Function ServerDecrypt(ByVal cipherText As String) As String
        Dim passPhrase As String = "YOUR_SERVER_PASSPHRASE"
        Dim saltValue As String = "mySaltValue"
        Dim hashAlgorithm As String = "SHA1"
        Dim passwordIterations As Integer = 2
        Dim initVector As String = "@1B2c3D4e5F6g7H8"
        Dim keySize As Integer = 256
        Dim initVectorBytes As Byte()
        initVectorBytes = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte()
        saltValueBytes = Encoding.ASCII.GetBytes(saltValue)
        '    ' Convert our ciphertext into a byte array.
        Dim cipherTextBytes As Byte()
        cipherTextBytes = Convert.FromBase64String(cipherText)
        Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)
        Dim keyBytes As Byte()
        keyBytes = password.GetBytes(keySize / 8)
        Dim symmetricKey As New RijndaelManaged With {
            .Mode = CipherMode.CBC
        }
        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
        Dim memoryStream As New MemoryStream(cipherTextBytes)
        Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length - 1) {}
        Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
        memoryStream.Close()
        cryptoStream.Close()
        Dim plainText As String = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
        Return plainText
    End Function

    <Obsolete>
    Public Function GetServerDate() As Date
        Dim _Date As Date
        Dim strDate As String

        Try
            Dim WebClient As New WebClient
            strDate = ServerDecrypt(WebClient.DownloadString(ServerURL))
            _Date = Date.ParseExact(strDate, "yyyyMMdd", Nothing)
        Catch ex As Exception
            _Date = Now
        End Try

        Return _Date
    End Function

    <Obsolete>
    Public Function CheckCurrentLicence() As AppLicense
        Dim AppLic As New AppLicense
        Dim License As String = GetSetting(Application.ProductName, "license", "key", "")
        Try
            License = Decrypt(Decrypt(License))
        Catch ex As Exception
            License = ""
        End Try
        Dim valid As Boolean = False
        Dim validtill As String = "Expired"
        Try
            If License <> "" Then
                ' The decrypted licence must hold at least three "||||"-separated parts: drive
                ' serial, a yyyyMMdd expiry number and display text. With fewer parts, data(2)
                ' throws and the outer Catch reports "Expired".
                Dim data() As String = Split(License, "||||")
                Dim serial As String = data(0)
                ' Assigning the string part to a Long converts it; non-numeric text throws and
                ' ends in the outer Catch.
                Dim expiry As Long = data(1)
                Dim till As String = data(2)
                ' The licence is bound to the start-up drive: the serial must equal
                ' GetDriveSerialNumber's hex text exactly, letter case included.
                If GetDriveSerialNumber() = serial Then
                    ' The test is strictly greater, so a licence whose expiry equals today's
                    ' yyyyMMdd value is already invalid.
                    If expiry > GetDate() Then
                        valid = True
                        validtill = till
                    End If
                End If
            End If
            AppLic.valid = valid
            AppLic.Validtill = validtill
            Return AppLic
        Catch ex As Exception
            AppLic.valid = False
            AppLic.Validtill = "Expired"
            Return AppLic
        End Try
    End Function

    <Obsolete>
    Public Function CheckCurrentLicence(License As String) As AppLicense
        Dim AppLic As New AppLicense
        Try
            License = Decrypt(Decrypt(License))
        Catch ex As Exception
            License = ""
        End Try
        Dim valid As Boolean = False
        Dim validtill As String = "Expired"
        Try
            If License <> "" Then
                Dim data() As String = Split(License, "||||")
                Dim serial As String = data(0)
                Dim expiry As String = data(1)
                Dim till As String = data(2)
                If GetDriveSerialNumber() = serial Then
                    ' expiry is a String here; VB converts it to a number for the comparison with
                    ' GetDate's Long, and non-numeric text throws into the Catch below.
                    If expiry > GetDate() Then
                        valid = True
                        validtill = till
                    End If
                End If
            End If
            AppLic.valid = valid
            AppLic.Validtill = validtill
            Return AppLic
        Catch ex As Exception
            AppLic.valid = False
            AppLic.Validtill = "Expired"
            Return AppLic
        End Try
    End Function

    ''' <summary>
    ''' Reads the volume serial of the drive holding the application's start-up folder through the
    ''' Scripting.FileSystemObject COM object, with late binding.
    ''' </summary>
    Public Function GetDriveSerialNumber() As String
        Dim fso, d As Object
        Dim SerialNr As Integer
        Dim rS As String

        fso = CreateObject("Scripting.FileSystemObject")
        d = fso.GetDrive(fso.GetDriveName(Application.StartupPath))
        ' A drive that is not ready yields -1, which formats as "FFFFFFFF" and therefore fails the
        ' comparison with a licence serial.
        If d.IsReady Then SerialNr = d.SerialNumber Else SerialNr = -1
        d = Nothing
        fso = Nothing
        ' X2 gives uppercase hex with at least two digits, so 5 becomes "05" and 255 becomes "FF".
        ' A negative serial formats as its 32-bit two's-complement value.
        rS = SerialNr.ToString("X2")
        Return rS

    End Function
End Module
