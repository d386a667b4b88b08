' Mono's HtmlSelect empties its items on DataBind even when it has no data source, where ASP.NET
' keeps them. Markup uses this select where the code fills a select by hand and then binds it.
Public Class HtmlSelectKeepsItems
    Inherits System.Web.UI.HtmlControls.HtmlSelect

    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        Dim arrItems(Items.Count - 1) As System.Web.UI.WebControls.ListItem
        Items.CopyTo(arrItems, 0)
        MyBase.OnDataBinding(e)
        If DataSource Is Nothing AndAlso DataSourceID = "" Then Items.AddRange(arrItems)
    End Sub
End Class
