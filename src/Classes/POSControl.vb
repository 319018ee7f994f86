Namespace POSMySQL.POSControl

    Public Class CDBUtil
        Public Function EstablishConnection() As MySqlConnection
            ' The connection is returned already open because the callers run ExecuteNonQuery and
            ' ExecuteScalar on it, which need an open connection. Closing it is left to the
            ' caller.
            Dim objCnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("POSConnection").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        Public Function List(ByVal objCmd As MySqlCommand) As DataTable
            Dim dtData As New DataTable
            Dim objAdapter As New MySqlDataAdapter(objCmd)
            ' Fill runs the command's SELECT on the command's own connection. With no matching
            ' rows, the table still gets its columns but no rows.
            objAdapter.Fill(dtData)
            Return dtData
        End Function
    End Class

    Public Class CPreferences
        Dim objDB As New CDBUtil

        Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Dim objCmd As New MySqlCommand("SELECT * FROM property WHERE PropertyID = @PropertyID", objCnn)
            objCmd.Parameters.AddWithValue("@PropertyID", PropertyID)
            Return objDB.List(objCmd)
        End Function

        ' Returns the languages and writes into strTmp one link a language: URL with its ToLangID.
        ' dtPage and the three numbers are not used by the pages here.
        Public Function GetLang(ByRef strTmp As String, ByRef dtPage As DataTable, ByVal URL As String, ByVal PageID As Integer, _
        ByVal ShowType As Integer, ByVal SelectedLangID As Integer, ByVal Request As HttpRequest, ByVal objCnn As MySqlConnection) As DataTable
            ' Rows come in LangID order, so the links appear in that order.
            Dim dtLang As DataTable = objDB.List(New MySqlCommand("SELECT LangID, LangName FROM languages ORDER BY LangID", objCnn))
            strTmp = ""
            For Each drLang As DataRow In dtLang.Rows
                ' URL must already carry a query string, since '&ToLangID=' is appended with no
                ' '?'. The whole href is attribute-encoded, so for URL 'page.aspx?a=1' and LangID
                ' 2 the markup reads page.aspx?a=1&amp;ToLangID=2.
                strTmp = strTmp & "<a href=""" & HttpUtility.HtmlAttributeEncode(URL & "&ToLangID=" & drLang("LangID").ToString) & """>" & _
                HttpUtility.HtmlEncode(drLang("LangName").ToString) & "</a> "
            Next
            Return dtLang
        End Function
    End Class

    Public Class UtilityFunction
        Public Function GetCultureByLangID(ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String
            Dim objCmd As New MySqlCommand("SELECT Culture FROM languages WHERE LangID = @LangID", objCnn)
            objCmd.Parameters.AddWithValue("@LangID", LangID)
            ' ExecuteScalar reads the first column of the first row, giving one Culture string for
            ' the LangID.
            Return CStr(objCmd.ExecuteScalar())
        End Function
    End Class

    Public Class DefaultText
    End Class

    Public Class CCategory
    End Class

    Public Class MyDateTime
    End Class

    Public Class FormatText
    End Class

End Namespace
