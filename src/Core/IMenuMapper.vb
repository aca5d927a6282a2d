' Contract for menu mapping: resolving URLs, translating item text and deciding whether an object
' is enabled.
Namespace Core
	Public Interface IMenuMapper
		Function GetRealUrl(ByVal url As String) As String
		Function GetSubUrl(ByVal id As String) As String
		Function TranslateText(ByVal text As String) As String
		Function ShouldEnable(ByVal objectName As String) As Boolean
	End Interface
End Namespace
