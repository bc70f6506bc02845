' A Hashtable that also remembers the order in which keys were added: Add, Remove and Clear keep
' keyList in step with the table, and Keys returns keys in that insertion order.
Option Strict Off
Option Explicit On

Public Class SortedDictionary

    Inherits Hashtable

    Public keyList As ArrayList
    Public Sub New()
        keyList = New ArrayList()
    End Sub

    Public Overrides Sub Add(ByVal key As Object, ByVal value As Object)
        MyBase.Add(key, value)
        keyList.Add(key)
    End Sub

    Public Overrides ReadOnly Property Keys() As ICollection
        Get
            Return keyList
        End Get
    End Property

    Public Overrides Sub Clear()
        MyBase.Clear()
        keyList.Clear()
    End Sub
    ''' <summary>
    ''' The copy is rebuilt through Add in keyList order, so it keeps the same key order.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim d As EFMEngine.SortedDictionary = New EFMEngine.SortedDictionary()
        For Each key As Object In keyList
            d.Add(key, MyBase.Item(key))
        Next
        Return d
    End Function

    Public Overrides Sub Remove(ByVal key As Object)
        MyBase.Remove(key)
        keyList.Remove(key)
    End Sub
    
End Class
