' Result of a job, which counts as failed with an empty message until it is set.
Namespace Services
Public Class JobResponse
	Sub New()
		Success = False
		Message = ""
	End Sub

	Public Success As Boolean
	Public Message As String
End Class


End Namespace
