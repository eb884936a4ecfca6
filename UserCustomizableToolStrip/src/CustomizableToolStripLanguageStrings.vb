''' <summary>
''' Gives thirteen string entries fixed, consecutive integer values from zero to twelve.
''' </summary>
Public Enum CustomizableToolStripLanguageStrings
	MoveUp = 0
	MoveDown = 1

	OK = 2
	Cancel = 3
	Reset = 4


	AvailableToolBarButtons = 5
	CurrentToolBatButtons = 6
	Separator = 7
	Add = 8
	Remove = 9


	TitleBar = 10

	WarningTitle = 11
	WarningText = 12
End Enum
