' Drives the promotion setup page as ./run.sh serves it (nginx, the FastCGI server, MariaDB loaded from db/schema.sql),
' signed in through the sign-in stand-in. Tests that change data put it back as db/schema.sql left it.
Public Class PromotionSetupTests
    Const Site As String = "http://127.0.0.1:8080/"
    Const Db As String = "Server=127.0.0.1;Port=3307;Database=pos;Uid=pos;Pwd=pos;SslMode=None;CharSet=utf8mb4"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own cookies and its own
    ''' sign-in from New. Redirects are followed, so the sign-in post ends on the page it redirects
    ''' to.
    ''' </summary>
    Dim Client As HttpClient = NewClient(True)

    Sub New()
        ' The sign-in page is fetched first so that its hidden state fields go with the post. The
        ' auth cookie then stays in Client's cookie container.
        PostBack("login.aspx", GetPage("login.aspx"), "UserName", "admin", "Password", "promo123", "SignIn", "Sign in")
    End Sub

    Shared Function NewClient(ByVal Redirects As Boolean) As HttpClient
        ' With AllowAutoRedirect off, a test sees the 302 and its Location rather than the page it
        ' leads to.
        Dim Handler As New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = Redirects}
        Return New HttpClient(Handler) With {.BaseAddress = New Uri(Site)}
    End Function

    Function GetPage(ByVal Url As String) As String
        Return Client.GetStringAsync(Url).Result
    End Function

    ' Posts the page's form back with its hidden fields, Fields giving names and values in turn.
    Function PostBack(ByVal Url As String, ByVal Page As String, ByVal ParamArray Fields() As String) As String
        Dim Form As New Dictionary(Of String, String)
        ' The pattern needs the attributes in the order type, name, id, value, so a hidden input
        ' rendered otherwise is left out. Values are decoded because FormUrlEncodedContent encodes
        ' them again.
        For Each m As Match In Regex.Matches(Page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            Form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' Pairs are applied after the hidden fields, so an __EVENTTARGET given here replaces the
        ' page's own. An odd count throws on Fields(i + 1).
        For i As Integer = 0 To Fields.Length - 1 Step 2
            Form(Fields(i)) = Fields(i + 1)
        Next
        Dim Response = Client.PostAsync(Url, New FormUrlEncodedContent(Form)).Result
        Return Response.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
    End Function

    Shared Function Sql(ByVal Query As String) As Object
        Using Cnn As New MySqlConnection(Db)
            Cnn.Open()
            ' The scalar keeps the provider's type: COUNT(*) comes back as a Long (hence 0L in the
            ' asserts), and GROUP_CONCAT comes back as text such as "2,4".
            Return New MySqlCommand(Query, Cnn).ExecuteScalar()
        End Using
    End Function

    Shared Function Names(ByVal Page As String) As String()
        ' Only rows whose first cell is a td count, so the header row of th cells is skipped.
        Return Regex.Matches(Page, "<tr>\s*<td>([^<]*)</td>").Cast(Of Match).Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    Shared Function Row(ByVal Page As String, ByVal Name As String) As String
        ' The lazy .*? with Singleline stops at the first </tr> after the name, so the match
        ' covers just that row. An absent name gives an empty string, and any Contains on it
        ' fails.
        Return Regex.Match(Page, "<tr>\s*<td>" & Regex.Escape(Name) & "</td>.*?</tr>", RegexOptions.Singleline).Value
    End Function

    Shared Function FormAction(ByVal Page As String) As String
        ' The action is decoded because its & is rendered as &amp; in the markup.
        Return WebUtility.HtmlDecode(Regex.Match(Page, "<form [^>]*action=""([^""]*)""").Groups(1).Value)
    End Function

    Shared Function Choose(ByVal Value As String) As String()
        ' Naming the dropdown as __EVENTTARGET mimics its auto-postback, and the second pair picks
        ' the filter: 1 activated, 0 deactivated.
        Return {"__EVENTTARGET", "ddlActivated", "ddlActivated", Value}
    End Function

    <Fact> Sub OnlyASignedInUserSeesThePage()
        ' A fresh client with no auth cookie gets a 302 to the sign-in page, while the signed-in
        ' Client gets the page itself.
        Dim Response = NewClient(False).GetAsync("promotion_setup.aspx").Result
        Assert.Equal(HttpStatusCode.Found, Response.StatusCode)
        Assert.EndsWith("login.aspx", Response.Headers.Location.ToString)
        Assert.Contains("<span id=""lb99"">Promotion Setup</span>", GetPage("promotion_setup.aspx"))
    End Sub

    <Fact> Sub ListShowsStatusCaptionAndLinksOfEachPromotion()
        Dim Page = GetPage("promotion_setup.aspx")
        Dim Lunch = Row(Page, "Set Lunch"), Member = Row(Page, "Member 20 Off"), Buy = Row(Page, "Buy 2 Get 1")
        Dim Staff = Row(Page, "Staff Commission"), Happy = Row(Page, "Happy Hour 10%")
        Assert.Contains("checkbl.gif", Lunch) : Assert.Contains(">Deactivate</a>", Lunch) : Assert.Contains(">N/A<", Lunch)
        Assert.Contains("crossbl.gif", Member) : Assert.Contains(">Activate</a>", Member)
        Assert.Contains("select_products.aspx?LinkID=3&TypeID=6", Member) : Assert.Contains("PromoType=1'", Member)
        Assert.Contains("checkbl.gif", Happy)
        Assert.Contains("Promotion_Level.aspx?PriceGroupID=4&NPromotionBaseOn=2", Buy) : Assert.Contains("PromoType=2 '", Buy)
        Assert.Contains("config_products.aspx?LinkID=5&TypeID=100", Staff) : Assert.Contains(">N/A<", Staff)
        Assert.Contains("select_products.aspx?LinkID=1&TypeID=2", Lunch)
    End Sub

    <Fact> Sub DropdownShowsOnlyActivatedOrDeactivated()
        Dim Page = GetPage("promotion_setup.aspx")
        ' Both posts reuse the first page's hidden state, so each is one filter change from the
        ' default view, and names come in PriceGroupID order.
        Assert.Equal({"Set Lunch", "Happy Hour 10%", "Buy 2 Get 1", "New Year Sale"}, Names(PostBack("promotion_setup.aspx", Page, Choose("1"))))
        Assert.Equal({"Member 20 Off", "Staff Commission", "Weekend Drinks"}, Names(PostBack("promotion_setup.aspx", Page, Choose("0"))))
    End Sub

    <Fact> Sub NextPageShowsTheRestWithTheirStatus()
        Dim Page = GetPage("promotion_setup.aspx")
        ' Seven promotions are not deleted (four activated, three not) and the first page shows
        ' five, so page 2 holds the last two.
        Assert.Equal(5, Names(Page).Length)
        ' 'Page$2' is the GridView pager's event argument, with the grid Result as the target.
        Page = PostBack("promotion_setup.aspx", Page, "__EVENTTARGET", "Result", "__EVENTARGUMENT", "Page$2")
        Assert.Equal({"New Year Sale", "Weekend Drinks"}, Names(Page))
        Assert.Contains(">Expired</span>", Row(Page, "New Year Sale"))
    End Sub

    <Fact> Sub DeleteRemovesThatPromotionOnly()
        Try
            Sql("UPDATE promotionpricegroup SET PromotionPriceName = 'Chef''s Lunch' WHERE PriceGroupID = 1")
            Dim Page = GetPage("promotion_setup.aspx")
            Assert.Contains("confirm('Do you want to remove promotions : Chef\u0027s Lunch')", WebUtility.HtmlDecode(Page))
            ' The first data row is ctl02, so ctl03 is the second row, Happy Hour 10%
            ' (PriceGroupID 2). An image button posts its click as .x and .y.
            Page = PostBack("promotion_setup.aspx", Page, "Result$ctl03$LnkDeleted.x", "1", "Result$ctl03$LnkDeleted.y", "1")
            Assert.DoesNotContain("Happy Hour 10%", Names(Page))
            Assert.Equal("2", Sql("SELECT GROUP_CONCAT(PriceGroupID) FROM promotionpricegroup WHERE Deleted = 1"))
            ' A link alone deletes nothing, nor does the next postback of the page it opens.
            Page = GetPage("promotion_setup.aspx?action=delete&PriceGroupID=4")
            PostBack(FormAction(Page), Page, Choose("1"))
            Assert.Equal("2", Sql("SELECT GROUP_CONCAT(PriceGroupID) FROM promotionpricegroup WHERE Deleted = 1"))
            ' Only a postback whose own URL carries the action deletes; here it deletes
            ' PriceGroupID 4, Buy 2 Get 1.
            Page = PostBack("promotion_setup.aspx?action=delete&PriceGroupID=4", Page)
            Assert.DoesNotContain("Buy 2 Get 1", Names(Page))
            Assert.Equal("2,4", Sql("SELECT GROUP_CONCAT(PriceGroupID ORDER BY PriceGroupID) FROM promotionpricegroup WHERE Deleted = 1"))
        Finally
            ' This runs even when an assert fails: it clears every Deleted flag and puts the first
            ' row's name back.
            Sql("UPDATE promotionpricegroup SET Deleted = 0, PromotionPriceName = IF(PriceGroupID = 1, 'Set Lunch', PromotionPriceName)")
        End Try
    End Sub

    <Fact> Sub RowLinkActivatesAndDeactivatesThatPromotionOnly()
        Try
            Dim Page = GetPage("promotion_setup.aspx")
            Page = PostBack("promotion_setup.aspx", Page, Choose("0"))
            ' Member 20 Off (ID 3) is deactivated, so ActivePermission is 1 - 0 = 1 and its link
            ' carries ChangeActivateValue=1. The &amp; is decoded before the link is posted to.
            Dim Link = WebUtility.HtmlDecode(Regex.Match(Row(Page, "Member 20 Off"), "promotion_setup\.aspx\?action=activation[^&]*&amp;[^&]*&amp;ChangeActivateValue=\d").Value)
            Assert.EndsWith("PriceGroupID=3&ChangeActivateValue=1", Link)
            ' The list stays filtered to deactivated rows, so activating row 3 drops it and leaves
            ' IDs 5 and 7.
            Page = PostBack(Link, Page, "__EVENTTARGET", "Result$ctl02$lbnActivePro")
            Assert.Equal({"Staff Commission", "Weekend Drinks"}, Names(Page))
            Assert.Equal("3", Sql("SELECT GROUP_CONCAT(PriceGroupID) FROM promotionpricegroup WHERE PriceGroupID IN (3, 5, 7) AND Activated = 1"))
            ' The page it returns posts back without the action, and a row's delete button takes that row.
            Page = PostBack(FormAction(Page), Page, "Result$ctl02$LnkDeleted.x", "1", "Result$ctl02$LnkDeleted.y", "1")
            ' With row 3 gone, ctl02 is Staff Commission (5), so only Weekend Drinks stays and
            ' only 5 is flagged deleted.
            Assert.Equal({"Weekend Drinks"}, Names(Page))
            Assert.Equal("5", Sql("SELECT GROUP_CONCAT(PriceGroupID) FROM promotionpricegroup WHERE Deleted = 1"))
            Page = GetPage("promotion_setup.aspx")
            Assert.Contains("checkbl.gif", Row(Page, "Member 20 Off")) : Assert.Contains(">Deactivate</a>", Row(Page, "Member 20 Off"))
            ' A plain GET carrying the action changes nothing; row 3 keeps Activated = 1 until a
            ' postback goes to that URL.
            GetPage("promotion_setup.aspx?action=activation&PriceGroupID=3&ChangeActivateValue=0")
            Assert.Equal(1, Sql("SELECT Activated FROM promotionpricegroup WHERE PriceGroupID = 3"))
            Page = PostBack("promotion_setup.aspx?action=activation&PriceGroupID=3&ChangeActivateValue=0", Page)
            Assert.Equal(0, Sql("SELECT Activated FROM promotionpricegroup WHERE PriceGroupID = 3"))
            Assert.Contains("crossbl.gif", Row(Page, "Member 20 Off"))
        Finally
            ' IDs 3, 5 and 7 are the deactivated rows of the schema, so this restores both of
            ' their flags.
            Sql("UPDATE promotionpricegroup SET Activated = 0, Deleted = 0 WHERE PriceGroupID IN (3, 5, 7)")
        End Try
    End Sub

    <Fact> Sub SecondLanguageTurnsTheTexts()
        Dim Page = GetPage("promotion_setup.aspx?ToLangID=2")
        Assert.Contains("<span id=""lb99"">ตั้งค่าโปรโมชั่น</span>", Page)
        Assert.Contains("<span id=""lb0"">แสดง</span>", Page)
        Assert.Contains("<th scope=""col"">ชื่อโปรโมชั่น</th>", Page)
        Assert.Contains(">ทั้งหมด</option>", Page)
        Assert.Contains(">ปิดใช้</a>", Row(Page, "Set Lunch"))
        Assert.Contains("&amp;ToLangID=1"">English</a>", Page)
        Assert.Contains("&amp;ToLangID=2"">ไทย</a>", Page)
    End Sub

    <Fact> Sub FilterThatMatchesNothingSaysNotFound()
        Try
            ' Soft-deleting every deactivated row leaves the 0 filter with no rows to show.
            Sql("UPDATE promotionpricegroup SET Deleted = 1 WHERE Activated = 0")
            Dim Page = GetPage("promotion_setup.aspx")
            Page = PostBack("promotion_setup.aspx", Page, Choose("0"))
            Assert.Contains(">Not Found !!!</td>", Page)
            Assert.Empty(Names(Page))
        Finally
            Sql("UPDATE promotionpricegroup SET Deleted = 0")
        End Try
    End Sub

    <Fact> Sub ValuesThatAreNotNumbersChangeNothing()
        Dim Page = GetPage("promotion_setup.aspx")
        PostBack("promotion_setup.aspx?action=delete&PriceGroupID=x1", Page)
        PostBack("promotion_setup.aspx?action=activation&PriceGroupID=1&ChangeActivateValue=no", Page)
        ' A count of zero means the bad ID deleted nothing and the bad value left promotion 1
        ' activated.
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM promotionpricegroup WHERE Deleted = 1 OR (PriceGroupID = 1 AND Activated = 0)"))
        GetPage("promotion_setup.aspx?ToLangID=2")
        ' Once language 2 is chosen, a ToLangID that is not a number leaves it in place, so the
        ' title is still the one SecondLanguageTurnsTheTexts expects.
        Assert.Contains("ตั้งค่าโปรโมชั่น</span>", GetPage("promotion_setup.aspx?ToLangID=en"))
    End Sub
End Class
