Namespace Render

    ''' Ein IDrawSink, der seine Eingabekoordinaten transformiert, bevor er sie
    ''' an einen inneren Sink weiterleitet. So laesst sich dasselbe Zeichenprogramm
    ''' in jeder der 8 Dreh-/Spiegelungsvarianten des Quadrats ausfuehren, ohne
    ''' das Zeichenprogramm anpassen zu muessen.
    '''
    ''' Varianten-Nummerierung:
    '''   0..3 = Rotationen um 0/90/180/270 Grad im Uhrzeigersinn (Bildschirm-
    '''          koordinaten, y nach unten),
    '''   4..7 = Spiegelung an der Y-Achse (links-rechts) + Rotation um 0/90/180/270.
    Public Class VariantSink
        Implements IDrawSink

        Private ReadOnly _inner As IDrawSink
        ''' <summary>
        ''' The mapping is x' = _a*x + _b*y, y' = _c*x + _d*y, with every entry 0, 1 or -1 and no
        ''' translation.
        ''' </summary>
        Private ReadOnly _a As Integer
        Private ReadOnly _b As Integer
        Private ReadOnly _c As Integer
        Private ReadOnly _d As Integer

        ''' Erzeugt einen VariantSink, der Koordinaten in der Konvention der
        ''' Variante fromVariant akzeptiert und sie in die Konvention der
        ''' Variante toVariant transformiert, bevor sie an inner weitergereicht
        ''' werden.
        Public Sub New(ByVal inner As IDrawSink,
                       ByVal fromVariant As Integer, ByVal toVariant As Integer)
            _inner = inner
            ' Variant matrices are orthogonal, with entries 0/±1 and determinant ±1, so the
            ' transpose is the inverse. m therefore first undoes fromVariant and then applies
            ' toVariant. Example: from 1 to 0 gives [0, 1, -1, 0], that is x' = y, y' = -x.
            Dim m As Integer() = Multiply(VariantMatrix(toVariant),
                                          Transpose(VariantMatrix(fromVariant)))
            _a = m(0) : _b = m(1) : _c = m(2) : _d = m(3)
        End Sub

        ''' Rotations-/Spiegelungsmatrix der Variante v als [a, b, c, d]:
        ''' x' = a*x + b*y, y' = c*x + d*y.
        Public Shared Function VariantMatrix(ByVal v As Integer) As Integer()
            Dim mParam As Integer()
            If v >= 4 AndAlso v <= 7 Then
                ' Spiegelung an der Y-Achse (links-rechts).
                mParam = New Integer() {-1, 0, 0, 1}
            Else
                mParam = New Integer() {1, 0, 0, 1}
            End If
            Dim num As Integer = v Mod 4
            ' VB Mod keeps the sign of the dividend, so v = -1 gives -1 before this line and 3
            ' after it. Values outside 4..7, including negatives and 8, get no mirror.
            num = (num + 4) Mod 4
            ' Wende genau num mal die Rotation "im Uhrzeigersinn" an.
            For i = 1 To num
                ' The mirror is applied first and the rotations after it, giving R^num * S. R maps
                ' (1, 0) to (0, 1), which points down on screen.
                mParam = Multiply(New Integer() {0, -1, 1, 0}, mParam)
            Next
            Return mParam
        End Function

        ''' <summary>
        ''' This is the 2x2 product p*q, both stored row-major as [a, b, c, d]. Applied to a point,
        ''' q acts first.
        ''' </summary>
        Private Shared Function Multiply(ByVal p As Integer(), ByVal q As Integer()) As Integer()
            Return New Integer() {
                p(0) * q(0) + p(1) * q(2),
                p(0) * q(1) + p(1) * q(3),
                p(2) * q(0) + p(3) * q(2),
                p(2) * q(1) + p(3) * q(3)}
        End Function

        Private Shared Function Transpose(ByVal p As Integer()) As Integer()
            Return New Integer() {p(0), p(2), p(1), p(3)}
        End Function

        Public Function Map(ByVal x As Double, ByVal y As Double) As Edb.PointD
            Return New Edb.PointD(_a * x + _b * y, _c * x + _d * y)
        End Function

        ' Bildet einen Winkel (in Radiant) ueber seinen Richtungsvektor
        ' (cos, sin) mit der Matrix ab.
        Private Function MapAngle(ByVal rad As Double) As Double
            Return Math.Atan2(_c * Math.Cos(rad) + _d * Math.Sin(rad),
                              _a * Math.Cos(rad) + _b * Math.Sin(rad))
        End Function

        ' Negative Determinante = Spiegelung; DrawArc muss dann Start und Ende
        ' des Bogens vertauschen.
        Private ReadOnly Property Mirrored() As Boolean
            Get
                Return _a * _d - _b * _c < 0
            End Get
        End Property

        Public Sub DrawLine(ByVal x1 As Double, ByVal y1 As Double,
                            ByVal x2 As Double, ByVal y2 As Double,
                            ByVal widthMm As Double, ByVal dash As Integer,
                            ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawLine
            Dim p1 As Edb.PointD = Map(x1, y1)
            Dim p2 As Edb.PointD = Map(x2, y2)
            _inner.DrawLine(p1.X, p1.Y, p2.X, p2.Y, widthMm, dash, color, layer)
        End Sub

        Public Sub DrawRect(ByVal x1 As Double, ByVal y1 As Double,
                            ByVal x2 As Double, ByVal y2 As Double,
                            ByVal widthMm As Double, ByVal dash As Integer,
                            ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawRect
            Dim p1 As Edb.PointD = Map(x1, y1)
            Dim p2 As Edb.PointD = Map(x2, y2)
            ' Nach dem Mappen wieder normalisieren, weil sich die Ecken
            ' vertauschen koennen.
            _inner.DrawRect(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y),
                            Math.Max(p1.X, p2.X), Math.Max(p1.Y, p2.Y),
                            widthMm, dash, color, layer)
        End Sub

        Public Sub DrawCircle(ByVal cx As Double, ByVal cy As Double, ByVal r As Double,
                              ByVal widthMm As Double, ByVal dash As Integer,
                              ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawCircle
            Dim p As Edb.PointD = Map(cx, cy)
            ' The matrix preserves lengths, so the radius needs no change.
            _inner.DrawCircle(p.X, p.Y, r, widthMm, dash, color, layer)
        End Sub

        Public Sub DrawText(ByVal x As Double, ByVal y As Double, ByVal text As String,
                            ByVal heightMm As Double, ByVal angleDeg As Double,
                            ByVal h As HAlign, ByVal v As VAlign,
                            ByVal color As System.Drawing.Color,
                            ByVal layer As String, Optional ByVal style As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular) Implements IDrawSink.DrawText
            Dim p As Edb.PointD = Map(x, y)
            Dim rotated As Double = MapAngle(angleDeg * Math.PI / 180) * 180 / Math.PI
            ' VB Mod can return a negative value, hence the + 360; the result lies in 0..360.
            rotated = ((rotated Mod 360) + 360) Mod 360
            ' This keeps text within a quarter turn of horizontal so it is never upside down. The
            ' 0.0001 tolerance keeps 90 as it is and turns 270 into 90. Example: 200 becomes 20,
            ' while 330 stays.
            If rotated > 90.0001 AndAlso rotated <= 270.0001 Then rotated -= 180
            _inner.DrawText(p.X, p.Y, text, heightMm, rotated, h, v, color, layer, style)
        End Sub

        Public Sub DrawImage(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal file As String, ByVal layer As String, Optional ByVal angleRad As Double = 0) Implements IDrawSink.DrawImage
            ' Die Bildgroesse bleibt, nur der Drehwinkel wird angepasst.
            Dim p1 As Edb.PointD = Map(x1, y1)
            ' Only the first corner is mapped, and width and height are passed on unchanged.
            ' Atan2(_c, _a) is the direction of Map(1, 0), for example Pi/2 for variant 1 seen
            ' from variant 0.
            _inner.DrawImage(p1.X, p1.Y, p1.X + (x2 - x1), p1.Y + (y2 - y1), file, layer, angleRad + Math.Atan2(_c, _a))
        End Sub

        Public Sub FillRect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                            ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.FillRect
            ' Corners can swap under the matrix, so they are re-sorted as in DrawRect.
            Dim p1 As Edb.PointD = Map(x1, y1)
            Dim p2 As Edb.PointD = Map(x2, y2)
            _inner.FillRect(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y),
                            Math.Max(p1.X, p2.X), Math.Max(p1.Y, p2.Y),
                            color, layer)
        End Sub

        Public Sub DrawArc(ByVal cx As Double, ByVal cy As Double, ByVal r As Double,
                           ByVal startRad As Double, ByVal endRad As Double,
                           ByVal widthMm As Double, ByVal dash As Integer,
                           ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawArc
            ' Der Radius bleibt gleich; Mittelpunkt und Winkel werden abgebildet,
            ' bei einer Spiegelung kehrt sich die Laufrichtung um.
            Dim p As Edb.PointD = Map(cx, cy)
            Dim a As Double = MapAngle(startRad)
            Dim b As Double = MapAngle(endRad)
            ' After the swap the arc again runs from a to b with increasing angle.
            If Mirrored Then
                Dim tmp As Double = a
                a = b
                b = tmp
            End If
            ' Endwinkel so weit um volle Umdrehungen erhoehen, dass er nicht
            ' vor dem Startwinkel liegt.
            Do While b < a - 1.0E-06
                b += 2 * Math.PI
            Loop
            ' Vollkreise bleiben Vollkreise.
            If Math.Abs(endRad - startRad) >= 2 * Math.PI - 0.000001 Then b = a + 2 * Math.PI
            _inner.DrawArc(p.X, p.Y, r, a, b, widthMm, dash, color, layer)
        End Sub

        Public Sub FillPolygon(ByVal points() As Double, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.FillPolygon
            ' Points are flat x, y pairs. An empty array gives an empty result, and an unpaired
            ' last value stays 0.
            Dim pts(points.Length - 1) As Double
            For i = 0 To points.Length - 2 Step 2
                Dim q As Edb.PointD = Map(points(i), points(i + 1))
                pts(i) = q.X : pts(i + 1) = q.Y
            Next
            _inner.FillPolygon(pts, color, layer)
        End Sub
    End Class

End Namespace
