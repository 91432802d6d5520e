Namespace Render
	''' <summary>
	''' Drawing switches of a PageRenderer, set from the View menu and copied for exports and bug
	''' reports.
	''' </summary>
	Public Class RenderOptions
		''' <summary>Unresolved page properties on a form are shown as &lt;pid&gt;.</summary>
		Public Property ShowPlaceholders As Boolean
		Public Property UseLayerColors As Boolean = True
		''' <summary>Nothing in the menu turns the plot frame off.</summary>
		Public Property DrawPlotFrame As Boolean = True
		Public Property DrawConnections As Boolean = True
		''' <summary>Nothing = the project's own setting.</summary>
		Public Property ConnectedTextPlacement As Boolean?
		''' <summary>Nothing = the project's own setting.</summary>
		Public Property PotentialTypeLayers As Boolean?
		''' <summary>Wraps the sink in a TraceSink and logs TRACE lines.</summary>
		Public Property Trace As Boolean
		''' <summary>Distance (mm) within which a special symbol's point lies on an automatic
		''' connection and suppresses it.</summary>
		Public Property FormTouchRadius As Double = 0.5
	End Class

End Namespace
