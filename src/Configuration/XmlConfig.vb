Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml

Namespace Configuration
  ''' <summary>
  ''' Keeps settings as add elements with key and value attributes in one XML file. Nothing is
  ''' cached, so every read and write reloads the file, and each write saves at once. Typed getters
  ''' write the default back when a key is missing or unparsable, so reads can change the file.
  ''' </summary>
  Public Class XmlConfig

#Region "Variables"
    ''' <summary>
    ''' Filled once by Initialize and never recomputed, so the path stays fixed even when the file
    ''' is recreated.
    ''' </summary>
    Private _filePath As String = String.Empty
    ''' <summary>
    ''' Set only as a side effect of GetFilePath.
    ''' </summary>
    Private _product As String = String.Empty

#End Region

#Region "Init"
    ''' <summary>
    ''' Afterwards FilePath is set and the file exists; path or file errors propagate from here.
    ''' </summary>
    Public Sub New()
      Me.Initialize()
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property Company() As String
      Get
        Return AssemblyInfo.Company
      End Get
    End Property

    Public ReadOnly Property FilePath() As String
      Get
        Return Me._filePath
      End Get
    End Property

    Public ReadOnly Property Product() As String
      Get
        Return Me._product
      End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Convert.ToString uses the current culture, writes Booleans as True or False, and stores
    ''' Nothing as an empty string. The file is saved before this returns.
    ''' </summary>
    Public Sub SetValue(keyName As String, value As Object)
      Me.InternalSetValue(keyName, Convert.ToString(value))
    End Sub

    Public Function GetString(keyName As String) As String
      Return Me.GetString(keyName, String.Empty)
    End Function

    ''' <summary>
    ''' Only an absent key (Nothing) writes and returns the default; a key stored with an empty
    ''' value returns empty.
    ''' </summary>
    Public Function GetString(keyName As String, defaultValue As String) As String
      Dim value As String = Me.InternalGetValue(keyName)
      If value Is Nothing Then
        Me.SetValue(keyName, defaultValue)
        Return defaultValue
      Else
        Return value
      End If
    End Function

    Public Function GetInt32(keyName As String) As Int32
      Return Me.GetInt32(keyName, 0)
    End Function

    ''' <summary>
    ''' Missing or unparsable text is overwritten on disk by the default. Example: stored 2147483648
    ''' overflows Int32 and TryParse fails, so with default 5 the file gets 5 and 5 is returned.
    ''' </summary>
    Public Function GetInt32(keyName As String, defaultValue As Int32) As Int32
      If Me.InternalGetValue(keyName) Is Nothing Then
        Me.SetValue(keyName, defaultValue)
        Return defaultValue
      Else
        Dim newValue As Int32
        If Int32.TryParse(Me.InternalGetValue(keyName), newValue) Then
          Return newValue
        Else
          Me.SetValue(keyName, defaultValue)
          Return defaultValue
        End If
      End If
    End Function

    Public Function GetUInt32(keyName As String) As UInt32
      Return Me.GetUInt32(keyName, 0)
    End Function

    ''' <summary>
    ''' As GetInt32; negative text such as -1 fails to parse and is overwritten.
    ''' </summary>
    Public Function GetUInt32(keyName As String, defaultValue As UInt32) As UInt32
      If Me.InternalGetValue(keyName) Is Nothing Then
        Me.SetValue(keyName, defaultValue)
        Return defaultValue
      Else
        Dim newValue As UInt32
        If UInt32.TryParse(Me.InternalGetValue(keyName), newValue) Then
          Return newValue
        Else
          Me.SetValue(keyName, defaultValue)
          Return defaultValue
        End If
      End If
    End Function

    Public Function GetInt64(keyName As String) As Int64
      Return Me.GetInt64(keyName, 0)
    End Function

    ''' <summary>
    ''' As GetInt32, over the Int64 range.
    ''' </summary>
    Public Function GetInt64(keyName As String, defaultValue As Int64) As Int64
      If Me.InternalGetValue(keyName) Is Nothing Then
        Me.SetValue(keyName, defaultValue)
        Return defaultValue
      Else
        Dim newValue As Int64
        If Int64.TryParse(Me.InternalGetValue(keyName), newValue) Then
          Return newValue
        Else
          Me.SetValue(keyName, defaultValue)
          Return defaultValue
        End If
      End If
    End Function

    Public Function GetUInt64(keyName As String) As UInt64
      Return Me.GetUInt64(keyName, 0)
    End Function

    ''' <summary>
    ''' As GetInt32; negative text is rejected and replaced by the default.
    ''' </summary>
    Public Function GetUInt64(keyName As String, defaultValue As UInt64) As UInt64
      If Me.InternalGetValue(keyName) Is Nothing Then
        Me.SetValue(keyName, defaultValue)
        Return defaultValue
      Else
        Dim newValue As UInt64
        If UInt64.TryParse(Me.InternalGetValue(keyName), newValue) Then
          Return newValue
        Else
          Me.SetValue(keyName, defaultValue)
          Return defaultValue
        End If
      End If
    End Function

    Public Function GetBoolean(keyName As String) As Boolean
      Return Me.GetBoolean(keyName, False)
    End Function

    ''' <summary>
    ''' Boolean.TryParse takes True or False in any case but not 1 or 0, so a stored 1 becomes the
    ''' default.
    ''' </summary>
    Public Function GetBoolean(keyName As String, defaultValue As Boolean) As Boolean
      If Me.InternalGetValue(keyName) Is Nothing Then
        Me.SetValue(keyName, defaultValue)
        Return defaultValue
      Else
        Dim newValue As Boolean
        If Boolean.TryParse(Me.InternalGetValue(keyName), newValue) Then
          Return newValue
        Else
          Me.SetValue(keyName, defaultValue)
          Return defaultValue
        End If
      End If
    End Function

#End Region

#Region "Helper Methods"
    ''' <summary>
    ''' Resolves the path once, then writes a skeleton when no file exists. The access helpers and
    ''' DeleteFile call it again, so each access finds a file.
    ''' </summary>
    Private Sub Initialize()
      Try
        If String.IsNullOrEmpty(Me._filePath) Then
          Me._filePath = Me.GetFilePath()
        End If
        If Not File.Exists(Me.FilePath) Then
          Me.CreateFile(Me.FilePath)
        End If
      Catch
        Throw
      End Try
    End Sub

    ''' <summary>
    ''' Deletes the file at FilePath and recreates the empty skeleton, discarding every stored key.
    ''' </summary>
    Private Sub DeleteFile(targetPath As String)
      Try
        File.Delete(Me.FilePath)
        Me.Initialize()
      Catch
        Throw
      End Try
    End Sub

    ''' <summary>
    ''' An entry assembly Tool at version 2.3 gives Product Tool_v2 and the path
    ''' ApplicationData\Company\Tool_v2\Config.xml, so minor versions share a file and each major
    ''' version has its own.
    ''' </summary>
    Private Function GetFilePath() As String
      Me._product = String.Format("{0}_v{1}", Assembly.GetEntryAssembly().GetName().Name, Assembly.GetEntryAssembly().GetName().Version.Major)
      Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AssemblyInfo.Company, Me._product, "Config.xml")
    End Function

    ''' <summary>
    ''' Creates the folder chain, then overwrites any existing file with a UTF-8 root holding an
    ''' empty Configuration element.
    ''' </summary>
    Private Sub CreateFile(targetPath As String)
      Try
        Dim _folder As String = Path.GetDirectoryName(targetPath)
        If Not Directory.Exists(_folder) Then
          Directory.CreateDirectory(_folder)
        End If
        Using _streamWriter As StreamWriter = New StreamWriter(targetPath, False, Encoding.UTF8)
          _streamWriter.WriteLine("<RENLAVO>")
          _streamWriter.WriteLine("  <Configuration>")
          _streamWriter.WriteLine("  </Configuration>")
          _streamWriter.WriteLine("</RENLAVO>")
          _streamWriter.WriteLine(String.Empty)
          _streamWriter.WriteLine(String.Empty)
          _streamWriter.WriteLine(String.Empty)
        End Using
      Catch
        Throw
      End Try
    End Sub

    ''' <summary>
    ''' Updates the value attribute of an existing add element, or appends a new one, creating the
    ''' Configuration element first when the root lacks it.
    ''' </summary>
    Private Sub InternalSetValue(keyName As String, value As String)
      If Not File.Exists(Me.FilePath) Then
        Me.Initialize()
      End If
      Dim _xmlDocument As XmlDocument = New XmlDocument()
      Dim _xmlElement As XmlElement
      Try
        ' The stream is closed before Save reopens the same path for writing.
        Using _fileStream As FileStream = New FileStream(Me.FilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
          _xmlDocument.Load(_fileStream)
        End Using
        ' If several add elements share the key, only the first in document order is changed.
        _xmlElement = _xmlDocument.DocumentElement.SelectSingleNode(String.Format("/RENLAVO/Configuration/add[@key='{0}']", keyName))
        If _xmlElement IsNot Nothing Then
          _xmlElement.Attributes.GetNamedItem("value").Value = value
        Else
          _xmlElement = _xmlDocument.CreateElement("add")
          _xmlElement.SetAttribute("key", keyName)
          _xmlElement.SetAttribute("value", value)
          Dim _xmlNode As XmlNode = _xmlDocument.DocumentElement.SelectSingleNode("/RENLAVO/Configuration")
          If _xmlNode IsNot Nothing Then
            _xmlNode.AppendChild(_xmlElement)
          Else
            _xmlNode = _xmlDocument.DocumentElement.SelectSingleNode("/RENLAVO")
            _xmlNode.AppendChild(_xmlDocument.CreateElement("Configuration"))
            _xmlNode = _xmlDocument.DocumentElement.SelectSingleNode("/RENLAVO/Configuration")
            _xmlNode.AppendChild(_xmlElement)
          End If
        End If
        _xmlDocument.Save(Me.FilePath)
      Catch xex As XmlException
        ' The malformed file is replaced by an empty one, and the value is written there.
        Me.DeleteFile(Me.FilePath)
        ' The retry reads the fresh skeleton, which parses, and stores the value normally.
        Me.InternalSetValue(keyName, value)
      Catch ioex As IOException
        Throw
      Catch
        Throw
      End Try
    End Sub

    ''' <summary>
    ''' Nothing, not an empty string, tells callers the key is absent and a default must be written.
    ''' </summary>
    Private Function InternalGetValue(keyName As String) As String
      If Not File.Exists(Me.FilePath) Then
        Me.Initialize()
      End If
      Dim _xmlDocument As XmlDocument = New XmlDocument()
      Try
        Using _fileStream As FileStream = New FileStream(Me.FilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
          _xmlDocument.Load(_fileStream)
        End Using
        Dim _xmlNode As XmlNode = _xmlDocument.DocumentElement.SelectSingleNode(String.Format("/RENLAVO/Configuration/add[@key='{0}']", keyName))
        If _xmlNode IsNot Nothing Then
          Return _xmlNode.Attributes.GetNamedItem("value").Value
        Else
          Return Nothing
        End If
      Catch xex As XmlException
        ' The file is reset and control falls through to return Nothing, so callers write their
        ' default into the new file.
        Me.DeleteFile(Me.FilePath)
      Catch ioex As IOException
        Throw
      Catch
        Throw
      End Try
      Return Nothing
    End Function

    ''' <summary>
    ''' Same lookup, reporting only presence; a malformed file is reset and False is returned.
    ''' </summary>
    Private Function Exists(keyName As String) As Boolean
      If Not File.Exists(Me.FilePath) Then
        Me.Initialize()
      End If
      Dim _xmlDocument As XmlDocument = New XmlDocument()
      Try
        Using _fileStream As FileStream = New FileStream(Me.FilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
          _xmlDocument.Load(_fileStream)
        End Using
        Dim _xmlNode As XmlNode = _xmlDocument.DocumentElement.SelectSingleNode(String.Format("/RENLAVO/Configuration/add[@key='{0}']", keyName))
        If _xmlNode IsNot Nothing Then
          Return True
        Else
          Return False
        End If
      Catch xex As XmlException
        Me.DeleteFile(Me.FilePath)
      Catch ioex As IOException
        Throw
      Catch
        Throw
      End Try
      Return False
    End Function

#End Region

  End Class
End Namespace
