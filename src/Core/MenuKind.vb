' Names the two menu kinds: the main menu and the reports menu.
Namespace Core
	Public Enum MenuKind
		Main
		Reports
	End Enum
End Namespace
