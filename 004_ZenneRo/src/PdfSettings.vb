''' <summary>
''' Holds one landscape flag for PDF output, read and written through get/set methods, and false
''' after construction.
''' </summary>
<Serializable> _
Friend NotInheritable Class PdfSettings
	Private _landscape As Boolean

	Public Sub New()
		SetLandscape(False)
	End Sub

	Friend Function GetLandscape() As Boolean
		Return _landscape
	End Function

	Friend Sub SetLandscape(ByVal value As Boolean)
		_landscape = value
	End Sub
End Class
