'------------------------------------------------------------------------------
' Strongly typed access to the strings of Resources.resx.
'------------------------------------------------------------------------------

Namespace My.Resources

    ''' <summary>
    ''' Reads the strings of Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' The ResourceManager of this assembly's resources.
        ''' </summary>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Ec700to601.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' The first line of the warnings box.
        ''' </summary>
        Friend ReadOnly Property strWarningHead() As String
            Get
                Return ResourceManager.GetString("strWarningHead")
            End Get
        End Property

        ''' <summary>
        ''' The warning for rooms connected through holes.
        ''' </summary>
        Friend ReadOnly Property strWarningHole() As String
            Get
                Return ResourceManager.GetString("strWarningHole")
            End Get
        End Property

        ''' <summary>
        ''' The warning for the group rooms added with new keys.
        ''' </summary>
        Friend ReadOnly Property strWarningGroup() As String
            Get
                Return ResourceManager.GetString("strWarningGroup")
            End Get
        End Property

    End Module

End Namespace
