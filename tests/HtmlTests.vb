''' <summary>
''' Checks the HTML helpers against a small in-memory table: header captions from a mapping,
''' escaping of cell text and colouring of cells by a rule held in the session. It also checks the
''' same rule on bound DataGrid rows, select options and a generated script.
''' </summary>
Public Class HtmlTests

    <Fact>
    Public Sub TableHtmlColouringAndScript()
        Dim oSession = WebContext.NewSession()
        Dim dt As New DataTable("Orders")
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Qty", GetType(Integer))
        dt.Rows.Add("a<b", 3)
        dt.Rows.Add("c", 7)
        ' The rule reads field|operator|value|property|colour and is keyed by the table's name.
        ' Colour 255 renders as rgb(255,0,0), so only the row with Qty 7, which is above 5, is
        ' painted.
        oSession("Orders.Colorize") = "Qty|>|5|BackColor|255"
        Dim sHtml As String = MHtml.GetTableHtmlByDataTable(dt, "Name=Название|Qty=Кол-во")
        Assert.Contains(">Название</a>", sHtml)
        Assert.Contains(">a&lt;b</td>", sHtml)
        Assert.Contains("Style='background-color: rgb(255,0,0)'>7</td>", sHtml)
        Assert.DoesNotContain("Style='background-color: rgb(255,0,0)'>3</td>", sHtml)
        ' A clone has the columns but no rows, and yields no markup at all.
        Assert.Equal("", MHtml.GetTableHtmlByDataTable(dt.Clone(), ""))
        Dim grd As New System.Web.UI.WebControls.DataGrid() With {.DataSource = dt}
        grd.DataBind()
        For Each oItem As System.Web.UI.WebControls.DataGridItem In grd.Items
            MColorize.DoColorize("Qty|>|5|BackColor|255", "Name|String|0~Qty|Int32|1", New System.Web.UI.WebControls.DataGridItemEventArgs(oItem))
        Next
        Assert.Equal({System.Drawing.Color.Empty, System.Drawing.Color.Red}, {grd.Items(0).BackColor, grd.Items(1).BackColor})
        Dim sSelect As String = MHtml.GetHtmlForSelectElement("sel", "2", "C", "", "", "1|One", "2|Two")
        Assert.Contains("<option selected value=""2"">Two</option>", sSelect)
        Assert.Contains("<option value=""1"">One</option>", sSelect)
        Assert.Contains("getElementById('lstX')", MJavaScript.GetAddItemJsCode("lstX"))
    End Sub

End Class
