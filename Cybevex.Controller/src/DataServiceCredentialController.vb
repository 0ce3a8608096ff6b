Imports System.Data
Imports System.Security.Cryptography
Imports Cybevex.Model
Imports Cybevex.Dal
Imports System.IO

Namespace Cybevex.Controller

    ''' <summary>
    ''' Loads each user's data service credentials and decrypts their stored passwords with
    ''' TripleDES before handing them to callers.
    ''' </summary>
    Public Class DataServiceCredentialController

        Public Shared Function GetDataServiceCredentials(userId As Integer) As List(Of DataServiceCredential)
            Dim dataServices = New List(Of DataServiceCredential)

            Using dr As IDataReader = Dal.DataService.Instance.GetDataServiceCredentials(DbUtils.Conn, userId)
                While dr.Read
                    Dim credential = New DataServiceCredential
                    credential.Id = dr("Data_Service_Credential_ID")
                    credential.DataServiceId = dr("Data_Service_ID")
                    credential.DataServiceGuid = dr("Data_Service_Guid")
                    credential.UserId = dr("User_ID")
                    credential.Name = dr("Name").ToString
                    credential.Username = dr("Username").ToString
                    ' The Password column holds Base64 ciphertext; it is decrypted on every load,
                    ' so each returned DataServiceCredential carries the plaintext.
                    credential.Password = Decrypt(dr("Password").ToString)
                    dataServices.Add(credential)
                End While
            End Using

            Return dataServices
        End Function

        Public Shared Function GetDataServiceCredential(userId As Integer, dataSourceGuid As Guid) As DataServiceCredential
            ' Reloads and decrypts all of the user's credentials on each call, then returns the
            ' first whose DataServiceGuid matches, or Nothing when none does.
            For Each ds In GetDataServiceCredentials(userId)
                If ds.DataServiceGuid = dataSourceGuid Then Return ds
            Next

            Return Nothing
        End Function

#Region "Encrypt and decrypt code"

        ' Placeholder key (24 bytes); replace with the deployment's key
        Private Shared ReadOnly m_Key() As Byte = System.Text.Encoding.ASCII.GetBytes("KEY_PLACEHOLDER_24_BYTES")
        ''' <summary>
        ''' m_Key and m_Iv form the fixed key and 8-byte IV that every Decrypt call shares;
        ''' TripleDES takes an 8-byte IV with a 16- or 24-byte key.
        ''' </summary>
        Private Shared ReadOnly m_Iv() As Byte = New Byte() {8, 7, 6, 5, 4, 3, 2, 1}

        ''' <summary>
        ''' Undoes Base64, then TripleDES with the provider's default CBC mode and PKCS7 padding,
        ''' and reads the bytes as UTF-8; text that is not valid Base64 throws FormatException.
        ''' </summary>
        Private Shared Function Decrypt(text As String) As String

            ' Convert from Base64 to binary
            Dim input() As Byte = System.Convert.FromBase64String(text)
            ' Create decryption object
            Dim decryptor As ICryptoTransform = New TripleDESCryptoServiceProvider().CreateDecryptor(m_Key, m_Iv)

            ' Decrypt to get a Byte array
            Dim output() As Byte = Transform(input, decryptor)

            ' Convert to UTF-8 string
            Return New System.Text.UTF8Encoding().GetString(output)
        End Function

        Private Shared Function Transform(input() As Byte, cryptoTransform As ICryptoTransform) As Byte()
            ' Create the necessary streams
            Dim memStream As MemoryStream = New MemoryStream
            Dim cryptStream As CryptoStream = New CryptoStream(memStream, cryptoTransform, CryptoStreamMode.Write)

            ' Transform from one stream to another
            cryptStream.Write(input, 0, input.Length)
            ' FlushFinalBlock processes the last block and strips the padding; without it the
            ' final bytes would never reach memStream.
            cryptStream.FlushFinalBlock()

            ' Read the output
            memStream.Position = 0
            ' VB array declarations give the upper index, hence Length - 1: a 16-byte stream gives
            ' result(15), which holds 16 elements.
            Dim result(CType(memStream.Length - 1, Integer)) As Byte
            memStream.Read(result, 0, result.Length)

            ' Release resources
            memStream.Close()
            cryptStream.Close()

            Return result
        End Function
#End Region

    End Class

End Namespace
