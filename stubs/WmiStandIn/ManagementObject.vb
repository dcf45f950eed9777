' STAND-IN, not WMI: stands for System.Management.ManagementObject, one instance from the stand-in's
' XML file (see WmiRepository.vb). A property the file does not list reads as Nothing, as a null
' WMI value does (real WMI throws for a name the class lacks).
Namespace System.Management
    Public Class ManagementObject
        Private ReadOnly _repository As WmiRepository
        Private ReadOnly _properties As Dictionary(Of String, Object)
        Private ReadOnly _references As List(Of String)

        Friend Sub New(repository As WmiRepository, className As String, properties As Dictionary(Of String, Object), references As List(Of String))
            _repository = repository
            Me.ClassName = className
            _properties = properties
            _references = references
        End Sub

        Friend ReadOnly Property ClassName As String

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Dim value As Object = Nothing
                _properties.TryGetValue(propertyName, value)
                Return value
            End Get
        End Property

        ''' <summary>
        ''' As WMI's ASSOCIATORS OF: the instances of relatedClass that an association instance links
        ''' to this one, each once.
        ''' </summary>
        Public Function GetRelated(relatedClass As String) As ManagementObjectCollection
            Dim related As New List(Of ManagementObject)
            For Each assoc In _repository.Instances
                Dim ends = assoc._references.Select(Function(r) _repository.Resolve(CStr(assoc(r)))).ToList()
                If Not ends.Contains(Me) Then Continue For
                For Each other In ends
                    If other IsNot Nothing AndAlso other IsNot Me AndAlso Not related.Contains(other) AndAlso
                        String.Equals(other.ClassName, relatedClass, StringComparison.OrdinalIgnoreCase) Then
                        related.Add(other)
                    End If
                Next
            Next
            Return New ManagementObjectCollection(related)
        End Function
    End Class
End Namespace
