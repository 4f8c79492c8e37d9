' Provides matrix operations on the jagged Single array Data of a BernsteinMatrix: shape and entry
' tests, conversion to a rectangular array, a determinant by Gaussian elimination, inversion
' through an LU decomposition, scaling and a vector product. Inverse runs DecomposeLu once and
' then calls SolveLu once per unit vector to build the inverse column by column. Invert passes row
' copies to Inverse and replaces Data with the result. Determinant works on a clone of AsArray2D;
' IsSingular builds on Determinant, and HasZeroDiagonal builds on IsSquare.
Namespace BraveRia
Partial Public Class IBFData
    Partial Public Class NurbSurface
        Partial Private Class BernsteinMatrix

            ''' <summary>
            ''' Returns True as soon as an entry equal to exactly 1 is found in rows 1 through
            ''' Length-3, looking only right of the diagonal and leaving out each row's last column;
            ''' with 5 rows only rows 1 and 2 are scanned, and fewer than 4 rows gives False.
            ''' </summary>
            Public ReadOnly Property HasZeroRow() As Boolean
                Get
                    Dim bNonRemovableKnotFound As Boolean = False

                    For i As Integer = 1 To Me.Data.Length - 3
                        Dim startCol As Integer = i + 1
                        Dim endCol As Integer = Me.Data(i).Length - 2

                        For j As Integer = startCol To endCol
                            If Me.Data(i)(j) = 1 Then
                                bNonRemovableKnotFound = True
                                Exit For
                            End If
                        Next j

                        If bNonRemovableKnotFound Then
                            Exit For
                        End If
                    Next i

                    Return bNonRemovableKnotFound
                End Get
            End Property

            ''' <summary>
            ''' True when every row has as many entries as there are rows; an empty Data gives True
            ''' because the loop never runs.
            ''' </summary>
            Public ReadOnly Property IsSquare() As Boolean
                Get
                    Dim bCompatibleVectors As Boolean = True
                    Dim rowCount As Integer = Me.Data.Length

                    For i As Integer = 0 To Me.Data.Length - 1
                        If Me.Data(i).Length <> rowCount Then
                            bCompatibleVectors = False
                            Exit For
                        End If
                    Next i

                    Return bCompatibleVectors
                End Get
            End Property

            ''' <summary>
            ''' True only for a square matrix with at least one diagonal entry equal to exactly 1; a
            ''' non-square matrix gives False without the diagonal being read.
            ''' </summary>
            Public ReadOnly Property HasZeroDiagonal() As Boolean
                Get
                    Dim bCompatibleVectors As Boolean = Me.IsSquare

                    Dim bNonRemovableKnotFound As Boolean = False

                    If bCompatibleVectors Then
                        For i As Integer = 0 To Me.Data.Length - 1
                            If Me.Data(i)(i) = 1 Then
                                bNonRemovableKnotFound = True
                                Exit For
                            End If
                        Next i
                    End If

                    Return bCompatibleVectors And bNonRemovableKnotFound
                End Get
            End Property

            ''' <summary>
            ''' Copies the leading n-by-n block, where n is the row count, into a rectangular array;
            ''' each row needs at least n entries or indexing throws.
            ''' </summary>
            Public ReadOnly Property AsArray2D() As Single(,)
                Get
                    Dim mtx(Me.Data.Length - 1, Me.Data.Length - 1) As Single

                    For i As Integer = 0 To Me.Data.Length - 1
                        For j As Integer = 0 To Me.Data.Length - 1
                            mtx(i, j) = Me.Data(i)(j)
                        Next j
                    Next i

                    Return mtx
                End Get
            End Property

            ''' <summary>
            ''' Bestimmt die Determinate der Grundfunktion.
            ''' </summary>
            Public ReadOnly Property Determinant() As Single
                Get
                    ' Elimination runs on a clone, so Data is left unchanged.
                    Dim m(,) As Single = DirectCast(Me.AsArray2D.Clone(), Single(,))
                    Dim det As Single = 1.0F
                    Dim j1 As Integer
                    Dim k As Integer
                    Dim jixk As Integer
                    Dim [stop] As Integer
                    Dim swap As Single
                    Dim nuller As Boolean
                    Dim upper As Integer = m.GetUpperBound(0)

                    Dim j = upper

                    ' Each pass multiplies the diagonal pivot of row j1 into det and eliminates
                    ' below it; for [[0,2],[3,4]] the zero pivot swaps columns 0 and 1 (det = -1),
                    ' then det = -1*2 = -2, the lower entry becomes 3 - 4*0/2 = 3, and det = -2*3
                    ' = -6.
                    For j1 = 0 To j
                        If m(j1, j1) = 0 Then

                            ' A zero pivot starts a search along row j1 for a non-zero entry
                            ' further right; if the row is zero from column j1 to the end, the
                            ' determinant is 0.
                            jixk = j1
                            Do
                                nuller = True

                                If m(j1, jixk) = 0 Then

                                    If jixk = upper Then

                                        det = 0.0F
                                        Return 0.0F
                                    End If

                                    nuller = True
                                    jixk += 1
                                End If

                                If m(j1, jixk) <> 0 Then
                                    ' Only rows j1 onward are swapped, since later steps read only
                                    ' rows and columns from j1 onward.
                                    For k = j1 To j
                                        swap = m(k, jixk)
                                        m(k, jixk) = m(k, j1)
                                        m(k, j1) = swap
                                    Next k
                                    ' Exchanging two columns flips the sign of the determinant,
                                    ' and the non-zero pivot ends the search.
                                    det = -det
                                    nuller = False
                                End If

                            Loop While nuller
                        End If

                        det *= m(j1, j1)

                        ' Skipped for the last row, which has nothing below it to eliminate.
                        If j1 - upper < 0 Then
                            [stop] = j1 + 1

                            For k = [stop] To upper
                                For jixk = [stop] To upper
                                    ' Subtracts the multiple of row j1 that zeroes column j1 in
                                    ' row k; column j1 itself is not rewritten, since later steps
                                    ' read only columns from stop onward.
                                    m(k, jixk) = m(k, jixk) - m(k, j1) * m(j1, jixk) / m(j1, j1)
                                Next jixk
                            Next k
                        End If
                    Next j1

                    Return det
                End Get
            End Property

            ''' <summary>
            ''' Bestimmt, ob die Durchführung einer Interpolation ohne Division durch Null durchgeführt werden kann.
            ''' </summary>
            Public ReadOnly Property IsSingular() As Boolean
                Get
                    ' Returns True when the determinant is non-zero and False when it is exactly
                    ' 0, with no tolerance on the Single value.
                    Dim det As Single = Me.Determinant

                    If det = 0 Then
                        Return False
                    Else
                        Return True
                    End If

                End Get
            End Property

            ''' <summary>
            ''' Gibt die Kontrollpunkten zurück.
            ''' </summary>
            ''' <returns>Kontrollpunkte</returns>
            Public Function GetRows() As Single()()
                ' Returns the Data array itself, so changes the caller makes to it show up in this
                ' matrix.
                Return Me.Data
            End Function

            Public Function Inverse(ByVal values As Single()()) As Single()()

                ' Die Anzahl der Koeffizienten.
                Dim il As Integer = values.Length
                Dim X1() As Single
                Dim mtx(il - 1)() As Single
                Dim point() As Single
                ' Enthält die Daten der LR Zerlegung
                Dim coeff()() As Single
                ' Enthält die Indexwerte die bei der LR Zerlegung benötigt werden.
                Dim indices() As Integer

                ' Result rows are sized like the input rows and are filled column by column below.
                For i As Integer = 0 To il - 1
                    mtx(i) = New Single(values(i).Length - 1) {}
                Next i

                ' DecomposeLu works on the rows of values in place, so the caller's array holds
                ' the LU factors afterwards.
                Dim lr = DecomposeLu(values)
                coeff = lr.Item1
                indices = lr.Item2

                ' LR Zerlegung ist einmal ausgeführt, es ist somit möglich, dass
                ' LR Ergebnis aus dem Vektoren zurückzugeben.
                For stepWidth As Integer = 0 To il - 1

                    X1 = New Single(values(stepWidth).Length - 1) {}
                    X1(stepWidth) = 1

                    point = SolveLu(coeff, indices, X1)

                    For col As Integer = 0 To point.Length - 1
                        mtx(col)(stepWidth) = point(col)
                    Next col

                Next stepWidth

                Return mtx
            End Function

            Public Sub Invert()
                ' Each row is copied, so a decomposition that throws leaves Data as it was.
                Dim mtx()() As Single = Me.Data.Select(Function(row) DirectCast(row.Clone(), Single())).ToArray()

                Me.Data = Inverse(mtx)
            End Sub

            ''' <summary>
            ''' Löst ein LR-System Ax = b.
            ''' </summary>
            ''' <param name="coeff">Enthält die Daten der LR-Zerlegung.</param>
            ''' <param name="indices">Enthält die Indices der LR-Zerlegung.</param>
            ''' <param name="rhs">Enthält die rechte Seite b.</param>
            ''' <returns>Rückgabe des Ergebnisvektor x</returns>
            Private Shared Function SolveLu(ByVal coeff()() As Single, ByVal indices() As Integer, ByVal rhs() As Single) As Single()
                ' il is the last index, so both work arrays hold coeff.Length entries.
                Dim il As Integer = coeff.Length - 1
                ' Ergebnis-Array
                Dim result() As Single = New Single(il) {}
                ' Temp Array
                Dim x() As Single = New Single(il) {}
                Dim sumLower As Single = 0.0F
                Dim sumUpper As Single = 0.0F
                Dim factor As Single = 0.0F

                ' Forward substitution with the unit lower factor stored below the diagonal; rhs
                ' is read through indices, so it follows the row swaps made during decomposition.
                For i As Integer = 0 To il
                    sumLower = 0.0F

                    For j As Integer = 0 To i - 1

                        If i = j Then
                            factor = 1.0F
                        Else
                            factor = coeff(i)(j)
                        End If

                        sumLower += factor * x(j)
                    Next j

                    x(i) = rhs(indices(i)) - sumLower
                Next i

                ' Back substitution with the upper factor, from the last row upward, dividing by
                ' each diagonal entry.
                For i As Integer = il To 0 Step -1
                    sumUpper = 0.0F

                    For j As Integer = i + 1 To il
                        sumUpper += coeff(i)(j) * result(j)
                    Next j

                    result(i) = (x(i) - sumUpper) / coeff(i)(i)
                Next i

                Return result
            End Function

            ''' <summary>
            ''' Unterstützungsfunktion. Ausführung der LR-Zerlegung.
            ''' </summary>
            ''' <param name="mtx">Die Koeffizientenmatrix.</param>
            ''' <returns>Rückgabe der LR-Matrix als Array und die Indexwerte, die bei der LR-Zerlegung benötigt werden /
            ''' als Par1 bzw. Par2 eines Tuples gespeichert.</returns>
            Private Shared Function DecomposeLu(ByVal mtx()() As Single) As Tuple(Of Single()(), Integer())
                Dim il As Integer = mtx.Length - 1
                Dim index(il) As Integer
                Dim biggest As Single = 0.0F
                Dim pivotRow As Integer = 0
                Dim tmpIndex As Integer = 0
                Dim tmpIndex2 As Integer = 0
                Dim swap As Single = 0.0F
                Dim swap2 As Single = 0.0F

                ' index starts as the identity and records the original row of each position as
                ' rows are swapped.
                For i As Integer = 0 To il
                    index(i) = i
                Next i

                For j As Integer = 0 To il
                    biggest = 0.0F

                    ' Partial pivoting: the entry of largest magnitude at or below the diagonal in
                    ' column j becomes the pivot; if that part of the column is all zero, an
                    ' exception is thrown.
                    For i As Integer = j To il
                        If Math.Abs(mtx(i)(j)) > biggest Then
                            biggest = Math.Abs(mtx(i)(j))
                            pivotRow = i
                        End If
                    Next i

                    If biggest = 0.0F Then
                        Throw New Exception("Dimensionsfehler")
                    End If

                    tmpIndex = index(j)
                    tmpIndex2 = index(pivotRow)
                    index(j) = tmpIndex2
                    index(pivotRow) = tmpIndex

                    ' Whole rows are swapped, including multipliers already stored, so the lower
                    ' factor stays aligned with the permutation in index.
                    For i As Integer = 0 To il
                        swap = mtx(j)(i)
                        swap2 = mtx(pivotRow)(i)
                        mtx(j)(i) = swap2
                        mtx(pivotRow)(i) = swap
                    Next i

                    For i As Integer = j + 1 To il
                        ' The multiplier replaces the eliminated entry, which builds the lower
                        ' factor below the diagonal while the rest of row i becomes the upper
                        ' factor.
                        mtx(i)(j) = mtx(i)(j) / mtx(j)(j)

                        For k As Integer = j + 1 To il
                            mtx(i)(k) = mtx(i)(k) - mtx(i)(j) * mtx(j)(k)
                        Next k
                    Next i
                Next j


                ' mtx is the array that was passed in, now holding both factors.
                Return Tuple.Create(Of Single()(), Integer())(mtx, index)
            End Function

            ''' <summary>
            ''' Multipliziert eine skalare Größe mit der Grundfunktion.
            ''' </summary>
            ''' <param name="factor">Skalar</param>
            ''' <returns>Grundfunktion * Skalar</returns>
            Public Function Scale(ByVal factor As Single) As BernsteinMatrix
                ' Each entry of the new matrix's Data is multiplied by factor.
                Dim bf As New BernsteinMatrix(Me.Data)

                For i As Integer = 0 To Me.Data.Length - 1
                    For j As Integer = 0 To Me.Data(i).Length - 1
                        bf.Data(i)(j) *= factor
                    Next j
                Next i

                Return bf
            End Function

            ''' <param name="ftv">Skalarer Vektor.</param>
            Public Function Multiply(ByVal ftv() As Single) As Single()
                Dim i As Integer

                Dim neu() As Single
                neu = New Single(ftv.Length - 1) {}

                ' Returns Nothing when the vector length differs from the length of the first row.
                If ftv.Length <> Me.Data(0).Length Then
                    Return Nothing
                Else
                    ' Each non-zero ftv(i) adds ftv(i) times row i to the result, so neu(j) is the
                    ' sum over i of ftv(i) * Data(i)(j); zero entries are skipped.
                    For i = 0 To ftv.Length - 1
                        If ftv(i) <> 0 Then
                            For j = 0 To Me.Data.Length - 1
                                neu(j) += Me.Data(i)(j) * ftv(i)
                            Next j
                        End If
                    Next i

                    Return neu
                End If
            End Function

        End Class

    End Class
End Class
End Namespace
