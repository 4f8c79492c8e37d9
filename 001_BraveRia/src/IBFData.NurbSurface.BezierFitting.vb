Namespace BraveRia
	
	Partial Public Class IBFData
		
		Partial Public Class NurbSurface
            Partial Private Class BezierConverter
                ''' <summary>
                ''' Lists shorter than the pooled threshold go to count-specific cases, and any
                ''' short count that matches none of them returns Nothing, so callers must check for
                ''' Nothing before reading the tuple.
                ''' </summary>
                Private Function ToBezierSegments(points As System.Collections.Generic.List(Of OpenTK.Vector3)) As System.Tuple(Of Integer, OpenTK.Vector3())
                    If points.Count < ConstantPool.IntLiterals.GetInt32(16040) Then
                        If points.Count = ConstantPool.IntLiterals.GetInt32(16044) Then Return ComputeSplitCurve(points)
                        If points.Count = ConstantPool.IntLiterals.GetInt32(16048) Then Return ComputeMidpointCurve(points)
                        If points.Count = ConstantPool.IntLiterals.GetInt32(16052) Then Return New System.Tuple(Of Integer, OpenTK.Vector3())(ConstantPool.IntLiterals.GetInt32(16056), points.ToArray)
                        Return Nothing
                    Else
                        'With first and last control pt
                        Dim ln As Integer = points.Count - ConstantPool.IntLiterals.GetInt32(16060)
                        Dim kl As New System.Collections.Generic.List(Of OpenTK.Vector3)
                        Dim lmn() As OpenTK.Vector3 = FitControlPoints(points)
                        ' The first and last entries are taken straight from the input, so the
                        ' curve's end points stay exact whatever the fit produces between them.
                        kl.Add(points(ConstantPool.IntLiterals.GetInt32(16064)))
                        For x As Integer = ConstantPool.IntLiterals.GetInt32(16072) To lmn.Length - ConstantPool.IntLiterals.GetInt32(16068) Step ConstantPool.IntLiterals.GetInt32(16076)
                            kl.Add(New OpenTK.Vector3(lmn(x)))
                        Next
                        kl.Add(points(points.Count - ConstantPool.IntLiterals.GetInt32(16080)))
                        Return New System.Tuple(Of Integer, OpenTK.Vector3())(ln, kl.ToArray)
                    End If
                End Function
                ''' <summary>
                ''' The parameters are declared out of name order, and callers pass them by
                ''' position, so the order must be kept when calling or editing this. Double and
                ''' Single terms are mixed and narrowed once at the end.
                ''' </summary>
                Private Function ComputeControlBlendA(p0 As Single, p3 As Single, p1 As Single, p2 As Single) As Single
                    Return CSng(ConstantPool.IntLiterals.GetSingle(16084) * p1 - ConstantPool.IntLiterals.GetDouble(16088) * p0 - ConstantPool.IntLiterals.GetDouble(16096) * p2 + p3 / ConstantPool.IntLiterals.GetSingle(16104))
                End Function
                Private Function ComputeControlBlendB(p0 As Single, p4 As Single, p3 As Single, p2 As Single) As Single
                    Return CSng(ConstantPool.IntLiterals.GetDouble(16108) * p2 - p0 / ConstantPool.IntLiterals.GetSingle(16116) - p4 / ConstantPool.IntLiterals.GetSingle(16120) - ConstantPool.IntLiterals.GetDouble(16124) * p3)
                End Function
                Private Function ComputeControlBlendC(p0 As Single, p1 As Single, p5 As Single) As Single
                    Return ConstantPool.IntLiterals.GetSingle(16132) * p1 - ConstantPool.IntLiterals.GetSingle(16136) * p0 - ConstantPool.IntLiterals.GetSingle(16140) * p5
                End Function
                ''' <summary>
                ''' One coordinate axis is solved at a time with the same matrix. A component that a
                ''' Multiply result does not reach stays at the Vector3 default of zero.
                ''' </summary>
                Private Function FitControlPoints(points As System.Collections.Generic.List(Of OpenTK.Vector3)) As OpenTK.Vector3()
                    Dim cc As Integer = points.Count - ConstantPool.IntLiterals.GetInt32(16144)
                    Dim gp(cc + ConstantPool.IntLiterals.GetInt32(16148) - 1) As OpenTK.Vector3
                    Dim gjh As BernsteinMatrix = BuildBernsteinMatrix(cc + ConstantPool.IntLiterals.GetInt32(16152))
                    ' The matrix depends only on the point count, not on coordinates, so it is
                    ' built and inverted once and then reused for X, Y and Z.
                    gjh.Invert()
                    Dim aas() As Single = ExtractXValues(points)
                    Dim i As Integer
                    Dim ldfad() As Single = gjh.Multiply(aas)
                    For i = ConstantPool.IntLiterals.GetInt32(16160) To ldfad.Length - ConstantPool.IntLiterals.GetInt32(16156) Step ConstantPool.IntLiterals.GetInt32(16164)
                        gp(i).X = ldfad(i)
                    Next
                    Dim wc() As Single = ExtractYValues(points)
                    Dim e() As Single = gjh.Multiply(wc)
                    For i = ConstantPool.IntLiterals.GetInt32(16172) To e.Length - ConstantPool.IntLiterals.GetInt32(16168) Step ConstantPool.IntLiterals.GetInt32(16176)
                        gp(i).Y = e(i)
                    Next
                    Dim df() As Single = ExtractZValues(points)
                    Dim bd() As Single = gjh.Multiply(df)
                    For i = ConstantPool.IntLiterals.GetInt32(16184) To bd.Length - ConstantPool.IntLiterals.GetInt32(16180) Step ConstantPool.IntLiterals.GetInt32(16188)
                        gp(i).Z = bd(i)
                    Next
                    Return gp
                End Function
                ''' <summary>
                ''' Each row f samples one Bernstein basis term, eaf(f) * (c - l)^(bfc - f) * l^f,
                ''' at evenly spaced parameters. The fit therefore assumes the input points are
                ''' equally spaced in parameter.
                ''' </summary>
                Private Function BuildBernsteinMatrix(size As Integer) As BernsteinMatrix
                    Dim f As Integer
                    Dim i As Integer
                    Dim bfc As Integer = size - ConstantPool.IntLiterals.GetInt32(16192)
                    Dim eaf(size - ConstantPool.IntLiterals.GetInt32(16196) + ConstantPool.IntLiterals.GetInt32(16200) - 1) As Single
                    For i = ConstantPool.IntLiterals.GetInt32(16208) To eaf.Length - ConstantPool.IntLiterals.GetInt32(16204) Step ConstantPool.IntLiterals.GetInt32(16212)
                        eaf(i) = Lookup(bfc, i)
                    Next
                    Dim l As Single
                    Dim e As New System.Collections.Generic.List(Of Single())
                    For f = ConstantPool.IntLiterals.GetInt32(16220) To size - ConstantPool.IntLiterals.GetInt32(16216) Step ConstantPool.IntLiterals.GetInt32(16240)
                        Dim ed As New System.Collections.Generic.List(Of Single)
                        For i = ConstantPool.IntLiterals.GetInt32(16224) To bfc Step ConstantPool.IntLiterals.GetInt32(16236)
                            ' Single divided by Integer is floating-point division, so a bfc of
                            ' zero gives non-finite entries rather than an exception.
                            l = ConstantPool.IntLiterals.GetSingle(16228) / bfc * i
                            ' Math.Pow works in Double, and the product is narrowed back to Single
                            ' for each entry.
                            ed.Add(CSng(eaf(f) * Math.Pow(ConstantPool.IntLiterals.GetSingle(16232) - l, bfc - f) * Math.Pow(l, f)))
                        Next
                        e.Add(ed.ToArray)
                    Next
                    Return New BernsteinMatrix(e)
                End Function
                ''' <summary>
                ''' The result has one slot per input point, in input order, so it lines up with the
                ''' matrix columns.
                ''' </summary>
                Private Function ExtractXValues(points As System.Collections.Generic.List(Of OpenTK.Vector3)) As Single()
                    Dim i As Integer
                    Dim d(points.Count - ConstantPool.IntLiterals.GetInt32(16244) + ConstantPool.IntLiterals.GetInt32(16248) - 1) As Single
                    For i = ConstantPool.IntLiterals.GetInt32(16256) To points.Count - ConstantPool.IntLiterals.GetInt32(16252) Step ConstantPool.IntLiterals.GetInt32(16260)
                        d(i) = points(i).X
                    Next
                    Return d
                End Function
                Private Function ExtractYValues(points As System.Collections.Generic.List(Of OpenTK.Vector3)) As Single()
                    Dim i As Integer
                    Dim d(points.Count - ConstantPool.IntLiterals.GetInt32(16264) + ConstantPool.IntLiterals.GetInt32(16268) - 1) As Single
                    For i = ConstantPool.IntLiterals.GetInt32(16276) To points.Count - ConstantPool.IntLiterals.GetInt32(16272) Step ConstantPool.IntLiterals.GetInt32(16280)
                        d(i) = points(i).Y
                    Next
                    Return d
                End Function
                Private Function ExtractZValues(points As System.Collections.Generic.List(Of OpenTK.Vector3)) As Single()
                    Dim i As Integer
                    Dim d(points.Count - ConstantPool.IntLiterals.GetInt32(16284) + ConstantPool.IntLiterals.GetInt32(16288) - 1) As Single
                    For i = ConstantPool.IntLiterals.GetInt32(16296) To points.Count - ConstantPool.IntLiterals.GetInt32(16292) Step ConstantPool.IntLiterals.GetInt32(16300)
                        d(i) = points(i).Z
                    Next
                    Return d
                End Function
            End Class
        End Class
	End Class
	
End Namespace
