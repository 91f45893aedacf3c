' Shows the inventory adjustment detail rows of one count session, picked by the query string, in
' a grid where users enter counted quantities and then post the whole session. Search turns the
' filter controls into a SQL criteria string and a keyword, puts them into the data source's
' select parameters and rebinds the grid. When a row's numeric box changes, its handler reads that
' row's keys and displayed stock and saves one detail through SaveAdjustmentEntry. Posting marks
' the session's details as posted, and bound rows that are already posted are disabled.
Imports BRALEVO.Helpers.Core
Imports Telerik.Web.UI
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class CycleCount
    Inherits RadAjaxPage

#Region " properties "
    ''' <summary>
    ''' Every filter, insert and post on the page is scoped by this value, which ValueOrDefault
    ''' reads with 0 as the default.
    ''' </summary>
    Public ReadOnly Property ISessionID As Integer
        Get
            Return ValueOrDefault(Request.QueryString("sessionid"), 0)
        End Get
    End Property
#End Region


#Region " page events "
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The first request binds once here, and postbacks rebind only through search, save or
        ' post.
        If Not IsPostBack Then
            Search()
        End If
    End Sub
#End Region

#Region " methods "
    Private Sub Search()
        Dim Keywords As String = ""
        ' The criteria always starts with the session filter, so each option appends " AND ...";
        ' for session 7, brand 3 and frozen checked it becomes
        ' "InventoryAdjustmentDetails.InventorySessionID = 7 AND Products.BrandID = 3 AND
        ' InventoryAdjustmentDetails.IsCounted = 1".
        Dim Criteria As String = "InventoryAdjustmentDetails.InventorySessionID = " & ISessionID

        'Check for Keywords
        If txtKeywords.Text.Length > 0 Then
            Keywords = txtKeywords.Text
        End If

        'Check if brand is selected
        If ddlBrands.SelectedIndex > 0 Then
            Criteria &= " AND Products.BrandID = " & ddlBrands.SelectedValue
        End If

        'Check if Is Frozen
        If chkFrozen.Checked Then
            Criteria &= " AND InventoryAdjustmentDetails.IsCounted = 1"
        End If

        'Check if is Processed
        If chkProcessed.Checked Then
            Criteria &= " AND InventoryAdjustmentDetails.IsPosted = 1"
        End If

        'Finally set the ODS defaults
        odsStock.SelectParameters("SearchFor").DefaultValue = Keywords
        odsStock.SelectParameters("Criteria").DefaultValue = Criteria
        'Now bind grid to the ODS
        rgProductInventory.DataBind()
    End Sub

    Public Sub txtFrozen_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' The sender is the numeric box inside a grid row, and its NamingContainer is that
            ' row.
            Dim txtFrozen As RadNumericTextBox = CType(sender, RadNumericTextBox)

            'get the row of the object that caused the event
            Dim rowItem As GridItem = CType(txtFrozen.NamingContainer, GridItem)
            ' Keys are read by the row's ItemIndex, so ProductID and DetailID must be listed as grid
            ' data keys.
            Dim ProductID As Integer = ValueOrDefault(rgProductInventory.MasterTableView.DataKeyValues(rowItem.ItemIndex)("ProductID"), 0)
            Dim DetailID As Integer = ValueOrDefault(rgProductInventory.MasterTableView.DataKeyValues(rowItem.ItemIndex)("DetailID"), 0)
            ' The original quantity comes from the stock label text shown in the row, with 0 as
            ' the default.
            Dim OrigQty As Double = ValueOrDefault(CType(rowItem.FindControl("lbStock"), Label).Text, 0)

            ' The grid is rebound after saving so the row shows its stored values.
            SaveAdjustmentEntry(DetailID, ProductID, CType(txtFrozen.Value, Double), OrigQty)
            rgProductInventory.DataBind()

        Catch ex As Exception
            WebMsgBox.ShowError(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the column map, where Difference is stock minus counted: stock 10 and counted 8 give
    ''' 2, and counted 12 gives -2. A positive DetailID updates that row, and any other value
    ''' inserts a new detail tagged with the page's session id.
    ''' </summary>
    Public Sub SaveAdjustmentEntry(ByVal DetailID As Integer, ByVal ProductID As Integer, ByVal CountedQuantity As Double, ByVal StockQty As Double)
        Try
            Dim myValues As New Dictionary(Of String, Object)
            myValues.Add("ProductID", ProductID)
            myValues.Add("OriginalQuantity", StockQty)
            myValues.Add("CountedQuantity", CountedQuantity)
            myValues.Add("Difference", (StockQty - CountedQuantity))
            myValues.Add("CountedDate", Date.Now)
            myValues.Add("IsCounted", True)

            If DetailID > 0 Then
                'update
                Core.DDA.Update("InventoryAdjustmentDetails", myValues, "DetailID=" & DetailID)

            Else
                'insert, in this page's count session
                myValues.Add("InventorySessionID", ISessionID)
                BL.InventoryAdjustments.InsertInventoryAdjustmentDetails(myValues)
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region " page controls / buttons "
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        Search()
    End Sub

    Private Sub btnPostAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPostAll.Click
        Try
            Dim myValues As New Dictionary(Of String, Object)
            myValues.Add("IsPosted", True)
            myValues.Add("PostedDate", Date.Now)

            'update detail first
            Dim rows As Integer = BL.InventoryAdjustments.UpdateInventoryAdjustmentDetail(myValues, ISessionID)

            If rows > 0 Then
                BL.InventoryAdjustments.UpdateInventoryAfterProcessing(ISessionID)
            End If
            rgProductInventory.DataBind()

        Catch ex As Exception
            WebMsgBox.ShowError(ex.Message, True)
        End Try
    End Sub

    Private Sub rgProductInventory_ItemCommand(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridCommandEventArgs) Handles rgProductInventory.ItemCommand
        If e.CommandName = "Process" Then


        End If
    End Sub

    Private Sub rgProductInventory_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles rgProductInventory.ItemDataBound
        ' Only data rows are checked, and a row whose IsPosted is true is disabled so its count
        ' can't be edited again; when the value is missing, False is the default.
        If e.Item.ItemType = GridItemType.Item Or e.Item.ItemType = GridItemType.AlternatingItem Then
            If ValueOrDefault(DataBinder.Eval(e.Item.DataItem, "IsPosted"), False) Then
                e.Item.Enabled = False
            Else
                e.Item.Enabled = True
            End If
        End If
    End Sub

#End Region

End Class
