' Compile skeleton; replaced by the libhdf5 stand-in.
Namespace H5Assist
    Public Class H5Reader : Implements IDisposable
        Public Sub New(path As String)
        End Sub
        Public Sub ReadDataset(path As String, ByRef data As Object)
        End Sub
        Public Sub ReadRows(path As String, start As Object, ByRef data As Object)
        End Sub
        Public Sub ReadRows(path As String, start As Object, count As Object, ByRef data As Object)
        End Sub
        Public Sub ReadColumns(path As String, start As Object, ByRef data As Object)
        End Sub
        Public Sub ReadColumns(path As String, start As Object, count As Object, ByRef data As Object)
        End Sub
        Public Function GetAttributeNamesAndTypes(path As String) As List(Of KeyValuePair(Of String, Type))
            Return Nothing
        End Function
        Public Sub ReadAttributeScalar(path As String, name As String, ByRef data As Object)
        End Sub
        Public Sub ReadAttribute(path As String, name As String, ByRef data As Object)
        End Sub
        Public Function TryReadAttributeScalar(path As String, name As String, ByRef data As Object) As Boolean
            Return False
        End Function
        Public Function TryReadAttribute(path As String, name As String, ByRef data As Object) As Boolean
            Return False
        End Function
        Public Function GetGroupNames(path As String) As List(Of String)
            Return Nothing
        End Function
        Public Function GetDatasetNames(path As String) As List(Of String)
            Return Nothing
        End Function
        Public Function GetDatasetDimensions(path As String) As Long()
            Return Nothing
        End Function
        Public Function GetDatasetType(path As String) As Type
            Return Nothing
        End Function
        Public Function ExistsAsDataset(path As String) As Boolean
            Return False
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
    Public Class H5Writer : Implements IDisposable
        Public Sub New(path As String, flag As Boolean)
        End Sub
        Public Function ExistsAsGroup(path As String) As Boolean
            Return False
        End Function
        Public Function ExistsAsDataset(path As String) As Boolean
            Return False
        End Function
        Public Sub CreateGroup(path As String)
        End Sub
        Public Sub Create2dExtendibleDataset(path As String, t As Type, rows As Object, cols As Object)
        End Sub
        Public Sub WriteAttribute(path As String, name As String, value As String)
        End Sub
        Public Sub Delete(path As String)
        End Sub
        Public Sub AddRows(path As String, data As Object)
        End Sub
        Public Sub AddColumns(path As String, data As Object)
        End Sub
        Public Sub CopyTo(dest As H5Writer, src As String, dst As String)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
