' Provides numeric helpers and a square matrix type nested under NurbSurface. BezierConverter
' supplies binomial coefficients from a table that is built once, on the first Lookup call, and
' kept in the shared _indexCache. It also supplies factorials, computed by a loop up to 20 and
' read from _factorialCache above that. BernsteinMatrix keeps its values in the jagged Data array,
' which its constructors fill by sharing or padding source rows. The indexer, RowCount and
' HasLowerZero all read Data directly, so each needs Data to have been set first.
Namespace BraveRia
Partial Public Class IBFData
#Region "Contents of .ibf file"
	Partial Public Class NurbSurface

		Partial Private Class BezierConverter

			''' <summary>
			''' Returns entry i2 of the row stored under key i1. Each row is a leading 0 followed by
			''' the binomial coefficients of power i1 - 1, so i2 = k + 1 selects C(i1 - 1, k). For
			''' example, Lookup(4, 2) reads {0, 1, 3, 3, 1} at index 2 and returns 3, which is C(3,
			''' 1). The largest stored value, 1166803110 under key 34, still fits in Integer.
			''' </summary>
			Private Shared Function Lookup(ByVal i1 As Integer, ByVal i2 As Integer) As Integer
				' The table is built only while _indexCache is Nothing, so every later call reuses
				' the same dictionary.
				If _indexCache Is Nothing Then
					_indexCache = New Dictionary(Of Integer, Integer())
					' Each key n maps to an array of n + 1 entries, which is why the bounds check
					' below accepts i2 from 0 up to i1.
					_indexCache.Add(1, New Integer() {0, 1})

					_indexCache.Add(2, New Integer() {0, 1, 1})

					_indexCache.Add(3, New Integer() {0, 1, 2, 1})

					_indexCache.Add(4, New Integer() {0, 1, 3, 3, 1})

					_indexCache.Add(5, New Integer() {0, 1, 4, 6, 4, 1})
					_indexCache.Add(6, New Integer() {0, 1, 5, 10, 10, 5, 1})

					_indexCache.Add(7, New Integer() {0, 1, 6, 15, 20, 15, 6, 1})

					_indexCache.Add(8, New Integer() {0, 1, 7, 21, 35, 35, 21, 7, 1})

					_indexCache.Add(9, New Integer() {0, 1, 8, 28, 56, 70, 56, 28, 8, 1})

					_indexCache.Add(10, New Integer() {0, 1, 9, 36, 84, 126, 126, 84, 36, 9, 1})

					_indexCache.Add(11, New Integer() {0, 1, 10, 45, 120, 210, 252, 210, 120, 45, 10, 1})

					_indexCache.Add(12, New Integer() {0, 1, 11, 55, 165, 330, 462, 462, 330, 165, 55, 11, 1})

					_indexCache.Add(13, New Integer() {0, 1, 12, 66, 220, 495, 792, 924, 792, 495, 220, 66, 12, 1})

					_indexCache.Add(14, New Integer() {0, 1, 13, 78, 286, 715, 1287, 1716, 1716, 1287, 715, 286, 78, 13, 1})

					_indexCache.Add(15, New Integer() {0, 1, 14, 91, 364, 1001, 2002, 3003, 3432, 3003, 2002, 1001, 364, 91, 14, 1})

					_indexCache.Add(16, New Integer() {0, 1, 15, 105, 455, 1365, 3003, 5005, 6435, 6435, 5005, 3003, 1365, 455, 105, 15, 1})

					_indexCache.Add(17, New Integer() {0, 1, 16, 120, 560, 1820, 4368, 8008, 11440, 12870, 11440, 8008, 4368, 1820, 560, 120, 16, 1})

					_indexCache.Add(18, New Integer() {0, 1, 17, 136, 680, 2380, 6188, 12376, 19448, 24310, 24310, 19448, 12376, 6188, 2380, 680, 136, 17, 1})

					_indexCache.Add(19, New Integer() {0, 1, 18, 153, 816, 3060, 8568, 18564, 31824, 43758, 48620, 43758, 31824, 18564, 8568, 3060, 816, 153, 18, 1})

					_indexCache.Add(20, New Integer() {0, 1, 19, 171, 969, 3876, 11628, 27132, 50388, 75582, 92378, 92378, 75582, 50388, 27132, 11628, 3876, 969, 171, 19, 1})

					_indexCache.Add(21, New Integer() {0, 1, 20, 190, 1140, 4845, 15504, 38760, 77520, 125970, 167960, 184756, 167960, 125970, 77520, 38760, 15504, 4845, 1140, 190, 20, 1})

					_indexCache.Add(22, New Integer() {0, 1, 21, 210, 1330, 5985, 20349, 54264, 116280, 203490, 293930, 352716, 352716, 293930, 203490, 116280, 54264, 20349, 5985, 1330, 210, 21, 1})

					_indexCache.Add(23, New Integer() {0, 1, 22, 231, 1540, 7315, 26334, 74613, 170544, 319770, 497420, 646646, 705432, 646646, 497420, 319770, 170544, 74613, 26334, 7315, 1540, 231, 22, 1})

					_indexCache.Add(24, New Integer() {0, 1, 23, 253, 1771, 8855, 33649, 100947, 245157, 490314, 817190, 1144066, 1352078, 1352078, 1144066, 817190, 490314, 245157, 100947, 33649, 8855, 1771, 253, 23, 1})

					_indexCache.Add(25, New Integer() {0, 1, 24, 276, 2024, 10626, 42504, 134596, 346104, 735471, 1307504, 1961256, 2496144, 2704156, 2496144, 1961256, 1307504, 735471, 346104, 134596, 42504, 10626, 2024, 276, 24, 1})

					_indexCache.Add(26, New Integer() {0, 1, 25, 300, 2300, 12650, 53130, 177100, 480700, 1081575, 2042975, 3268760, 4457400, 5200300, 5200300, 4457400, 3268760, 2042975, 1081575, 480700, 177100, 53130, 12650, 2300, 300, 25, 1})

					_indexCache.Add(27, New Integer() {0, 1, 26, 325, 2600, 14950, 65780, 230230, 657800, 1562275, 3124550, 5311735, 7726160, 9657700, 10400600, 9657700, 7726160, 5311735, 3124550, 1562275, 657800, 230230, 65780, 14950, 2600, 325, 26, 1})

					_indexCache.Add(28, New Integer() {0, 1, 27, 351, 2925, 17550, 80730, 296010, 888030, 2220075, 4686825, 8436285, 13037895, 17383860, 20058300, 20058300, 17383860, 13037895, 8436285, 4686825, 2220075, 888030, 296010, 80730, 17550, 2925, 351, 27, 1})

					_indexCache.Add(29, New Integer() {0, 1, 28, 378, 3276, 20475, 98280, 376740, 1184040, 3108105, 6906900, 13123110, 21474180, 30421755, 37442160, 40116600, 37442160, 30421755, 21474180, 13123110, 6906900, 3108105, 1184040, 376740, 98280, 20475, 3276, 378, 28, 1})

					_indexCache.Add(30, New Integer() {0, 1, 29, 406, 3654, 23751, 118755, 475020, 1560780, 4292145, 10015005, 20030010, 34597290, 51895935, 67863915, 77558760, 77558760, 67863915, 51895935, 34597290, 20030010, 10015005, 4292145, 1560780, 475020, 118755, 23751, 3654, 406, 29, 1})

					_indexCache.Add(31, New Integer() {0, 1, 30, 435, 4060, 27405, 142506, 593775, 2035800, 5852925, 14307150, 30045015, 54627300, 86493225, 119759850, 145422675, 155117520, 145422675, 119759850, 86493225, 54627300, 30045015, 14307150, 5852925, 2035800, 593775, 142506, 27405, 4060, 435, 30, 1})

					_indexCache.Add(32, New Integer() {0, 1, 31, 465, 4495, 31465, 169911, 736281, 2629575, 7888725, 20160075, 44352165, 84672315, 141120525, 206253075, 265182525, 300540195, 300540195, 265182525, 206253075, 141120525, 84672315, 44352165, 20160075, 7888725, 2629575, 736281, 169911, 31465, 4495, 465, 31, 1})

					_indexCache.Add(33, New Integer() {0, 1, 32, 496, 4960, 35960, 201376, 906192, 3365856, 10518300, 28048800, 64512240, 129024480, 225792840, 347373600, 471435600, 565722720, 601080390, 565722720, 471435600, 347373600, 225792840, 129024480, 64512240, 28048800, 10518300, 3365856, 906192, 201376, 35960, 4960, 496, 32, 1})

					_indexCache.Add(34, New Integer() {0, 1, 33, 528, 5456, 40920, 237336, 1107568, 4272048, 13884156, 38567100, 92561040, 193536720, 354817320, 573166440, 818809200, 1037158320, 1166803110, 1166803110, 1037158320, 818809200, 573166440, 354817320, 193536720, 92561040, 38567100, 13884156, 4272048, 1107568, 237336, 40920, 5456, 528, 33, 1})

				End If


				' OrElse short-circuits, so i1 outside 1 to 34 is rejected before _indexCache(i1) is
				' read, and i2 must index the array.
				If (i1 < 1 OrElse i2 < 0 OrElse i1 > 34 OrElse i2 >= _indexCache(i1).Length) Then
					Throw New ArgumentOutOfRangeException
				Else
					Return _indexCache(i1)(i2)
				End If
			End Function

			''' <summary>
			''' Returns i! as Long. Up to 20 it multiplies 1 through i, so Factorial(5) gives 120.
			''' Any i of 0 or less gives 1 because the loop body never runs.
			''' </summary>
			Private Shared Function Factorial(ByVal i As Integer) As Long
				' 20! is the largest factorial that fits in Long, so larger i are read from
				' _factorialCache instead of being multiplied out.
				If (i > 20) Then
					Return _factorialCache(i)
				Else
					Dim result As Long = 1
					For j As Integer = 1 To i
						result *= j
					Next
					Return result
				End If
			End Function

		End Class

		Partial Private Class BernsteinMatrix
			''' <summary>
			''' Rows of the matrix. The copying constructors take only a shallow copy, so these rows
			''' may be shared with the source.
			''' </summary>
			Public Data As Single()()


			Public Sub New()
			End Sub

			''' <summary>
			''' Accepts source only when its row count equals the length of its first row; otherwise
			''' Data stays Nothing. An empty source throws when source(0) is read.
			''' </summary>
			Public Sub New(ByVal source As Single()())
				If (source.Length = source(0).Length) Then

					' Clone copies only the outer array, so the rows stay shared and writing
					' through the indexer also changes source.
					Data = DirectCast(source.Clone(), Single()())
				Else
					Return
				End If
			End Sub

			Public Sub New(ByVal source As BernsteinMatrix)
				' This copy is shallow as well: afterwards both matrices share the same row
				' arrays.
				Data = DirectCast(source.Data.Clone(), Single()())
			End Sub

			''' <summary>
			''' Builds a square matrix one size larger than the list, with Count + 1 rows of Count +
			''' 1 values. For three rows of three values, Data becomes 4 by 4 with a zero last
			''' column and a zero last row. An empty list gives a single 1 by 1 zero.
			''' </summary>
			Public Sub New(ByVal source As System.Collections.Generic.List(Of Single()))
				Dim last_ID As Integer = source.Count - 1

				If (Data Is Nothing) Then

					Data = New Single(last_ID + 2 - 1)() {}
					For i As Integer = 0 To Data.Length - 1
						Data(i) = New Single(last_ID + 1) {}

					Next

				Else
					Data(last_ID) = New Single(last_ID + 2 - 1) {}

				End If


				' Only the first Count rows are replaced, so the extra last row keeps the zeros it
				' was allocated with.
				For i As Integer = 0 To last_ID
					Dim temp As Single() = DirectCast(source(i).Clone(), Single())
					' ReDim Preserve pads each row with zeros to Count + 1 values, or drops values
					' past that length, so every row ends up the same width.
					ReDim Preserve temp(last_ID + 1)
					Data(i) = DirectCast(temp.Clone(), Single())
				Next

			End Sub


			''' <summary>
			''' Reads or writes Data(row)(column) with no checks of its own. Bad indexes throw from
			''' the array access, and so does a Data that is Nothing.
			''' </summary>
			Default Public Property control_point(ByVal row As Integer, ByVal column As Integer) As Single
				Get
					Return Me.Data(row)(column)
				End Get
				Set(ByVal value As Single)
					Me.Data(row)(column) = value
				End Set
			End Property

			Public ReadOnly Property RowCount() As Integer
				Get
					Return Me.Data.Length
				End Get
			End Property


			''' <summary>
			''' True when any value strictly below the diagonal is exactly 0.0F. A matrix from the
			''' list constructor with a Count of 1 or more always gives True, because its padded
			''' last row is zero in column 0.
			''' </summary>
			Public ReadOnly Property HasLowerZero() As Boolean
				Get
					Dim result As Boolean = False
					For i As Integer = 0 To Me.Data.Length - 1
						For j As Integer = 0 To Me.Data(i).Length - 1
							' Stopping at i = j keeps the scan to j < i, so row 0 is never tested.
							' Rows shorter than i end earlier at the loop bound.
							If (i = j) Then
								Exit For
							End If
							If (Me.Data(i)(j) = 0.0F) Then

								result = True
								Exit For

							End If

						Next
						' Exit For inside the inner loop leaves only that loop, so this second
						' check stops the outer loop at the first zero found.
						If (result <> False) Then
							Exit For
						End If
					Next
					Return result = True
				End Get
			End Property


		End Class

	End Class
#End Region
End Class
End Namespace
