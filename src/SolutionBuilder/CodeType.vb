' Declares three integer-backed code kinds, numbered 0 to 2.
Option Strict On
Option Explicit On 

Public Enum CodeType As Integer
	''' <summary>
	''' An unassigned CodeType variable defaults to this value.
	''' </summary>
	CodeSuffix = 0
	ProjectSuffix = 1
	MobileProjectSuffix = 2
End Enum
