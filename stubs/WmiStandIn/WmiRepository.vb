' STAND-IN, not WMI: the instances of the XML file named by the environment variable
' WMI_STANDIN_FILE, standing for the WMI repository that System.Management queries on Windows.
' Written from the callers (Win32Devices); it serves one namespace, whatever scope is asked for.
'
' File form: one element per instance, named by its class; one child per property, its text the
' value. A "type" attribute gives the CIM type (string when absent): boolean, uint8, sint8, uint16,
' sint16, uint32, sint32, uint64, sint64, real32, real64, char16, datetime, ref; "[]" after it makes
' an array whose items are <v> children. A "ref" property holds a WMI object path, for example
' \\HOST\root\cimv2:Win32_LogicalDisk.DeviceID="C:", and makes its instance an association.
'   <wmi>
'     <Win32_LogicalDisk><DeviceID>C:</DeviceID><Size type="uint64">1024</Size></Win32_LogicalDisk>
'   </wmi>
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace System.Management
    Friend Class WmiRepository
        Public Const FileVariable As String = "WMI_STANDIN_FILE"

        Public ReadOnly Instances As New List(Of ManagementObject)

        Public Shared Function Load() As WmiRepository
            Dim path = Environment.GetEnvironmentVariable(FileVariable)
            If String.IsNullOrEmpty(path) Then
                Throw New InvalidOperationException("WMI stand-in: set " & FileVariable & " to the instances file.")
            End If
            Dim repo As New WmiRepository()
            For Each e In XDocument.Load(path).Root.Elements()
                Dim props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                Dim refs As New List(Of String)
                For Each p In e.Elements()
                    Dim type = If(CStr(p.Attribute("type")), "string")
                    props(p.Name.LocalName) = ToValue(p, type)
                    If type = "ref" Then refs.Add(p.Name.LocalName)
                Next
                repo.Instances.Add(New ManagementObject(repo, e.Name.LocalName, props, refs))
            Next
            Return repo
        End Function

        ' A WMI query of the form "SELECT * FROM Class".
        Public Function Query(wql As String) As ManagementObjectCollection
            Dim m = Regex.Match(wql, "^\s*select\s+\*\s+from\s+(\w+)\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New NotSupportedException("WMI stand-in: only SELECT * FROM Class: " & wql)
            Dim className = m.Groups(1).Value
            Return New ManagementObjectCollection(Instances.Where(Function(i) String.Equals(i.ClassName, className, StringComparison.OrdinalIgnoreCase)))
        End Function

        ' The instance an object path names: its class and every key=value pair must fit.
        Public Function Resolve(objectPath As String) As ManagementObject
            Dim m = Regex.Match(If(objectPath, ""), "^(?:\\\\[^\\]+\\[^:]+:)?(\w+)\.(.+)$")
            If Not m.Success Then Return Nothing
            Dim keys = Regex.Matches(m.Groups(2).Value, "(\w+)=(?:""((?:[^""\\]|\\.)*)""|([^,]+))").Cast(Of Match)().
                Select(Function(k) New KeyValuePair(Of String, String)(k.Groups(1).Value,
                    If(k.Groups(2).Success, Regex.Replace(k.Groups(2).Value, "\\(.)", "$1"), k.Groups(3).Value))).ToList()
            Return Instances.FirstOrDefault(Function(i) String.Equals(i.ClassName, m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) AndAlso
                keys.All(Function(k) String.Equals(Convert.ToString(i(k.Key), CultureInfo.InvariantCulture), k.Value, StringComparison.OrdinalIgnoreCase)))
        End Function

        Private Shared Function ToValue(p As XElement, type As String) As Object
            If type.EndsWith("[]") Then
                Dim items = p.Elements("v").ToList()
                Dim arr = Array.CreateInstance(ClrType(type.Substring(0, type.Length - 2)), items.Count)
                For i = 0 To items.Count - 1
                    arr.SetValue(Convert.ChangeType(items(i).Value, arr.GetType().GetElementType(), CultureInfo.InvariantCulture), i)
                Next
                Return arr
            End If
            Return Convert.ChangeType(p.Value, ClrType(type), CultureInfo.InvariantCulture)
        End Function

        ' The .NET types WMI gives for CIM types; datetime and ref come as strings.
        Private Shared Function ClrType(cimType As String) As Type
            Select Case cimType.ToLowerInvariant()
                Case "boolean" : Return GetType(Boolean)
                Case "uint8" : Return GetType(Byte)
                Case "sint8" : Return GetType(SByte)
                Case "uint16" : Return GetType(UShort)
                Case "sint16" : Return GetType(Short)
                Case "uint32" : Return GetType(UInteger)
                Case "sint32" : Return GetType(Integer)
                Case "uint64" : Return GetType(ULong)
                Case "sint64" : Return GetType(Long)
                Case "real32" : Return GetType(Single)
                Case "real64" : Return GetType(Double)
                Case "char16" : Return GetType(Char)
                Case "string", "datetime", "ref" : Return GetType(String)
                Case Else : Throw New NotSupportedException("WMI stand-in: CIM type " & cimType)
            End Select
        End Function
    End Class
End Namespace
