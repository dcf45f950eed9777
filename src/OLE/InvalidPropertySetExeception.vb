Namespace OLE

    ''' <summary>
    '''     The exception thrown when a property set stream holds an illegal value.
    ''' </summary>
    Public Class InvalidPropertySetExeception : Inherits Exception

        ''' <summary>
        '''     Creates the exception with a message that describes the illegal value.
        ''' </summary>
        ''' <param name="message">The message that describes the error.</param>
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

    End Class

End Namespace
