' Encrypts and decrypts bridge payloads with Rijndael, deriving key and IV per client: the client
' ID is byte-swapped, its decimal text becomes a password, and Rfc2898DeriveBytes stretches it
' with the shared salt. EncryptData serializes a DbBridgeRequest or takes plain text and returns
' raw cipher bytes, while the decrypt methods expect Base64 text. DecryptDbBridgeRequestData
' receives the password itself and checks that swapping it back gives the ClientID inside the
' decrypted request. Overloads without a client ID use the shared Key and IV fields.
Imports System
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Newtonsoft.Json

Public Class DbBridgeSymmetricEncryption

    Private Shared Key As Byte() = New Byte(31) {}

    Private Shared IV As Byte() = New Byte(15) {}

    Private Shared ReadOnly SALT As Byte() = New Byte(15) {}

    ''' <summary>
    ''' Returns the Base64 of the ASCII text of the byte-swapped client ID.
    ''' </summary>
    Public Shared Function GetClientKey(ClientID As Integer)
        Dim newKey As Integer = OnePillMakesYouLarger(ClientID)
        Return Convert.ToBase64String(System.Text.ASCIIEncoding.ASCII.GetBytes(newKey))
    End Function

    ''' <summary>
    ''' Reverses the four bytes on little-endian hosts: 1 (01 00 00 00) becomes 00 00 00 01, read
    ''' back as 16777216. Applying it twice restores the input; on big-endian hosts it returns the
    ''' input unchanged.
    ''' </summary>
    Private Shared Function OnePillMakesYouLarger(ClientID As Integer) As Integer
        Dim byteArray As Byte() = BitConverter.GetBytes(ClientID)

        ' If the system architecture is little-endian (reverse it).
        If BitConverter.IsLittleEndian Then
            System.Array.Reverse(byteArray)
        End If

        Return BitConverter.ToInt32(byteArray, 0)
    End Function

    ''' <summary>
    ''' Performs the same byte swap, so it undoes OnePillMakesYouLarger: 16777216 maps back to 1.
    ''' </summary>
    Private Shared Function OnePillMakesYouSmall(largePill As Integer) As Integer
        Dim byteArray As Byte() = BitConverter.GetBytes(largePill)

        ' If the system architecture is little-endian (reverse it).
        If BitConverter.IsLittleEndian Then
            System.Array.Reverse(byteArray)
        End If

        Return BitConverter.ToInt32(byteArray, 0)
    End Function

    Public Shared Function EncryptData(request As DbBridgeRequest, ClientID As Integer) As Byte()
        Dim requestJson As String = JsonConvert.SerializeObject(request)

        Dim intNewPassword As String = OnePillMakesYouLarger(ClientID).ToString()

        ' Key and IV are read in sequence from one deriver; both sides must take 32 then 16 bytes
        ' in this order or the values differ.
        Dim keyDeriver As New Rfc2898DeriveBytes(intNewPassword, SALT)
        Dim Key As Byte() = keyDeriver.GetBytes(32)
        Dim IV As Byte() = keyDeriver.GetBytes(16)

        Return EncryptData(requestJson, Key, IV)
    End Function

    Public Shared Function EncryptData(plainText As String, ClientID As Integer) As Byte()
        Dim intNewPassword As String = OnePillMakesYouLarger(ClientID).ToString()

        Dim keyDeriver As New Rfc2898DeriveBytes(intNewPassword, SALT)
        Dim Key As Byte() = keyDeriver.GetBytes(32)
        Dim IV As Byte() = keyDeriver.GetBytes(16)

        Return EncryptData(plainText, Key, IV)
    End Function

    Public Shared Function EncryptData(plainText As String) As Byte()
        Return EncryptData(plainText, Key, IV)
    End Function

    Private Shared Function EncryptData(plainText As String, Key As Byte(), IV As Byte()) As Byte()
        Dim myRijndael = New RijndaelManaged()
        myRijndael.Key = Key
        myRijndael.IV = IV

        Dim encryptor As ICryptoTransform = myRijndael.CreateEncryptor()
        Dim memoryStream = New MemoryStream()
        Dim cryptoStream = New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)

        ' Disposing the writer closes the CryptoStream, which writes the final padded block;
        ' reading the memory stream earlier would lose it.
        Using streamWriter = New StreamWriter(cryptoStream)
            streamWriter.Write(plainText)
        End Using

        Return memoryStream.ToArray()
    End Function

    Public Shared Function DecryptData(cipherText As Byte()) As String
        Return DecryptData(cipherText, Key, IV)
    End Function

    Public Shared Function DecryptDbBridgeRequestData(cipherJson As String, password As String) As DbBridgeRequest
        'first, ensure that the password they sent, when converted to an integer, matches the ClientID that was sent

        Dim intNewPassword As Integer = OnePillMakesYouSmall(password).ToString()

        Dim keyDeriver As New Rfc2898DeriveBytes(password, SALT)
        Dim Key As Byte() = keyDeriver.GetBytes(32)
        Dim IV As Byte() = keyDeriver.GetBytes(16)

        Dim returnData As DbBridgeRequest =
                JsonConvert.DeserializeObject(Of DbBridgeRequest)(
                    DecryptData(Convert.FromBase64String(cipherJson), Key, IV))

        ' Rejects a payload that decrypts under this password but carries another ClientID.
        If returnData.ClientID <> intNewPassword Then
            Throw New ApplicationException("Mismatched client ID in request")
        End If

        Return returnData
    End Function

    Public Shared Function DecryptDataTable(cipherJson As String, ClientID As Integer) As DataTable
        Dim intNewPassword As String = OnePillMakesYouLarger(ClientID).ToString()

        Dim keyDeriver As New Rfc2898DeriveBytes(intNewPassword, SALT)
        Dim Key As Byte() = keyDeriver.GetBytes(32)
        Dim IV As Byte() = keyDeriver.GetBytes(16)
        Dim sData As String = DecryptData(Convert.FromBase64String(cipherJson), Key, IV)
        Dim serializerOptions As JsonSerializerSettings = New JsonSerializerSettings()
        ' Registered so the decrypted JSON is read through the custom DataTable converter.
        serializerOptions.Converters.Add(New CustomDataTableConverter())

        Return JsonConvert.DeserializeObject(Of DataTable)(sData, serializerOptions)
    End Function


    ''' <summary>
    ''' A wrong key or IV usually shows up as a padding error when the last block is read.
    ''' </summary>
    Private Shared Function DecryptData(cipherText As Byte(), Key As Byte(), IV As Byte()) As String
        Dim plainText As String = Nothing
        Dim itemClient = New RijndaelManaged()
        itemClient.Key = Key
        itemClient.IV = IV

        Dim decryptor As ICryptoTransform = itemClient.CreateDecryptor(itemClient.Key, itemClient.IV)
        Dim bytesStream = New MemoryStream(cipherText)
        Dim cryptoStream = New CryptoStream(bytesStream, decryptor, CryptoStreamMode.Read)

        Using streamReader = New StreamReader(cryptoStream)
            plainText = streamReader.ReadToEnd()
        End Using

        Return plainText
    End Function
End Class
