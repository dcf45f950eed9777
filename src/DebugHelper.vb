Option Strict On
Option Explicit On

Imports System.Text
Imports System.IO

''' <summary>
''' File-writing helpers for debugging. Each call writes to disk directly, and file system
''' exceptions propagate to the caller.
''' </summary>
Public Class DebugHelper
#Region " Write dump to files for debug "
    ''' <summary>
    ''' Write "dump" to file for debug purpose.
    ''' NOTES: Use in debug environment only !!! Remove in production code.
    ''' </summary>
    ''' <param name="folderName">Folder path, where dump files should be stored.</param>
    ''' <param name="fileName">File name, where dump data should be stored. File extension (if any) should be included in file name.</param>
    ''' <param name="data">Array of bytes to be dumped to file.</param>
    ''' <remarks>Folder is created if not exists.</remarks>
    Public Shared Sub DumpData(ByVal folderName As String, _
                               ByVal fileName As String, _
                               ByVal data() As Byte)
        ' CreateDirectory also creates any missing parent folders.
        If Not Directory.Exists(folderName) Then
            Directory.CreateDirectory(folderName)
        End If
        ' An existing file with the same name is overwritten.
        File.WriteAllBytes(Path.Combine(folderName, fileName), data)
    End Sub

    ''' <summary>
    ''' Write "dump" to file for debug purpose.
    ''' NOTES: Use in debug environment only !!! Remove in production code.
    ''' </summary>
    ''' <param name="folderName">Folder path, where dump file should be stored.</param>
    ''' <param name="fileName">File name, where Stream content should be saved to. File extension (if any) should be included in file name.</param>
    ''' <param name="st">Stream object to be dumped.</param>
    ''' <remarks>NOTES: File stream is rewind to the beginning of the file before the copy is made.<br/>
    ''' Folder is created if not exists.</remarks>
    Public Shared Sub DumpStream(ByVal folderName As String, _
                                 ByVal fileName As String, _
                                 ByVal st As Stream)
        Dim filePath As String

        If Not Directory.Exists(folderName) Then
            Directory.CreateDirectory(folderName)
        End If
        filePath = Path.Combine(folderName, fileName)
        ' The stream must be seekable, or Seek throws. The stream is not closed here and is
        ' left at its end, so a caller reading it again must rewind it.
        st.Seek(0, SeekOrigin.Begin)
        ' FileMode.Create truncates an existing file of the same name.
        Using fs As New FileStream(filePath, FileMode.Create, FileAccess.Write)
            st.CopyTo(fs)
        End Using
    End Sub

    Public Shared Sub DumpBytes(br As BinaryReader, offset As Long, count As Integer, outFile As String)
        Dim line As String

        ' This reads from count bytes before offset to 4 bytes past it. For example, offset
        ' 100 and count 16 reads bytes 84..103 (20 bytes) and writes "0A 1B ...:100". An
        ' offset smaller than count seeks before the stream start and throws.
        br.BaseStream.Seek(offset - count, SeekOrigin.Begin)
        line = (System.BitConverter.ToString(br.ReadBytes(count + 4)).Replace("-"c, " "c)) & ":" & offset
        Using writer As StreamWriter = File.AppendText(outFile)
            writer.WriteLine(line)
        End Using
    End Sub

    ''' <summary>
    ''' Creates the file if it is missing and adds one line per call.
    ''' </summary>
    Public Shared Sub AppendText(ByVal text As String, ByVal filePath As String)
        Using writer As StreamWriter = File.AppendText(filePath)
            writer.WriteLine(text)
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Gets human readable representation of given object instance. The primary use of this method is to dump logging information.
    ''' </summary>
    ''' <param name="obj">Object to be converted</param>
    ''' <returns>Human readable object instance representation.</returns>
    ''' <remarks>All declared object properties are printed with values and separated by CR/LF.<br/>
    ''' Printed value for each object should have descriptive label related to its value.<br/>
    ''' Current mwthod prints general object info in first line, then all object declared properties. </remarks>
    Public Shared Function PrintObject(obj As Object) As String
        Dim sb As StringBuilder
        Dim attribs() As System.Reflection.PropertyInfo

        ' A null argument returns the literal "Empty" instead of throwing.
        If (obj Is Nothing) Then
            Return "Empty"
        Else
            ' Only public properties are listed. A property that needs index arguments, or
            ' whose getter throws, makes the whole call fail.
            attribs = obj.GetType.GetProperties

            sb = New StringBuilder
            With sb
                .AppendLine(String.Format("Object (type:""{0}""):", obj.GetType()))
                For Each pr As Reflection.PropertyInfo In attribs
                    .AppendLine(String.Format("{0}: {1}", pr.Name, pr.GetValue(obj, Nothing)))
                Next
            End With
            Return sb.ToString
        End If
    End Function
End Class
