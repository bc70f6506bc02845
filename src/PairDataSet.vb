' Wraps a list of dValue entries with HDF5 import info, a change flag and string attributes; the
' constructor and the PairedData setter keep the given list reference rather than a copy.
Imports H5Assist

Public Class PairDataSet

    Private mPairedData As New List(Of dValue)
    Public Property HDFInfo As New HDF5Import
    Public Property HasChanged As Boolean = False
    Public Property Attibutes As New Dictionary(Of String, String)
    Public Sub New(pairedDataIn As List(Of dValue))
        mPairedData = pairedDataIn
    End Sub
    Public Property PairedData() As List(Of dValue)
        Get
            Return mPairedData
        End Get
        Set(value As List(Of dValue))
            mPairedData = value
        End Set
    End Property

End Class
