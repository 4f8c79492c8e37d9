' Evaluates curves from control points by repeated linear interpolation, and reshapes a point list
' into short control-point sets. LinearSegment gives the point a fraction t of the way from one
' point to another. BSplineEvaluator joins neighbouring points into segments, samples every
' segment at t, joins those samples into a list one segment shorter, and repeats until one point
' remains. BezierConverter holds a point list; each Computed property runs one conversion on it
' and keeps the resulting array in _points, which Points then returns.
Namespace BraveRia
Partial Public Class IBFData
    Partial Public Class NurbSurface
#Region "Boring Stuff"
        ''' <summary>
        ''' Parametric line from Start to Start + Delta: t = 0 gives Start, t = 1 gives the end
        ''' point, and values outside 0..1 extrapolate along the same line.
        ''' </summary>
        Private Class LinearSegment
            Public Sub New(ByVal p1 As OpenTK.Vector3, ByVal p2 As OpenTK.Vector3)
                _start = p1
                _end = p2
                ' Delta is computed only here, since the Start and End setters leave it unchanged;
                ' Func reads only _start and _delta.
                _delta = OpenTK.Vector3.Subtract(p2, p1)
            End Sub
            Default Public ReadOnly Property Func(ByVal t As Single) As OpenTK.Vector3
                Get
                    ' Example: start (0,0,0), end (4,2,0) and t = 0.25 give (1,0.5,0).
                    Return New OpenTK.Vector3(_start.X + t * _delta.X, _start.Y + t * _delta.Y, _start.Z + t * _delta.Z)
                End Get
            End Property
            Public Property [End]() As OpenTK.Vector3
                Get
                    Return _end
                End Get
                Set(ByVal value As OpenTK.Vector3)
                    _end = value
                End Set
            End Property
            Public Property Start() As OpenTK.Vector3
                Get
                    Return _start
                End Get
                Set(ByVal value As OpenTK.Vector3)
                    _start = value
                End Set
            End Property
            Public Property Delta() As OpenTK.Vector3
                Get
                    Return _delta
                End Get
                Set(ByVal value As OpenTK.Vector3)
                    _delta = value
                End Set
            End Property


            Private _start As OpenTK.Vector3, _end As OpenTK.Vector3, _delta As OpenTK.Vector3
        End Class
#End Region
        Partial Private Class BSplineEvaluator
            ''' <summary>
            ''' Set to the control point count minus one by each Evaluate call with three or more
            ''' points; it is shared by all calls.
            ''' </summary>
            Private Shared _cachedValue As Integer

            ''' <summary>
            ''' Returns the point at parameter t on the curve that P defines, found by interpolating
            ''' between neighbours until one point is left (de Casteljau's scheme). Null input or
            ''' fewer than two points returns Nothing, which for the Vector3 structure is the zero
            ''' vector. Two points give a plain line.
            ''' </summary>
            Public Shared Function Evaluate(ByVal P() As OpenTK.Vector3, ByVal t As Single) As OpenTK.Vector3
                If P Is Nothing OrElse P.Length < 2 Then Return Nothing
                Dim i As Integer, j As Integer, s As Integer
                Dim x As LinearSegment()
                If P.Length = 2 Then
                    Dim t1 As New LinearSegment(P(0), P(1))
                    Return t1.Func(t)
                Else
                    x = BuildSegments(P)
                    ' The loop runs s + 1 = n - 2 passes. It starts from n - 1 segments, and each
                    ' pass drops one, so exactly one segment is left for the final sample. Example
                    ' with 4 points: 3 segments and s = 1, so the passes give 2 segments and then
                    ' 1.
                    s = P.Length - 3
                    _cachedValue = s + 2
                    Dim x1 As LinearSegment()
                    ' x1 is replaced on every pass, so working on a copy leaves x, the first-level
                    ' segments, untouched.
                    x1 = DirectCast(x.Clone(), LinearSegment())
                    ' Each pass samples every segment at t and joins those samples into the next
                    ' list, one segment shorter, down to one.
                    For i = 0 To s
                        Dim t1(x1.Length - 1) As OpenTK.Vector3
                        For j = 0 To x1.Length - 1
                            t1(j) = x1(j).Func(t)
                        Next
                        x1 = BuildSegments(t1)
                    Next
                    ' Final interpolation on the one remaining segment. For 3 points P0, P1, P2
                    ' and t = 0.5, the first pass gives (P0+P1)/2 and (P1+P2)/2, and this returns
                    ' (P0 + 2·P1 + P2)/4.
                    Return x1(0).Func(t)
                End If
            End Function
            ''' <summary>
            ''' Same algorithm for a List input, so both overloads must be changed together to stay
            ''' consistent.
            ''' </summary>
            Public Shared Function Evaluate(ByVal P As System.Collections.Generic.List(Of OpenTK.Vector3), ByVal t As Single) As OpenTK.Vector3
                If P Is Nothing OrElse P.Count < 2 Then Return Nothing
                Dim i As Integer, j As Integer, s As Integer
                Dim x As LinearSegment()
                If P.Count = 2 Then
                    Dim t1 As New LinearSegment(P(0), P(1))
                    Return t1.Func(t)
                Else
                    x = BuildSegments(P)
                    s = P.Count - 3
                    _cachedValue = s + 2
                    Dim x1 As LinearSegment()
                    x1 = DirectCast(x.Clone(), LinearSegment())
                    For i = 0 To s
                        Dim t1(x1.Length - 1) As OpenTK.Vector3
                        For j = 0 To x1.Length - 1
                            t1(j) = x1(j).Func(t)
                        Next
                        x1 = BuildSegments(t1)
                    Next
                    Return x1(0).Func(t)
                End If
            End Function
            ''' <summary>
            ''' Joins each point to the next, so n points give n - 1 segments, and a single point
            ''' gives an empty array.
            ''' </summary>
            Private Shared Function BuildSegments(ByVal P() As OpenTK.Vector3) As LinearSegment()
                Dim tt(P.Length - 2) As LinearSegment
                For i As Integer = 0 To P.Length - 2
                    tt(i) = New LinearSegment(P(i), P(i + 1))
                Next
                Return tt
            End Function
            Private Shared Function BuildSegments(ByVal P As System.Collections.Generic.List(Of OpenTK.Vector3)) As LinearSegment()
                Dim tt(P.Count - 2) As LinearSegment
                For i As Integer = 0 To P.Count - 2
                    tt(i) = New LinearSegment(P(i), P(i + 1))
                Next
                Return tt
            End Function
        End Class
        Partial Private Class BezierConverter
            ''' <summary>
            ''' Array from the most recently read Computed property; it is Nothing until one of them
            ''' runs.
            ''' </summary>
            Private _points() As OpenTK.Vector3
            Private _pointList As System.Collections.Generic.List(Of OpenTK.Vector3)
            Private _knots As Double()
            Private _segmentCount As Integer
            Private Shared _indexCache As System.Collections.Generic.Dictionary(Of Integer, Integer())
            Private Shared _factorialCache As Long()

            ''' <summary>
            ''' Stores the list as given. The Computed properties read it on each access, so later
            ''' changes to the list show up in the next result.
            ''' </summary>
            Public Sub New(ByVal points As System.Collections.Generic.List(Of OpenTK.Vector3))
                PointList = points
            End Sub

            Public ReadOnly Property Points() As OpenTK.Vector3()
                Get
                    Return _points
                End Get
            End Property

            Public Property PointList() As System.Collections.Generic.List(Of OpenTK.Vector3)
                Get
                    Return _pointList
                End Get
                Set(ByVal value As System.Collections.Generic.List(Of OpenTK.Vector3))
                    _pointList = value
                End Set
            End Property

            Public ReadOnly Property SegmentCount() As Integer
                Get
                    Return _segmentCount
                End Get
            End Property

            ''' <summary>
            ''' Needs at least two points, otherwise it throws before converting. It overwrites
            ''' _points, so Points afterwards returns this same array.
            ''' </summary>
            Public ReadOnly Property ComputedPoints() As OpenTK.Vector3()
                Get
                    If _pointList.Count < 2 Then
                        Throw New System.ArgumentOutOfRangeException
                    End If
                    With ToBezierSegments(_pointList)
                        _points = .Item2
                    End With
                    Return _points
                End Get
            End Property

            ''' <summary>
            ''' Each read recomputes from _pointList and replaces _points. The result depends only
            ''' on the first four points.
            ''' </summary>
            Public ReadOnly Property ComputedSplitPoints() As OpenTK.Vector3()
                Get
                    With ComputeSplitCurve(_pointList)
                        _points = .Item2
                    End With
                    Return _points
                End Get
            End Property

            ''' <summary>
            ''' Each read recomputes from _pointList and replaces _points, using only the first
            ''' three points.
            ''' </summary>
            Public ReadOnly Property ComputedMidpointPoints() As OpenTK.Vector3()
                Get
                    With ComputeMidpointCurve(_pointList)
                        _points = .Item2
                    End With
                    Return _points
                End Get
            End Property

            ''' <summary>
            ''' Builds three points: the first and third inputs as ends, with a middle point blended
            ''' per axis from the first three inputs. Points past the third are ignored, and with
            ''' exactly two points reading cp(2) throws. Whenever a tuple is returned, its first
            ''' item is 0.
            ''' </summary>
            Private Function ComputeMidpointCurve(ByVal cp As System.Collections.Generic.List(Of OpenTK.Vector3)) As System.Tuple(Of Integer, OpenTK.Vector3())
                If cp.Count = 1 Then Return Nothing
                Dim op2 As Integer = 0
                Dim l As New System.Collections.Generic.List(Of OpenTK.Vector3)
                l.Add(cp(0))
                Dim cx As Single = ComputeControlBlendC(cp(0).X, cp(1).X, cp(2).X)
                Dim cy As Single = ComputeControlBlendC(cp(0).Y, cp(1).Y, cp(2).Y)
                Dim cz As Single = ComputeControlBlendC(cp(0).Z, cp(1).Z, cp(2).Z)
                l.Add(New OpenTK.Vector3(cx, cy, cz))
                l.Add(cp(2))
                Return New System.Tuple(Of Integer, OpenTK.Vector3())(op2, l.ToArray())
            End Function

            ''' <summary>
            ''' Builds four points: the first and fourth inputs as ends, with two inner points
            ''' computed per axis from the first four inputs. Whenever a tuple is returned, its
            ''' first item is 0.
            ''' </summary>
            Private Function ComputeSplitCurve(ByVal cp As System.Collections.Generic.List(Of OpenTK.Vector3)) As System.Tuple(Of Integer, OpenTK.Vector3())
                If cp.Count = 1 Then Return Nothing
                Dim op2 As Integer = 0
                Dim l As New System.Collections.Generic.List(Of OpenTK.Vector3)
                l.Add(cp(0))
                Dim cx As Single = ComputeControlBlendA(cp(0).X, cp(1).X, cp(2).X, cp(3).X)
                ' The second inner coordinate takes the just-computed first one in place of cp(1),
                ' so on each axis the A call must come before the B call.
                Dim dx As Single = ComputeControlBlendB(cp(0).X, cx, cp(2).X, cp(3).X)
                Dim cy As Single = ComputeControlBlendA(cp(0).Y, cp(1).Y, cp(2).Y, cp(3).Y)
                Dim dy As Single = ComputeControlBlendB(cp(0).Y, cy, cp(2).Y, cp(3).Y)
                Dim cz As Single = ComputeControlBlendA(cp(0).Z, cp(1).Z, cp(2).Z, cp(3).Z)
                Dim dz As Single = ComputeControlBlendB(cp(0).Z, cz, cp(2).Z, cp(3).Z)
                l.Add(New OpenTK.Vector3(cx, cy, cz))
                l.Add(New OpenTK.Vector3(dx, dy, dz))
                l.Add(cp(3))
                Return New System.Tuple(Of Integer, OpenTK.Vector3())(op2, l.ToArray())
            End Function
        End Class
    End Class
End Class
End Namespace
