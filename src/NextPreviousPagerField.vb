' Changes the built-in next/previous pager output into button markup for the mobile page. After
' the base class builds its controls, each HyperLink is collected and marked as a button. Disabled
' links get the "ui-disabled" class, and links whose text matches the previous or next text get an
' up or down arrow icon. The container is then cleared and rebuilt as a "pager" div holding a
' horizontal control group of those links, and the pager is hidden when one page holds every row.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Public Class NextPreviousPagerField
    Inherits System.Web.UI.WebControls.NextPreviousPagerField

    Public Overrides Sub CreateDataPagers(container As System.Web.UI.WebControls.DataPagerFieldItem, startRowIndex As Integer, maximumRows As Integer, totalRowCount As Integer, fieldIndex As Integer)
        MyBase.CreateDataPagers(container, startRowIndex, maximumRows, totalRowCount, fieldIndex)
        Dim oContainer As HtmlGenericControl
        Dim oIconMap As New Dictionary(Of String, String)
        ' If PreviousPageText and NextPageText are equal, the second Add throws on the duplicate
        ' key.
        oIconMap.Add(Me.PreviousPageText, "arrow-u")
        oIconMap.Add(Me.NextPageText, "arrow-d")


        Dim oLinks As New List(Of Control)

        For Each control As Control In container.Controls

            ' The exact type comparison keeps only plain HyperLink controls; any other control the
            ' base class created is dropped when the container is cleared.
            If control.GetType() = GetType(HyperLink) Then

                Dim oLink As HyperLink = DirectCast(control, HyperLink)
                oLink.Attributes.Add("data-role", "button")

                If Not oLink.Enabled Then
                    ' Setting CssClass replaces any class already on the link.
                    oLink.CssClass = "ui-disabled"
                End If

                If oIconMap.ContainsKey(oLink.Text) Then
                    oLink.Attributes.Add("data-icon", oIconMap(oLink.Text))
                End If

                oLinks.Add(oLink)
            End If

        Next


        ' The container is cleared only after the loop, because changing Controls while iterating
        ' over it would fail.
        container.Controls.Clear()


        Dim oPagerContainer As New HtmlGenericControl("div")
        container.Controls.Add(oPagerContainer)
        oPagerContainer.Attributes.Add("class", "pager")

        oContainer = New HtmlGenericControl("div")
        oContainer.Attributes.Add("data-role", "controlgroup")
        oContainer.Attributes.Add("data-type", "horizontal")
        oPagerContainer.Controls.Add(oContainer)

        For Each oControl In oLinks
            oContainer.Controls.Add(oControl)
        Next
        ' For example, PageSize 10 with 10 rows hides the pager and 11 rows shows it.
        Me.DataPager.Visible = Me.DataPager.PageSize < Me.DataPager.TotalRowCount
    End Sub
End Class
