' Chooses which horizontal point of a text run sits at DrawText's anchor x.
Namespace Render
	''' <summary>テキスト水平配置。</summary>
	Public Enum HAlign
		Left
		Center
		Right
	End Enum
End Namespace
