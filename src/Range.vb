Option Strict On
Imports System.ComponentModel.DataAnnotations
Imports H5Assist

Public Class Range
    Implements ICloneable
    ''' <summary>
    ''' Range to apply BIN Values to.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Minimum flow in the sequence.
    ''' </summary>
    Public Property Min As Double? = Nothing

    ''' <summary>
    ''' Maximum flow in the sequence.
    ''' </summary>
    Public Property Max As Double? = Nothing


    ''' <summary>
    ''' Nullable doubles are values, so the copy does not depend on the original.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim range As New Range
        range.Min = Min
        range.Max = Max
        Return range
    End Function

End Class
