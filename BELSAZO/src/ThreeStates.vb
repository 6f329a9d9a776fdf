''' <summary>
''' Ordered levels Low, Medium, High and SuperHigh with implicit values 0 to 3.
''' </summary>
Public Enum ThreeStates
	Low
	Medium
	High
	SuperHigh
End Enum
