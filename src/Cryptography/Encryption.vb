Imports System.IO
Imports System.Security.Cryptography

Namespace Cryptography

#Region " RC4 Stream Cipher "

    ''' -------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Implementation of <b>RC4</b> algorithm.
    ''' </summary>
    '''
    ''' <remarks>
    '''   Symmetric <see cref="System.Security.Cryptography.CipherMode.OFB">OFB</see>
    '''   'adapter' for <b>RC4</b> stream cipher.
    ''' </remarks>
    ''' -------------------------------------------------------------------------------------------
    Public Class RC4Managed

        Implements IDisposable

        ''' <summary>Sbox array</summary>
        Private Sbox(255) As Byte

        ''' <summary>Key array</summary>
        Private KeyBytes() As Byte

        ''' <summary>Key length</summary>
        Private KeyBytesLength As Integer

        ''' <summary>Check whether object is disposed or not</summary>
        Private disposed As Boolean

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Initializes a new instance of the <see cref="RC4Managed"/> class
        '''   with the given key.
        ''' </summary>
        '''
        ''' <param name="key">
        '''   Key for encrypting and decrypting.
        ''' </param>
        ''' ---------------------------------------------------------------------------------------
        Public Sub New(ByVal key() As Byte)
            ' Set the KeyBytes
            KeyBytes = key

            ' Save the KeyBytesLength
            KeyBytesLength = key.Length

            ' Reinit Sbox
            Sbox = New Byte(255) {}

            ' Initialize algorithm
            initialize()
        End Sub

#Region " Public Properties "

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Gets or sets the block size, in bits, of the cryptographic operation.  
        ''' </summary>
        '''
        ''' <value>8</value>
        '''
        ''' <exception cref="CryptographicException">
        '''   <see cref="BlockSize" /> is set to a value other than 0 or 8 bits.
        ''' </exception>
        ''' ---------------------------------------------------------------------------------------
        Public Property BlockSize() As Integer
            Get
                Return 8
            End Get

            Set(ByVal value As Integer)
                If (value = 8) Then
                    Return
                End If
                If (value = 0) Then
                    Return
                End If
                Throw (New CryptographicException("RC4 block size is always 8."))
            End Set
        End Property

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Gets or sets the initialization vector (<b>IV</b>) for the symmetric algorithm.
        ''' </summary>
        '''
        ''' <remarks>
        '''   <b>RC4</b> doesn't have an initialization vector.
        ''' </remarks>
        '''
        ''' <exception cref="CryptographicException">
        '''   <see cref="IV" /> is set to an array longer than one byte.
        ''' </exception>
        ''' ---------------------------------------------------------------------------------------
        Public Property IV() As Byte()
            Get
                Return (New Byte(0) {})
            End Get

            Set(ByVal value As Byte())
                If ((value Is Nothing) OrElse (value.Length <= 1)) Then
                    Return
                End If
                Throw (New CryptographicException("RC4 doesn't support non-null initialization vectors."))
            End Set
        End Property

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Gets the secret key of <see cref="RC4Managed"/> algorithm.
        ''' </summary>
        ''' ---------------------------------------------------------------------------------------
        Public ReadOnly Property Key() As Byte()
            Get
                Return KeyBytes
            End Get
        End Property

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Gets the available block sizes that are supported by
        '''   <see cref="RC4Managed"/> algorithm.
        ''' </summary>
        ''' ---------------------------------------------------------------------------------------
        Public ReadOnly Property LegalBlockSizes() As KeySizes()
            Get
                Return New KeySizes() {New KeySizes(8, 8, 0)}
            End Get
        End Property

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Gets the available key sizes, in bits, that are supported by
        '''   <see cref="RC4Managed"/> algorithm.
        ''' </summary>
        ''' ---------------------------------------------------------------------------------------
        Public ReadOnly Property LegalKeySizes() As KeySizes()
            Get
                Return New KeySizes() {New KeySizes(8, 2048, 8)}
            End Get
        End Property

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Gets or set the mode for the symmetric algorithm.
        ''' </summary>
        '''
        ''' <value>
        '''   <see cref="System.Security.Cryptography.CipherMode.OFB">OFB</see>
        '''   (default).
        ''' </value>
        '''
        ''' <exception cref="CryptographicException">
        '''   <see cref="Mode" /> is a value other
        '''   than <see cref="System.Security.Cryptography.CipherMode.OFB">OFB</see>.
        ''' </exception>
        ''' ---------------------------------------------------------------------------------------
        Public Property Mode() As CipherMode
            Get
                Return CipherMode.OFB
            End Get

            Set(ByVal value As CipherMode)
                If (value = CipherMode.OFB) Then
                    Return
                End If
                Throw (New CryptographicException("RC4 only supports OFB cipher mode."))
            End Set
        End Property

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Gets or sets the padding mode used in the symmetric algorithm.
        ''' </summary>
        '''
        ''' <remarks>
        '''   Only <see cref="PaddingMode.None">no padding</see> padding mode is used
        '''   in <see cref="RC4Managed"/> algorithm.
        ''' </remarks>
        '''
        ''' <exception cref="CryptographicException">
        '''   <see cref="Padding" /> is a value
        '''   other than <see cref="PaddingMode.None">PaddingMode.None</see>.
        ''' </exception>
        ''' ---------------------------------------------------------------------------------------
        Public Property Padding() As PaddingMode
            Get
                Return PaddingMode.None
            End Get

            Set(ByVal value As PaddingMode)
                If (value = PaddingMode.None) Then
                    Return
                End If
                Throw (New CryptographicException("RC4 array must be exact block length."))
            End Set
        End Property

#End Region

#Region " Public Methods "

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Encrypts the whole buffer.
        ''' </summary>
        '''
        ''' <param name="inputBuffer">
        '''   Buffer for encryption.
        ''' </param>
        '''
        ''' <remarks>
        '''   Instance of <see cref="RC4Managed"/> algorithm is implemented
        '''   as <see cref="System.Security.Cryptography.CipherMode.OFB">OFB</see> stream cipher.
        ''' </remarks>
        '''
        ''' <returns>
        '''   Returns encrypted array of passed buffer.
        ''' </returns>
        ''' ---------------------------------------------------------------------------------------
        Public Function EncryptBytes(inputBuffer As Byte()) As Byte()
            Dim output(inputBuffer.Length - 1) As Byte

            TransformBlock(inputBuffer, output)
            Return (output)
        End Function

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Decrypts the whole buffer.
        ''' </summary>
        '''
        ''' <param name="inputBuffer">
        '''   Buffer for decryption.
        ''' </param>
        '''
        ''' <remarks>
        '''   Instance of <see cref="RC4Managed"/> algorithm is implemented
        '''   as <see cref="System.Security.Cryptography.CipherMode.OFB">OFB</see> stream cipher.
        ''' </remarks>
        '''
        ''' <returns>
        '''   Returns decrypted array of passed buffer.
        ''' </returns>
        ''' ---------------------------------------------------------------------------------------
        Public Function DecryptBytes(inputBuffer As Byte()) As Byte()
            Dim output As Byte() = New Byte(inputBuffer.Length - 1) {}
            TransformBlock(inputBuffer, output)
            Return output
        End Function

#End Region

#Region " Private Methods "

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Initialize <b>RC4</b> encryption algorithm.
        ''' </summary>
        ''' ---------------------------------------------------------------------------------------
        Private Sub initialize()

            Dim j As Integer = 0

            For k As Integer = 0 To 255
                Sbox(k) = CByte(k)
            Next

            For i As Integer = 0 To 255

                j = ((j + Sbox(i)) + KeyBytes(i Mod KeyBytesLength)) Mod 256

                Dim tmp As Byte = Sbox(i)

                Sbox(i) = Sbox(j)
                Sbox(j) = tmp
            Next

        End Sub

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Internal <see cref="System.Security.Cryptography.CipherMode.OFB">OFB</see> transform
        '''   block of <b>RC4</b> stream cipher algorithm implementation.
        ''' </summary>
        '''
        ''' <param name="input">
        '''   Input buffer data.
        ''' </param>
        '''
        ''' <param name="output">
        '''   Output buffer data.
        ''' </param>
        '''
        ''' <returns>
        '''   Returns length of transformed data.
        ''' </returns>
        '''
        ''' <exception cref="ObjectDisposedException">
        '''   Thrown if object is disposed.
        ''' </exception>
        '''
        ''' <exception cref="ArgumentNullException">
        '''   Thrown if input block is null reference.
        ''' </exception>
        ''' ---------------------------------------------------------------------------------------
        Private Function TransformBlock(ByVal input() As Byte, ByRef output() As Byte) As Integer

            If (disposed = True) Then

                Throw New ObjectDisposedException(Me.GetType().FullName)

            End If

            If (input Is Nothing OrElse output Is Nothing) Then

                Throw (New ArgumentNullException())

            End If

            ' Each call transforms a whole buffer, so the Sbox starts again from the key.
            initialize()

            Dim x As Integer = 0
            Dim y As Integer = 0
            Dim z As Integer = 0
            Dim inputLength As Integer = input.Length

            output = New Byte(inputLength - 1) {}

            For i As Integer = 0 To inputLength - 1

                x = (x + 1) Mod 256
                y = (y + Sbox(x)) Mod 256

                Dim tmp As Byte = Sbox(x)

                Sbox(x) = Sbox(y)
                Sbox(y) = tmp

                z = (CInt(Sbox(x)) + Sbox(y)) Mod 256

                output(i) = input(i) Xor Sbox(z)

            Next

            ' Return output block length
            Return inputLength

        End Function

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Releases the unmanaged resources used by
        '''   <see cref="RC4Managed"/> class and optionally releases the
        '''   managed resources.
        ''' </summary>
        '''
        ''' <param name="disposing">
        '''   <c>true</c> to release both managed and unmanaged resources;
        '''   <c>false</c> to release only unmanaged resources. 
        ''' </param>
        ''' ---------------------------------------------------------------------------------------
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)

            If (disposed = False) Then

                If (disposing = True) Then
                    ' Clear buffers
                    Array.Clear(KeyBytes, 0, KeyBytes.Length)
                    Array.Clear(Sbox, 0, Sbox.Length)
                End If

            End If

            disposed = True

        End Sub

#End Region

#Region " IDisposable Members "

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Releases all resources used by
        '''   <see cref="RC4Managed"/> class.
        ''' </summary>
        ''' ---------------------------------------------------------------------------------------
        Public Sub Dispose() Implements IDisposable.Dispose

            Dispose(True)

            GC.SuppressFinalize(Me)

        End Sub

#End Region

    End Class

#End Region

#Region " TripleDESCrypto "

    ''' -------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Implements Triple-DES decryption.  Uses the Triple-DES .Net encryption classes 
    '''   to decrypt buffers.
    ''' </summary>
    ''' -------------------------------------------------------------------------------------------
    Public Class TripleDESCrypto

        Implements IDisposable

        Private wkTripDesObj As TripleDESCryptoServiceProvider
        Private swDisposed As Boolean

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Creates a new instance.
        ''' </summary>
        ''' ---------------------------------------------------------------------------------------
        Public Sub New(key() As Byte, iv() As Byte)

            wkTripDesObj = New TripleDESCryptoServiceProvider()
            wkTripDesObj.Mode = CipherMode.CBC
            wkTripDesObj.Key = key
            wkTripDesObj.IV = iv

        End Sub

        ''' ---------------------------------------------------------------------------------------
        ''' <summary>
        '''   Triple-DES decrypts a buffer.
        ''' </summary>
        '''
        ''' <param name="buffer">
        '''   Input buffer to decrypt.
        ''' </param>
        '''
        ''' <returns>
        '''   Decrypted buffer.
        ''' </returns>
        ''' ---------------------------------------------------------------------------------------
        Public Function DecryptBytes(buffer() As Byte) As Byte()

            Dim outBuf() As Byte

            Using MemStream As New MemoryStream(buffer),
                  TripleStream As New CryptoStream(MemStream, wkTripDesObj.CreateDecryptor(), CryptoStreamMode.Read)

                ReDim outBuf(CInt(MemStream.Length - 1))

                Try
                    ReDim Preserve outBuf(TripleStream.Read(outBuf, 0, CInt(MemStream.Length)) - 1)

                Catch ex As CryptographicException
                    Throw

                End Try

            End Using

            Return outBuf

        End Function

        Protected Overridable Sub Dispose(disposing As Boolean)

            If (Not Me.swDisposed) AndAlso
                    disposing AndAlso (wkTripDesObj IsNot Nothing) Then

                wkTripDesObj.Clear()

            End If

            swDisposed = True

        End Sub

#Region " IDisposable Support "

        Public Sub Dispose() Implements IDisposable.Dispose

            Dispose(True)
            GC.SuppressFinalize(Me)

        End Sub

#End Region

    End Class

#End Region

End Namespace
