Namespace My.Resources

    ''' <summary>
    ''' The strings of Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Friend ReadOnly Property Text_131() As String
            Get
                Return ResourceStrings.GetResourceManager().GetString("Text_131", ResourceStrings.GetResourceCulture())
            End Get
        End Property

        Friend ReadOnly Property Text_132() As String
            Get
                Return ResourceStrings.GetResourceManager().GetString("Text_132", ResourceStrings.GetResourceCulture())
            End Get
        End Property

        Friend ReadOnly Property ParameterNamePrepender() As String
            Get
                Return ResourceStrings.GetResourceManager().GetString("ParameterNamePrepender", ResourceStrings.GetResourceCulture())
            End Get
        End Property

        Friend ReadOnly Property ParameterNamePrepender_WhereCondition() As String
            Get
                Return ResourceStrings.GetResourceManager().GetString("ParameterNamePrepender_WhereCondition", ResourceStrings.GetResourceCulture())
            End Get
        End Property
    End Module
End Namespace
