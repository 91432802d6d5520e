Namespace Render

	''' <summary>Maps a key to another key (e.g. a point key to its chain node).</summary>
	Public Delegate Function KeySelector(Of T, TResult)(key As T) As TResult
	''' <summary>Maps an index to a value (a test on a segment, a sort rank of a page).</summary>
	Public Delegate Function IndexSelector(Of T, TResult)(index As T) As TResult
	''' <summary>Answers a question about an I-point record id.</summary>
	Public Delegate Function IpIdResolver(Of T, TResult)(id As T) As TResult
	''' <summary>Visits one rectangle of a page: page index, page bounds, the rectangle's corners and
	''' a target.</summary>
	Public Delegate Sub PageRegionVisitor(Of T1, T2, T3, T4, T5, T6, T7)(a1 As T1, a2 As T2, a3 As T3, a4 As T4, a5 As T5, a6 As T6, a7 As T7)

End Namespace
