' Stand-in for the upgrade helper library (Helpers.Utils, Helpers.Gui) that the converted code calls.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

Namespace Helpers.Utils
    Public Class DateTimeHelper
        ''' <summary>A date as invariant "M/d/yyyy" text, with the time of day only when it is not midnight.</summary>
        Public Overloads Shared Function ToString(ByVal value As Date) As String
            If value.TimeOfDay = TimeSpan.Zero Then Return value.ToString("M/d/yyyy", CultureInfo.InvariantCulture)
            Return value.ToString("M/d/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class StringsHelper
        Public Shared Function Format(ByVal value As Double, ByVal pattern As String) As String
            Return value.ToString(pattern)
        End Function
        ''' <summary>The number the text holds, or 0 when it holds none.</summary>
        Public Shared Function ToDoubleSafe(ByVal text As String) As Double
            Dim result As Double
            If Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, result) Then Return result
            Return 0
        End Function
    End Class

    Public Class ArraysHelper
        ''' <summary>An array of length instances, each made new.</summary>
        Public Shared Function InitializeArray(Of T As New)(ByVal length As Integer) As T()
            Dim result(length - 1) As T
            For i As Integer = 0 To length - 1
                result(i) = New T()
            Next
            Return result
        End Function
        ''' <summary>A new array of the given lengths and lower bounds that keeps the old values that fit.</summary>
        Public Shared Function RedimPreserve(Of T)(ByVal source As T, ByVal lengths() As Integer, ByVal lowerBounds() As Integer) As T
            Dim old As Array = DirectCast(DirectCast(source, Object), Array)
            Dim result As Array = Array.CreateInstance(GetType(T).GetElementType(), lengths, lowerBounds)
            If old IsNot Nothing Then Array.Copy(old, result, Math.Min(old.Length, result.Length))
            Return DirectCast(DirectCast(result, Object), T)
        End Function
    End Class
End Namespace

Namespace Helpers.Gui
    ''' <summary>The list-box members of the older combo box: AddItem, NewIndex and ItemData.</summary>
    Public Module ComboBoxHelper
        Private ReadOnly newIndexes As New ConditionalWeakTable(Of ComboBox, Object)
        Private ReadOnly itemData As New ConditionalWeakTable(Of ComboBox, Dictionary(Of Object, Integer))

        <Extension()>
        Public Sub AddItem(ByVal box As ComboBox, ByVal text As String)
            Dim index As Integer = box.Items.Add(text)
            newIndexes.Remove(box)
            newIndexes.Add(box, index)
        End Sub
        ''' <summary>The index of the item last added.</summary>
        <Extension()>
        Public Function GetNewIndex(ByVal box As ComboBox) As Integer
            Dim index As Object = Nothing
            If newIndexes.TryGetValue(box, index) Then Return CInt(index)
            Return -1
        End Function
        <Extension()>
        Public Sub SetItemData(ByVal box As ComboBox, ByVal index As Integer, ByVal data As Integer)
            itemData.GetOrCreateValue(box)(box.Items(index)) = data
        End Sub
    End Module
End Namespace
