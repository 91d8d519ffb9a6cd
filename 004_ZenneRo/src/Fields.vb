''' <summary>
''' Column names of a payslip payment row.
''' </summary>
Friend Module Fields
    Friend Const Zreference As String = "Zreference"
    Friend Const Description As String = "Description"
    Friend Const HrsNoCur As String = "HrsNoCur"
    Friend Const RateAmtCur As String = "RateAmtCur"
    Friend Const zAmountCur As String = "zAmountCur"
End Module
