' Stand-in for the Scripting.Dictionary COM component (Microsoft Scripting Runtime), which can't
' be had here. CreateObject("Scripting.Dictionary") makes it through its ProgId. Keys keep the order
' they were added in; CompareMode Text (1) makes string keys match without regard to case.
Namespace Scripting

    <System.Runtime.InteropServices.ProgId("Scripting.Dictionary")>
    Public Class Dictionary
        Implements IEnumerable

        Private m_oItems As New System.Collections.Specialized.OrderedDictionary()
        Private m_iCompareMode As Integer

        ' Can only be changed while the dictionary is empty, as the COM component requires.
        Public Property CompareMode As Integer
            Get
                Return m_iCompareMode
            End Get
            Set(ByVal value As Integer)
                If m_oItems.Count > 0 Then Err.Raise(5, "Scripting.Dictionary", "Invalid procedure call or argument")
                m_iCompareMode = value
                m_oItems = New System.Collections.Specialized.OrderedDictionary(If(value = 0, Nothing, New TextKeyComparer()))
            End Set
        End Property

        Public Sub Add(ByVal Key As Object, ByVal Item As Object)
            If m_oItems.Contains(Key) Then Err.Raise(457, "Scripting.Dictionary", "This key is already associated with an element of this collection")
            m_oItems.Add(Key, Item)
        End Sub

        ' Reading a key that is missing adds it with an empty value, as the COM component does.
        Default Public Property Item(ByVal Key As Object) As Object
            Get
                If Not m_oItems.Contains(Key) Then m_oItems.Add(Key, Nothing)
                Return m_oItems(Key)
            End Get
            Set(ByVal value As Object)
                m_oItems(Key) = value
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_oItems.Count
            End Get
        End Property

        Public Function Exists(ByVal Key As Object) As Boolean
            Return m_oItems.Contains(Key)
        End Function

        Public Function Keys() As Object()
            Dim a(m_oItems.Count - 1) As Object
            m_oItems.Keys.CopyTo(a, 0)
            Return a
        End Function

        Public Function Items() As Object()
            Dim a(m_oItems.Count - 1) As Object
            m_oItems.Values.CopyTo(a, 0)
            Return a
        End Function

        Public Sub Remove(ByVal Key As Object)
            If Not m_oItems.Contains(Key) Then Err.Raise(32811, "Scripting.Dictionary", "Element not found")
            m_oItems.Remove(Key)
        End Sub

        Public Sub RemoveAll()
            m_oItems.Clear()
        End Sub

        ' For Each runs over the keys.
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Keys().GetEnumerator()
        End Function

        Private Class TextKeyComparer
            Implements IEqualityComparer

            Public Overloads Function Equals(ByVal x As Object, ByVal y As Object) As Boolean Implements IEqualityComparer.Equals
                If TypeOf x Is String AndAlso TypeOf y Is String Then Return String.Compare(x, y, StringComparison.CurrentCultureIgnoreCase) = 0
                Return Object.Equals(x, y)
            End Function

            Public Overloads Function GetHashCode(ByVal obj As Object) As Integer Implements IEqualityComparer.GetHashCode
                If TypeOf obj Is String Then Return StringComparer.CurrentCultureIgnoreCase.GetHashCode(obj)
                Return If(obj Is Nothing, 0, obj.GetHashCode())
            End Function
        End Class

    End Class

End Namespace
