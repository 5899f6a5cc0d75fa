Namespace Global.InformationSecurityDefense

    Public Class Defense_XSS

        Public Shared Function XSSHtmlEncode(ByVal parText As String, ByVal parMode As Integer) As String
            ' Nothing stays Nothing. Other text goes through HttpUtility.HtmlEncode, which encodes
            ' markup characters, ampersands and quotes.
            If parText Is Nothing Then Return Nothing
            Return HttpUtility.HtmlEncode(parText)
        End Function

        ''' <summary>Encodes only the markup brackets: SQL quotes stay as they are.</summary>
        Public Shared Function XSSHtmlEncodeV1(ByVal parText As String) As String
            If parText Is Nothing Then Return Nothing
            ' Only < and > are replaced and & is left, so "<b>" gives "&lt;b&gt;" while "a&b"
            ' stays "a&b".
            Return parText.Replace("<", "&lt;").Replace(">", "&gt;")
        End Function

        ''' <summary>A copy of the table with every text cell encoded.</summary>
        Public Shared Function XSSHtmlEncode_DT(ByVal parDT As DataTable, ByVal parMode As Integer) As DataTable
            If parDT Is Nothing Then Return Nothing
            ' Works on a copy, so the caller's table keeps its values. Only String columns holding
            ' a value are encoded, and AcceptChanges marks the copy's rows Unchanged.
            Dim objDT As DataTable = parDT.Copy()
            For Each objRow As DataRow In objDT.Rows
                For Each objCol As DataColumn In objDT.Columns
                    If objCol.DataType Is GetType(String) AndAlso Not objRow.IsNull(objCol) Then
                        objRow(objCol) = XSSHtmlEncode(objRow(objCol), parMode)
                    End If
                Next
            Next
            objDT.AcceptChanges()
            Return objDT
        End Function
    End Class
End Namespace
