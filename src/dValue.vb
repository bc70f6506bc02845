''' <summary>
''' Pairs a display text with a numeric value for list controls.
''' </summary>
Public Class dValue
	Private sDisplay As String
	Private q As Double
	Public Property Display() As String
		Get
			Return sDisplay
		End Get
		Set(ByVal value As String)
			sDisplay = value
		End Set
	End Property

    Public Property Value() As Double
        Get
            Return q
        End Get
        Set(ByVal value As Double)
            q = value
        End Set
    End Property
    Public Sub New(ByVal sDisplay As String, ByVal dValue As Double)
        Display = sDisplay
        Value = dValue
    End Sub


	''' <summary>
	''' only need sDisplay to be set for these comboboxes, so when that is set, we do it.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function ToString() As String
		Return Display
	End Function

	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		' Only an object of exactly the same type can be equal, and both the text and the exact
		' Double value must match.
		If obj Is Nothing OrElse Me.GetType.Equals(obj.GetType) = False Then Return False
		Dim oVal As dValue = CType(obj, dValue)
		Return sDisplay = oVal.Display AndAlso q = oVal.Value
	End Function

End Class
