Namespace Global.MyExtensionsTools

    ''' <summary>Dates between the western form (2026/03/05) and the ROC form (115/03/05).</summary>
    Public Module ExtenDate

        Public Function ToMyChineseDate(ByVal parDate As String) As String
            Dim dtmDate As Date
            If Not Date.TryParse(parDate & "", dtmDate) Then Return parDate & ""
            ' The ROC year is the western year minus 1911, so 2026/03/05 gives 115/03/05. Text
            ' that Date.TryParse cannot read comes back unchanged, and Nothing comes back as "".
            Return (dtmDate.Year - 1911) & dtmDate.ToString("/MM/dd")
        End Function

        Public Function ToMyWesternDate(ByVal parDate As String) As String
            Dim aryPart() As String = (parDate & "").Trim().Split("/"c)
            ' The text must split into exactly three parts, otherwise the result is ""; 115/03/05
            ' gives 2026/03/05. Val reads a non-numeric part as 0, and New Date then throws for a
            ' month or day of 0.
            If aryPart.Length <> 3 Then Return ""
            Return New Date(Val(aryPart(0)) + 1911, Val(aryPart(1)), Val(aryPart(2))).ToString("yyyy/MM/dd")
        End Function
    End Module

    Public Module ExtenBoolean
        ''' <summary>"1", "Y" and "True" are true.</summary>
        Public Function ToMyBoolean(ByVal parValue As String) As Boolean
            ' The value is trimmed and compared without regard to case, so " true " counts.
            ' Nothing and any other text give False.
            Select Case (parValue & "").Trim().ToUpper()
                Case "1", "Y", "TRUE"
                    Return True
            End Select
            Return False
        End Function
    End Module

    Public Module ExtenNum
        Public Function ToMyInteger(ByVal parValue As String) As Integer
            ' CInt rounds half to even, so "2.5" gives 2, and it throws OverflowException past
            ' Integer's range.
            Return CInt(ToMyNumberNonFormat(parValue))
        End Function

        ''' <summary>"1,234" gives 1234.</summary>
        Public Function ToMyNumberNonFormat(ByVal parValue As String) As Decimal
            ' Commas are removed first because Val stops at the first character it cannot read:
            ' "1,234" alone would give 1, and "12abc" gives 12.
            Return CDec(Val((parValue & "").Replace(",", "")))
        End Function
    End Module
End Namespace

Namespace Global.MyTools
    Public Class BooleanTool
        Public Shared Function BooleanToString(ByVal parValue As Boolean) As String
            ' ToMyBoolean reads "1" back as True.
            Return If(parValue, "1", "0")
        End Function
    End Class
End Namespace
