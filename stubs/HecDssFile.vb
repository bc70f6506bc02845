' Compile skeleton; replaced by the HEC-DSS stand-in.
Namespace HecLib
    Public Class HecDssFile : Implements IDisposable
        Public Property SuppressErrors As Boolean
        Public Function Ifltab() As Integer()
            Return New Integer(0) {}
        End Function
        Public Function ZOPEN(path As String) As Integer
            Return 0
        End Function
        Public Sub ZCLOSE()
        End Sub
        Public Sub ZSET(a As String, b As String)
        End Sub
        Public Sub ZINQIR(what As String, ByRef text As String, ByRef n As Integer)
        End Sub
        Public Sub ZSRTS(path As String, start As Date, values As Single(), units As String, type As String, plan As Integer, ByRef status As Integer)
        End Sub
        Public Function ZRRTS(path As String, start As Date, ByRef values As Single(), ByRef units As String, ByRef type As String, plan As Integer, ByRef status As Integer) As Integer
            Return 0
        End Function
        Public Function ZRRTSD(path As String, start As Date, ByRef values As Double(), ByRef units As String, ByRef type As String, plan As Integer, ByRef status As Integer) As Integer
            Return 0
        End Function
        Public Sub ZSPD(path As String, nOrd As Integer, nCurves As Integer, iHoriz As Integer, c1Units As String, c1Type As String, c2Units As String, c2Type As String, values As Single(), labels As String(), plan As Integer, ByRef status As Integer)
        End Sub
        Public Sub ZRPDD(path As String, ByRef nOrd As Integer, ByRef nCurve As Integer, ByRef iHoriz As Integer, ByRef c1Units As String, ByRef c1Type As String, ByRef c2Units As String, ByRef c2Type As String, ByRef values As Double(), ByRef labels As String(), ByRef plan As Integer, ByRef status As Integer)
        End Sub
        Public Function ZDTYPE(path As String) As Boolean
            Return False
        End Function
        Public Sub ZDELET(path As String)
        End Sub
        Public Sub MakeCat(dscPath As String)
        End Sub
        Public Function FormPathname(parts As Object) As String
            Return ""
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
