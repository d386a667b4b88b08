' Mono's HtmlSelect empties its items on DataBind even when it has no data source, where ASP.NET
' keeps them. Web.config's tagMapping makes every <select runat=server> one of these.
Public Class HtmlSelectKeepsItems
    Inherits System.Web.UI.HtmlControls.HtmlSelect

    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        Dim arrItems(Items.Count - 1) As System.Web.UI.WebControls.ListItem
        Items.CopyTo(arrItems, 0)
        MyBase.OnDataBinding(e)
        If DataSource Is Nothing AndAlso DataSourceID = "" Then Items.AddRange(arrItems)
    End Sub
End Class
