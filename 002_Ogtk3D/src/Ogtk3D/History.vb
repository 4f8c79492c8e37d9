Namespace Ogtk3D
''' <summary>
''' A modification log class can register changes to the scene and revert  them.
''' </summary>
''' <remarks></remarks>
Public Class History

#Region "Properties"

    Private _undoChanges As Dictionary(Of Integer, Change)

    Private _redoChanges As Dictionary(Of Integer, Change)

    ''' <summary>
    ''' This counter is the next log key and is shared by all three kinds of change. Keys therefore
    ''' run 0, 1, 2 and so on in the order the changes were logged.
    ''' </summary>
    Private _changeCount As Integer

    Public Sub New()
        _undoChanges = New Dictionary(Of Integer, Change)
        _redoChanges = New Dictionary(Of Integer, Change)
        _changeCount = 0
    End Sub

    ''' <summary>
    ''' Log the removal of an item from the rendered items collection.
    ''' </summary>
    ''' <param name="itemIndex"></param>
    ''' <param name="itemType"></param>
    ''' <remarks></remarks>
    Public Sub Removal(ByVal itemIndex As Integer, ByVal itemType As Integer, ByVal origVerts As Vertex(), ByVal origIndexes As Integer())

        Dim change As New Change

        change.ItemIndex = itemIndex
        ' A removal is recognised by IsAdded and IsMod both being False.
        change.IsAdded = False
        change.IsMod = False
        ' Mod 255 keeps the value within 0 to 254. For example, 300 becomes 45 and 255 becomes 0.
        ' A negative itemType leaves a negative remainder, and CByte then throws
        ' OverflowException.
        change.ItemType = CByte(itemType Mod 255)
		change.SetVerts(origVerts)
		change.SetIndexes(origIndexes)

        ' Dictionary.Add throws on a duplicate key. Keys stay unique only while _changeCount goes
        ' up after every Add.
        _redoChanges.Add(_changeCount, change)

        _changeCount += 1

    End Sub

    ''' <summary>
    ''' Modified the scene, adjust some of the points on an item.
    ''' </summary>
    ''' <param name="itemIndex"></param>
    ''' <param name="itemType"></param>
    ''' <param name="origVerts"></param>
    ''' <remarks></remarks>
    Public Sub Modification(ByVal itemIndex As Integer, ByVal itemType As Integer,
                                ByVal origVerts As Vertex(), ByVal origIndexes As Integer())

        Dim change As New Change

        change.ItemIndex = itemIndex
        change.IsAdded = False
        change.IsMod = True
        change.ItemType = CByte(itemType Mod 255)
        change.SetVerts(origVerts)
        change.SetIndexes(origIndexes)

        _redoChanges.Add(_changeCount, change)

        _changeCount += 1

    End Sub

    ''' <summary>
    ''' Some vertices were added to the scene.
    ''' </summary>
    ''' <param name="itemIndex"></param>
    ''' <param name="itemType"></param>
    ''' <remarks></remarks>
    Public Sub Addition(ByVal itemIndex As Integer, ByVal itemType As Integer,
                            ByVal newVerts As Vertex(), ByVal newIndexes As Integer())

        Dim change As New Change

        change.ItemIndex = itemIndex
        change.IsAdded = True
        change.IsMod = False
        change.ItemType = CByte(itemType Mod 255)
        change.SetVerts(newVerts)
		change.SetIndexes(newIndexes)

        _redoChanges.Add(_changeCount, change)

        _changeCount += 1

    End Sub

    ''' <summary>
    ''' Changes are ordered s
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ChangeOrder As Collections.ObjectModel.ReadOnlyCollection(Of Change)
        Get
            Dim i As Integer
            Dim l As New List(Of Change)

            If _changeCount > 0 Then
                For i = 0 To _changeCount - 1
                    ' When a number is present in both dictionaries, the redo entry wins. Numbers
                    ' found in neither are skipped, so the list can hold fewer than _changeCount
                    ' entries.
                    If _redoChanges.ContainsKey(i) Then
                        l.Add(_redoChanges(i))
                    ElseIf _undoChanges.ContainsKey(i) Then
                        l.Add(_undoChanges(i))
                    End If
                Next

            End If

            Return New Collections.ObjectModel.ReadOnlyCollection(Of Change)(l)

        End Get
    End Property

#End Region

End Class
End Namespace
