Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Shared, stateless helpers that decrypt an AIS download, turn its Part B rows into
''' AISImportDetail records, read the PAN and assessment year, and remove duplicate records.
''' </summary>
Public Class AISJSONParser

    ' ========== AIS ENCRYPTION CONSTANTS ==========
    ' The decryption password is derived from the PAN-based password as:
    '   aisPassword = first10(panPassword) + AIS_IDENTIFIERS + rest(panPassword)
    Private Const AIS_IDENTIFIERS As String = "GQ39%*g"

    ''' <summary>
    ''' Parses AIS JSON file downloaded from Income Tax Portal
    ''' </summary>
    ''' <param name="filePath">Path to the AIS JSON file</param>
    ''' <param name="password">Password for decryption (PAN-based)</param>
    ''' <returns>List of AISImportDetail objects</returns>
    Public Shared Function ParseAISJSON(filePath As String, password As String) As List(Of AISImportDetail)
        Try
            ' Validate password
            If String.IsNullOrEmpty(password) Then
                Throw New ArgumentException("Password cannot be empty", NameOf(password))
            End If

            ' Read encrypted file
            Dim encryptedContent As String = File.ReadAllText(filePath)

            ' Detect empty / unavailable AIS JSON
            ' When the portal has no data, the downloaded JSON file is typically
            ' very small or entirely empty.
            If String.IsNullOrWhiteSpace(encryptedContent) OrElse encryptedContent.Trim().Length < 100 Then
                ' Trimmed content shorter than 100 characters is reported as "no data" rather than
                ' sent on to decryption. DecryptAISJSONFile uses the same threshold, so the two
                ' should change together.
                Throw New Exception("The downloaded AIS JSON file contains no data. " &
                    "This usually means the Income Tax Portal has no AIS details available for this taxpayer. " &
                    "Please verify on the portal before importing.")
            End If

            ' Decrypt the content
            Dim decryptedJSON As String = DecryptAISJSON(encryptedContent, password)

            ' Parse decrypted JSON
            Return ParseDecryptedJSON(decryptedJSON)

        Catch ex As Exception
            ' Every failure, including the empty-password ArgumentException, comes out as a plain
            ' Exception. The original is kept only as InnerException, and messages from the lower
            ' layers pile up as nested prefixes.
            Throw New Exception("Failed to parse AIS JSON: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads and decrypts an AIS JSON file, returning the decrypted JSON text
    ''' </summary>
    Public Shared Function DecryptAISJSONFile(filePath As String, password As String) As String
        ' Unlike ParseAISJSON, this does not wrap exceptions. File read errors and the
        ' empty-password ArgumentException reach the caller as they are.
        If String.IsNullOrEmpty(password) Then
            Throw New ArgumentException("Password cannot be empty", NameOf(password))
        End If

        Dim encryptedContent As String = File.ReadAllText(filePath)

        If String.IsNullOrWhiteSpace(encryptedContent) OrElse encryptedContent.Trim().Length < 100 Then
            Throw New Exception("The downloaded AIS JSON file contains no data. " &
                "The Income Tax Portal has no AIS details available for this taxpayer.")
        End If

        Return DecryptAISJSON(encryptedContent, password)
    End Function

    ''' <summary>
    ''' Decrypts the encrypted AIS file content
    ''' Tries multiple encryption methods
    ''' </summary>
    Private Shared Function DecryptAISJSON(encryptedContent As String, password As String) As String
        ' Decryption attempts run in a fixed order and the first one that returns wins: hex
        ' IV+salt with the derived password, the same with the raw password, then methods 1, 2 and
        ' 3 on the Base64-decoded content. A failed attempt's message is kept only for the final
        ' error text.
        Try
            ' Validate inputs
            If String.IsNullOrEmpty(password) Then
                Throw New ArgumentException("Password is required for decryption")
            End If

            ' Remove whitespace and newlines
            encryptedContent = encryptedContent.Trim()

            Dim errorsM0 As String = ""
            Dim errorsM0raw As String = ""

            ' Try hex-encoded IV+salt format
            ' Format: First 32 hex chars = 16 bytes IV, next 32 hex chars = 16 bytes salt
            If encryptedContent.Length > 64 Then
                ' The derived password is tried first. The raw password is tried second so that a
                ' caller passing an already derived password still succeeds.
                Try
                    ' Standard path: derive AIS-specific password (first10(PAN) + ident + rest(PAN))
                    Dim aisPassword As String = DeriveAISPassword(password)
                    Return DecryptHexSaltIV(encryptedContent, aisPassword)
                Catch ex As Exception
                    errorsM0 = ex.Message
                End Try
                ' Retry with raw password in case it was already derived
                Try
                    Return DecryptHexSaltIV(encryptedContent, password)
                Catch ex2 As Exception
                    errorsM0raw = ex2.Message
                End Try
            End If

            ' Try different base64 decoding approaches
            Dim encryptedBytes As Byte() = Convert.FromBase64String(encryptedContent)

            ' Method 1: 16-byte salt + 16-byte IV prefix, EVP_BytesToKey key derivation
            Dim errors1 As String = ""
            Try
                ' Methods 1 to 3 return any plaintext whose padding checks out and do not apply
                ' the JSON test from AESDecrypt. Text that is not JSON then fails later in
                ' JObject.Parse.
                Return DecryptMethod1(encryptedBytes, password)
            Catch ex As Exception
                errors1 = ex.Message
            End Try

            ' Method 2: Simple SHA-256 key derivation, 16-byte IV prefix
            Dim errors2 As String = ""
            Try
                Return DecryptMethod2(encryptedBytes, password)
            Catch ex As Exception
                errors2 = ex.Message
            End Try

            ' Method 3: Simple SHA-256 with combined key+IV derivation
            Dim errors3 As String = ""
            Try
                Return DecryptMethod3(encryptedBytes, password)
            Catch ex As Exception
                errors3 = ex.Message
            End Try

            ' All methods failed
            Throw New Exception(String.Format(
                "Decryption failed. PwdLen={0} M0={1} M0raw={2} M1={3} M2={4} M3={5}",
                password.Length, errorsM0, errorsM0raw, errors1, errors2, errors3))

        Catch ex As FormatException
            Throw New Exception("Invalid file format. File may not be encrypted or corrupted.", ex)
        Catch ex As Exception
            Throw New Exception("Error decrypting file: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Decrypts AIS files using hex-encoded IV and salt format
    ''' File format: [32 hex chars = 16 bytes IV] + [32 hex chars = 16 bytes salt] + [Base64-encoded ciphertext]
    ''' Key derivation: PBKDF2-SHA256 with 1000 iterations, 32-byte key
    ''' </summary>
    Private Shared Function DecryptHexSaltIV(content As String, password As String) As String
        ' Extract hex-encoded prefix (first 64 hex chars) and the ciphertext after it
        Dim hexPrefix As String = content.Substring(0, 64)
        ' The caller only gets here when the content is longer than 64 characters, so the Base64
        ' part is never empty.
        Dim base64CipherText As String = content.Substring(64)

        ' IV from the first 32 hex characters (16 bytes)
        Dim iv(15) As Byte
        Dim i As Integer
        For i = 0 To 15
            ' A non-hex character makes Convert.ToByte throw FormatException. The caller's
            ' per-attempt Catch records it and moves on to the next attempt.
            iv(i) = Convert.ToByte(hexPrefix.Substring(i * 2, 2), 16)
        Next

        ' Salt from the next 32 hex characters (16 bytes)
        Dim salt(15) As Byte
        Dim j As Integer
        For j = 0 To 15
            salt(j) = Convert.ToByte(hexPrefix.Substring(32 + j * 2, 2), 16)
        Next

        ' Get cipher text bytes from Base64
        Dim cipherTextBytes As Byte() = Convert.FromBase64String(base64CipherText)

        ' Convert password to bytes
        Dim passwordBytes As Byte() = Encoding.UTF8.GetBytes(password)

        ' Derive 256-bit key using PBKDF2 with 1000 iterations and SHA-256
        Using keyDeriv As New System.Security.Cryptography.Rfc2898DeriveBytes(
            passwordBytes, salt, 1000, System.Security.Cryptography.HashAlgorithmName.SHA256
        )
            ' 32 bytes gives the AES-256 key. The PBKDF2 salt is the second 16 bytes of the hex
            ' prefix, not the IV.
            Dim derivedKey As Byte() = keyDeriv.GetBytes(32)

            ' Perform AES decryption
            Return AESDecrypt(derivedKey, iv, cipherTextBytes, PaddingMode.PKCS7)
        End Using
    End Function

    ''' <summary>
    ''' Performs AES-256-CBC decryption
    ''' </summary>
    Private Shared Function AESDecrypt(key As Byte(), iv As Byte(), cipherText As Byte(), padding As PaddingMode) As String
        Using aes As Aes = Aes.Create()
            aes.KeySize = 256
            aes.Mode = CipherMode.CBC
            aes.Padding = padding
            aes.Key = key
            aes.IV = iv

            Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                ' A wrong key usually fails here with a CryptographicException about invalid
                ' padding.
                Dim decryptedBytes As Byte() = decryptor.TransformFinalBlock(cipherText, 0, cipherText.Length)

                ' Decode directly as text
                Dim jsonText As String = Encoding.UTF8.GetString(decryptedBytes)

                ' Check if it looks like JSON
                Dim trimmedJson = jsonText.TrimStart()
                ' PKCS7 padding alone lets a wrong key through about once in 256 tries, because a
                ' random last byte of 0x01 counts as valid padding. Requiring a leading brace or
                ' bracket turns that output into an error, so the next attempt still runs.
                If trimmedJson.StartsWith("{") OrElse trimmedJson.StartsWith("[") Then
                    Return jsonText
                End If

                ' Otherwise the decrypted content is not JSON
                Throw New Exception("Decrypted content is not valid JSON")
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Method 1: Salt and IV prefix format
    ''' Format: 16-byte salt + 16-byte IV + ciphertext
    ''' Key derivation: EVP_BytesToKey with MD5
    ''' </summary>
    Private Shared Function DecryptMethod1(encryptedBytes As Byte(), password As String) As String
        ' Extract salt (bytes 0-15) and IV (bytes 16-31)
        Dim salt As Byte() = New Byte(15) {}
        Dim iv As Byte() = New Byte(15) {}

        ' Fewer than 32 input bytes makes this length negative, and the allocation or copy throws.
        ' The caller records that as method 1's error.
        Dim cipherTextLength As Integer = encryptedBytes.Length - 32
        Dim cipherText As Byte() = New Byte(cipherTextLength - 1) {}

        Array.Copy(encryptedBytes, 0, salt, 0, 16)
        Array.Copy(encryptedBytes, 16, iv, 0, 16)
        Array.Copy(encryptedBytes, 32, cipherText, 0, cipherTextLength)

        ' Derive key using EVP_BytesToKey (OpenSSL's PBKDF1 with MD5)
        Dim derivedKey As Byte() = EVPBytesToKey(password, salt, 32, 1)

        ' Perform AES decryption
        Using aes As Aes = Aes.Create()
            aes.KeySize = 256
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            aes.Key = derivedKey
            aes.IV = iv

            Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                Dim decryptedBytes As Byte() = decryptor.TransformFinalBlock(cipherText, 0, cipherText.Length)
                Return Encoding.UTF8.GetString(decryptedBytes)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Method 2: Simple SHA-256 key derivation
    ''' Format: 16-byte IV prefix + ciphertext
    ''' Key derivation: SHA-256(password)
    ''' </summary>
    Private Shared Function DecryptMethod2(encryptedBytes As Byte(), password As String) As String
        ' Extract IV (first 16 bytes) and ciphertext
        Dim iv As Byte() = New Byte(15) {}
        ' Input shorter than 16 bytes makes the allocation or copy throw, which counts as method 2
        ' failing.
        Dim cipherTextLength As Integer = encryptedBytes.Length - 16
        Dim cipherText As Byte() = New Byte(cipherTextLength - 1) {}

        Array.Copy(encryptedBytes, 0, iv, 0, 16)
        Array.Copy(encryptedBytes, 16, cipherText, 0, cipherTextLength)

        ' Derive key: SHA-256(password) for 256-bit key
        Dim derivedKey As Byte() = DeriveKeySimple(password, 32)

        ' Perform AES decryption
        Using aes As Aes = Aes.Create()
            aes.KeySize = 256
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            aes.Key = derivedKey
            aes.IV = iv

            Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                Dim decryptedBytes As Byte() = decryptor.TransformFinalBlock(cipherText, 0, cipherText.Length)
                Return Encoding.UTF8.GetString(decryptedBytes)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Method 3: Combined key+IV derivation using SHA-256
    ''' Derive 48 bytes: 32 for key, 16 for IV
    ''' </summary>
    Private Shared Function DecryptMethod3(encryptedBytes As Byte(), password As String) As String
        ' Derive 48 bytes using SHA-256 hash expansion: 32 for key, 16 for IV
        Dim derivedBytes As Byte() = DeriveKeyAndIV(password, 48)

        Dim derivedKey As Byte() = New Byte(31) {}
        Dim iv As Byte() = New Byte(15) {}

        Array.Copy(derivedBytes, 0, derivedKey, 0, 32)
        Array.Copy(derivedBytes, 32, iv, 0, 16)

        Using aes As Aes = Aes.Create()
            aes.KeySize = 256
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            aes.Key = derivedKey
            aes.IV = iv

            Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                Dim decryptedBytes As Byte() = decryptor.TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length)
                Return Encoding.UTF8.GetString(decryptedBytes)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Derives key using SHA-256
    ''' </summary>
    Private Shared Function DeriveKeySimple(password As String, keyLen As Integer) As Byte()
        ' For keyLen 32 the hash itself is the key. A smaller keyLen keeps the leading bytes, so
        ' 16 gives the first 16 bytes of the hash. A larger one zero-fills past byte 32, so 48
        ' gives 32 hash bytes and then 16 zeros.
        Try
            Using sha256 As SHA256 = SHA256.Create()
                Dim passwordBytes As Byte() = Encoding.UTF8.GetBytes(password)
                Dim hash As Byte() = sha256.ComputeHash(passwordBytes)

                If keyLen = 32 Then
                    Return hash
                Else
                    ' Copy the hash into a key of the desired length
                    Dim derivedKey As Byte() = New Byte(keyLen - 1) {}
                    Array.Copy(hash, derivedKey, Math.Min(hash.Length, keyLen))
                    Return derivedKey
                End If
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Derives key and IV using SHA-256 expansion
    ''' </summary>
    Private Shared Function DeriveKeyAndIV(password As String, totalLen As Integer) As Byte()
        ' Block 1 is SHA-256(password), and each later block is SHA-256(previous block +
        ' password), joined until totalLen bytes are filled. No salt is used.
        Using sha256 As SHA256 = SHA256.Create()
            Dim derived As Byte() = New Byte(totalLen - 1) {}
            Dim passwordBytes As Byte() = Encoding.UTF8.GetBytes(password)

            Dim offset As Integer = 0
            Dim prevHash As Byte() = Nothing

            While offset < totalLen
                Dim inputData As Byte()
                If prevHash Is Nothing Then
                    inputData = passwordBytes
                Else
                    inputData = New Byte(prevHash.Length + passwordBytes.Length - 1) {}
                    Array.Copy(prevHash, inputData, prevHash.Length)
                    Array.Copy(passwordBytes, 0, inputData, prevHash.Length, passwordBytes.Length)
                End If

                Dim hash As Byte() = sha256.ComputeHash(inputData)
                prevHash = hash

                Dim copyLen As Integer = Math.Min(totalLen - offset, hash.Length)
                Array.Copy(hash, 0, derived, offset, copyLen)
                offset += copyLen
            End While

            Return derived
        End Using
    End Function


    ''' <summary>
    ''' Derives an AES key from password using PBKDF1 with MD5 (OpenSSL EVP_BytesToKey style)
    ''' </summary>
    Private Shared Function EVPBytesToKey(password As String, salt As Byte(), keyLen As Integer, iterations As Integer) As Byte()
        ' Block 1 is MD5(password + salt), and each later block is MD5(previous block + password +
        ' salt). Each block is rehashed iterations - 1 more times, and blocks are joined until
        ' keyLen bytes are filled.
        Dim passwordBytes As Byte() = Encoding.UTF8.GetBytes(password)
        Dim derivedKey As Byte() = New Byte(keyLen - 1) {}
        Dim destIndex As Integer = 0
        Dim prevHash As Byte() = Nothing

        Using md5 As MD5 = MD5.Create()
            While destIndex < keyLen
                Dim hashInput As Byte()
                If prevHash Is Nothing Then
                    hashInput = New Byte(passwordBytes.Length + salt.Length - 1) {}
                    Array.Copy(passwordBytes, 0, hashInput, 0, passwordBytes.Length)
                    Array.Copy(salt, 0, hashInput, passwordBytes.Length, salt.Length)
                Else
                    hashInput = New Byte(prevHash.Length + passwordBytes.Length + salt.Length - 1) {}
                    Array.Copy(prevHash, 0, hashInput, 0, prevHash.Length)
                    Array.Copy(passwordBytes, 0, hashInput, prevHash.Length, passwordBytes.Length)
                    Array.Copy(salt, 0, hashInput, prevHash.Length + passwordBytes.Length, salt.Length)
                End If

                prevHash = md5.ComputeHash(hashInput)
                ' With iterations = 1 this loop does not run.
                For i As Integer = 1 To iterations - 1
                    prevHash = md5.ComputeHash(prevHash)
                Next

                Dim copyLen As Integer = Math.Min(keyLen - destIndex, prevHash.Length)
                Array.Copy(prevHash, 0, derivedKey, destIndex, copyLen)
                destIndex += copyLen
            End While
        End Using

        Return derivedKey
    End Function

    ''' <summary>
    ''' Parses decrypted JSON content to extract AIS details
    ''' </summary>
    Private Shared Function ParseDecryptedJSON(jsonContent As String) As List(Of AISImportDetail)
        Dim details As New List(Of AISImportDetail)

        Try
            ' Parse JSON
            Dim jsonObject As JObject = JObject.Parse(jsonContent)

            ' Get aisPartBDetails array - this is where transaction data is located
            Dim aisPartBDetails As JArray = TryCast(jsonObject.SelectToken("aisPartBDetails"), JArray)

            If aisPartBDetails Is Nothing Then
                ' Fallback: Try partB.sections (older AIS format)
                Dim partB As JToken = jsonObject.SelectToken("partB")
                If partB IsNot Nothing Then
                    aisPartBDetails = TryCast(partB.SelectToken("sections"), JArray)
                End If
            End If

            If aisPartBDetails Is Nothing Then
                Throw New Exception("JSON does not contain 'aisPartBDetails' or 'partB.sections'")
            End If

            ' Iterate through sections
            For Each section As JObject In aisPartBDetails
                ' A missing sectionKey becomes "", and like any key not listed below it matches no
                ' Case. That section is skipped without notice. Matching is exact and
                ' case-sensitive.
                Dim sectionKey As String = If(section("sectionKey") IsNot Nothing, section("sectionKey").ToString(), "")

                Select Case sectionKey
                    Case "tdsTcs"
                        ' TDS/TCS section (Part B1)
                        ParseTDSSectionElements(section, details)
                    Case "sft"
                        ' SFT section (Part B2)
                        ParseSFTSectionElements(section, details)
                    Case "paymentOfTaxes", "demandAndRefund"
                        ' Tax Payments and Refunds - skipped
                        Continue For
                    Case "other-info"
                        ' Other Information - imports as Other Sources income
                        ParseOtherInfoElements(section, details)
                End Select
            Next

            Return details

        Catch ex As JsonException
            Throw New Exception("Invalid JSON format: " & ex.Message, ex)
        Catch ex As Exception
            Throw New Exception("Error parsing JSON: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Parses TDS/TCS section elements (Part B1) from AIS JSON.
    ''' </summary>
    Private Shared Sub ParseTDSSectionElements(section As JObject, details As List(Of AISImportDetail))
        ' A failure anywhere in this section ends it, but rows already added to details stay in
        ' the list. Later sections are still parsed.
        Try
            Dim elements As JArray = TryCast(section("elements"), JArray)
            If elements Is Nothing Then Return

            For Each element As JObject In elements
                ' Extract Level 2 info (information code, description, source, section)
                Dim l2InfoCode As String = ""
                Dim l2InfoCategory As String = ""
                Dim l2InfoDesc As String = ""
                Dim l2InfoSource As String = ""
                Dim l2InfoCatCode As String = ""
                ExtractL2Info(element, l2InfoCode, l2InfoCategory, l2InfoDesc, l2InfoSource, l2InfoCatCode)

                Dim tdsL1 As JObject = TryCast(element("l1"), JObject)
                If tdsL1 Is Nothing Then Continue For

                Dim tdsColLabels As JArray = TryCast(tdsL1("columnLabel"), JArray)
                Dim tdsColData As JArray = TryCast(tdsL1("columnData"), JArray)
                If tdsColLabels Is Nothing OrElse tdsColData Is Nothing Then Continue For

                Dim fieldMap As Dictionary(Of String, Integer) = BuildFieldMap(tdsColLabels)

                ' Each row must be a JSON array. Any other token throws and ends this section.
                For Each row As JArray In tdsColData
                    Dim detail As New AISImportDetail()
                    detail.IT_Head = "TDS"
                    detail.IT_Schedule = l2InfoCategory
                    detail.AIS_Part = "Part B1"
                    detail.Import_Source = "JSON"

                    ' Populate L2 info fields
                    detail.Information_Code = l2InfoCode
                    detail.Info_Category_Code = l2InfoCatCode
                    detail.Info_Description = l2InfoDesc
                    detail.Info_Source = l2InfoSource

                    ' A missing column gives "" for text, 0 for amounts and Nothing for dates. A
                    ' missing column cannot be told apart from a real empty or zero value.
                    detail.TSN = GetRowValue(row, fieldMap, "tsnId")
                    detail.Transaction_Date = ParseDateValue(GetRowValue(row, fieldMap, "transactionDate"))
                    detail.Amount = ParseDecimalValue(GetRowValue(row, fieldMap, "amtPaid"))
                    detail.TDS_Deducted = ParseDecimalValue(GetRowValue(row, fieldMap, "amountDeducted"))
                    detail.AIS_Status = GetRowValue(row, fieldMap, "status")
                    detail.AIS_Feedback = GetRowValue(row, fieldMap, "transFeedback")

                    ' Use the information code derived from the JSON L2
                    detail.Section_Code = l2InfoCode

                    ' Source comes from L2
                    ExtractSourceFromL2(l2InfoSource, detail)
                    detail.Source_Type = "TDS"
                    detail.Deductor_Name = detail.Source_Name
                    detail.Deductor_TAN = detail.Source_TAN
                    ' Unique_Ref_No is the key DeduplicateDetails uses. Rows without a TSN are
                    ' never treated as duplicates.
                    detail.Unique_Ref_No = detail.TSN

                    details.Add(detail)
                Next
            Next

        Catch ex As Exception
            ' Continue parsing other sections
        End Try
    End Sub

    ''' <summary>
    ''' Parses SFT section elements (Part B2) - imports Securities Sale,
    ''' Bank Interest, and other SFT data from AIS JSON
    ''' </summary>
    Private Shared Sub ParseSFTSectionElements(section As JObject, details As List(Of AISImportDetail))
        ' ParseSecuritiesSaleRows and ParseSFTInterestRows have no handler of their own. An error
        ' inside either one ends the rest of the SFT section here.
        Try
            Dim elements As JArray = TryCast(section("elements"), JArray)
            If elements Is Nothing Then Return

            For Each element As JObject In elements
                ' Extract Level 2 info (information code, description, source)
                Dim l2InfoCode As String = ""
                Dim l2InfoCategory As String = ""
                Dim l2InfoDesc As String = ""
                Dim l2InfoSource As String = ""
                Dim l2InfoCatCode As String = ""
                ExtractL2Info(element, l2InfoCode, l2InfoCategory, l2InfoDesc, l2InfoSource, l2InfoCatCode)

                ' Select Case True takes the first Case that matches, so their order matters.
                ' "SFT-17" codes containing "Pur" skip the first Case and reach the generic one.
                Select Case True
                    Case l2InfoCode.StartsWith("SFT-17") AndAlso Not l2InfoCode.Contains("Pur")
                        ' Securities Sale - Capital Gains
                        ParseSecuritiesSaleRows(element, details, l2InfoCode, l2InfoCategory, l2InfoDesc, l2InfoSource, l2InfoCatCode)

                    Case l2InfoCode.StartsWith("SFT-015")
                        ' Dividend Income -> Other Sources
                        ParseSFTGenericRows(element, details, "OS", "Dividend Income", l2InfoCode, l2InfoCategory, l2InfoDesc, l2InfoSource, l2InfoCatCode)

                    Case l2InfoCode.StartsWith("SFT-016")
                        ' Bank Interest -> Other Sources
                        ParseSFTInterestRows(element, details, l2InfoCode, l2InfoCategory, l2InfoDesc, l2InfoSource, l2InfoCatCode)

                    Case Else
                        ' Generic approach for other transactions
                        ParseSFTGenericRows(element, details, "INV", l2InfoCategory, l2InfoCode, l2InfoCategory, l2InfoDesc, l2InfoSource, l2InfoCatCode)
                End Select
            Next

        Catch ex As Exception
            ' Continue parsing other sections
        End Try
    End Sub

    ''' <summary>
    ''' Parses securities sale transactions from the AIS JSON l1 section
    ''' Maps the available fields from Level 1 data, with Level 2 info for backward compatibility
    ''' </summary>
    Private Shared Sub ParseSecuritiesSaleRows(element As JObject, details As List(Of AISImportDetail),
            l2InfoCode As String, l2InfoCategory As String, l2InfoDesc As String, l2InfoSource As String, l2InfoCatCode As String)

        Dim l1Data As JObject = TryCast(element("l1"), JObject)
        If l1Data Is Nothing Then Return

        Dim colLabels As JArray = TryCast(l1Data("columnLabel"), JArray)
        Dim colData As JArray = TryCast(l1Data("columnData"), JArray)

        If colLabels Is Nothing OrElse colData Is Nothing Then Return

        Dim fieldMap As Dictionary(Of String, Integer) = BuildFieldMap(colLabels)

        For Each row As JArray In colData
            Dim detail As New AISImportDetail()
            detail.IT_Head = "CG"
            detail.IT_Schedule = "Capital Gains"
            detail.Source_Type = "SFT-017"
            detail.AIS_Part = "Part B2"
            detail.Import_Source = "JSON"

            ' Populate Level 2 info fields for backward compatibility
            detail.Information_Code = l2InfoCode
            detail.Info_Category_Code = l2InfoCatCode
            detail.Info_Description = l2InfoDesc
            detail.Info_Source = l2InfoSource

            ' Populate Level 1 fields from columnLabel/columnData
            detail.TSN = GetRowValue(row, fieldMap, "tsnId")
            detail.Unique_Ref_No = detail.TSN
            detail.Sale_Date = ParseDateValue(GetRowValue(row, fieldMap, "transferDate"))
            detail.Transaction_Date = detail.Sale_Date ' Backward compatibility

            ' L1: securityName -> Scrip_Name + ISIN
            Dim securityName As String = GetRowValue(row, fieldMap, "securityName")
            detail.Scrip_Name = securityName
            detail.ISIN = ExtractISIN(securityName)

            detail.Security_Class = GetRowValue(row, fieldMap, "securityClass")
            detail.Debit_Type = GetRowValue(row, fieldMap, "debitType")
            detail.Credit_Type = GetRowValue(row, fieldMap, "creditType")
            detail.Holding_Type = GetRowValue(row, fieldMap, "assetType")
            detail.Quantity = ParseDecimalValue(GetRowValue(row, fieldMap, "quantity"))
            detail.Sell_Price_Per_Unit = ParseDecimalValue(GetRowValue(row, fieldMap, "sellPricePerUnit"))
            detail.Sale_Rate = detail.Sell_Price_Per_Unit ' Backward compatibility
            detail.Sale_Value = ParseDecimalValue(GetRowValue(row, fieldMap, "salesConsideration"))
            detail.Amount = detail.Sale_Value ' Backward compatibility
            detail.Cost_Of_Acquisition = ParseDecimalValue(GetRowValue(row, fieldMap, "costOfAcquisition"))
            detail.Buy_Value = detail.Cost_Of_Acquisition ' Backward compatibility

            ' Compute Buy_Rate from totals (no per-unit cost available in AIS Level 1 data)
            If detail.Quantity > 0 AndAlso detail.Cost_Of_Acquisition > 0 Then
                detail.Buy_Rate = Math.Round(detail.Cost_Of_Acquisition / detail.Quantity, 2)
            End If

            detail.Unit_FMV = ParseDecimalValue(GetRowValue(row, fieldMap, "fmvValueUnit"))
            detail.FMV = ParseDecimalValue(GetRowValue(row, fieldMap, "fmvValue"))
            detail.Indexed_Cost = ParseDecimalValue(GetRowValue(row, fieldMap, "indexCostOfAcquisition"))
            detail.AIS_Status = GetRowValue(row, fieldMap, "status")
            detail.AIS_Feedback = GetRowValue(row, fieldMap, "transFeedback")

            ' Map holding type to asset type and IT schedule
            If detail.Holding_Type = "Long term" Then
                detail.Asset_Type = "LTCG"
                detail.IT_Schedule = "Capital Gains - LTCG"
            Else
                detail.Asset_Type = "STCG"
                detail.IT_Schedule = "Capital Gains - STCG"
            End If

            ' Extract structured source name, PAN and TAN from L2 info source
            ExtractSourceFromL2(l2InfoSource, detail)

            details.Add(detail)
        Next

    End Sub

    ''' <summary>
    ''' Parses bank interest transactions from the AIS JSON
    ''' </summary>
    Private Shared Sub ParseSFTInterestRows(element As JObject, details As List(Of AISImportDetail),
            l2InfoCode As String, l2InfoCategory As String, l2InfoDesc As String, l2InfoSource As String, l2InfoCatCode As String)

        Dim l1Data As JObject = TryCast(element("l1"), JObject)
        If l1Data Is Nothing Then Return

        Dim colLabels As JArray = TryCast(l1Data("columnLabel"), JArray)
        Dim colData As JArray = TryCast(l1Data("columnData"), JArray)

        If colLabels Is Nothing OrElse colData Is Nothing Then Return

        Dim fieldMap As Dictionary(Of String, Integer) = BuildFieldMap(colLabels)

        For Each row As JArray In colData
            Dim detail As New AISImportDetail()
            detail.IT_Head = "OS"
            detail.IT_Schedule = l2InfoCategory
            detail.AIS_Part = "Part B2"
            detail.Import_Source = "JSON"

            ' Populate Level 2 info fields for backward compatibility
            detail.Information_Code = l2InfoCode
            detail.Info_Category_Code = l2InfoCatCode
            detail.Info_Description = l2InfoDesc
            detail.Info_Source = l2InfoSource

            detail.TSN = GetRowValue(row, fieldMap, "tsnId")
            detail.Unique_Ref_No = detail.TSN
            ' Interest and generic SFT rows take their date from reportedOn, not from
            ' transactionDate.
            detail.Transaction_Date = ParseDateValue(GetRowValue(row, fieldMap, "reportedOn"))
            detail.Account_Number = GetRowValue(row, fieldMap, "accountNumber")
            detail.Account_Type = GetRowValue(row, fieldMap, "accountType")
            detail.Amount = ParseDecimalValue(GetRowValue(row, fieldMap, "amtPaid"))
            detail.AIS_Status = GetRowValue(row, fieldMap, "status")
            detail.AIS_Feedback = GetRowValue(row, fieldMap, "transFeedback")

            ' Extract structured source name, PAN and TAN from L2 info source
            ExtractSourceFromL2(l2InfoSource, detail)
            ' Bank_Name depends on ExtractSourceFromL2 having run on the line above.
            detail.Bank_Name = detail.Source_Name

            ' Set source type and section code based on the SFT code
            detail.Source_Type = "SFT-016"
            ' Codes containing none of SB, TD or RD leave Section_Code unset.
            If l2InfoCode.Contains("SB") Then
                detail.Section_Code = "194A"
            ElseIf l2InfoCode.Contains("TD") Then
                detail.Section_Code = "194A"
            ElseIf l2InfoCode.Contains("RD") Then
                detail.Section_Code = "194A"
            End If

            details.Add(detail)
        Next

    End Sub

    ''' <summary>
    ''' Parses generic SFT transactions from JSON l1 section (fallback for unknown SFT types)
    ''' </summary>
    Private Shared Sub ParseSFTGenericRows(element As JObject, details As List(Of AISImportDetail),
            itHead As String, itSchedule As String,
            l2InfoCode As String, l2InfoCategory As String, l2InfoDesc As String, l2InfoSource As String, l2InfoCatCode As String)

        Dim l1Data As JObject = TryCast(element("l1"), JObject)
        If l1Data Is Nothing Then Return

        Dim colLabels As JArray = TryCast(l1Data("columnLabel"), JArray)
        Dim colData As JArray = TryCast(l1Data("columnData"), JArray)

        If colLabels Is Nothing OrElse colData Is Nothing Then Return

        Dim fieldMap As Dictionary(Of String, Integer) = BuildFieldMap(colLabels)

        For Each row As JArray In colData
            Dim detail As New AISImportDetail()
            detail.IT_Head = itHead
            detail.IT_Schedule = itSchedule
            detail.AIS_Part = "Part B2"
            detail.Import_Source = "JSON"

            ' Populate Level 2 info fields
            detail.Information_Code = l2InfoCode
            detail.Info_Category_Code = l2InfoCatCode
            detail.Info_Description = l2InfoDesc
            detail.Info_Source = l2InfoSource

            ' Set source type based on the information code
            If l2InfoCode.StartsWith("SFT-015") Then
                detail.Source_Type = "SFT-015"
            ElseIf l2InfoCode.StartsWith("SFT-016") Then
                detail.Source_Type = "SFT-016"
            ElseIf l2InfoCode.StartsWith("SFT-17") Then
                detail.Source_Type = "SFT-017"
            Else
                detail.Source_Type = l2InfoCode
            End If

            detail.TSN = GetRowValue(row, fieldMap, "tsnId")
            detail.Unique_Ref_No = detail.TSN
            detail.Transaction_Date = ParseDateValue(GetRowValue(row, fieldMap, "reportedOn"))
            detail.Amount = ParseDecimalValue(GetRowValue(row, fieldMap, "amtPaid"))
            detail.AIS_Status = GetRowValue(row, fieldMap, "status")
            detail.AIS_Feedback = GetRowValue(row, fieldMap, "transFeedback")

            ' Extract structured source name, PAN and TAN from L2 info source
            ExtractSourceFromL2(l2InfoSource, detail)
            details.Add(detail)
        Next

    End Sub

    ''' <summary>
    ''' Parses Other Information rows from the AIS JSON "other-info" section
    ''' using the generic row parser
    ''' </summary>
    Private Shared Sub ParseOtherInfoElements(section As JObject, details As List(Of AISImportDetail))
        Try
            Dim elements As JArray = TryCast(section("elements"), JArray)
            If elements Is Nothing Then Return

            For Each element As JObject In elements
                ' Extract Level 2 info (information code, description, source)
                Dim l2InfoCode As String = ""
                Dim l2InfoCategory As String = ""
                Dim l2InfoDesc As String = ""
                Dim l2InfoSource As String = ""
                Dim l2InfoCatCode As String = ""
                ExtractL2Info(element, l2InfoCode, l2InfoCategory, l2InfoDesc, l2InfoSource, l2InfoCatCode)

                ' Parse with generic approach - Other Information imports as OS income
                ParseSFTGenericRows(element, details, "OS",
                    l2InfoCategory, l2InfoCode, l2InfoCategory, l2InfoDesc, l2InfoSource, l2InfoCatCode)
            Next

        Catch ex As Exception
            ' Continue parsing other sections
        End Try
    End Sub

    ''' <summary>
    ''' Builds a dictionary mapping field labels (fields) to their column indices
    ''' </summary>
    Private Shared Function BuildFieldMap(columnLabels As JArray) As Dictionary(Of String, Integer)
        ' Label lookup ignores case. When labels repeat, the first one keeps its index. Labels
        ' that are not objects, or that have no "field", take no entry but still count toward the
        ' column positions.
        Dim map As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To columnLabels.Count - 1
            Dim labelObj As JToken = columnLabels(i)
            If labelObj.Type = JTokenType.Object Then
                Dim fieldName As String = If(labelObj("field")?.ToString(), "")
                If Not String.IsNullOrEmpty(fieldName) AndAlso Not map.ContainsKey(fieldName) Then
                    map(fieldName) = i
                End If
            End If
        Next
        Return map
    End Function

    ''' <summary>
    ''' Gets value from a JSON row array by field name using field map
    ''' </summary>
    Private Shared Function GetRowValue(row As JArray, fieldMap As Dictionary(Of String, Integer), fieldName As String) As String
        Dim idx As Integer
        ' A row shorter than the mapped index gives "", the same as a missing column.
        If fieldMap.TryGetValue(fieldName, idx) AndAlso idx < row.Count Then
            Dim val As JToken = row(idx)
            If val IsNot Nothing AndAlso val.Type <> JTokenType.Null Then
                Return val.ToString().Trim()
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Extracts Level 2 information (information code, description, source) from a section element
    ''' </summary>
    Private Shared Sub ExtractL2Info(element As JObject, ByRef infoCode As String, ByRef infoCategory As String,
                                     ByRef infoDesc As String, ByRef infoSource As String, ByRef infoCatCode As String)
        ' Only the first row of l2.columnData is read, at fixed positions: 0 category, 1 code, 2
        ' description, 3 source, 6 category code. A short or missing row leaves the remaining
        ' outputs at the caller's values.
        Dim l2Obj As JObject = TryCast(element("l2"), JObject)
        If l2Obj Is Nothing Then Return

        Dim l2ColData As JArray = TryCast(l2Obj("columnData"), JArray)
        If l2ColData Is Nothing OrElse l2ColData.Count = 0 Then Return

        Dim l2Row As JArray = TryCast(l2ColData(0), JArray)
        If l2Row Is Nothing Then Return

        If l2Row.Count > 0 Then infoCategory = If(l2Row(0)?.ToString(), "")
        If l2Row.Count > 1 Then infoCode = If(l2Row(1)?.ToString(), "")
        If l2Row.Count > 2 Then infoDesc = If(l2Row(2)?.ToString(), "")
        If l2Row.Count > 3 Then infoSource = If(l2Row(3)?.ToString(), "")
        If l2Row.Count > 6 Then infoCatCode = If(l2Row(6)?.ToString(), "")
    End Sub

    ' --- AIS Source Extraction Helpers ---

    ''' <summary>
    ''' Extracts Source_Name, Source_PAN, and Source_TAN from the L2 info source string.
    ''' AIS format: "COMPANY NAME (IDENTIFIER)". An identifier shaped like a PAN (five letters,
    ''' four digits, a letter) is stored in Source_PAN, any other identifier, a TAN included, in
    ''' Source_TAN.
    ''' </summary>
    Private Shared Sub ExtractSourceFromL2(infoSource As String, detail As AISImportDetail)
        If String.IsNullOrEmpty(infoSource) Then Return

        ' The name is the text before the last "(", and the identifier is the text after it, with
        ' any trailing ")" removed. For example, "XYZ LTD (AB12)" gives the name "XYZ LTD" and
        ' Source_TAN "AB12". A string with no "(" after its first character is stored whole as the
        ' name.
        Dim lastParen As Integer = infoSource.LastIndexOf("("c)
        If lastParen > 0 Then
            detail.Source_Name = infoSource.Substring(0, lastParen).Trim()
            Dim identifier As String = infoSource.Substring(lastParen + 1).TrimEnd(")"c).Trim()
            If System.Text.RegularExpressions.Regex.IsMatch(identifier, "^[A-Z]{5}\d{4}[A-Z]$") Then
                detail.Source_PAN = identifier
            Else
                detail.Source_TAN = identifier
            End If
        Else
            detail.Source_Name = infoSource
        End If
    End Sub

    ''' <summary>
    ''' Extracts ISIN from security name. ISINs are 12-character codes (INExxxxxxxxx)
    ''' that typically appear in parentheses at the end of security names.
    ''' </summary>
    Private Shared Function ExtractISIN(securityName As String) As String
        If String.IsNullOrEmpty(securityName) Then Return ""
        Dim lastParen As Integer = securityName.LastIndexOf("("c)
        If lastParen > 0 Then
            Dim paren As String = securityName.Substring(lastParen + 1).TrimEnd(")"c).Trim()
            ' Only a 12-character value starting with an uppercase "INE" in the last parentheses
            ' is taken, such as "(INE123456789)". Anything else gives "".
            If paren.Length = 12 AndAlso paren.StartsWith("INE") Then
                Return paren
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Parses decimal value from string
    ''' </summary>
    Private Shared Function ParseDecimalValue(value As String) As Decimal
        If String.IsNullOrEmpty(value) Then Return 0

        ' Remove commas
        value = value.Replace(",", "")

        Dim result As Decimal
        If Decimal.TryParse(value, result) Then
            Return result
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Parses date value from string (JSON date formats)
    ''' </summary>
    Private Shared Function ParseDateValue(value As String) As DateTime?
        If String.IsNullOrEmpty(value) Then Return Nothing

        Dim result As DateTime

        ' Try common date formats
        Dim formats() As String = {
            "dd/MM/yyyy",           ' 27/02/2025
            "dd-MM-yyyy",           ' 27-02-2025
            "dd-MMM-yyyy",          ' 27-Feb-2025
            "yyyy-MM-dd"            ' 2025-02-27
        }

        ' Formats are tried in order, so "05/03/2025" means 5 March. Values with a time part fail
        ' all four and go to the current-culture parse below.
        For Each fmt As String In formats
            If DateTime.TryParseExact(value, fmt, Nothing, System.Globalization.DateTimeStyles.None, result) Then
                Return result
            End If
        Next

        ' Try standard parse
        If DateTime.TryParse(value, result) Then
            Return result
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Extracts PAN from AIS JSON file for validation
    ''' </summary>
    Public Shared Function ExtractPANFromJSON(filePath As String, password As String) As String
        ' Any failure, a wrong password included, returns "", so "" does not mean the PAN is
        ' absent. Paths are tried in order, and the first non-empty value is trimmed and
        ' upper-cased.
        Try
            If String.IsNullOrEmpty(password) Then Return ""

            Dim encryptedContent As String = File.ReadAllText(filePath)
            Dim decryptedJSON As String = DecryptAISJSON(encryptedContent, password)

            Dim jsonObject As JObject = JObject.Parse(decryptedJSON)
            Dim pan As String = GetJsonValue(jsonObject, "userDetails.panNumber")

            If String.IsNullOrEmpty(pan) Then
                pan = GetJsonValue(jsonObject, "metadata.loggedInPan")
            End If

            If String.IsNullOrEmpty(pan) Then
                pan = GetJsonValue(jsonObject, "PAN")
            End If
            If String.IsNullOrEmpty(pan) Then
                pan = GetJsonValue(jsonObject, "pan")
            End If

            Return If(String.IsNullOrEmpty(pan), "", pan.Trim().ToUpper())
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Extracts assessment year from AIS JSON file for validation
    ''' </summary>
    Public Shared Function ExtractAssessmentYearFromJSON(filePath As String, password As String) As String
        Try
            If String.IsNullOrEmpty(password) Then Return ""

            Dim encryptedContent As String = File.ReadAllText(filePath)
            Dim decryptedJSON As String = DecryptAISJSON(encryptedContent, password)

            Dim jsonObject As JObject = JObject.Parse(decryptedJSON)
            Dim financialYear As String = GetJsonValue(jsonObject, "userDetails.financialYear")

            If Not String.IsNullOrEmpty(financialYear) Then
                Dim fyParts As String() = financialYear.Split("-"c)
                Dim fyStart As Integer
                If fyParts.Length = 2 AndAlso Integer.TryParse(fyParts(0), fyStart) Then
                    ' The first year of the financial year is turned into an assessment year:
                    ' "2024-25" becomes "2025-2026". A value that does not split into exactly two
                    ' parts with a numeric first part falls through to the checks below.
                    Return (fyStart + 1).ToString() & "-" & (fyStart + 2).ToString()
                End If
            End If

            Dim columnData As JArray = TryCast(jsonObject.SelectToken("header.columnData"), JArray)
            If columnData IsNot Nothing AndAlso columnData.Count > 1 Then
                ' The header value is returned as it stands, without the year conversion above.
                Dim fyVal As String = columnData(1).ToString().Trim()
                If Not String.IsNullOrEmpty(fyVal) Then Return fyVal
            End If

            Dim ay As String = GetJsonValue(jsonObject, "assessmentYear")
            Return If(String.IsNullOrEmpty(ay), "", ay.Trim())
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Deduplicates AIS details
    ''' </summary>
    Public Shared Function DeduplicateDetails(details As List(Of AISImportDetail)) As List(Of AISImportDetail)
        ' Nothing and empty input come back as the same reference, not as a new list.
        If details Is Nothing OrElse details.Count = 0 Then Return details

        ' Records are grouped only when Unique_Ref_No matches exactly, case included. An empty ref
        ' gets a fresh Guid key, so every such record is kept. The first record of each group in
        ' list order survives; for example, refs "A", "A", "" leave two records.
        Return details.GroupBy(Function(d)
                                   If Not String.IsNullOrEmpty(d.Unique_Ref_No) Then Return d.Unique_Ref_No
                                   Return Guid.NewGuid().ToString()
                               End Function).Select(Function(g) g.First()).ToList()
    End Function

    ' --- Decryption Key Derivation Helpers ---

    ''' <summary>
    ''' Derives the actual AIS decryption password from the PAN-based password:
    '''   aisPassword = first10(panPassword) + AIS_IDENTIFIERS + rest(panPassword)
    ''' </summary>
    Private Shared Function DeriveAISPassword(password As String) As String
        ' The identifier text goes in after the first 10 characters. For example, a 12-character
        ' password "ABCDE1234F01" becomes "ABCDE1234F" + AIS_IDENTIFIERS + "01". A password of 10
        ' characters or fewer just has it appended.
        If password.Length <= 10 Then
            Return password & AIS_IDENTIFIERS
        Else
            Return password.Substring(0, 10) & AIS_IDENTIFIERS & password.Substring(10)
        End If
    End Function

    ' --- Convenience helpers for safe JSON navigation ---

    Private Shared Function GetJsonValue(obj As JObject, ParamArray keys() As String) As String
        If obj Is Nothing Then Return ""
        For Each key In keys
            ' Passing False makes a missing path return Nothing instead of throwing. Keys may be
            ' dotted paths, and the first non-null match is returned.
            Dim token As JToken = obj.SelectToken(key, False)
            If token IsNot Nothing AndAlso token.Type <> JTokenType.Null Then
                Return token.ToString().Trim()
            End If
        Next
        Return ""
    End Function

End Class
