' Base for scale drivers, which report active state and weights through two events and clean up in
' Dispose(Boolean). Only ActiveChanged is marshalled to the captured context; WeightObtained runs
' on the caller's thread.
Imports System.Threading

Public MustInherit Class ScaleBase
	Implements IDisposable

#Region "Public Events"
	Public Event WeightObtained As EventHandler(Of ScaleEventArgs)
	Public Event ActiveChanged As EventHandler
#End Region

#Region "Public Properties"
	Public MustOverride ReadOnly Property Active As Boolean
	Public MustOverride Sub OnWatchdog()
#End Region

#Region "Private Member Variables"
	Private m_scSyncContext As SynchronizationContext
#End Region

#Region "Constructor"
	Public Sub New()
		' Nothing when built outside a UI or other context, so ActiveChanged is then raised
		' synchronously.
		m_scSyncContext = SynchronizationContext.Current
	End Sub
#End Region

#Region "Protected Methods"
	Protected Sub OnActiveChanged()
		If m_scSyncContext IsNot Nothing Then
			' Post returns at once, and handlers run later on the captured context.
			m_scSyncContext.Post(Sub() RaiseEvent ActiveChanged(Me, EventArgs.Empty), Nothing)
		Else
			RaiseEvent ActiveChanged(Me, EventArgs.Empty)
		End If
	End Sub

	Protected Sub OnWeightObtained(sseStatus As ScaleStatus, decWeightKg As Decimal)
		RaiseEvent WeightObtained(Me, New ScaleEventArgs(sseStatus, decWeightKg))
	End Sub
#End Region

#Region "IDisposable Implementation"
	Protected MustOverride Sub Dispose(disposing As Boolean)

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
