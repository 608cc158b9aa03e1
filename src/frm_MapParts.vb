' Lets the user hand-map inventory history items that have no matching BrickLink catalogue entry
' to a BrickLink type and number, then copies their history and location links under the new
' number. Loading runs one query that lists the unmatched groups with grand totals and binds it to
' GridParts. Each finished edit looks the typed type and number up in Bricklink.Item_List, fills
' BLItemName and colours the cell; every later step treats a non-empty BLItemName as a matched
' row. RefreshUpdateButton keeps the matched count in Btn_Update.Tag, which the exclude-zero
' checkbox reads before reloading. Closing the form asks the user to confirm and then writes the
' matched rows.
Imports System.Data.SqlClient

Public Class Frm_MapParts
    Private Sub Frm_MapParts_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The inner query is an anti-join: the LEFT JOIN with i.Number is null keeps only history
        ' whose BrickLink number and first letter of type are absent from Bricklink.Item_List,
        ' grouped per location, item, color, sticker, condition and location state. The outer
        ' window sums over a constant partition put grand totals on every row: for groups of Qty
        ' 5, 3 and 2 where only the second location has state bit 16384 set, each row gets TotQty
        ' 10 and UnsyncQty 7. Ticked, HAVING drops groups summing to 0 or less; unticked, it keeps
        ' zero groups too.
        Dim SQL As String = $"SELECT *, sum(Qty) OVER (PARTITION BY 'a') TotQty, sum(iif([State]&16384=0,Qty,0)) OVER (PARTITION BY 'a') UnsyncQty FROM (
                        SELECT l.LocationName, ri.ItemName, c.ColorName, max(coalesce(BatchID,0)) BatchID, l.LocationID, h.ItemType, h.ItemNum, h.ColorID, sum(QtyFound) Qty, 
	                        Coalesce(Sticker,'') Sticker, h.Cond, l.State, coalesce(c.BricklinkColor,0) BLColor
                        FROM BrickTracDB.dbo.Inventory_Item_History_BL h
                        JOIN Inventory.Locations l on h.LocationID=l.LocationID
                        JOIN BrickTracDB.dbo.RB_Color_List c on h.ColorID=c.ColorID
                        JOIN BrickTracDB.dbo.RB_Item_List ri on h.ItemNum=ri.ItemID
                        LEFT JOIN Bricklink.Item_List i on h.BLItemNum=i.Number AND h.ItemType=left(i.ItemType,1)
                        WHERE i.Number is null and h.ItemNum not in ('970x021','970x026','970x192','970x194','970x199')
                        GROUP BY l.LocationName, ri.ItemName, c.ColorName, l.LocationID, h.ItemType, h.ItemNum, h.ColorID, Coalesce(Sticker,''), h.Cond, l.State, c.BricklinkColor
                        HAVING sum(QtyFound)>{If(Chk_ExcludeZero.Checked, 0, -1)}) x
                        ORDER BY ItemNum, Sticker, ColorID;"
        ' Only designer columns are shown; fields without a column, such as BLColor or LocationID,
        ' are still read later through DataBoundItem.
        GridParts.AutoGenerateColumns = False
        GridParts.DataSource = GetTable(SQL, Nothing)

        ' Reads the totals from row 0; an empty grid shows 0.
        lbl_Header.Text = $"BrickTrac was unable to automatically convert {If(GridParts.RowCount > 0, GridParts.Rows(0).DataBoundItem("TotQty"), 0)} of your parts to BrickLink IDs"
        lbl_Why.Text = $"The most common cause is a case where a single item number in Rebrickable can represent 2 or more BrickLink items. In other cases, the item type may differ between Rebrickable and BrickLink."
        lbl_Fix.Text = $"{If(GridParts.RowCount > 0, GridParts.Rows(0).DataBoundItem("UnsyncQty"), 0)} of these items are not synced to BrickLink, so if you don't enter a part number, BrickTrac won't be able to restore their information in the future. In addition, if you've used the Batch functionality, you risk losing some batch cost data."
        lbl_How.Text = $"Select the BrickLink item type and type the correct Bricklink Item Number. If the item number is a valid one, the cell will turn green and the BrickLink item name will appear.  Right-Click on a cell to look up that part on Rebrickable, which may have a link to the corresponding BrickLink item."
    End Sub

    Private Sub GridParts_CellBeginEdit(sender As DataGridView, e As DataGridViewCellCancelEventArgs) Handles GridParts.CellBeginEdit
        sender.Tag = sender.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
    End Sub


    Private Sub GridParts_CellEndEdit(sender As DataGridView, e As DataGridViewCellEventArgs) Handles GridParts.CellEndEdit
        Dim row As DataGridViewRow = sender.Rows(e.RowIndex)
        Log($"Detected End Edit of Parts Grid: ({e.RowIndex},{e.ColumnIndex}) value is {row.Cells(e.ColumnIndex).Value}", 1)

        Dim ItemType = row.Cells("BLItemType").Value
        ' Null cells become empty strings before they are used as lookup parameters.
        Dim LookupParams = New List(Of SqlParameter) From {New SqlParameter("@Type", If(ItemType, "")),
                                                           New SqlParameter("@Num", If(row.Cells("BLItemNum").Value, ""))}
        ' BLItemName is rewritten after an edit of any column, so changing either the type or the
        ' number re-checks the pair; a pair that is not in the catalogue leaves the name empty.
        row.Cells("BLItemName").Value = GetSqlVal(Of String)("SELECT Name FROM Bricklink.Item_List WHERE ItemType=@Type AND Number=@Num;", LookupParams)

        ' The green colour is what the context menu checks before offering the BrickLink page.
        If row.Cells("BLItemName").Value <> "" Then
            row.Cells("BLItemNum").Style.BackColor = Color.SpringGreen
        Else
            row.Cells("BLItemNum").Style.BackColor = SystemColors.Control
        End If
        RefreshUpdateButton()
    End Sub

    ''' <summary>
    ''' Counts rows with a non-empty BLItemName; with 3 of 4 matched the button reads Update 3/4
    ''' Items on pale yellow, and only a full match turns it green. The count goes into
    ''' Btn_Update.Tag for the checkbox warning.
    ''' </summary>
    Private Sub RefreshUpdateButton()
        Dim Count As Integer = 0
        For Each rw In GridParts.Rows
            If rw.Cells("BLItemName").Value <> "" Then Count = Count + 1
        Next
        Btn_Update.Tag = Count
        Btn_Update.Text = $"Update {Count}/{GridParts.RowCount} Items"
        If Count = GridParts.RowCount Then Btn_Update.BackColor = Color.SpringGreen Else Btn_Update.BackColor = Color.LightGoldenrodYellow
    End Sub

    Private Sub GridParts_MouseDown(sender As DataGridView, e As MouseEventArgs) Handles GridParts.MouseDown
        If e.Button = MouseButtons.Right Then
            ' Clicks on headers or empty space give a negative row index and show no menu;
            ' otherwise the clicked row becomes the only selected row.
            Dim ht = sender.HitTest(e.X, e.Y)
            Dim SelectedRowIndex = ht.RowIndex
            If SelectedRowIndex >= 0 Then
                sender.ClearSelection()
                Dim Row = sender.Rows(SelectedRowIndex)
                Row.Selected = True
                Dim CM As New ContextMenuStrip
                CM.Items.Add($"View '{Row.DataBoundItem("ItemName")}' on Rebrickable", Nothing, Sub() OpenRBPage(Row.DataBoundItem)).Tag = SelectedRowIndex
                ' The BrickLink entry is offered only after CellEndEdit has found the typed number
                ' in the catalogue.
                If Row.Cells("BLItemNum").Style.BackColor = Color.SpringGreen Then
                    CM.Items.Add($"View Item Number {Row.Cells("BLItemNum").Value} on BrickLink", Nothing, Sub() OpenBLPage(Row)).Tag = SelectedRowIndex
                End If
                CM.Show(sender, New Point(e.X, e.Y))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the Rebrickable path from the bound row and opens it through the Windows shell: type
    ''' P with ItemNum 3001 and ColorID 4 gives parts/3001/x/4/, while a negative ColorID leaves out
    ''' the color part. Types other than P, S and M open nothing.
    ''' </summary>
    Private Sub OpenRBPage(row As DataRowView)
        Dim ItemType = row("ItemType")
        Dim ItemNum = row("ItemNum")
        Dim ColorID = row("ColorID")
        Select Case ItemType
            Case "P"
                CreateObject("Shell.Application").Open($"https://rebrickable.com/parts/{ItemNum}/{IIf(ColorID >= 0, "x/" & ColorID, "")}")
            Case "S"
                CreateObject("Shell.Application").Open($"https://rebrickable.com/sets/{ItemNum}/")
            Case "M"
                CreateObject("Shell.Application").open($"https://rebrickable.com/minifigs/{ItemNum}")
        End Select
    End Sub

    Private Sub OpenBLPage(row As DataGridViewRow)
        Dim Type = row.Cells("BLItemType").Value
        Dim Num = row.Cells("BLItemNum").Value
        Dim Color = row.DataBoundItem("BLColor")
        ' The first letter of the BrickLink type becomes the query key, so type PART with number
        ' 3001 gives P=3001; the color is added only when BLColor is above 0, and the load query
        ' sets it to 0 when no BrickLink color is mapped.
        CreateObject("Shell.Application").Open($"https://www.bricklink.com/v2/catalog/catalogitem.page?{Strings.Left(Type, 1)}={Num}#T=P{IIf(Color > 0, "&C=" & Color, "")}")
    End Sub

    ''' <summary>
    ''' Runs on every close, not only from Btn_Update, so the window's own close button also reaches
    ''' the save. Answering No to either prompt sets e.Cancel and keeps the form open with its
    ''' edits.
    ''' </summary>
    Private Sub Frm_MapParts_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim DoneCount As Integer = 0
        For Each rw In GridParts.Rows
            If rw.Cells("BLItemName").Value <> "" Then DoneCount = DoneCount + 1
        Next
        ' Unmatched rows only cause this warning; the writes below skip them.
        If DoneCount < GridParts.RowCount Then
            If MsgBox($"You still have {GridParts.RowCount - DoneCount} items in your inventory history that have not been matched to a BrickLink ID. If you finish or exit now, that history may be lost permanently. Do you still wish to leave this form?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Critical, "MATCHING INCOMPLETE!") = vbNo Then e.Cancel = True : Exit Sub
        End If

        If MsgBox($"You are replacing {DoneCount} items in the BrickTrac database with BrickLink IDs. Please double-check that the item numbers and types are correct before continuing. Finish now?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Critical, "FINISH MATCHING?") = vbNo Then e.Cancel = True : Exit Sub

        ' One connection serves all writes, and each matched row runs the two inserts below with
        ' the same parameter list.
        Using Conn As New SqlConnection(GetDBConnectionString(30))
            For Each rw As DataGridViewRow In GridParts.Rows
                If rw.Cells("BLItemName").Value <> "" Then
                    ' The RB parameters repeat the grouping keys of the loaded row, so the copy
                    ' selects the history behind that one grid row.
                    Dim Params = New List(Of SqlParameter) From {New SqlParameter("@Type", rw.Cells("BLItemType").Value),
                                                                  New SqlParameter("@Num", rw.Cells("BLItemNum").Value),
                                                                  New SqlParameter("@Color", rw.DataBoundItem("BLColor")),
                                                                  New SqlParameter("@RBType", rw.Cells("ItemType").Value),
                                                                  New SqlParameter("@RBNum", rw.Cells("ItemNum").Value),
                                                                  New SqlParameter("@RBColor", rw.DataBoundItem("ColorID")),
                                                                  New SqlParameter("@RBLoc", rw.DataBoundItem("LocationID")),
                                                                  New SqlParameter("@Sticker", rw.DataBoundItem("Sticker")),
                                                                  New SqlParameter("@Cond", rw.DataBoundItem("Cond"))}
                    ' Copies the old history rows of this grid row (type, number, color, location,
                    ' sticker and condition) onto the new number. The color is kept only for PART
                    ' and GEAR and is stored as 0 otherwise.
                    DoSql(Conn, "INSERT INTO inventory.Item_History
                                 SELECT Timestamp, BatchID, LocationID, @Type, @Num, iif(@Type in('PART','GEAR'),@color,0), QtyFound 
                                 FROM BrickTracDB.dbo.Inventory_Item_History
                                 WHERE ItemType=@RBType AND ItemNum=@RBNum AND ColorID=@RBColor
                                   AND LocationID=@RBLoc AND coalesce(Sticker,'')=@Sticker AND coalesce(Cond,'')=coalesce(@Cond,'');", Params)

                    ' Location links of the old number in this color, or in any color (-1), are
                    ' copied once: a link the new table already holds is not added again.
                    DoSql(Conn, "INSERT INTO inventory.Location_Map
                                 SELECT LocationID, LinkType, @Num, @Color 
                                 FROM BrickTracDB.dbo.Inventory_Location_Map m
                                 WHERE LinkType='I' AND LinkedTo=@RBNum AND ColorID IN (@RBColor,-1)
                                   AND NOT EXISTS (SELECT 1 FROM inventory.Location_Map n WHERE n.LocationID=m.LocationID AND n.LinkType='I' AND n.LinkedTo=@Num AND n.ColorID=@Color);", Params)

                End If
            Next
        End Using

        MsgBox("Manual conversion complete!")
    End Sub

    Private Sub Btn_Update_Click(sender As Object, e As EventArgs) Handles Btn_Update.Click
        ' Closing raises FormClosing, which asks for confirmation and does the save.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Attached only in Frm_MapParts_Shown, so changes to Checked before the form is shown do not
    ''' reach it.
    ''' </summary>
    Private Sub Chk_ExcludeZero_CheckedChanged(sender As CheckBox, e As EventArgs)
        ' A Tag of 0 marks the change made by the revert below; that change is ignored and Tag
        ' goes back to 1, so the next user click reloads.
        If sender.Tag = 0 Then
            sender.Tag = 1
        Else
            ' Btn_Update.Tag holds the matched count from RefreshUpdateButton; with no matches the
            ' reload runs without asking.
            If Btn_Update.Tag > 0 Then 'erasing work already done; warn about purging work...
                If MsgBox($"Changing this option will refresh the table, erasing the {Btn_Update.Tag} conversions you have made. If you click [OK], you will lose them. Note that if you click [Cancel], you can use Ctrl-A to select the entire table, copy and paste it into Excel.  Click [OK] to continue with table refresh.", MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question + MsgBoxStyle.Critical, "ERASE WORK?") = vbCancel Then
                    Chk_ExcludeZero.Tag = 0
                    Chk_ExcludeZero.Checked = Not Chk_ExcludeZero.Checked
                    Exit Sub
                End If
            End If
            ' Reloading reruns the query with the new HAVING limit and rebinds the grid, which
            ' discards typed numbers; RefreshUpdateButton then recounts the matches.
            Frm_MapParts_Load(Nothing, Nothing)
            RefreshUpdateButton()
        End If
    End Sub

    Private Sub Frm_MapParts_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        AddHandler Chk_ExcludeZero.CheckedChanged, AddressOf Chk_ExcludeZero_CheckedChanged
    End Sub
End Class
