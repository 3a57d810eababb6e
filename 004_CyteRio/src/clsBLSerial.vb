Imports SolleTix.Galnelin.DataLayer
Imports System.Management
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
''' <summary>
''' Licence and serial handling on the Master database. One clsDL instance is created in the
''' constructor and reused by every call. Serial, Key and Dsc values are Base64 text produced by
''' Encrypt with one of two pass phrases.
''' </summary>
Public Class clsBLSerial
    ''' <summary>
    ''' Created once in the constructor, so property values set on it by one method stay on it for
    ''' later calls on the same instance.
    ''' </summary>
    Dim clsDL As clsDataLayer
    ''' <summary>
    ''' Pass phrase used by Encrypt and Decrypt when KeyType.privateKey is chosen; here that happens
    ''' only for the Key column.
    ''' </summary>
    Dim privateKey As String = "<PRIVATE_KEY>"
    ''' <summary>
    ''' Pass phrase for KeyType.publicKey, used for Serial and for the start counter kept in Dsc.
    ''' </summary>
    Dim publicKey As String = "<PUBLIC_KEY>"

    ''' <summary>
    ''' Overwritten by each Encrypt and Decrypt call; together with bIV it holds the last derived
    ''' key and IV.
    ''' </summary>
    Private bKey() As Byte
    Private bIV() As Byte
    Private strFileToEncrypt As String
    Private strFileToDecrypt As String
    Private strOutputEncrypt As String
    Private strOutputDecrypt As String
    Private fsInput As System.IO.FileStream
    Private fsOutput As System.IO.FileStream

    Dim strdbname As String
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property

    Dim strSerial As String
    Public Property Serial() As String
        Get
            Return strSerial
        End Get
        Set(ByVal Value As String)
            strSerial = Value
        End Set
    End Property


    Dim strKey As String
    Public Property Key() As String
        Get
            Return strKey
        End Get
        Set(ByVal Value As String)
            strKey = Value
        End Set
    End Property


    Dim strdsc As String
    Public Property Dsc As String
        Get
            Return strdsc
        End Get
        Set(value As String)
            strdsc = value
        End Set
    End Property

    Dim Li_Name As String
    Public Property Name() As String
        Get
            Return Li_Name
        End Get
        Set(ByVal Value As String)
            Li_Name = Value
        End Set
    End Property
    Dim Li_Address As String
    Public Property Address() As String
        Get
            Return Li_Address
        End Get
        Set(ByVal Value As String)
            Li_Address = Value
        End Set
    End Property

    Dim Li_Phone As String
    Public Property Phone() As String
        Get
            Return Li_Phone
        End Get
        Set(ByVal Value As String)
            Li_Phone = Value
        End Set
    End Property

    Dim Li_Email As String
    Public Property Email() As String
        Get
            Return Li_Email
        End Get
        Set(ByVal Value As String)
            Li_Email = Value
        End Set
    End Property

    Dim Li_website As String
    Public Property website() As String
        Get
            Return Li_website
        End Get
        Set(ByVal Value As String)
            Li_website = Value
        End Set
    End Property

    Dim Li_currentVersion As String
    Public Property currentVersion() As String
        Get
            Return Li_currentVersion
        End Get
        Set(ByVal Value As String)
            Li_currentVersion = Value
        End Set
    End Property

    Dim Li_updateDate As Date
    Public Property updateDate() As Date
        Get
            Return Li_updateDate
        End Get
        Set(ByVal Value As Date)
            Li_updateDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Master is chosen here, unlike clsBLScriptMaster, which opens Company databases.
    ''' </summary>
    Public Sub New(ByVal dbName As String)
        strdbname = dbName
        clsDL = New clsDataLayer(dbName, clsDataLayer.DataBaseType.Master)
    End Sub

    ''' <summary>
    ''' The local strdsc hides the field of the same name, so the Dsc property is never used here.
    ''' Dsc is always stored as "0" encrypted with the public pass phrase, which starts the counter
    ''' that prcUpdateCurrentStart increments.
    ''' </summary>
    Public Sub fnSaveSerial()
        Dim strdsc As String = ""

        With clsDL
            .Serial = strSerial
            .Key = strKey
            If Encrypt("0", KeyType.publicKey, strdsc) = False Then
                Throw New Exception("Encryption failed")
            End If

            .Dsc = strdsc
            .fnSaveSerial()
        End With
    End Sub

    Public Function FnGetAllSerial() As DataTable
        Return clsDL.FnGetAllSerial()
    End Function

    Public Function FnGetSerial(ByVal serial As String) As DataTable
        Return clsDL.FnGetSerial(serial)
    End Function

    ''' <summary>
    ''' Queries WMI for Win32_NetworkAdapterConfiguration and keeps only adapters whose IPEnabled is
    ''' true. The result has one row per adapter, with its MacAddress and Caption.
    ''' </summary>
    Public Function fnGetMacIds() As DataTable
        Dim mc As New ManagementClass("Win32_NetworkAdapterConfiguration")
        Dim info As ManagementObject

        Dim dt As DataTable
        dt = New DataTable
        With dt
            .Columns.Add("mac", GetType(String))
            .Columns.Add("caption", GetType(String))
        End With
        Dim collection As ManagementObjectCollection = mc.GetInstances()

        For Each info In collection
            If CBool(info("IPEnabled")) = True Then
                Dim dr As DataRow = dt.NewRow
                dr("mac") = info("MacAddress").ToString
                dr("caption") = info("Caption").ToString
                dt.Rows.Add(dr)
            End If
        Next

        mc.Dispose()
        Return dt
    End Function

    Private Enum SerialType
        Full = 0
        Start = 1
    End Enum

    ''' <summary>
    ''' Decides whether this machine is licensed. A stored Full serial that names one of the local
    ''' MAC addresses decides the result by itself. If none matches, any Start serial with runs left
    ''' makes it pass. A Decrypt failure anywhere returns False.
    ''' </summary>
    Public Function fnValidatekeys() As Boolean
        Dim blnMatched As Boolean = False
        Dim dt As DataTable
        dt = fnGetMacIds()

        Dim dtSerials As DataTable
        dtSerials = FnGetAllSerial()
        ' With no stored serials at all the method reports valid without checking anything
        ' further.
        If dtSerials.Rows.Count = 0 Then
            Return True
        End If

        ' Working columns are added to the in-memory table only, to hold the parts decoded from
        ' each serial.
        With dtSerials
            .Columns.Add("MacID", GetType(String))
            .Columns.Add("Type", GetType(Integer))
            .Columns.Add("start", GetType(Integer))
            .Columns.Add("currentStart", GetType(Integer))
        End With

        For i = 0 To dtSerials.Rows.Count - 1
            Dim drow As DataRow = dtSerials.Rows(i)
            Dim strResult As String = ""
            If Decrypt(drow("serial"), KeyType.publicKey, strResult) = False Then
                Return False
            End If

            ' The decrypted serial text picks the kind: text containing "start" in any letter case
            ' is a Start serial, anything else is Full.
            Dim serialKind As SerialType = fnGetSerialTyep(strResult)
            Select Case serialKind
                Case SerialType.Full
                    ' For a Full serial, the part before the first "-" is taken as the MAC address
                    ' it is bound to.
                    strResult = strResult.Split("-")(0)
                    drow("Macid") = strResult
                    drow("Type") = SerialType.Full
                    drow("start") = 0
                    drow("currentStart") = 0
                Case SerialType.Start
                    Dim result() As String = strResult.Split("-")
                    drow("Macid") = ""
                    drow("Type") = SerialType.Start
                    ' The second "-" segment is the allowed run count; for example "start-30"
                    ' gives start = 30. Text with no "-" throws here, because no exception is
                    ' caught in this method.
                    drow("start") = result(1)
                    Dim strcurrentStart As String = ""
                    If Decrypt(drow("dsc"), KeyType.publicKey, strcurrentStart) = False Then
                        Return False
                    End If

                    ' Dsc holds the encrypted run count, written as "0" by fnSaveSerial and raised
                    ' by one on each prcUpdateCurrentStart.
                    drow("currentStart") = strcurrentStart
            End Select
        Next

        ' The filter text evaluates to "Type=0" because & converts the enum to its numeric value.
        ' ToTable copies the filtered rows, so each group becomes its own table.
        dtSerials.DefaultView.RowFilter = "Type=" & SerialType.Full
        Dim dtFullSerial As DataTable = dtSerials.DefaultView.ToTable
        dtSerials.DefaultView.RowFilter = "Type=" & SerialType.Start
        Dim dtStartSerial As DataTable = dtSerials.DefaultView.ToTable
        ' The adapter loop is outer, so the first adapter whose MAC matches any Full serial
        ' settles the outcome. A mismatched key then returns False at once, and Start serials are
        ' never consulted.
        For i = 0 To dt.Rows.Count - 1
            Dim strMacID As String = dt.Rows(i)("mac")
            For j = 0 To dtFullSerial.Rows.Count - 1
                Dim drow As DataRow = dtFullSerial.Rows(j)
                If strMacID = drow("macid") Then
                    Dim strSerial As String = ""
                    Dim strKey As String = ""
                    If Decrypt(drow("Serial"), KeyType.publicKey, strSerial) = False Then
                        Return False
                    End If

                    If Decrypt(drow("Key"), KeyType.privateKey, strKey) = False Then
                        Return False
                    End If

                    ' Key is decrypted with the private pass phrase and Serial with the public
                    ' one; the serial is valid only when both plaintexts are equal.
                    If strSerial = strKey Then
                        blnMatched = True
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
        Next

        If blnMatched = False Then
            For i = 0 To dtStartSerial.Rows.Count - 1
                Dim drow As DataRow = dtStartSerial.Rows(i)

                ' Passes while runs remain: start 30 with currentStart 29 passes, but once
                ' currentStart reaches 30 this serial no longer counts.
                If drow("start") > drow("currentStart") Then
                    blnMatched = True
                    Exit For
                End If

            Next
        End If

        Return blnMatched
    End Function

    ''' <summary>
    ''' Runs the same Serial-versus-Key plaintext comparison as the Full-serial branch of
    ''' fnValidatekeys, for a single pair and without any MAC check.
    ''' </summary>
    Public Function ValidateKey(ByVal Serial As String, ByVal key As String) As Boolean
        Dim blnMatched As Boolean = False
        Dim strDecSerial As String = ""
        If Decrypt(Serial, KeyType.publicKey, strDecSerial) = False Then
            Return False
        End If

        Dim strDecKey As String = ""
        If Decrypt(key, KeyType.privateKey, strDecKey) = False Then
            Return False
        End If

        If strDecSerial = strDecKey Then
            blnMatched = True
        End If

        Return blnMatched

    End Function

    ''' <summary>
    ''' Copies the holder's name, address, phone, email and website, plus Serial and Key, onto clsDL
    ''' before the insert.
    ''' </summary>
    Public Sub FnInsertInLicence()
        With clsDL
            .prop_Li_Name = Li_Name
            .prop_Li_Address = Li_Address
            .prop_Li_Phone = Li_Phone
            .prop_Li_Email = Li_Email
            .prop_Li_website = Li_website
            .Serial = strSerial
            .Key = strKey

            .FnInsertInLicence()
        End With
    End Sub

    Private Function fnGetSerialTyep(ByVal serialText As String) As SerialType
        ' Lowercasing makes the test case-insensitive, so "START" and "Start" both select
        ' SerialType.Start.
        Dim strLowerSerial As String = serialText.ToLower()
        If strLowerSerial.Contains("start") = True Then
            Return SerialType.Start
        Else
            Return SerialType.Full
        End If
    End Function

    ''' <summary>
    ''' Raises the stored run counter of every Start serial by one. Unlike fnValidatekeys, a Decrypt
    ''' failure here throws instead of returning False.
    ''' </summary>
    Public Sub prcUpdateCurrentStart()
        Dim dt As DataTable = FnGetAllSerial()

        If dt.Rows.Count = 0 Then
            Exit Sub
        End If

        For i = 0 To dt.Rows.Count - 1
            Dim drow As DataRow = dt.Rows(i)
            Dim strResult As String = ""
            If Decrypt(drow("serial"), KeyType.publicKey, strResult) = False Then
                Throw New Exception("Decryption failed")
            End If

            Dim serialTyep As SerialType = fnGetSerialTyep(strResult)
            If serialTyep = SerialType.Start Then
                ' Passes the still-encrypted Serial and Dsc; the helper decrypts Dsc itself and
                ' keys its update on the encrypted Serial text.
                fnIncreaseCurrentStart(drow("Serial"), drow("dsc"))
            End If
        Next
    End Sub

    Private Sub fnIncreaseCurrentStart(ByVal serialText As String, ByVal dscText As String)
        Dim strResult As String = ""
        If Decrypt(dscText, KeyType.publicKey, strResult) = False Then
            Throw New Exception("Decryption failed")
        End If
        ' CInt throws if the decrypted counter is not numeric, and that exception leaves
        ' prcUpdateCurrentStart.
        Dim countStart As Integer = CInt(strResult)
        countStart += 1
        ' The Integer is converted to its string form before encryption, so a counter of 5 is
        ' stored as the encrypted text "6".
        If Encrypt(countStart, KeyType.publicKey, strResult) = False Then
            Throw New Exception("Encryption failed")
        End If

        With clsDL
            .Serial = serialText
            .Dsc = strResult
            .FnupdateStart()
        End With
    End Sub

    ''' <summary>
    ''' Encrypt a string
    ''' </summary>
    Public Function Encrypt(ByVal strdata As String, ByVal typeKey As KeyType, ByRef strResult As String) As Boolean
        ' The strdata text is ASCII-encoded and encrypted with a key and IV derived from the
        ' chosen pass phrase. The ciphertext is returned through strResult as Base64, and True is
        ' returned. On any exception strResult is left unchanged and False is returned.
        Dim key As PasswordDeriveBytes = Nothing
        Try
            ' Setup the encryption algorithm.
            Dim rm As SymmetricAlgorithm = New RijndaelManaged()
            ' PKCS7 pads to whole 16-byte blocks, so a one-character input such as "0" encrypts to
            ' 16 bytes.
            rm.Padding = PaddingMode.PKCS7
            ' A 128-bit block size requires a 16-byte IV, which is why the IV below is taken as 16
            ' bytes.
            rm.BlockSize = 128
            Dim rawKey() As Byte = System.Text.Encoding.ASCII.GetBytes(strdata)

            ' Allocate memory to hold the encrypted text.
            Dim ms As MemoryStream = New MemoryStream()
            Dim encrypt_data() As Byte
            Dim i As Integer


            Select Case typeKey
                Case KeyType.publicKey
                    ' The salt is the MD5 hash of the pass phrase's own bytes, so a given pass
                    ' phrase always derives the same key and IV; that is what lets Decrypt reverse
                    ' the result.
                    key = New PasswordDeriveBytes(publicKey, New MD5CryptoServiceProvider().ComputeHash(ConvertStringToBytes(publicKey)))
                Case KeyType.privateKey
                    key = New PasswordDeriveBytes(privateKey, New MD5CryptoServiceProvider().ComputeHash(ConvertStringToBytes(privateKey)))
            End Select


            ' Successive GetBytes calls continue the same derived byte stream, so the IV is the 16
            ' bytes after the 32-byte key. Decrypt must request the same sizes in the same order.
            bKey = key.GetBytes(32)
            bIV = key.GetBytes(16)

            ' Create an encryptor to encrypt.
            rm.Key = bKey
            rm.IV = bIV
            Dim enc As ICryptoTransform = rm.CreateEncryptor(bKey, bIV)

            ' Create a CryptoStream through which we will write the
            ' encrypted data.
            Dim encStream As New CryptoStream(ms, enc, CryptoStreamMode.Write)

            ' Write the plaintext into the CryptoStream.
            encStream.Write(rawKey, 0, rawKey.Length)


            ' Writes the padded final block; without it the last block would be missing from the
            ' stream.
            encStream.FlushFinalBlock()

            ' GetBuffer returns the stream's whole internal array, which can be longer than the
            ' bytes actually written.
            encrypt_data = ms.GetBuffer

            ' All the data in the buffer may not be filled.
            ' Find the last non-empty entry.
            i = 0
            For i = encrypt_data.Length - 1 To 0 Step -1
                If encrypt_data(i) <> 0 Then
                    Exit For
                End If
            Next i
            ' Base64 makes the ciphertext storable as text; Decrypt reverses it with
            ' FromBase64String.
            strResult = Convert.ToBase64String(encrypt_data, 0, i + 1)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decrypt
    ''' </summary>
    Public Function Decrypt(ByVal strdata As String, ByVal typeKey As KeyType, ByRef strResult As String) As Boolean
        ' Reverses Encrypt: Base64 text in, plaintext out through strResult. The KeyType must
        ' match the one used to encrypt. Any failure, such as bad Base64 or a padding mismatch
        ' from the wrong pass phrase, returns False.
        Dim encrypt_data() As Byte
        Dim key As PasswordDeriveBytes = Nothing
        Try
            ' Text that is not valid Base64 throws here and is reported as False.
            encrypt_data = Convert.FromBase64String(strdata)

            Dim ms As New MemoryStream(encrypt_data, 0, encrypt_data.Length)

            Dim rm As SymmetricAlgorithm = New RijndaelManaged()
            rm.Padding = PaddingMode.PKCS7
            rm.BlockSize = 128

            Select Case typeKey
                Case KeyType.publicKey
                    key = New PasswordDeriveBytes(publicKey, New MD5CryptoServiceProvider().ComputeHash(ConvertStringToBytes(publicKey)))
                Case KeyType.privateKey
                    key = New PasswordDeriveBytes(privateKey, New MD5CryptoServiceProvider().ComputeHash(ConvertStringToBytes(privateKey)))
            End Select
            ' Must match Encrypt's 32-then-16 order, or the key and IV would come from different
            ' positions of the derived stream.
            bKey = key.GetBytes(32)
            bIV = key.GetBytes(16)

            ' Create a decryptor to perform the stream transform.
            rm.Key = bKey
            rm.IV = bIV
            Dim dec As ICryptoTransform = rm.CreateDecryptor(bKey, bIV)

            ' Create the streams used for decryption.
            Dim decStream As New CryptoStream(ms, dec, CryptoStreamMode.Read)

            ' StreamReader reads as UTF-8 by default, which decodes the ASCII plaintext Encrypt
            ' produced unchanged.
            Dim sr As New StreamReader(decStream)
            strResult = sr.ReadToEnd()
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Create an Key Array
    ''' </summary>
    Public Function CreateKey(ByVal strPassword As String) As Byte()
        'Convert strPassword to an array and store in chrData.
        Dim chrData() As Char = strPassword.ToCharArray()

        'Use intLength to get strPassword size.
        Dim intLength As Integer = chrData.GetUpperBound(0)

        'Declare bytDataToHash and make it the same size as chrData.
        Dim bytDataToHash(intLength) As Byte

        'Use For Next to convert and store chrData into bytDataToHash.
        For i As Integer = 0 To chrData.GetUpperBound(0)
            ' Asc gives each character's code, so the hash input is one byte per character of
            ' strPassword.
            bytDataToHash(i) = Asc(chrData(i))
        Next

        'Declare what hash to use.
        Dim SHA512 As New System.Security.Cryptography.SHA512Managed()

        'Declare bytResult, Hash bytDataToHash and store it in bytResult.
        Dim bytResult As Byte() = SHA512.ComputeHash(bytDataToHash)

        'Declare bytKey(31).  It will hold 256 bits.
        Dim bytKey(31) As Byte

        'Use For Next to put a specific size (256 bits) of 
        'bytResult into bytKey. The 0 To 31 will put the first 256 bits 
        'of 512 bits into bytKey.
        For i As Integer = 0 To 31
            ' The key is the first 32 bytes of the 64-byte SHA-512 hash, which makes it 256 bits.
            bytKey(i) = bytResult(i)
        Next

        Return bytKey 'Return the key.
    End Function

    ''' <summary>
    ''' Create an IV
    ''' </summary>
    Public Function CreateIV(ByVal strPassword As String) As Byte()
        'Change strPassword to a char array and store it in chrData.
        Dim chrData() As Char = strPassword.ToCharArray()

        'Get strPassword size and store in intLength.
        Dim intLength As Integer = chrData.GetUpperBound(0)

        'Declare a byte array with intLength size and store in bytDataToHash.
        Dim bytDataToHash(intLength) As Byte

        'Use For Next to convert and store chrData in bytDataToHash.
        For i As Integer = 0 To chrData.GetUpperBound(0)
            bytDataToHash(i) = Asc(chrData(i))
        Next

        'Declare what hash to use.
        Dim SHA512 As New System.Security.Cryptography.SHA512Managed()

        'Declare bytResult, Hash bytDataToHash and store it in bytResult.
        Dim bytResult As Byte() = SHA512.ComputeHash(bytDataToHash)

        'Declare bytIV(15). It will hold 128 bits.
        Dim bytIV(15) As Byte

        'Use For Next to put bytes 32 To 47 of bytResult into bytIV.
        For i As Integer = 32 To 47
            ' The IV is taken from bytes 32 to 47 of the same hash, a slice separate from the one
            ' CreateKey uses.
            bytIV(i - 32) = bytResult(i)
        Next

        Return bytIV 'Return the IV.
    End Function

    ''' <summary>
    ''' Convert a string to an array of bytes
    ''' </summary>
    Public Function ConvertStringToBytes(ByVal input As String) As Byte()
        ' StreamWriter encodes as UTF-8 without a byte-order mark by default, and ToArray returns
        ' only the written bytes. This is the form Encrypt and Decrypt hash for their salt.
        Dim ms As New MemoryStream()
        Dim sw As New StreamWriter(ms)
        sw.Write(input)
        sw.Flush()
        Return ms.ToArray
    End Function

    ''' <summary>
    ''' Convert an array of bytes to a string
    ''' </summary>
    Public Function ConvertBytesToString(ByVal bytes() As Byte) As String
        Dim input As String = String.Empty
        Dim ms As New MemoryStream(bytes)
        ms.Position = 0

        ' StreamReader detects a byte-order mark if present and otherwise decodes as UTF-8, which
        ' reverses ConvertStringToBytes.
        Dim sr As New StreamReader(ms)

        Return sr.ReadToEnd
    End Function

    Public Enum CryptoAction
        ActionEncrypt = 1
        ActionDecrypt = 2
    End Enum

    ''' <summary>
    ''' Selects which pass phrase Encrypt and Decrypt derive their key and IV from.
    ''' </summary>
    Public Enum KeyType
        publicKey = 1
        privateKey = 2
    End Enum

End Class
