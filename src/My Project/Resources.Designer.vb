Imports System.Resources

Namespace My.Resources

    ''' <summary>
    ''' The strongly typed strings of Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As ResourceManager

        Friend ReadOnly Property ResourceManager As ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New ResourceManager("C3DChnStockSubassemblies.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property CUT_DITCH_WIDTH_WARNING As String
            Get
                Return ResourceManager.GetString("CUT_DITCH_WIDTH_WARNING")
            End Get
        End Property

        Friend ReadOnly Property FILL_DITCH_WIDTH_WARNING As String
            Get
                Return ResourceManager.GetString("FILL_DITCH_WIDTH_WARNING")
            End Get
        End Property

        Friend ReadOnly Property CUT_FILL_PARAM_ERROR As String
            Get
                Return ResourceManager.GetString("CUT_FILL_PARAM_ERROR")
            End Get
        End Property

        Friend ReadOnly Property CONFIG_FILE_TYPE_ERROR As String
            Get
                Return ResourceManager.GetString("CONFIG_FILE_TYPE_ERROR")
            End Get
        End Property

        Friend ReadOnly Property CONFIG_FILE_NOT_FOUND As String
            Get
                Return ResourceManager.GetString("CONFIG_FILE_NOT_FOUND")
            End Get
        End Property

    End Module

End Namespace
