''' <summary>
''' Keeps CAMFItem objects in a VB Collection keyed by each item's ID as text, so items can be read
''' by 1-based position or by key and walked with For Each. Adding a key that is already present
''' makes the Collection throw, and the add methods rethrow that with their own prefix.
''' AddToCollectionParam adds a suffix to the key of CEvent items so that one ID can appear more
''' than once.
''' </summary>
Public Class CAMFCollection
    Implements System.Collections.IEnumerable
    Private mCol As New Collection
    Friend mvarstrConnectString As Object = CSession.mvarstrConnectString
    ''''' for iteration from 1 item not from zero
    Default Public ReadOnly Property ItemByIdx(ByVal Index As Long) As CAMFItem
        Get
            Return mCol.Item(Index)
        End Get
    End Property
    ''' <summary>
    ''' Keys are the ID as text, or ID-param for events added through AddToCollectionParam, so a
    ''' CEvent with ID 42 added with param B is found under 42-B and not under 42.
    ''' </summary>
    Public ReadOnly Property ItemByKey(ByVal Key As String) As CAMFItem
        Get
            Return mCol.Item(Key)
        End Get

    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return mCol.Count

        End Get
    End Property
    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mCol.GetEnumerator
    End Function

    Public Overridable Function AddToCollection(ByRef oItem As CAMFItem) As Boolean
        Try
            mCol.Add(oItem, CStr(oItem.ID))
            Return True
        Catch ex As Exception
            AddToCollection = False
            Throw New Exception("CAMFCollection AddToCollection: " & ex.Message)
        End Try
    End Function
    Public Overridable Function AddToCollectionParam(ByRef oItem As CAMFItem, ByVal param As String) As Boolean
        Try
            If TypeOf oItem Is CEvent Then
                ' Only CEvent items get the suffix, so the same event ID can be added once for
                ' each distinct param, while any other item with a repeated ID still throws.
                mCol.Add(oItem, CStr(oItem.ID) & "-" & param)
            Else
                mCol.Add(oItem, CStr(oItem.ID))
            End If

            Return True
        Catch ex As Exception
            AddToCollectionParam = False
            Throw New Exception("CAMFCollection AddToCollectionParam: " & ex.Message)
        End Try
    End Function
    Public Sub RemoveFromCollection(ByRef vntIndexKey As Object)
        Try

            mCol.Remove(vntIndexKey)

        Catch ex As Exception
            Throw New Exception("CAMFCollection: RemoveFromCollection " & ex.Message)
        End Try
    End Sub

    Public Sub New()
        mCol = New Collection
    End Sub

    Public Sub Clear()
        Try
            Dim i As Integer
            ' Counts down because each Remove moves the later items one position lower; on an
            ' empty collection the loop does not run.
            For i = mCol.Count To 1 Step -1
                mCol.Remove(i)

            Next
        Catch ex As Exception
            Throw New Exception("CAMFCollection: Clear " & ex.Message)
        End Try
    End Sub
End Class
