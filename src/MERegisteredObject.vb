Imports System.Web
Imports System.Web.Hosting

Public Class MERegisteredObject
	Implements IRegisteredObject

	Private Shared _Instance As New MERegisteredObject

	Public Shared ReadOnly Property Instance() As MERegisteredObject
		Get
			Return _Instance
		End Get
	End Property

	Private Sub New()

		Try
			IISDebugWriter.WriteDebugString("IISModule registered with hosting environment", "IRegisteredObject")
		Catch ex As Exception
		End Try

		'-- Register this object so the ApplicationlManager can inform us
		'-- when it want to shut us down.
		HostingEnvironment.RegisterObject(Me)
	End Sub

	Public Sub [Stop](ByVal immediate As Boolean) Implements IRegisteredObject.Stop
		Try
			Util.TimeToStop = True ' Tell all processing to stop now
			If immediate = True Then
				IISDebugWriter.WriteDebugString("IISModule received an immediate/(last chance) stop request", "IRegisteredObject")
			Else
				IISDebugWriter.WriteDebugString("IISModule received nomal stop request", "IRegisteredObject")
			End If
		Catch ex As Exception
		End Try

		If MEIISModule.ShutdownAppDomain Then
			MEIISModule.ResetUsageCount()
			MEIISModule.HTTPMailLib_Uninit()
		End If

		HostingEnvironment.UnregisterObject(Me)
	End Sub

End Class
