Imports System.IO
Imports System.Security.Cryptography
Imports RENLAVO.Utilities.SourceUtils

' Prints the case data of an EnCase evidence image (E01) and the MD5 of the data it holds.
' Usage: Example.exe image.E01
Module Program

    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("Usage: Example.exe <image.E01>")
            Return 2
        End If

        Using image As New EvfStream(args(0))
            Console.WriteLine("Case number: " & image.CaseNumber)
            Console.WriteLine("Examiner:    " & image.Examiner)
            Console.WriteLine("Size:        " & image.Length & " bytes")
            Using md5 As MD5 = MD5.Create()
                Dim hash As Byte() = md5.ComputeHash(image)
                Console.WriteLine("Data MD5:    " & BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant())
            End Using
            Console.WriteLine("Stored MD5:  " & image.MD5Hash.Replace("-", "").ToLowerInvariant())
        End Using

        Return 0
    End Function

End Module
