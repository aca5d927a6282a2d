' Numbers the four group kinds: main or link, each as detail or list.
Namespace Core
	Public Enum GroupType
		MainDetailGroup = 0
		MainListGroup = 1
		LinkDetailGroup = 2
		LinkListGroup = 3
	End Enum
End Namespace
