Imports System.Reflection

''' <summary>
''' The library's assembly attributes, as the code reads them.
''' </summary>
Public Class AssemblyInfo
    Public Shared ReadOnly Property Company As String
        Get
            Return GetType(AssemblyInfo).Assembly.GetCustomAttribute(Of AssemblyCompanyAttribute)().Company
        End Get
    End Property
End Class
