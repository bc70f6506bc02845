' Stand-in for the VB6 compatibility library's FixedLengthString, which Mono does not have.
Namespace Microsoft.VisualBasic.Compatibility.VB6
    Public Class FixedLengthString
        Private ReadOnly length As Integer
        Private text As String

        Public Sub New(ByVal length As Integer)
            Me.length = length
            text = New String(" "c, length)
        End Sub
        ''' <summary>The text, padded with spaces or cut to the fixed length.</summary>
        Public Property Value As String
            Get
                Return text
            End Get
            Set(ByVal value As String)
                text = If(value, "").PadRight(length).Substring(0, length)
            End Set
        End Property
    End Class
End Namespace
