Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("BraveRia.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Dev_LimitExpire() As String
            Get
                Return ResourceManager.GetString("Dev_LimitExpire")
            End Get
        End Property

        Friend ReadOnly Property Dev_LimitExpireCntdn() As String
            Get
                Return ResourceManager.GetString("Dev_LimitExpireCntdn")
            End Get
        End Property

        Friend ReadOnly Property Dev_LimitExpireSecs() As String
            Get
                Return ResourceManager.GetString("Dev_LimitExpireSecs")
            End Get
        End Property

        Friend ReadOnly Property DisclaimerWorldXErr() As String
            Get
                Return ResourceManager.GetString("DisclaimerWorldXErr")
            End Get
        End Property
    End Module
End Namespace
