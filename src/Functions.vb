''' <summary>
''' Formats a count with the matching Russian form of the word for points, and passes Val through to
''' the runtime's Conversion.Val.
''' </summary>
Friend Module Functions

    Public Function Val(ByVal src As String) As Double
        Return Conversion.Val(src)
    End Function

    Public Function Bals(cnt As Double) As String
        Dim result As String = CStr(cnt)

        ' Counts whose last two digits are 11 to 19 always take the plural form; otherwise the
        ' last character picks it, so 21 gives балл and 23 gives балла.
        If cnt Mod 100 >= 11 And cnt Mod 100 <= 19 Then
            result &= " баллов"
        Else
            If result.EndsWith("1") Then
                result &= " балл"
            ElseIf result.EndsWith("2") Or result.EndsWith("3") Or result.EndsWith("4") Then
                result &= " балла"
            Else
                result &= " баллов"
            End If
        End If

        Return result
    End Function

End Module
