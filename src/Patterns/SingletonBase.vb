#Region "Imports"
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Threading
#End Region

Namespace Patterns

    ''' <summary>
    '''   Abstract base class that provides a thread-safe Singleton pattern implementation.
    ''' </summary>
    ''' <remarks>
    '''   The single instance is created lazily and thread-safely on first access, using the
    '''   type's (possibly non-public) parameterless constructor.
    ''' </remarks>
    ''' <example>
    ''' <code>
    ''' Namespace My.Patterns
    '''
    '''   Public Class MySingleton
    '''       Inherits SingletonBase(Of MySingleton)
    '''
    '''       Private Sub New()
    '''       End Sub
    '''
    '''   End Class
    '''
    ''' End Namespace
    ''' </code>
    ''' <code>
    ''' Imports My.Patterns
    ''' 
    '''   Public Module Program
    '''      Public Sub Main
    '''           Dim _Instance As MySingleton = MySingleton.Instance
    '''      End Sub
    '''   End Module
    ''' </code>
    ''' </example>
    Public MustInherit Class SingletonBase(Of T As Class)

        ' Provides the only instance of the T class.
        Private Shared ReadOnly _Lazy As New Lazy(Of T)(Function() CreateInstanceOf())

        ''' <summary>
        '''   Thread-safe Singleton instance.
        ''' </summary>
        ''' <value>The one and only (1) instance of the <em>T</em> class.</value>
        Public Shared ReadOnly Property Instance() As T
            Get
                ' The shared field exists per closed generic type, so each T gets its own
                ' instance. By default Lazy runs the factory only once, even under concurrent
                ' first access, and caches any exception it throws.
                Return _Lazy.Value
            End Get
        End Property

        ''' <summary>
        '''   Creates the one and only instance of the <em>T</em> class.
        ''' </summary>
        ''' <returns>The instance of <em>T</em> type.</returns>
        Private Shared Function CreateInstanceOf() As T
            ' True allows a private parameterless constructor. Without one, Activator throws
            ' MissingMethodException. The created object is always a T, so TryCast cannot return
            ' Nothing here.
            Return TryCast(Activator.CreateInstance(GetType(T), True), T)
        End Function
    End Class

End Namespace
