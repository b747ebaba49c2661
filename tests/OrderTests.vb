''' <summary>
''' Checks what load_pos_job_order returns in kitchen mode for one order: the names and order of its
''' tables, the order header joined to its mode and waiter, and a tran table that holds the order
''' lines and also the modifier rows. Data comes from the Database helpers.
''' </summary>
Public Class OrderTests
    <Fact>
    Public Sub Kitchen_load_returns_the_order_with_its_lines_and_the_modifier_merged_into_tran()
        ' Here init runs before the rows are written.
        code.init()
        New_Order()
        Add_Line(1, 101, "Burger", 2)
        Add_Line(2, 102, "Tea", 1.5D)
        Sql("insert into pos_job_order_modifiers (job_order_modifier_id, branch_master_id, company_master_id, drawer_branch_master_id, job_order_tran_id, item_master_id, qty, unit_master_id, job_order_tran_type_id, item_master_en_name, pos_modifier_alt_name) values (1, 1, 1, 1, 1, 201, 1, 1, 2, N'Cheese', N'Extra cheese')")

        Dim dst As DataSet = load_pos_job_order(1, 1, PrintMode.Kitchen)

        ' All seven tables must be present, in exactly this order, even when some are empty.
        Assert.Equal({"order", "car", "tran", "booking", "payment", "modifiers", "delivery"}, dst.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Assert.Equal("R-0001", dst.Tables("order").Rows(0).Item("job_order_ref"))
        Assert.Equal("Dine In", dst.Tables("order").Rows(0).Item("job_order_mode_en_name"))
        Assert.Equal("Sara", dst.Tables("order").Rows(0).Item("waiter_name"))
        Dim tran As DataTable = dst.Tables("tran")
        ' Two order lines plus the one modifier, which is merged in as a row of its own, give 3.
        Assert.Equal(3, tran.Rows.Count)
        ' A plain line is told apart from the modifier row by its null modifier id.
        Dim tea As DataRow = tran.Select("job_order_tran_id = 2 And job_order_modifier_id Is Null")(0)
        ' The 1.5 written through Add_Line must come back unrounded.
        Assert.Equal(1.5D, CDec(tea.Item("qty")))
        Assert.Equal("Tea", tea.Item("item_master_en_name"))
        Assert.Equal("Piece", tea.Item("unit_master_en_name"))
        ' Add_Line stores 0, which reads back as False.
        Assert.Equal(False, tea.Item("printed"))
        Dim modifier As DataRow = tran.Select("job_order_tran_type_id In (2,3)")(0)
        Assert.Equal(1, modifier.Item("job_order_tran_id"))
        Assert.Equal("Extra cheese", modifier.Item("pos_modifier_alt_name"))
        Assert.Equal(1D, CDec(modifier.Item("modifiers_qty")))
    End Sub
End Class
