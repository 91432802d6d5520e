Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render
	''' <summary>A rectangle on a drawn page, in page millimetres (y up: Min = bottom).</summary>
	Public MustInherit Class PageArea
		Public Property MinX As Double
		Public Property MinY As Double
		Public Property MaxX As Double
		Public Property MaxY As Double

		Public ReadOnly Property Area As Double
			Get
				Return (MaxX - MinX) * (MaxY - MinY)
			End Get
		End Property

		Public Function Contains(x As Double, y As Double) As Boolean
			Return MinX <= x AndAlso x <= MaxX AndAlso MinY <= y AndAlso y <= MaxY
		End Function
	End Class

	''' <summary>
	''' A clickable cross-reference on a drawn page, in page millimetres (y up: Min = bottom).
	''' </summary>
	Public Class PageLink
		Inherits PageArea
		''' <summary>The page the link leads to.</summary>
		Public Property Target As Sheet
		''' <summary>The referenced object's position on the target page, when known.</summary>
		Public Property TargetPos As PointD?
		Public Property Text As String
		Public Property Description As String
	End Class

	''' <summary>
	''' The area a function occupies on the drawn page: its symbol or, with IsLabel, its
	''' designation text.
	''' </summary>
	Public Class SymbolArea
		Inherits PageArea
		Public Property FunctionRecord As EdbRecord
		Public Property IsLabel As Boolean
	End Class

	''' <summary>A device tag drawn by a report text, with the area it covers.</summary>
	Public Class ReportTag
		Inherits PageArea
		Public Property Text As String
	End Class

End Namespace
