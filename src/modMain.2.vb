Module modMain
    Public Const DEBUG_MODE As Boolean = True
    Public Const DEBUG_CONSOLE As Boolean = False

    Public Enum enuIndexDate
        entDate
        DayOfYear
        WaterYear
    End Enum

   

    Public mobjEvents As Object

    Public Function StrToDate(ByVal datetext As String) As Date
        Dim findex As Integer
        Dim tmodlen As Integer
        Dim tdatetext As String
        ' A string without a slash gives -1 here.
        findex = datetext.IndexOf("/")
        tmodlen = datetext.Length
        If tmodlen <> 7 Then
            tdatetext = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.StrDup(2, "0") & datetext.Substring(0, findex), 2) & "/" & Microsoft.VisualBasic.Right(Microsoft.VisualBasic.StrDup(2, "0") & datetext.Substring(findex + 1), 2) & "/" & datetext.Substring(tmodlen - 4)
        Else
            ' A 7-character input only gets a leading "0" and is then handed to DateValue
            ' unchanged.
            tdatetext = "0" & datetext
        End If
        ' DateValue reads the text by the current culture's date order.
        StrToDate = DateValue(tdatetext)
    End Function


    Public Enum enuTsUnitType
        tsFlow
        tsVolume
        tsSediment
        tsCustom
        tsSedVol
    End Enum

    ''' <summary>
    ''' The leap day is looked up in the calendar year after the given number, so water year N runs
    ''' from October of N to September of N+1.
    ''' </summary>
    Public Function IsLeapYear(ByRef intWaterYear As Integer) As Boolean
        Dim intDivInto As Integer
        intDivInto = intWaterYear + 1
        IsLeapYear = System.DateTime.IsLeapYear(intDivInto)
    End Function

    ''' <summary>
    ''' intMonth is a water-year month with 1 = October, so 5 is February. Values outside 1 to 12
    ''' return 0.
    ''' </summary>
    Public Function DaysIn(ByVal intMonth As Integer, ByVal blnIsLeapYear As Boolean) As Integer
        Select Case intMonth
            Case 2, 7, 9, 12
                DaysIn = 30
            Case 1, 3, 4, 6, 8, 10, 11
                DaysIn = 31
            Case 5
                If blnIsLeapYear Then
                    DaysIn = 29
                Else
                    DaysIn = 28
                End If
        End Select
    End Function

End Module
