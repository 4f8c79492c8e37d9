' Tracks selected items by index, keeping a color and a small type code for each in two
' dictionaries that Add and Remove update together. Looking up an unselected index returns a
' default instead of failing.
Namespace Ogtk3D

    Public Class Selection
        Dim SelectedElements As New Dictionary(Of Integer, System.Drawing.Color)
        Dim SelectedType As New Dictionary(Of Integer, Byte)

        Public ReadOnly Property SelectedIndexes As System.Collections.ObjectModel.ReadOnlyCollection(Of Integer)
            Get
                ' Copies the keys so callers get a snapshot that later selections do not change.
                Dim array As New List(Of Integer)(SelectedElements.Keys)
                If array Is Nothing OrElse array.Count = 0 Then
                    array = New List(Of Integer)()
                End If

                Return New System.Collections.ObjectModel.ReadOnlyCollection(Of Integer)(array)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return SelectedElements.Count
            End Get
        End Property


        Public Sub Add(ByVal index As Integer, ByVal color As System.Drawing.Color, ByVal itemType As Integer)
            ' Adding an index that is already selected makes Dictionary.Add throw before the type
            ' is stored.
            SelectedElements.Add(index, color)
            ' The type is reduced modulo 255 to fit in a byte, so 300 is stored as 45 and 255 as
            ' 0.
            SelectedType.Add(index, CByte(itemType Mod 255))
        End Sub
        Public Sub Remove(ByVal index As Integer)

            ' Each dictionary is checked separately, so removing an unknown index does nothing.
            If SelectedElements.ContainsKey(index) Then
                SelectedElements.Remove(index)
            End If

            If SelectedType.ContainsKey(index) Then
                SelectedType.Remove(index)
            End If
        End Sub

        Public Function ContainsKey(ByVal index As Integer) As Boolean
            Return SelectedElements.ContainsKey(index)
        End Function

        Public Function Item(ByVal index As Integer) As System.Drawing.Color
            If SelectedElements.ContainsKey(index) Then
                Return SelectedElements(index)
            Else
                ' Nothing here gives the default Color value.
                Return Nothing
            End If
        End Function

        Public Function ItemType(ByVal index As Integer) As Integer
            If SelectedType.ContainsKey(index) Then
                Return SelectedType(index)
            Else
                Return 0
            End If
        End Function
    End Class

End Namespace
