Namespace My.Resources

    ''' <summary>
    ''' The typed access to My Project\Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("RENLAVO.Utilities.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Salt_1() As Byte()
            Get
                Return CType(ResourceManager.GetObject("Salt_1"), Byte())
            End Get
        End Property

        Friend ReadOnly Property Salt_2() As Byte()
            Get
                Return CType(ResourceManager.GetObject("Salt_2"), Byte())
            End Get
        End Property

        Friend ReadOnly Property Salt_3() As Byte()
            Get
                Return CType(ResourceManager.GetObject("Salt_3"), Byte())
            End Get
        End Property

        Friend ReadOnly Property Salt_4() As Byte()
            Get
                Return CType(ResourceManager.GetObject("Salt_4"), Byte())
            End Get
        End Property

        Friend ReadOnly Property Salt_5() As Byte()
            Get
                Return CType(ResourceManager.GetObject("Salt_5"), Byte())
            End Get
        End Property

        Friend ReadOnly Property Salt_6() As Byte()
            Get
                Return CType(ResourceManager.GetObject("Salt_6"), Byte())
            End Get
        End Property
    End Module
End Namespace
