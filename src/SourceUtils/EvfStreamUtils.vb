Imports System.IO
Imports System.Text

Namespace SourceUtils

    ' Reads the tab separated category text that EVF (E01, L01) and EVF2 (Ex01, Lx01) files keep in their
    ' header, header2, ltree, device information and case data sections.
    '
    ' Line        Contents
    ' ------------------------
    ' 1           Number of categories
    ' per category:
    '             Category name (main, srce, sub, rec, perm, entry ...); the tag is its number, from 1
    '             Optional index line of two numbers (srce, sub, entry ...)
    '             Field identifiers separated by tabs
    '             Value lines separated by tabs, each preceded by an index line when the category has one.
    '             The second number of a record index line is the number of sub entries of the record.
    '             An empty line ends the category.
    '
    ' The short field identifiers of the main and entry categories are given their long names.
    Public Class EvfStreamUtils

        ' The categories read from a section
        Public Class FileObjectList

            Public ReadOnly Property IsEmpty As Boolean
                Get
                    Return FileObjects.Count = 0
                End Get
            End Property

            Public Property FileObjects As New List(Of FileObject)

        End Class

        ' One category: its name, its field names and its records
        Public Class FileObject

            Public Property Tag As String

            Public Property Fields As New List(Of String)

            Public Property RecordFileObjects As New List(Of RecordFileObject)

        End Class

        ' One record of a category
        Public Class RecordFileObject

            Public Property Values As New List(Of String)

            ' Second number of the index line before the record: the number of sub entries
            Public Property IndexValue2 As Integer?

        End Class

        ' Long names of the acquisition (main) fields
        Private Shared ReadOnly MainFieldNames As New Dictionary(Of String, String) From {
            {"c", "case_num"}, {"n", "evidence_num"}, {"a", "cnote"}, {"e", "examiner"}, {"t", "notes"},
            {"av", "ver"}, {"ov", "os"}, {"m", "date"}, {"u", "sdate"}, {"p", "pwd"},
            {"md", "model"}, {"sn", "sernr"}, {"l", "devlbl"}, {"pid", "process_identifier"}, {"dc", "unknown_dc"}}

        ' Long names of the logical file entry fields
        Private Shared ReadOnly EntryFieldNames As New Dictionary(Of String, String) From {
            {"n", "name"}, {"be", "offsets"}, {"ls", "base_offset"}, {"opr", "type"}, {"du", "last_access_attempt"}}

        Public Shared Function ReadFileObjectBasedStorage(data As Byte(), hasByteOrderMark As Boolean, isUnicode As Boolean, codePage As Integer) As FileObjectList

            Dim text As String
            If data Is Nothing OrElse data.Length = 0 Then
                text = String.Empty
            ElseIf isUnicode Then
                Dim start As Integer = 0
                If hasByteOrderMark AndAlso data.Length >= 2 AndAlso data(0) = &HFF AndAlso data(1) = &HFE Then
                    start = 2
                End If
                text = Encoding.Unicode.GetString(data, start, (data.Length - start) And Not 1)
            Else
                text = Encoding.GetEncoding(codePage).GetString(data)
            End If

            Return ParseCategories(text.TrimEnd(Convert.ToChar(0)))

        End Function

        Public Shared Function ReadFileObjectBasedStorage(stream As Stream, length As Integer, hasByteOrderMark As Boolean, isUnicode As Boolean, codePage As Integer) As FileObjectList

            ' Up to length bytes; the reader is not disposed, so the caller's stream stays open.
            Dim data As Byte() = New BinaryReader(stream).ReadBytes(length)

            Return ReadFileObjectBasedStorage(data, hasByteOrderMark, isUnicode, codePage)

        End Function

        Private Shared Function ParseCategories(text As String) As FileObjectList

            Dim result As New FileObjectList
            Dim lines As String() = text.Split(Convert.ToChar(10))
            For i As Integer = 0 To lines.Length - 1
                lines(i) = lines(i).TrimEnd(Convert.ToChar(13))
            Next

            Dim categoryCount As Integer
            If lines.Length = 0 OrElse Not Integer.TryParse(lines(0).Trim(), categoryCount) Then
                Throw New InvalidDataException("Not an EVF category text")
            End If

            Dim index As Integer = 1
            For category As Integer = 1 To categoryCount
                If index >= lines.Length Then
                    Exit For
                End If

                ' The tag is the category's number; its name picks the long field names
                Dim fileObject As New FileObject
                fileObject.Tag = category.ToString()
                Dim categoryName As String = lines(index)
                index += 1

                ' An index line of numbers follows the name of the categories holding indexed records
                Dim hasIndex As Boolean = index < lines.Length AndAlso IsIndexLine(lines(index))
                If hasIndex Then
                    index += 1
                End If

                Dim names As Dictionary(Of String, String) = Nothing
                If categoryName = "main" Then
                    names = MainFieldNames
                ElseIf categoryName = "entry" Then
                    names = EntryFieldNames
                End If

                If index < lines.Length Then
                    For Each field As String In lines(index).Split(Convert.ToChar(9))
                        Dim longName As String = Nothing
                        If names IsNot Nothing AndAlso names.TryGetValue(field, longName) Then
                            fileObject.Fields.Add(longName)
                        Else
                            fileObject.Fields.Add(field)
                        End If
                    Next
                    index += 1
                End If

                ' Records up to the empty line that ends the category
                Do While index < lines.Length AndAlso lines(index).Length > 0
                    Dim record As New RecordFileObject
                    If hasIndex Then
                        Dim indexValues As String() = lines(index).Split(Convert.ToChar(9))
                        Dim subEntries As Integer
                        If indexValues.Length > 1 AndAlso Integer.TryParse(indexValues(1), subEntries) Then
                            record.IndexValue2 = subEntries
                        End If
                        index += 1
                        If index >= lines.Length Then
                            Exit Do
                        End If
                    End If

                    record.Values.AddRange(lines(index).Split(Convert.ToChar(9)))
                    fileObject.RecordFileObjects.Add(record)
                    index += 1
                Loop

                ' Skip the empty line
                index += 1

                result.FileObjects.Add(fileObject)
            Next

            Return result

        End Function

        Private Shared Function IsIndexLine(line As String) As Boolean

            Dim number As Integer
            For Each value As String In line.Split(Convert.ToChar(9))
                If Not Integer.TryParse(value, number) Then
                    Return False
                End If
            Next

            Return True

        End Function

    End Class

End Namespace
