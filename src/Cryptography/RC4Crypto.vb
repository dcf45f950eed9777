Imports System.Security.Cryptography

Namespace Cryptography
  ''' <summary>
  ''' Derives a key of keySize \ 8 bytes from the password and a fixed salt and passes it to
  ''' RC4Managed, which does all encryption and decryption. Example: keySize 128 gives 16 bytes, and
  ''' 60 gives 7, as integer division drops the remainder.
  ''' </summary>
  Public Class RC4Crypto
    Implements IDisposable

#Region "Variables"
    Private ReadOnly myDerivedBytes As Rfc2898DeriveBytes
    Private ReadOnly myDerivedBytesSalt As Byte()
    Private ReadOnly myRC4Managed As RC4Managed
    Private mykeySize As Integer
    Private disposed As Boolean

#End Region

#Region "Init"
    Public Sub New(ByVal password As String, ByVal keySize As Integer)
      Me.mykeySize = keySize
      myDerivedBytesSalt = My.Resources.Salt_4
      myDerivedBytes = New Rfc2898DeriveBytes(password, myDerivedBytesSalt)
      myRC4Managed = New RC4Managed(myDerivedBytes.GetBytes(Me.mykeySize \ 8))
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Setting it changes only the stored number; the key given to myRC4Managed was fixed in the
    ''' constructor.
    ''' </summary>
    Public Property KeySize As Integer
      Get
        Return Me.mykeySize
      End Get
      Set(value As Integer)
        Me.mykeySize = value
      End Set
    End Property

#End Region

#Region "Methods"
    Public Function EncryptBytes(buffer() As Byte) As Byte()
      Return Me.myRC4Managed.EncryptBytes(buffer)
    End Function

    Public Function DecryptBytes(buffer() As Byte) As Byte()
      Return Me.myRC4Managed.DecryptBytes(buffer)
    End Function

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      If Not Me.disposed Then
        If disposing Then
          ' No null check is needed: the constructor always assigns this ReadOnly field.
          Me.myRC4Managed.Dispose()
          If Not Me.myDerivedBytes Is Nothing Then Me.myDerivedBytes.Dispose()
        End If
      End If
      ' Set even when disposing is False, so repeated calls do nothing.
      Me.disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

#End Region

  End Class
End Namespace
