' Chooses which vertical point of a text run sits at the anchor y.
Namespace Render
	''' <summary>テキスト垂直配置。</summary>
	Public Enum VAlign
		Top
		Middle
		Bottom
		''' <summary>ベースライン基準。</summary>
		Baseline
	End Enum
End Namespace
