' Every output backend receives the same primitive calls, with stroke widths and text height in
' millimetres, text angle in degrees, and arc and image angles in radians.
Namespace Render
	''' <summary>
	''' キャンバス・PDF・DXF 出力が共通で実装するシンク。
	''' ベクトル命令列を解釈してプリミティブ描画へ落とし込む。
	''' 座標はすべてシートローカル(原点 = 用紙 (0,0)).
	''' 各要素に <paramref name="layer"/> を渡す(DXF 書き出し時のレイヤー分割用。
	''' 非対応の実装では無視してよい)。
	''' </summary>
	Public Interface IDrawSink
		Sub DrawLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double, widthMm As Double, dash As Integer, color As Color, layer As String)
		''' <summary>
		''' The rectangle is given by two opposite corners and stroked only.
		''' </summary>
		Sub DrawRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double, widthMm As Double, dash As Integer, color As Color, layer As String)
		Sub DrawCircle(cx As Double, cy As Double, r As Double, widthMm As Double, dash As Integer, color As Color, layer As String)
		''' <summary>
		''' Unlike DrawImage and DrawArc, the angle here is in degrees; h and v choose which point
		''' of the text lands on (x, y).
		''' </summary>
		Sub DrawText(x As Double, y As Double, text As String, heightMm As Double, angleDeg As Double, h As HAlign, v As VAlign, color As Color, layer As String, Optional style As FontStyle = FontStyle.Regular)
		''' <summary>
		''' angleRad defaults to 0, which leaves the image unrotated.
		''' </summary>
		Sub DrawImage(x1 As Double, y1 As Double, x2 As Double, y2 As Double, [file] As String, layer As String, Optional angleRad As Double = 0)
		''' <summary>
		''' A fill only, so it takes no width or dash, unlike DrawRect.
		''' </summary>
		Sub FillRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double, color As Color, layer As String)
		''' <summary>
		''' Sweeps between startRad and endRad around (cx, cy).
		''' </summary>
		Sub DrawArc(cx As Double, cy As Double, r As Double, startRad As Double, endRad As Double, widthMm As Double, dash As Integer, color As Color, layer As String)
		''' <summary>
		''' 単一色のソリッドポリゴンを塗る。<paramref name="points"/> は
		''' (X0, Y0, X1, Y1, ...) の繰り返し。
		''' </summary>
		Sub FillPolygon(points As Double(), color As Color, layer As String)
	End Interface

End Namespace
