' Turns each stored tet and pyramid connectivity array into vertex-index triangles, vertex-index
' edges and selected corner indices, and appends them to lists the caller passes in. Both routines
' take the same path. A guard may return early. Then, for each stored element, new small arrays
' are filled from chosen positions of that element. Last, a strided walk over the element copies
' some of its entries as corners. Neither routine clears or reorders the output lists, so running
' both fills one set of lists with tet output and pyramid output in call order.
Imports Support

Namespace BraveRia
Partial Public Class IBFData

    ''' <summary>
    ''' Appends triangles, edges and key corners for every tet to the caller's lists. It
    ''' only adds, so entries already in those lists stay and the caller must clear them between
    ''' runs.
    ''' </summary>
    Private Sub AddTetFaces(ByRef triangles As List(Of Integer()), ByRef edges As List(Of Integer()), ByRef cornerIndices As List(Of Integer))
        ' The three-argument If evaluates only the branch it picks, so Count is read only when the
        ' store exists. With no store, the method returns when the low byte of the looked-up value
        ' is nonzero. With a store, it returns when the count equals the looked-up value. Neither
        ' early return appends anything.
        If If(_tetStore Is Nothing, (IntLiterals.GetInt(11492) And &HFF) <> 0, _tetStore.Count = IntLiterals.GetInt(11488)) Then Return

        ' Each element array is read at looked-up positions with no length check. An element
        ' shorter than the largest position used throws IndexOutOfRangeException midway, after
        ' earlier elements' output has already been appended.
        For Each c As Integer() In _tetStore
            ' Every triangle is a new array, so later changes to the output lists never reach
            ' _tetStore. Each triangle copies three entries from the element, in the order they
            ' are taken here.
            Dim tri1(IntLiterals.GetInt(11496) - 1) As Integer
            tri1(IntLiterals.GetInt(11500)) = c(IntLiterals.GetInt(11504))
            tri1(IntLiterals.GetInt(11508)) = c(IntLiterals.GetInt(11512))
            tri1(IntLiterals.GetInt(11516)) = c(IntLiterals.GetInt(11520))
            triangles.Add(tri1)
            Dim tri2(IntLiterals.GetInt(11524) - 1) As Integer
            tri2(IntLiterals.GetInt(11528)) = c(IntLiterals.GetInt(11532))
            tri2(IntLiterals.GetInt(11536)) = c(IntLiterals.GetInt(11540))
            tri2(IntLiterals.GetInt(11544)) = c(IntLiterals.GetInt(11548))
            triangles.Add(tri2)
            Dim tri3(IntLiterals.GetInt(11552) - 1) As Integer
            tri3(IntLiterals.GetInt(11556)) = c(IntLiterals.GetInt(11560))
            tri3(IntLiterals.GetInt(11564)) = c(IntLiterals.GetInt(11568))
            tri3(IntLiterals.GetInt(11572)) = c(IntLiterals.GetInt(11576))
            triangles.Add(tri3)
            Dim tri4(IntLiterals.GetInt(11580) - 1) As Integer
            tri4(IntLiterals.GetInt(11584)) = c(IntLiterals.GetInt(11588))
            tri4(IntLiterals.GetInt(11592)) = c(IntLiterals.GetInt(11596))
            tri4(IntLiterals.GetInt(11600)) = c(IntLiterals.GetInt(11604))
            triangles.Add(tri4)


            ' Six two-entry edge arrays per tet follow the four triangles. An edge shared by
            ' neighbouring elements is added once for each element, since nothing here removes
            ' duplicates.
            Dim edge1(IntLiterals.GetInt(11608) - 1) As Integer
            edge1(IntLiterals.GetInt(11612)) = c(IntLiterals.GetInt(11616))
            edge1(IntLiterals.GetInt(11620)) = c(IntLiterals.GetInt(11624))
            edges.Add(edge1)
            Dim edge2(IntLiterals.GetInt(11628) - 1) As Integer
            edge2(IntLiterals.GetInt(11632)) = c(IntLiterals.GetInt(11636))
            edge2(IntLiterals.GetInt(11640)) = c(IntLiterals.GetInt(11644))
            edges.Add(edge2)

            Dim edge3(IntLiterals.GetInt(11648) - 1) As Integer
            edge3(IntLiterals.GetInt(11652)) = c(IntLiterals.GetInt(11656))
            edge3(IntLiterals.GetInt(11660)) = c(IntLiterals.GetInt(11664))
            edges.Add(edge3)
            Dim edge4(IntLiterals.GetInt(11668) - 1) As Integer
            edge4(IntLiterals.GetInt(11672)) = c(IntLiterals.GetInt(11676))
            edge4(IntLiterals.GetInt(11680)) = c(IntLiterals.GetInt(11684))
            edges.Add(edge4)

            Dim edge5(IntLiterals.GetInt(11688) - 1) As Integer
            edge5(IntLiterals.GetInt(11692)) = c(IntLiterals.GetInt(11696))
            edge5(IntLiterals.GetInt(11700)) = c(IntLiterals.GetInt(11704))
            edges.Add(edge5)
            Dim edge6(IntLiterals.GetInt(11708) - 1) As Integer
            edge6(IntLiterals.GetInt(11712)) = c(IntLiterals.GetInt(11716))
            edge6(IntLiterals.GetInt(11720)) = c(IntLiterals.GetInt(11724))
            edges.Add(edge6)


            ' The corner walk starts at a looked-up index, steps by a looked-up amount and stops
            ' once j passes c.Length minus a looked-up offset. The number of corners therefore
            ' follows the element's length rather than a fixed count. If that bound is below the
            ' start, no corners are added for the element.
            Dim i As Integer = c.Length - IntLiterals.GetInt(11728)
            Dim j As Integer = IntLiterals.GetInt(11732)
            While j <= i
                cornerIndices.Add(c(j))
                j += IntLiterals.GetInt(11736)
            End While
        Next
    End Sub

    ''' <summary>
    ''' Same contract as the tet pass, applied to the pyramids: it appends to the given
    ''' lists and never clears them.
    ''' </summary>
    Private Sub AddPyramidFaces(ByRef triangles As List(Of Integer()), ByRef edges As List(Of Integer()), ByRef cornerIndices As List(Of Integer))
        ' Same guard shape as the tet pass. It checks the pyramid store against its own looked-up
        ' values, and Count is read only when the store exists.
        If If(_pyramidStore Is Nothing, (IntLiterals.GetInt(11744) And &HFF) <> 0, _pyramidStore.Count = IntLiterals.GetInt(11740)) Then Return

        ' Each pyramid yields six triangles and eight edges, while each tet yields four and six.
        ' For example, 3 pyramids add 18 triangles and 24 edges. The unchecked element length has
        ' the same effect here as in the tet pass.
        For Each c As Integer() In _pyramidStore
            Dim tri1(IntLiterals.GetInt(11748) - 1) As Integer
            tri1(IntLiterals.GetInt(11752)) = c(IntLiterals.GetInt(11756))
            tri1(IntLiterals.GetInt(11760)) = c(IntLiterals.GetInt(11764))
            tri1(IntLiterals.GetInt(11768)) = c(IntLiterals.GetInt(11772))
            triangles.Add(tri1)
            Dim tri2(IntLiterals.GetInt(11776) - 1) As Integer
            tri2(IntLiterals.GetInt(11780)) = c(IntLiterals.GetInt(11784))
            tri2(IntLiterals.GetInt(11788)) = c(IntLiterals.GetInt(11792))
            tri2(IntLiterals.GetInt(11796)) = c(IntLiterals.GetInt(11800))
            triangles.Add(tri2)
            Dim tri3(IntLiterals.GetInt(11804) - 1) As Integer
            tri3(IntLiterals.GetInt(11808)) = c(IntLiterals.GetInt(11812))
            tri3(IntLiterals.GetInt(11816)) = c(IntLiterals.GetInt(11820))
            tri3(IntLiterals.GetInt(11824)) = c(IntLiterals.GetInt(11828))
            triangles.Add(tri3)
            Dim tri4(IntLiterals.GetInt(11832) - 1) As Integer
            tri4(IntLiterals.GetInt(11836)) = c(IntLiterals.GetInt(11840))
            tri4(IntLiterals.GetInt(11844)) = c(IntLiterals.GetInt(11848))
            tri4(IntLiterals.GetInt(11852)) = c(IntLiterals.GetInt(11856))
            triangles.Add(tri4)
            Dim tri5(IntLiterals.GetInt(11860) - 1) As Integer
            tri5(IntLiterals.GetInt(11864)) = c(IntLiterals.GetInt(11868))
            tri5(IntLiterals.GetInt(11872)) = c(IntLiterals.GetInt(11876))
            tri5(IntLiterals.GetInt(11880)) = c(IntLiterals.GetInt(11884))
            triangles.Add(tri5)

            ' Like the others, this triangle is a fresh array, so the output holds copies and
            ' never aliases an entry of _pyramidStore.
            Dim tri6(IntLiterals.GetInt(11888) - 1) As Integer
            tri6(IntLiterals.GetInt(11892)) = c(IntLiterals.GetInt(11896))
            tri6(IntLiterals.GetInt(11900)) = c(IntLiterals.GetInt(11904))
            tri6(IntLiterals.GetInt(11908)) = c(IntLiterals.GetInt(11912))
            triangles.Add(tri6)


            Dim edge1(IntLiterals.GetInt(11916) - 1) As Integer
            edge1(IntLiterals.GetInt(11920)) = c(IntLiterals.GetInt(11924))
            edge1(IntLiterals.GetInt(11928)) = c(IntLiterals.GetInt(11932))
            edges.Add(edge1)
            Dim edge2(IntLiterals.GetInt(11936) - 1) As Integer
            edge2(IntLiterals.GetInt(11940)) = c(IntLiterals.GetInt(11944))
            edge2(IntLiterals.GetInt(11948)) = c(IntLiterals.GetInt(11952))
            edges.Add(edge2)
            Dim edge3(IntLiterals.GetInt(11956) - 1) As Integer
            edge3(IntLiterals.GetInt(11960)) = c(IntLiterals.GetInt(11964))
            edge3(IntLiterals.GetInt(11968)) = c(IntLiterals.GetInt(11972))
            edges.Add(edge3)
            Dim edge4(IntLiterals.GetInt(11976) - 1) As Integer
            edge4(IntLiterals.GetInt(11980)) = c(IntLiterals.GetInt(11984))
            edge4(IntLiterals.GetInt(11988)) = c(IntLiterals.GetInt(11992))
            edges.Add(edge4)

            Dim edge5(IntLiterals.GetInt(11996) - 1) As Integer
            edge5(IntLiterals.GetInt(12000)) = c(IntLiterals.GetInt(12004))
            edge5(IntLiterals.GetInt(12008)) = c(IntLiterals.GetInt(12012))
            edges.Add(edge5)
            Dim edge6(IntLiterals.GetInt(12016) - 1) As Integer
            edge6(IntLiterals.GetInt(12020)) = c(IntLiterals.GetInt(12024))
            edge6(IntLiterals.GetInt(12028)) = c(IntLiterals.GetInt(12032))
            edges.Add(edge6)

            ' The last two edges complete the eight per pyramid. As with tets, edges shared with
            ' neighbouring elements appear once per element that holds them.
            Dim edge7(IntLiterals.GetInt(12036) - 1) As Integer
            edge7(IntLiterals.GetInt(12040)) = c(IntLiterals.GetInt(12044))
            edge7(IntLiterals.GetInt(12048)) = c(IntLiterals.GetInt(12052))
            edges.Add(edge7)
            Dim edge8(IntLiterals.GetInt(12056) - 1) As Integer
            edge8(IntLiterals.GetInt(12060)) = c(IntLiterals.GetInt(12064))
            edge8(IntLiterals.GetInt(12068)) = c(IntLiterals.GetInt(12072))
            edges.Add(edge8)

            ' Corners are gathered with the same strided walk as the tet pass, using separate
            ' looked-up start, step and offset values. A corner shared by several elements is
            ' appended once for each of them.
            Dim i As Integer = c.Length - IntLiterals.GetInt(12076)
            Dim j As Integer = IntLiterals.GetInt(12080)
            While j <= i
                cornerIndices.Add(c(j))
                j += IntLiterals.GetInt(12084)
            End While
        Next
    End Sub
End Class
End Namespace
