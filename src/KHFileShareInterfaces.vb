''' <summary>
''' Wraps the ProxyTypes enum, whose three values FileShareHandler.SetProxy switches on.
''' </summary>
Public Class KHFileShareInterfaces

	Friend Sub New()
	End Sub

	Public Enum ProxyTypes
		DefaultProxy
		NoProxy
		SpecifiedProxy
	End Enum

End Class
