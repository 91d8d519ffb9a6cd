''' <summary>
''' Holds one label entry: a code number and sub-number with their texts, a label and a detail
''' string, and two integer counts named for the label and the detail. Every value is reached only
''' through paired Get and Set methods that store exactly what they are given, with no checks, so
''' Nothing strings or negative counts are kept as is. Fields hold 0 or Nothing until set, and no
''' member derives one field from another, so callers keep related values consistent themselves.
''' </summary>
Friend NotInheritable Class CodeLabelInfo
    Private m_codeNumber As Integer
    Private m_subNumber As Integer
    Private m_codeText As String
    Private m_subText As String
    Private m_label As String
    Private m_detail As String
    Private m_labelCount As Integer
    Private m_detailCount As Integer

    Friend Function GetCodeNumber() As Integer
        Return m_codeNumber
    End Function

    Friend Sub SetCodeNumber(ByVal codeNumber As Integer)
        m_codeNumber = codeNumber
    End Sub

    Friend Function GetSubNumber() As Integer
        Return m_subNumber
    End Function

    Friend Sub SetSubNumber(ByVal subNumber As Integer)
        m_subNumber = subNumber
    End Sub

    Friend Function GetCodeText() As String
        Return m_codeText
    End Function

    Friend Sub SetCodeText(ByVal codeText As String)
        m_codeText = codeText
    End Sub

    Friend Function GetSubText() As String
        Return m_subText
    End Function

    Friend Sub SetSubText(ByVal subText As String)
        m_subText = subText
    End Sub

    Friend Function GetLabel() As String
        Return m_label
    End Function

    Friend Sub SetLabel(ByVal label As String)
        m_label = label
    End Sub

    Friend Function GetDetail() As String
        Return m_detail
    End Function

    Friend Sub SetDetail(ByVal detail As String)
        m_detail = detail
    End Sub

    Friend Function GetLabelCount() As Integer
        Return m_labelCount
    End Function

    Friend Sub SetLabelCount(ByVal labelCount As Integer)
        m_labelCount = labelCount
    End Sub

    Friend Function GetDetailCount() As Integer
        Return m_detailCount
    End Function

    Friend Sub SetDetailCount(ByVal detailCount As Integer)
        m_detailCount = detailCount
    End Sub
End Class
