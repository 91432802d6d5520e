' One snap candidate: its coordinates, which feature it marks, and its relative position along the
' source element.
Namespace Render
	''' <summary>
	''' スナップポイント(1要素の端点または中点または中心)。
	''' </summary>
	Public Structure SnapPoint
		Public X As Double
		Public Y As Double
		Public Kind As SnapKind
		''' <summary>元要素内の位置 0..1 (円は角度/2π)。</summary>
		Public Factor As Double
	End Structure

End Namespace
