Namespace Model
	''' <summary>シートの種類(MS / DS のディレクトリ)。</summary>
	Public Enum SheetKind
		''' <summary>DATA/MS/帳票 — 矩形ワールドを持つ帳票。</summary>
		Page
		''' <summary>DATA/DS/帳票。</summary>
		Form
	End Enum

End Namespace
