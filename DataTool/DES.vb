' DataTool: the maker's own utility library (not served by any registry), written from its callers.
' DES and DES_y use the framework's DES (CBC, PKCS7, IV = key); the maker's own key schedule is not
' known, so these are only consistent with themselves.
Imports System.Security.Cryptography

''' <summary>Text encryption with an 8-character key; the ciphertext is upper-case hex (007/009: the POS DBConn user and password).</summary>
Public Class DES

    Public Property Key As String

    Public Function Encrypt(ByVal sText As String) As String
        Return DES_y.Run(True, Encoding.UTF8.GetBytes(sText), KeyBytes).ToHex()
    End Function

    Public Function Decrypt(ByVal sHex As String) As String
        Return Encoding.UTF8.GetString(DES_y.Run(False, sHex.HexToByte(), KeyBytes))
    End Function

    Private ReadOnly Property KeyBytes As Byte()
        Get
            Return Encoding.ASCII.GetBytes(Key)
        End Get
    End Property

End Class

''' <summary>Byte encryption of any length under numbered keys (InitializeKey(key, index)).</summary>
Public Class DES_y

    ''' <summary>The key of GetDecryptFile when its password is empty.</summary>
    Friend Const FileKey As String = "DataTool"

    Private ReadOnly mKeys As New Dictionary(Of Integer, Byte())
    Private mCiphertext() As Byte
    Private mPlaintext() As Byte

    Public Sub InitializeKey(ByVal bKey() As Byte, ByVal iIndex As Integer)
        mKeys(iIndex) = bKey
    End Sub

    Public Sub EncryptAnyLength(ByVal bData() As Byte, ByVal iLen As Integer, ByVal iIndex As Integer)
        mCiphertext = Run(True, bData.Copy(0, iLen), mKeys(iIndex))
    End Sub

    Public Sub DecryptAnyLength(ByVal bData() As Byte, ByVal iLen As Integer, ByVal iIndex As Integer)
        mPlaintext = Run(False, bData.Copy(0, iLen), mKeys(iIndex))
    End Sub

    Public Function GetCiphertextAnyLength() As Byte()
        Return mCiphertext
    End Function

    Public Function GetPlaintextAnyLength() As Byte()
        Return mPlaintext
    End Function

    ''' <summary>
    ''' The UTF-8 text of a file encrypted as EncryptAnyLength does, under the password's ASCII bytes
    ''' (an empty password means the key "DataTool"); empty when the file can't be decrypted.
    ''' </summary>
    Public Function GetDecryptFile(ByVal sFile As String, ByVal sPassword As String) As String
        Try
            If String.IsNullOrEmpty(sPassword) Then sPassword = FileKey
            Return Encoding.UTF8.GetString(Run(False, File.ReadAllBytes(sFile), Encoding.ASCII.GetBytes(sPassword)))
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>DES-CBC with PKCS7 padding; the key is the first 8 bytes (zero-padded) and also the IV.</summary>
    Friend Shared Function Run(ByVal bEncrypt As Boolean, ByVal bData() As Byte, ByVal bKey() As Byte) As Byte()
        Dim k(7) As Byte
        Array.Copy(bKey, k, Math.Min(8, bKey.Length))
        Using d As New DESCryptoServiceProvider()
            Dim t As ICryptoTransform = If(bEncrypt, d.CreateEncryptor(k, k), d.CreateDecryptor(k, k))
            Using t
                Return t.TransformFinalBlock(bData, 0, bData.Length)
            End Using
        End Using
    End Function

End Class
