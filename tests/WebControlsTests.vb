''' <summary>
''' Checks helpers that fill and read ASP.NET list controls, parse position strings, send an HTTP
''' request, map a file path to a web URL and move values between a DataSet and page controls.
''' </summary>
Public Class WebControlsTests

    <Fact>
    Public Sub ListsFormsAndControls()
        Dim ddl As New System.Web.UI.WebControls.DropDownList()
        ' Three values give four items and green sits at index 2, so one extra item comes first.
        MList.FillDropDownByFullString(ddl, "red~green~blue", "~", False, True)
        Assert.Equal(4, ddl.Items.Count)
        Assert.Equal(2, MList.GetListIndexByText(ddl, "green"))
        Dim chk As New System.Web.UI.WebControls.CheckBoxList()
        chk.Items.Add("a") : chk.Items.Add("b") : chk.Items.Add("bc")
        ' Checked items match whole texts, so b stays unchecked although bc is listed.
        MList.SetChecked(chk, "a;bc")
        Assert.Equal("a;bc", MList.GetChecked(chk))
        Dim iLeft, iTop, iWidth, iHeight As Integer
        MControlsAndObjects.ParseLeftTopWidthHeight("*10,20,300,40", iLeft, iTop, iWidth, iHeight)
        Assert.Equal({10, 20, 300, 40}, {iLeft, iTop, iWidth, iHeight})
        ' Missing width and height come back as -1; a leading asterisk, as above, is skipped.
        MControlsAndObjects.ParseLeftTopWidthHeight("10,20", iLeft, iTop, iWidth, iHeight)
        Assert.Equal({10, 20, -1, -1}, {iLeft, iTop, iWidth, iHeight})
        Dim oFirst As Object = Nothing, oSecond As Object = Nothing
        MControlsAndObjects.SplitIntoVariables("x;y", ";", oFirst, oSecond)
        Assert.Equal("x y", oFirst & " " & oSecond)
        Using oGateway As New SmsGateway("http://127.0.0.1:2526/")
            ' A request of a URL alone is sent as GET.
            Assert.Equal("1001=accepted", CymeVia.MControlsAndObjects.DoHttpRequest("http://127.0.0.1:2526/?user=demo&pass=1&phone=79990000001&text=Hi"))
        End Using
        ' Only the file name is kept and appended to the folder's path below wwwroot.
        Assert.Equal("/app/files/doc.txt", MWeb.TranslateToWebUrl("C:\inetpub\wwwroot\app\files", "C:\temp\doc.txt"))
        Dim oPage As New System.Web.UI.Page()
        Dim lbl As New System.Web.UI.WebControls.Label() With {.ID = "lblTitle"}
        oPage.Controls.Add(lbl)
        Dim ds As New DataSet()
        ds.ExtendedProperties("Title") = "Заказы"
        MXml.FillFormByDataSet(oPage, ds)
        Assert.Equal("Заказы", lbl.Text)
        Dim pnl As New System.Web.UI.WebControls.Panel()
        pnl.Controls.Add(New System.Web.UI.WebControls.CheckBox() With {.ID = "chkActive", .Checked = True})
        ' The CheckBox ID loses its chk prefix to give the column name, and the value is the text
        ' True.
        Assert.Equal("True", MDetails.BuildDatasetByControls(pnl).Tables(0).Rows(0)("Active"))
    End Sub

End Class
