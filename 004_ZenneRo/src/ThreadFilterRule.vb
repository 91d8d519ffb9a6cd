''' <summary>
''' Holds one rule's process id, name, level, description and mode behind plain get/set pairs, and
''' decides from the name, description and mode whether the rule counts as hidden.
''' </summary>
Friend NotInheritable Class ThreadFilterRule
    Private process_id As Integer
    Private rule_name As String
    Private rule_level As Integer
    Private rule_description As String
    Private rule_mode As Integer

    Public Sub New()
    End Sub

    Friend Function GetProcessId() As Integer
        Return process_id
    End Function

    Friend Sub SetProcessId(ByVal value As Integer)
        process_id = value
    End Sub

    Friend Function GetName() As String
        Return rule_name
    End Function

    Friend Sub SetName(ByVal value As String)
        rule_name = value
    End Sub

    Friend Function GetLevel() As Integer
        Return rule_level
    End Function

    Friend Sub SetLevel(ByVal value As Integer)
        rule_level = value
    End Sub

    Friend Function GetDescription() As String
        Return rule_description
    End Function

    Friend Sub SetDescription(ByVal value As String)
        rule_description = value
    End Sub

    Friend Function GetMode() As Integer
        Return rule_mode
    End Function

    Friend Sub SetMode(ByVal value As Integer)
        rule_mode = value
    End Sub

    Friend Function IsHidden() As Boolean
        ' Lower-casing first makes the name checks case-insensitive; the name must be set before
        ' this is called, because ToLower runs on it.
        Dim lower_name As String = GetName().ToLower()
        ' Any single condition is enough to hide the rule; for example, a mode of 1 returns True
        ' whatever the name holds.
        Return lower_name.Contains(StringTable.GetString(-54049531)) Or lower_name.Contains(StringTable.GetString(-54049422)) Or GetDescription() = String.Empty Or GetDescription().StartsWith(StringTable.GetString(-54049437)) Or GetMode() <> 0
    End Function
End Class
