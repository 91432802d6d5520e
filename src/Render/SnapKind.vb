' Names which feature of an element a snap point marks.
Namespace Render
	''' <summary>スナップポイント種別。</summary>
	Public Enum SnapKind
		''' <summary>
		''' Brackets let the keyword None serve as a member.
		''' </summary>
		[None]
		EndPoint
		Middle
		Centre
	End Enum
End Namespace
