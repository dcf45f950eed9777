Imports System.IO
Imports System.Security.Cryptography

Namespace Cryptography
  ''' <summary>
  ''' Derives the AES key and IV from the password and a fixed salt, so instances built with the
  ''' same password produce and read the same ciphertext.
  ''' </summary>
  Public Class AesCrypto
    Implements IDisposable

#Region "Variables"
    Private myAesCryptoServiceProvider As AesCryptoServiceProvider
    Private myDerivedBytes As Rfc2898DeriveBytes
    Private myDerivedBytesSalt As Byte()
    Private disposed As Boolean

#End Region

#Region "Init"
    Public Sub New(ByVal password As String)
      myDerivedBytesSalt = My.Resources.Salt_3
      myDerivedBytes = New Rfc2898DeriveBytes(password, myDerivedBytesSalt)
      myAesCryptoServiceProvider = New AesCryptoServiceProvider()
      ' Key bytes are drawn before IV bytes from one derivation stream, so swapping the two lines
      ' changes both. With the default 256-bit key and 128-bit block, this takes 32 bytes, then
      ' 16.
      myAesCryptoServiceProvider.Key = myDerivedBytes.GetBytes(myAesCryptoServiceProvider.KeySize \ 8)
      myAesCryptoServiceProvider.IV = myDerivedBytes.GetBytes(myAesCryptoServiceProvider.BlockSize \ 8)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      If Not Me.disposed Then
        If disposing Then
          If Not Me.myAesCryptoServiceProvider Is Nothing Then Me.myAesCryptoServiceProvider.Dispose()
          If Not Me.myDerivedBytes Is Nothing Then Me.myDerivedBytes.Dispose()
        End If
      End If
      ' Set even when disposing is False, so later Dispose calls do nothing.
      Me.disposed = True
    End Sub

#End Region

#Region "Methods"
    Public Function EncryptBytes(buffer() As Byte) As Byte()

      Using _encryptedStream As MemoryStream = New MemoryStream(),
            _encryptor As ICryptoTransform = myAesCryptoServiceProvider.CreateEncryptor(),
            _cryptoStream As CryptoStream = New CryptoStream(_encryptedStream, _encryptor, CryptoStreamMode.Write)
        Try
          _cryptoStream.Write(buffer, 0, buffer.Length)
          ' FlushFinalBlock pads and writes the last block before ToArray: 20 input bytes give 32
          ' ciphertext bytes.
          _cryptoStream.FlushFinalBlock()
        Catch cex As CryptographicException
          Throw
        End Try
        Return _encryptedStream.ToArray()
      End Using

    End Function

    Public Function DecryptBytes(buffer() As Byte) As Byte()

      Dim _decryptedBytes() As Byte
      Using _encryptedStream As MemoryStream = New MemoryStream(buffer)
        Using _cryptoStream As CryptoStream = New CryptoStream(_encryptedStream, myAesCryptoServiceProvider.CreateDecryptor(), CryptoStreamMode.Read)
          ' The ciphertext length bounds the plaintext, since padding only adds bytes.
          ReDim _decryptedBytes(_encryptedStream.Length - 1)
          Try
            ' Trims the buffer to the byte count Read returns: 32 ciphertext bytes of a 20-byte
            ' plaintext give a 32-byte buffer trimmed to 20. A wrong password or corrupt data can
            ' raise CryptographicException.
            ReDim Preserve _decryptedBytes(_cryptoStream.Read(_decryptedBytes, 0, CInt(_encryptedStream.Length)) - 1)
          Catch cex As CryptographicException
            Throw
          End Try
          Return _decryptedBytes
        End Using
      End Using

    End Function

#End Region

  End Class
End Namespace
