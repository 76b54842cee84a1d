''' <summary>
''' Kinds and a record describing one structured output item, with an optional label and value.
''' </summary>
Public Enum OutputKind
	Text = 0
	SectionStart = 1
	Row = 2
	Note = 3
	SectionEnd = 4
End Enum

Public Class OutputRecord
	Public Property Kind As OutputKind
	Public Property Label As String = ""
	Public Property Value As String = ""
End Class
