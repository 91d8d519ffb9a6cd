''' <summary>
''' Holds one payslip payment line, filled either through the public properties after the empty
''' constructor or from a data row via the Friend constructor.
''' </summary>
<Serializable()>
<Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class EmployeePaymentForPayslip
    ''' <summary>
    ''' Leaves strings as Nothing and decimals as zero.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads five columns from one payslip row; Reference comes from Fields.Zreference and AmtCur
    ''' from Fields.zAmountCur.
    ''' </summary>
    Friend Sub New(row As DataRow)
        Reference = DatabaseHelpers.GetRowValue(row, Fields.Zreference)
        Description = DatabaseHelpers.GetRowValue(row, Fields.Description)
        HrsNoCur = DatabaseHelpers.GetRowValue(row, Fields.HrsNoCur)
        RateAmtCur = DatabaseHelpers.GetRowValue(row, Fields.RateAmtCur)
        AmtCur = DatabaseHelpers.GetRowValue(row, Fields.zAmountCur)
    End Sub

    Public Property Reference As String
    Public Property Description As String
    Public Property HrsNoCur As Decimal
    Public Property RateAmtCur As Decimal
    ''' <summary>
    ''' AmtCur is stored as read from its own column; nothing here derives it from HrsNoCur and
    ''' RateAmtCur.
    ''' </summary>
    Public Property AmtCur As Decimal
End Class
