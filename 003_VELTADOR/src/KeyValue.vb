''' <summary>
''' Keys are compared case-insensitively. Positions are 1-based and follow Hashtable enumeration
''' order, not insertion order, so an Add or Remove can change the position of every key.
''' </summary>
Public Class KeyValue

    Private mKeyValue As System.Collections.Hashtable

    Public Sub New()
        mKeyValue = New System.Collections.Hashtable(New CaseInsensitiveEqualityComparer())
    End Sub

    'Index Returns the ordinal Index of the specified key
    'To get the Index of the key "abc"
    'KeyValue.Index("abc") 
    Public ReadOnly Property Index(ByVal Key As String) As Integer
        Get
            If Me.mKeyValue.ContainsKey(Key) Then
                Dim count As Integer
                count = 0
                For Each objKey As Object In Me.mKeyValue.Keys
                    Dim sKey As String
                    sKey = Convert.ToString(objKey)
                    count = count + 1
                    ' Uses the same case-insensitive rule as the Hashtable comparer, so the
                    ' key found by ContainsKey is also found here.
                    If String.Compare(Key, sKey, StringComparison.OrdinalIgnoreCase) = 0 Then Return count
                Next
            Else
                ' Nothing converts to 0 for Integer, so a missing key reports position 0. That
                ' position is never valid, because positions start at 1.
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Key(ByVal Index As Integer) As String
        Get
            ' Positions outside 1..Count return "".
            If Index > 0 AndAlso Index <= Me.mKeyValue.Count Then
                Dim count As Integer
                count = 0
                For Each objKey As Object In Me.mKeyValue.Keys
                    count = count + 1
                    If count = Index Then Return Convert.ToString(objKey)
                Next
            End If

            Return String.Empty
        End Get
    End Property

    'Item Use this to set/get the value of a specific key
    'Dim Value As String = KeyValue.Item("abc")
    'KeyValue.Item("abc") = "Value"
    Default Public Property Item(ByVal Key As String) As String
        Get
            If Me.mKeyValue.ContainsKey(Key) Then
                Return Convert.ToString(Me.mKeyValue.Item(Key))
            Else
                Return String.Empty
            End If

        End Get
        Set(ByVal Value As String)
            ' An existing key, compared without regard to case, is overwritten. Otherwise a
            ' new pair is added.
            If Me.mKeyValue.ContainsKey(Key) = True Then
                Me.mKeyValue.Item(Key) = Value
            Else
                Me.mKeyValue.Add(Key, Value)
            End If
        End Set
    End Property


    'Index This is the indexed property of the KeyValue pair
    'Use this to set/get the value of a specific key, by its index'ed location
    'Dim Value As String = KeyValue.Item(3)
    'KeyValue.Item(3) = "Value"
    Default Public Property Item(ByVal Index As Integer) As String
        Get
            'Any chance we get out of the valid range of index?
            If Index <= 0 OrElse Index > Me.mKeyValue.Count Then Return String.Empty

            Dim count As Integer
            count = 0

            For Each Value As Object In Me.mKeyValue.Values
                count = count + 1
                If count = Index Then
                    Return Convert.ToString(Value)
                End If
            Next

            Return String.Empty
        End Get
        Set(ByVal Value As String)
            If Index <= 0 OrElse Index > Me.mKeyValue.Count Then Return

            Dim count As Integer
            Dim objKeyEnum As System.Collections.IDictionaryEnumerator
            count = 0
            objKeyEnum = Me.mKeyValue.GetEnumerator()

            While objKeyEnum.MoveNext()
                count = count + 1
                If count = Index Then
                    Dim ob As System.Collections.DictionaryEntry
                    ob = CType(objKeyEnum.Current, DictionaryEntry)
                    ' Assigning through the Hashtable invalidates the enumerator, so the loop
                    ' must exit straight after the write, before MoveNext runs again.
                    Me.mKeyValue(ob.Key) = Value
                    Exit While
                End If
            End While
        End Set
    End Property
    'Count Returns the number of KeyValue pairs in the collection
    Public ReadOnly Property Count() As Integer
        Get
            Return (Me.mKeyValue.Count)
        End Get
    End Property

    'Contains Return whether the specified Key exists in the collection
    Public Function Contains(ByVal Key As String) As Boolean
        Return Me.mKeyValue.ContainsKey(Key)
    End Function

    'Remove Removes a KeyValue pair with the specified key or Index from the collection
    Public Overloads Sub Remove(ByVal Key As String)
        ' Removing a key that is not present does nothing.
        If Me.mKeyValue.ContainsKey(Key) = True Then Me.mKeyValue.Remove(Key)
    End Sub

    Public Overloads Sub Remove(ByVal Index As Integer)
        If Index <= 0 OrElse Index > Me.mKeyValue.Count Then Exit Sub

        Dim count As Integer
        count = 0

        For Each objKey As Object In Me.mKeyValue.Keys
            count = count + 1
            If count = Index Then
                ' Removal invalidates the Keys enumeration, so the method returns immediately
                ' after it.
                Me.mKeyValue.Remove(Convert.ToString(objKey))
                Exit Sub
            End If
        Next
    End Sub

    'RemoveAll Removes all KeyValue pairs in the collection
    Public Sub RemoveAll()
        Me.mKeyValue.Clear()
    End Sub

End Class
