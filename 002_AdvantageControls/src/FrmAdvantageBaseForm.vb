''' <summary>
''' The base of every form of the programs: a plain form that the forms of the other parts inherit.
''' </summary>
Public Class FrmAdvantageBaseForm
    Inherits Form
End Class
