' Pairs a logical name string with an integer physical index. Both properties are plain read/write
' wrappers over private fields with no validation, so they hold Nothing and 0 until set.
Option Strict On
Option Explicit On

Namespace Devices
    ''' <summary>
    ''' Mapping class for logical and physical names.
    ''' </summary>
    Public Class LogicalPhysicalMap
        Public Property Logical As String
            Get
                Return Me._logicalName
            End Get
            Set(value As String)
                Me._logicalName = value
            End Set
        End Property
        Private _logicalName As String

        Public Property Physical As Integer
            Get
                Return Me._physicalIndex
            End Get
            Set(value As Integer)
                Me._physicalIndex = value
            End Set
        End Property
        Private _physicalIndex As Integer
    End Class

End Namespace
