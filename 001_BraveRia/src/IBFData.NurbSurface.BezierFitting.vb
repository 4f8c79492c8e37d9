' Fits Bezier control points to an ordered list of 3D points. It samples the Bernstein basis at
' evenly spaced parameters, inverts that sample matrix and applies the inverse to each coordinate
' axis separately. ToBezierSegments chooses the path by point count: a few small counts go to
' dedicated helpers or come back unchanged, while longer lists go through FitControlPoints and its
' matrix and coordinate-extraction helpers. The fitted result is then bracketed by the exact first
' and last input points. The blend functions are scalar formulas with fixed weights, applied one
' axis at a time.
Namespace BraveRia
	
	Partial Public Class IBFData
		
		Partial Public Class NurbSurface
            Partial Private Class BezierConverter
                ''' <summary>
                ''' Returns the pair (integer, control points). A short list whose count matches
                ''' none of the three special cases returns Nothing, so callers must check for
                ''' Nothing before using the tuple.
                ''' </summary>
                Private Function ToBezierSegments(points As System.Collections.Generic.List(Of OpenTK.Vector3)) As System.Tuple(Of Integer, OpenTK.Vector3())
                    If points.Count < Support.IntLiterals.GetInt32(16040) Then
                        If points.Count = Support.IntLiterals.GetInt32(16044) Then Return ComputeSplitCurve(points)
                        If points.Count = Support.IntLiterals.GetInt32(16048) Then Return ComputeMidpointCurve(points)
                        ' At this count the input points are returned as they are, paired with a
                        ' fixed integer instead of one derived from the count.
                        If points.Count = Support.IntLiterals.GetInt32(16052) Then Return New System.Tuple(Of Integer, OpenTK.Vector3())(Support.IntLiterals.GetInt32(16056), points.ToArray)
                        Return Nothing
                    Else
                        'With first and last control pt
                        Dim ln As Integer = points.Count - Support.IntLiterals.GetInt32(16060)
                        Dim controlPoints As New System.Collections.Generic.List(Of OpenTK.Vector3)
                        ' In this branch the integer is derived from the count, so it grows with
                        ' the input. The control list opens and closes with the original endpoints
                        ' rather than their fitted values, so the curve ends exactly on the
                        ' input's ends whatever rounding the fit introduces.
                        Dim fitted() As OpenTK.Vector3 = FitControlPoints(points)
                        controlPoints.Add(points(Support.IntLiterals.GetInt32(16064)))
                        ' Only the range of fitted points chosen by these bounds is kept between
                        ' the two endpoints.
                        For x As Integer = Support.IntLiterals.GetInt32(16072) To fitted.Length - Support.IntLiterals.GetInt32(16068) Step Support.IntLiterals.GetInt32(16076)
                            controlPoints.Add(New OpenTK.Vector3(fitted(x)))
                        Next
                        controlPoints.Add(points(points.Count - Support.IntLiterals.GetInt32(16080)))
                        Return New System.Tuple(Of Integer, OpenTK.Vector3())(ln, controlPoints.ToArray)
                    End If
                End Function
                ''' <summary>
                ''' Combines four scalar coordinates with fixed weights. Some terms are Double, so
                ''' the sum is computed in Double and narrowed by CSng.
                ''' </summary>
                Private Function ComputeControlBlendA(p0 As Single, p3 As Single, p1 As Single, p2 As Single) As Single
                    Return CSng(Support.IntLiterals.GetSingle(16084) * p1 - Support.IntLiterals.GetDouble(16088) * p0 - Support.IntLiterals.GetDouble(16096) * p2 + p3 / Support.IntLiterals.GetSingle(16104))
                End Function
                ''' <summary>
                ''' Works like ComputeControlBlendA but mixes a different set of coordinates; it
                ''' also evaluates in Double before narrowing.
                ''' </summary>
                Private Function ComputeControlBlendB(p0 As Single, p4 As Single, p3 As Single, p2 As Single) As Single
                    Return CSng(Support.IntLiterals.GetDouble(16108) * p2 - p0 / Support.IntLiterals.GetSingle(16116) - p4 / Support.IntLiterals.GetSingle(16120) - Support.IntLiterals.GetDouble(16124) * p3)
                End Function
                ''' <summary>
                ''' Unlike the other two blends, every term here is Single, so no narrowing cast is
                ''' needed.
                ''' </summary>
                Private Function ComputeControlBlendC(p0 As Single, p1 As Single, p5 As Single) As Single
                    Return Support.IntLiterals.GetSingle(16132) * p1 - Support.IntLiterals.GetSingle(16136) * p0 - Support.IntLiterals.GetSingle(16140) * p5
                End Function
                ''' <summary>
                ''' The same inverted matrix is reused for X, Y and Z because the parameter spacing
                ''' does not depend on the axis. Each axis is therefore an independent linear solve.
                ''' </summary>
                Private Function FitControlPoints(points As System.Collections.Generic.List(Of OpenTK.Vector3)) As OpenTK.Vector3()
                    Dim cc As Integer = points.Count - Support.IntLiterals.GetInt32(16144)
                    ' Vector3 is a structure, so every element starts at zero. Each component is
                    ' then filled by its own loop below.
                    Dim fittedPoints(cc + Support.IntLiterals.GetInt32(16148) - 1) As OpenTK.Vector3
                    Dim matrix As BernsteinMatrix = BuildBernsteinMatrix(cc + Support.IntLiterals.GetInt32(16152))
                    ' Invert is called for its effect on matrix before any Multiply. Swapping this
                    ' order would multiply by the plain sample matrix and return sampled values,
                    ' not control coordinates.
                    matrix.Invert()
                    Dim xValues() As Single = ExtractXValues(points)
                    Dim i As Integer
                    ' The write loop is bounded by xFitted.Length but writes into fittedPoints.
                    ' Both lengths must agree, or the loop throws or leaves components at zero.
                    Dim xFitted() As Single = matrix.Multiply(xValues)
                    For i = Support.IntLiterals.GetInt32(16160) To xFitted.Length - Support.IntLiterals.GetInt32(16156) Step Support.IntLiterals.GetInt32(16164)
                        fittedPoints(i).X = xFitted(i)
                    Next
                    Dim yValues() As Single = ExtractYValues(points)
                    Dim yFitted() As Single = matrix.Multiply(yValues)
                    For i = Support.IntLiterals.GetInt32(16172) To yFitted.Length - Support.IntLiterals.GetInt32(16168) Step Support.IntLiterals.GetInt32(16176)
                        fittedPoints(i).Y = yFitted(i)
                    Next
                    Dim zValues() As Single = ExtractZValues(points)
                    Dim zFitted() As Single = matrix.Multiply(zValues)
                    For i = Support.IntLiterals.GetInt32(16184) To zFitted.Length - Support.IntLiterals.GetInt32(16180) Step Support.IntLiterals.GetInt32(16188)
                        fittedPoints(i).Z = zFitted(i)
                    Next
                    Return fittedPoints
                End Function
                ''' <summary>
                ''' Each row f samples one Bernstein basis term,
                ''' binomials(f) * (c - t)^(degree - f) * t^f, at evenly spaced parameters. The fit
                ''' therefore assumes the input points are equally spaced in parameter.
                ''' </summary>
                Private Function BuildBernsteinMatrix(size As Integer) As BernsteinMatrix
                    Dim f As Integer
                    Dim i As Integer
                    ' The degree is tied to size, so the number of sample columns per row (0
                    ' through degree) matches the number of basis rows, giving a square matrix
                    ' that Invert can work on.
                    Dim degree As Integer = size - Support.IntLiterals.GetInt32(16192)
                    Dim binomials(size - Support.IntLiterals.GetInt32(16196) + Support.IntLiterals.GetInt32(16200) - 1) As Single
                    For i = Support.IntLiterals.GetInt32(16208) To binomials.Length - Support.IntLiterals.GetInt32(16204) Step Support.IntLiterals.GetInt32(16212)
                        ' Coefficients are computed once per degree, not once per sample.
                        binomials(i) = Lookup(degree, i)
                    Next
                    Dim t As Single
                    Dim rows As New System.Collections.Generic.List(Of Single())
                    For f = Support.IntLiterals.GetInt32(16220) To size - Support.IntLiterals.GetInt32(16216) Step Support.IntLiterals.GetInt32(16240)
                        Dim row As New System.Collections.Generic.List(Of Single)
                        For i = Support.IntLiterals.GetInt32(16224) To degree Step Support.IntLiterals.GetInt32(16236)
                            ' Single divided by Integer is floating-point division, so a degree of
                            ' zero gives non-finite entries rather than an exception.
                            t = Support.IntLiterals.GetSingle(16228) / degree * i
                            ' Math.Pow returns Double, and Math.Pow(0, 0) is 1, so samples at the
                            ' parameter ends stay finite. The product is narrowed to Single for
                            ' the matrix.
                            row.Add(CSng(binomials(f) * Math.Pow(Support.IntLiterals.GetSingle(16232) - t, degree - f) * Math.Pow(t, f)))
                        Next
                        rows.Add(row.ToArray)
                    Next
                    Return New BernsteinMatrix(rows)
                End Function
                ''' <summary>
                ''' Copies one coordinate per point in list order, so entry i lines up with row or
                ''' column i of the Bernstein matrix. The Y and Z versions below follow the same
                ''' pattern.
                ''' </summary>
                Private Function ExtractXValues(points As System.Collections.Generic.List(Of OpenTK.Vector3)) As Single()
                    Dim i As Integer
                    Dim d(points.Count - Support.IntLiterals.GetInt32(16244) + Support.IntLiterals.GetInt32(16248) - 1) As Single
                    For i = Support.IntLiterals.GetInt32(16256) To points.Count - Support.IntLiterals.GetInt32(16252) Step Support.IntLiterals.GetInt32(16260)
                        d(i) = points(i).X
                    Next
                    Return d
                End Function
                Private Function ExtractYValues(points As System.Collections.Generic.List(Of OpenTK.Vector3)) As Single()
                    Dim i As Integer
                    Dim d(points.Count - Support.IntLiterals.GetInt32(16264) + Support.IntLiterals.GetInt32(16268) - 1) As Single
                    For i = Support.IntLiterals.GetInt32(16276) To points.Count - Support.IntLiterals.GetInt32(16272) Step Support.IntLiterals.GetInt32(16280)
                        d(i) = points(i).Y
                    Next
                    Return d
                End Function
                Private Function ExtractZValues(points As System.Collections.Generic.List(Of OpenTK.Vector3)) As Single()
                    Dim i As Integer
                    Dim d(points.Count - Support.IntLiterals.GetInt32(16284) + Support.IntLiterals.GetInt32(16288) - 1) As Single
                    For i = Support.IntLiterals.GetInt32(16296) To points.Count - Support.IntLiterals.GetInt32(16292) Step Support.IntLiterals.GetInt32(16300)
                        d(i) = points(i).Z
                    Next
                    Return d
                End Function
            End Class
        End Class
	End Class
	
End Namespace
