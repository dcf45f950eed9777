Imports System.Security.Cryptography

Namespace Cryptography
  ''' <summary>
  ''' Static wrappers that build a fresh hash object per call and dispose it, so calls share no
  ''' state. Overloads without a key use a fixed resource as key, a different one per algorithm, so
  ''' their results match only hashes made by the same overload.
  ''' </summary>
  Public Class Hashing

#Region "Methods"
    ''' <summary>
    ''' Returns 64 bytes for any buffer; a null buffer throws ArgumentNullException from
    ''' ComputeHash.
    ''' </summary>
    Public Shared Function HMACSHA512(ByVal buffer As Byte(), ByVal key As Byte()) As Byte()

      Dim _hashBytes As Byte()
      Using _hmacsha512 As HMACSHA512 = New HMACSHA512(key)
        _hashBytes = _hmacsha512.ComputeHash(buffer)
      End Using
      Return _hashBytes

    End Function

    ''' <summary>
    ''' Salt_1 is the key, so a given buffer always yields the same 64 bytes.
    ''' </summary>
    Public Shared Function HMACSHA512(ByVal buffer As Byte()) As Byte()

      Dim _hashBytes As Byte()
      Using _hmacsha512 As HMACSHA512 = New HMACSHA512(My.Resources.Salt_1)
        _hashBytes = _hmacsha512.ComputeHash(buffer)
      End Using
      Return _hashBytes

    End Function

    ''' <summary>
    ''' Keyed with Salt_2; the result is 48 bytes.
    ''' </summary>
    Public Shared Function HMACSHA384(ByVal buffer As Byte()) As Byte()

      Dim _hashBytes As Byte()
      Using _hmacsha384 As HMACSHA384 = New HMACSHA384(My.Resources.Salt_2)
        _hashBytes = _hmacsha384.ComputeHash(buffer)
      End Using
      Return _hashBytes

    End Function

    ''' <summary>
    ''' Also 48 bytes, but here the caller picks the key.
    ''' </summary>
    Public Shared Function HMACSHA384(ByVal buffer As Byte(), ByVal key As Byte()) As Byte()

      Dim _hashBytes As Byte()
      Using _hmacsha384 As HMACSHA384 = New HMACSHA384(key)
        _hashBytes = _hmacsha384.ComputeHash(buffer)
      End Using
      Return _hashBytes

    End Function

    ''' <summary>
    ''' The result is 32 bytes.
    ''' </summary>
    Public Shared Function HMACSHA256(ByVal buffer As Byte(), ByVal key As Byte()) As Byte()

      Dim _hashBytes As Byte()
      Using _hmacsha256 As HMACSHA256 = New HMACSHA256(key)
        _hashBytes = _hmacsha256.ComputeHash(buffer)
      End Using
      Return _hashBytes

    End Function

    ''' <summary>
    ''' The result is 20 bytes.
    ''' </summary>
    Public Shared Function HMACSHA1(ByVal buffer As Byte(), ByVal key As Byte()) As Byte()

      Dim _hashBytes As Byte()
      Using _hmacsha1 As HMACSHA1 = New HMACSHA1(key)
        _hashBytes = _hmacsha1.ComputeHash(buffer)
      End Using
      Return _hashBytes

    End Function

    ''' <summary>
    ''' Keyed with Salt_5; 20 bytes.
    ''' </summary>
    Public Shared Function HMACSHA1(ByVal buffer As Byte()) As Byte()

      Dim _hashBytes As Byte()
      Using _hmacSHA1 As HMACSHA1 = New HMACSHA1(My.Resources.Salt_5)
        _hashBytes = _hmacSHA1.ComputeHash(buffer)
      End Using
      Return _hashBytes

    End Function

    ''' <summary>
    ''' The result is 16 bytes.
    ''' </summary>
    Public Shared Function HMACMD5(ByVal buffer As Byte(), ByVal key As Byte()) As Byte()

      Dim _hashBytes As Byte()
      Using _hmacMD5 As HMACMD5 = New HMACMD5(key)
        _hashBytes = _hmacMD5.ComputeHash(buffer)
      End Using
      Return _hashBytes

    End Function

    ''' <summary>
    ''' Keyed with Salt_6; 16 bytes.
    ''' </summary>
    Public Shared Function HMACMD5(ByVal buffer As Byte()) As Byte()

      Dim _hashBytes As Byte()
      Using _hmacMD5 As HMACMD5 = New HMACMD5(My.Resources.Salt_6)
        _hashBytes = _hmacMD5.ComputeHash(buffer)
      End Using
      Return _hashBytes

    End Function

    ''' <summary>
    ''' A plain digest with no key: the same input gives the same 20 bytes in any program, unlike
    ''' the HMAC overloads.
    ''' </summary>
    Public Shared Function SHA1(ByVal buffer As Byte()) As Byte()

      Dim _hashBytes As Byte()
      Using _sha1CryptoServiceProvider As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
        _hashBytes = _sha1CryptoServiceProvider.ComputeHash(buffer)
      End Using
      Return _hashBytes

    End Function

#End Region

  End Class
End Namespace
