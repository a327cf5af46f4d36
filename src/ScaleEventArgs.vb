''' <summary>
''' Immutable event data pairing a ScaleStatus with a weight in kilograms, both set once in the
''' constructor.
''' </summary>
Public Class ScaleEventArgs
	Inherits EventArgs

#Region "Public Properties"
	Public ReadOnly Property Status As ScaleStatus
	Public ReadOnly Property WeightKg As Decimal
#End Region

#Region "Constructor"
	Public Sub New(sseStatus As ScaleStatus, decWeightKg As Decimal)
		Status = sseStatus
		WeightKg = decWeightKg
	End Sub
#End Region

End Class
