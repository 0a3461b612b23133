''' <summary>
''' Holds one shared module-level flag, TimeToStop, which starts as False.
''' </summary>
Public Module Util
	Public TimeToStop As Boolean = False

End Module
