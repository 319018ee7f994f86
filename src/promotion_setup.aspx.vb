Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports ClsPromotions.ClsPromotion
Imports BackOfficeClass.Configuration
Imports POSMySQL.GlobalFunctions
Imports System.Data
Imports System.Globalization
Imports pRoMiSeLanguage
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Lists promotion price groups in the Result grid, filtered by the ddlActivated value, and lets
''' the user delete, activate or deactivate them or open popups to edit their settings. Page_Load
''' checks the login and a session token, opens the connection that every handler shares, loads the
''' language texts through SetLanguage, and on a postback may first carry out a delete or activation
''' named in the query string. Labels must be filled before any binding, because Result_RowDataBound
''' copies the lb1 to lb6 texts into each row's links. ViewReport resets Index before each bind, and
''' Result_RowDataBound numbers the rows from it; Result_RowCommand uses that number to find a row's
''' data key. Page_Unload closes the shared connection at the end of each request.
''' </summary>
Public Class Promotions_Promotion_Setup
    Inherits System.Web.UI.Page

    Protected WithEvents lb99 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lb1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lb2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lb3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lb4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lb5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lb6 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lb0 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents hpPromotion As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents ddlActivated As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Result As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents errorMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents updateMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents PromotionSetup As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents LangList As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Shared by every handler in the request; Page_Load replaces it with EstablishConnection and
    ''' Page_Unload closes it.
    ''' </summary>
    Dim objCnn As New MySqlConnection
    Dim objDB As New CDBUtil
    Dim INVC As CultureInfo
    ''' <summary>
    ''' Row counter. ViewReport sets it to 0 and Result_RowDataBound adds 1 per data row, so each
    ''' row's buttons carry their zero-based position on the current page; the third row gets "2".
    ''' </summary>
    Dim Index As Integer = 0
    Dim i, z As Integer
    Dim Util As New UtilityFunction
    Dim getPageText As New DefaultText
    Dim arrText() As String
    Dim getInfo As New CCategory
    Dim DateTimeUtil As New MyDateTime
    Dim getProp As New CPreferences
    Dim FormatDocNumber As New FormatText

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If User.Identity.IsAuthenticated Then
            ' The token is created once per session and written to ViewState on every render; a
            ' postback whose ViewState token differs from the session's throws before the Try, so
            ' it is not shown in errorMsg.
            If Session("Token") Is Nothing Then Session("Token") = Guid.NewGuid.ToString
            If IsPostBack AndAlso ViewState("Token") <> Session("Token") Then Throw New InvalidOperationException("The page was not posted from this session.")
            ViewState("Token") = Session("Token")
            Try
                ' Opened first because PropertyInfo, GetCultureByLangID, GetLang and ViewReport
                ' all use this connection.
                objCnn = objDB.EstablishConnection
                Dim DCurrency As DataTable = getProp.PropertyInfo(1, objCnn)

                Dim INVC As String
                ' ToLangID is taken only when numeric, and it replaces the session language for
                ' this request and later ones.
                If Not Request.QueryString("ToLangID") Is Nothing AndAlso IsNumeric(Request.QueryString("ToLangID")) Then
                    Session("LangID") = Request.QueryString("ToLangID")
                End If

                INVC = Util.GetCultureByLangID(Session("LangID"), objCnn)
                Dim FileName As String = System.IO.Path.GetFileName(Request.ServerVariables("SCRIPT_NAME"))
                ' The form then posts to the bare file name, so the next postback carries no
                ' action, PriceGroupID or ChangeActivateValue and does not repeat the delete or
                ' activation.
                If Not Request.QueryString("action") Is Nothing Then PromotionSetup.Action = FileName
                Dim strTmp As String = ""
                Dim dtLangText As DataTable
                Dim dtPage As DataTable
                ' The page URL passed in keeps the ID, Order and GroupID query values; LangList
                ' then shows whatever strTmp holds after the call.
                dtLangText = getProp.GetLang(strTmp, dtPage, FileName & "?ID=" & Request.QueryString("ID") & "&Order=" & _
                Request.QueryString("Order") & "&GroupID=" & Request.QueryString("GroupID"), 0, 1, -1, Request, objCnn)

                Dim SessionLang As String = "lang" & Session("LangID").ToString
                LangList.Text = strTmp

                ' Runs before any ViewReport call so the lb texts exist when Result_RowDataBound
                ' builds row links.
                SetLanguage()
                ' Reached when a row's activation link posts back to its PostBackUrl. Activation
                ' also needs a numeric ChangeActivateValue; any other action value does nothing
                ' here.
                If IsPostBack AndAlso IsNumeric(Request.QueryString("PriceGroupID")) Then
                    If (Request.QueryString("action") = "delete") Then
                        DeletePromotion(objCnn, objDB, CInt(Request.QueryString("PriceGroupID")))
                        ViewReport()
                    ElseIf ((Request.QueryString("action") = "activation") And IsNumeric(Request.QueryString("ChangeActivateValue"))) Then
                        ActivatePromotion(objCnn, objDB, CInt(Request.QueryString("PriceGroupID")), CInt(Request.QueryString("ChangeActivateValue")))
                        ViewReport()
                    Else
                    End If
                End If
                ' Only the first GET binds here; postbacks are rebound by the action branches
                ' above or by the event handlers.
                If Not Page.IsPostBack Then
                    ViewReport()
                End If
            Catch ex As Exception
                ' Any failure in loading, deleting or activating is shown as the exception message
                ' in errorMsg.
                errorMsg.InnerHtml = ex.Message
            End Try
        Else
            Response.Redirect("login.aspx")
        End If
    End Sub

    Protected Sub ddlActivated_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlActivated.SelectedIndexChanged
        ViewReport()
    End Sub

    ''' <summary>
    ''' Reads sections of Resources\Language02.xml for the session language: 999 for lb99, 1 for lb0
    ''' upward by position, 3 for grid headers, 22 for dropdown items and 33 for lb1 to lb6. The
    ''' outer Try stops at the first failure, leaving later sections at their markup text.
    ''' </summary>
    Sub SetLanguage()
        Try
            Dim LangInfo As New List(Of Language_Data)
            Dim LangFileName As String = "Language02.xml"
            Dim SourceLanguageFilePath As String = Request.PhysicalApplicationPath
            SourceLanguageFilePath = SourceLanguageFilePath & "\Resources\"
            SourceLanguageFilePath = SourceLanguageFilePath & LangFileName

            LangInfo = ListLangInfo(10001, 999, -1, Session("LangID"), SourceLanguageFilePath)
            lb99.Text = LangInfo(0).Lang
            LangInfo = ListLangInfo(10001, 1, -1, Session("LangID"), SourceLanguageFilePath)
            Dim Lang0 As Label
            ' Labels are found by the name "lb" plus the position. If no control has that name,
            ' the exception is swallowed and the loop moves to the next entry.
            For z = 0 To LangInfo.Count - 1
                Lang0 = CType(PromotionSetup.FindControl("lb" & z), Label)
                Try
                    Lang0.Text = LangInfo(z).Lang.ToString
                Catch ex As Exception
                End Try
            Next

            LangInfo = ListLangInfo(10001, 3, -1, Session("LangID"), SourceLanguageFilePath)
            Dim colField As System.Web.UI.WebControls.DataControlField
            ' Headers follow column position. A list shorter than the column count jumps to the
            ' outer Catch, which skips the dropdown texts and lb1 to lb6.
            For i As Integer = 0 To Result.Columns.Count - 1
                colField = Result.Columns(i)
                colField.HeaderText = LangInfo(i).Lang
            Next

            LangInfo = ListLangInfo(10001, 22, -1, Session("LangID"), SourceLanguageFilePath)
            ' Each item has its own Try, so a list longer than the dropdown does no harm.
            For z = 0 To LangInfo.Count - 1
                Try
                    ddlActivated.Items(z).Text = LangInfo(z).Lang.ToString
                Catch ex As Exception
                End Try
            Next

            ' Runs after the loop above, so section 33 texts take precedence for lb1 to lb6. lb1
            ' and lb2 become the activate and deactivate link text, and lb3, lb4, lb5 and lb6 the
            ' texts for the link-to, product, promotion-setting and apply-to-shop popups.
            LangInfo = ListLangInfo(10001, 33, -1, Session("LangID"), SourceLanguageFilePath)
            lb1.Text = LangInfo(0).Lang
            lb2.Text = LangInfo(1).Lang
            lb3.Text = LangInfo(2).Lang
            lb4.Text = LangInfo(3).Lang
            lb5.Text = LangInfo(4).Lang
            lb6.Text = LangInfo(5).Lang

        Catch ex As Exception
        End Try
    End Sub

    Function PrepareData(ByVal dtData As DataTable) As DataTable
        Dim dtReturnData As New DataTable
        Dim drReturnRow As DataRow
        Dim DayExpireDate As Date = Now.AddYears(0)
        Dim PriceToDate As Date
        dtReturnData.Clear()
        dtReturnData.TableName = "Promotions"
        dtReturnData.Columns.Add("PriceGroupID")
        dtReturnData.Columns.Add("PromotionPriceName")
        dtReturnData.Columns.Add("Status")
        dtReturnData.Columns.Add("Active")
        dtReturnData.Columns.Add("ActivePermission")
        dtReturnData.Columns.Add("AmountType")
        For i As Integer = 0 To dtData.Rows.Count - 1
            drReturnRow = dtReturnData.NewRow

            drReturnRow("PriceGroupID") = dtData.Rows(i).Item("PriceGroupID")
            drReturnRow("PromotionPriceName") = dtData.Rows(i).Item("PromotionPriceName")
            If (IsDate(dtData.Rows(i).Item("PriceToDate"))) Then
                PriceToDate = dtData.Rows(i).Item("PriceToDate")
                If PriceToDate < DayExpireDate.AddDays(0) Then
                    drReturnRow("Status") = "~/Images/expire.gif"
                Else
                    drReturnRow("Status") = dtData.Rows(i).Item("Status")
                End If
            Else
                drReturnRow("Status") = dtData.Rows(i).Item("Status")
            End If

            drReturnRow("Active") = dtData.Rows(i).Item("Active")
            drReturnRow("ActivePermission") = dtData.Rows(i).Item("ActivePermission")
            drReturnRow("AmountType") = dtData.Rows(i).Item("AmountType")

            dtReturnData.Rows.Add(drReturnRow)
        Next
        Return dtReturnData
    End Function

    ''' <summary>
    ''' Resets Index so the row numbers match the DataKeys of the page being bound. An empty result
    ''' is sent to ShowNoResultFound so the grid still renders.
    ''' </summary>
    Public Sub ViewReport()
        Dim dtPromotionPriceGroup As New DataTable
        Index = 0
        dtPromotionPriceGroup = GetPromotionPriceGroup(objCnn, objDB, ddlActivated.SelectedValue)
        If (dtPromotionPriceGroup.Rows.Count > 0) Then
            Result.DataSource = dtPromotionPriceGroup
            Result.DataBind()
        Else
            ShowNoResultFound(dtPromotionPriceGroup, Result)
        End If
    End Sub

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

    ''' <summary>
    ''' Rebinding after setting PageIndex numbers the rows from 0 again for the new page.
    ''' </summary>
    Protected Sub Result_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles Result.PageIndexChanging
        Result.PageIndex = e.NewPageIndex
        ViewReport()
    End Sub

    Protected Sub Result_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles Result.RowCommand
        Select Case e.CommandName
            Case "Deleted"
                ' CommandArgument holds the row position set in Result_RowDataBound; the data key
                ' at that position is parsed as the PriceGroupID.
                Dim row = Result.DataKeys(Integer.Parse(e.CommandArgument.ToString))
                Dim PriceGroupID As Integer = CInt(row.Value.ToString)
                DeletePromotion(objCnn, objDB, PriceGroupID)
                ViewReport()
            Case "ActivePro"
                ' Unlike the delete branch, the id and new value come from the request query
                ' string, not from the clicked row.
                Dim PriceGroupID As Integer = CInt(Request.QueryString("PriceGroupID"))
                ActivatePromotion(objCnn, objDB, PriceGroupID, CInt(Request.QueryString("ChangeActivateValue")))
                ViewReport()
            Case Else
        End Select
    End Sub

    Protected Sub Result_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles Result.RowDataBound
        If (e.Row.RowType = DataControlRowType.DataRow) Then
            ' The blank row that ShowNoResultFound adds has a DBNull PriceGroupID, so this check
            ' leaves it undecorated.
            If Not IsDBNull(DataBinder.Eval(e.Row.DataItem, "PriceGroupID")) Then
                ' AmountType picks the popups. 100 opens the commission product config with
                ' TypeID=100, and others open select_products with TypeID=2. For the setting link,
                ' 0 and 100 show N/A, 1 and 2 open select_products with TypeID=6, and 3 opens
                ' Promotion_Level. Any other value leaves the setting label unchanged.
                Dim PromoType As Integer = CInt(DataBinder.Eval(e.Row.DataItem, "AmountType"))
                Dim lbnActivePro As LinkButton
                lbnActivePro = CType(e.Row.Cells(0).FindControl("lbnActivePro"), LinkButton)
                Dim LnkDeleted As ImageButton
                LnkDeleted = CType(e.Row.Cells(0).FindControl("LnkDeleted"), ImageButton)
                Dim LnkEdit As ImageButton
                LnkEdit = CType(e.Row.Cells(0).FindControl("LnkEdit"), ImageButton)
                Dim lbStatus As Label
                lbStatus = CType(e.Row.Cells(0).FindControl("lbStatus"), Label)

                Dim lbPromoSetting As Label
                lbPromoSetting = CType(e.Row.Cells(0).FindControl("lbPromoSetting"), Label)
                Dim lbApplyShop As Label
                lbApplyShop = CType(e.Row.Cells(0).FindControl("lbApplyShop"), Label)
                Dim lbLinkTo As Label
                lbLinkTo = CType(e.Row.Cells(0).FindControl("lbLinkTo"), Label)
                Dim lbProductSetting As Label
                lbProductSetting = CType(e.Row.Cells(0).FindControl("lbProductSetting"), Label)

                Dim Activated As Integer = 0
                Activated = CInt(DataBinder.Eval(e.Row.DataItem, "Activated"))

                ' Only the date part is compared: a PriceToDate of yesterday shows a red "Expired"
                ' whatever Activated is. Otherwise Activated 1 shows the check image and 0 the
                ' cross, and other values leave lbStatus as it is.
                If IsDate(DataBinder.Eval(e.Row.DataItem, "PriceToDate")) Then
                    Dim PriceToDate As Date
                    PriceToDate = CDate(DataBinder.Eval(e.Row.DataItem, "PriceToDate"))
                    If PriceToDate < Today.Date Then
                        lbStatus.ForeColor = Drawing.Color.Red
                        lbStatus.Text = "Expired"
                    Else
                        If Activated = 1 Then
                            lbStatus.Text = "<img src=""../Images/checkbl.gif"" />"
                        ElseIf Activated = 0 Then
                            lbStatus.Text = "<img src=""../Images/crossbl.gif"" />"
                        End If
                    End If
                Else
                    If Activated = 1 Then
                        lbStatus.Text = "<img src=""../Images/checkbl.gif"" />"
                    ElseIf Activated = 0 Then
                        lbStatus.Text = "<img src=""../Images/crossbl.gif"" />"
                    End If
                End If
                ' Each popup is a javascript: link, and its text is the label text that
                ' SetLanguage set.
                lbApplyShop.Text = "<a href=""JavaScript: newWindow = window.open( '../Promotions/ApplyPromoToShop.aspx?PriceGroupID=" & _
                DataBinder.Eval(e.Row.DataItem, "PriceGroupID").ToString & "', '', 'width=900,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & lb6.Text & "</a>"

                If PromoType = 100 Then
                    lbProductSetting.Text = "<a href=""JavaScript: newWindow = window.open( '../Commission/config_products.aspx?LinkID=" & _
                            DataBinder.Eval(e.Row.DataItem, "PriceGroupID").ToString & "&TypeID=100&EditID=1', '', 'width=700,height=550,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & lb4.Text & "</a>"
                Else
                    lbProductSetting.Text = "<a href=""JavaScript: newWindow = window.open( '../Promotions/select_products.aspx?LinkID=" & _
                            DataBinder.Eval(e.Row.DataItem, "PriceGroupID").ToString & "&TypeID=2&EditID=1', '', 'width=700,height=550,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & lb4.Text & "</a>"
                End If

                If PromoType = 100 Or PromoType = 0 Then
                    lbPromoSetting.Text = "N/A"
                ElseIf PromoType = 1 Or PromoType = 2 Then
                    Dim PromoSetting As String = "<a href=""JavaScript: newWindow = window.open( '../Promotions/select_products.aspx?LinkID=" & _
                        DataBinder.Eval(e.Row.DataItem, "PriceGroupID").ToString & "&TypeID=6&EditID=1', '', 'width=700,height=550,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & lb5.Text & "</a>"
                    lbPromoSetting.Text = PromoSetting
                ElseIf PromoType = 3 Then
                    Dim PromoSetting As String = "<a href=""JavaScript: newWindow = window.open( '../Promotions/Promotion_Level.aspx?PriceGroupID=" & _
                   DataBinder.Eval(e.Row.DataItem, "PriceGroupID").ToString & _
                   "&NPromotionBaseOn=" & DataBinder.Eval(e.Row.DataItem, "NPromotionBaseOn").ToString & _
                   "', '', 'width=900,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & lb5.Text & "</a>"
                    lbPromoSetting.Text = PromoSetting
                End If

                ' Type 3 promotions open the link page with PromoType=2; all others use
                ' PromoType=1.
                If PromoType = 3 Then
                    lbLinkTo.Text = "<a href=""JavaScript: newWindow = window.open( '../Promotions/Promotion_link.aspx?LinkID=" & _
                            DataBinder.Eval(e.Row.DataItem, "PriceGroupID").ToString & "&PromoType=2 ', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=0' ); newWindow.focus()"">" & lb3.Text & "</a>"
                Else
                    lbLinkTo.Text = "<a href=""JavaScript: newWindow = window.open( '../Promotions/Promotion_link.aspx?LinkID=" & _
                            DataBinder.Eval(e.Row.DataItem, "PriceGroupID").ToString & "&PromoType=1', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=0' ); newWindow.focus()"">" & lb3.Text & "</a>"
                End If
                LnkEdit.PostBackUrl = "Promotion_Price_Edit.aspx?PriceGroupID=" & DataBinder.Eval(e.Row.DataItem, "PriceGroupID").ToString
                ' The name is JavaScript-encoded so that quotes in it don't break the confirm
                ' call; cancelling returns false and stops the postback.
                LnkDeleted.Attributes.Add("OnClick", "javascript:return confirm('Do you want to remove promotions : " + HttpUtility.JavaScriptStringEncode(DataBinder.Eval(e.Row.DataItem, "PromotionPriceName")) & "')")
                LnkDeleted.CommandName = "Deleted"
                ' Posts back to this page with the row's ActivePermission as ChangeActivateValue,
                ' which Page_Load's activation branch passes to ActivatePromotion.
                Dim strURLHttp As String = "promotion_setup.aspx?action=activation&PriceGroupID=" & DataBinder.Eval(e.Row.DataItem, "PriceGroupID").ToString & "&ChangeActivateValue=" & DataBinder.Eval(e.Row.DataItem, "ActivePermission").ToString
                lbnActivePro.PostBackUrl = strURLHttp

                ' Active rows offer the lb2 text and inactive rows the lb1 text; other Activated
                ' values keep the markup text.
                If Activated = 1 Then
                    lbnActivePro.Text = lb2.Text
                ElseIf Activated = 0 Then
                    lbnActivePro.Text = lb1.Text
                End If

                ' All three buttons share the row's page position, which Result_RowCommand turns
                ' into a DataKeys index.
                LnkDeleted.CommandArgument = Index.ToString
                LnkEdit.CommandArgument = Index.ToString
                lbnActivePro.CommandArgument = Index.ToString
                Index = Index + 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds one empty row to the caller's table and binds it so the grid renders its layout. That
    ''' row's cells are then replaced by a single centred red message cell.
    ''' </summary>
    Private Sub ShowNoResultFound(ByVal source As DataTable, ByVal gv As System.Web.UI.WebControls.GridView)
        source.Rows.Add(source.NewRow())
        gv.DataSource = source
        gv.DataBind()

        ' The span uses the declared column count, so the message cell covers every column.
        Dim TotalColumns As Integer = gv.Columns.Count
        gv.Rows(0).Cells.Clear()
        gv.Rows(0).Cells.Add(New TableCell)
        gv.Rows(0).Cells(0).ColumnSpan = TotalColumns
        gv.Rows(0).Cells(0).HorizontalAlign = HorizontalAlign.Center
        gv.Rows(0).Cells(0).ForeColor = Drawing.Color.Red
        gv.Rows(0).Cells(0).Text = "Not Found !!!"
    End Sub

End Class
