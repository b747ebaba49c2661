' Sets up the branch database for the kitchen-printing tests by running SQL through the same
' Get_Connection the service uses. Sql and Scalar each open, use and close their own connection.
' New_Order must run first, because it deletes the rows that Add_Line and Add_Printer insert and
' creates order 1, which those rows refer to. Tests run one at a time, since they all share these
' tables.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes test rows into the branch database through SqlClient and the SQL Server stand-in.
''' </summary>
Module Database
    Public Sub Sql(ByVal text As String)
        Dim cn As SqlClient.SqlConnection = conn.Get_Connection()
        Dim cmd As New SqlClient.SqlCommand(text, cn)
        ' If the open fails, Get_Connection hands back a closed connection and ExecuteNonQuery
        ' then throws, so the test stops at this call.
        cmd.ExecuteNonQuery()
        cn.Close()
        cn.Dispose()
    End Sub

    Public Function Scalar(ByVal text As String) As Object
        Dim cn As SqlClient.SqlConnection = conn.Get_Connection()
        Dim value As Object = New SqlClient.SqlCommand(text, cn).ExecuteScalar()
        cn.Close()
        cn.Dispose()
        Return value
    End Function

    ''' <summary>
    ''' Empties the tables that orders and printers use, then adds order 1 of branch 1 with its
    ''' mode, waiter and units.
    ''' </summary>
    Public Sub New_Order()
        ' Every table the seeded rows touch is emptied first, so calling New_Order again leaves
        ' only the rows inserted below.
        For Each table As String In {"pos_job_order_master", "pos_job_order_tran", "pos_job_order_modifiers", "pos_kitchen_printer_master", "pos_kitchen_printer_items", "pos_job_order_mode_list", "hr_employee_master", "inv_unit_master", "inv_item_master"}
            Sql("delete from " & table)
        Next
        Sql("insert into pos_job_order_mode_list (job_order_mode_id, job_order_mode_en_name) values (1, N'Dine In')")
        Sql("insert into hr_employee_master (emp_id, emp_name) values (7, N'Sara')")
        Sql("insert into inv_unit_master (unit_master_id, unit_master_en_name) values (1, N'Piece')")
        Sql("insert into pos_job_order_master (job_order_id, branch_master_id, company_master_id, job_order_ref, job_order_mode_id, emp_id, emp_waiter_id, job_order_alias, job_order_comment) values (1, 1, 1, N'R-0001', 1, 7, 7, N'Table 4', N'No salt')")
    End Sub

    ''' <summary>
    ''' Adds an unprinted line of order 1 for an item of the same id.
    ''' </summary>
    Public Sub Add_Line(ByVal job_order_tran_id As Integer, ByVal item As Integer, ByVal name As String, ByVal qty As Decimal)
        Sql("insert into inv_item_master (item_master_id) values (" & item & ")")
        ' Type 1 marks a main line, and printed=0 makes Find_Orders pick it up. Branch, company
        ' and drawer are all 1, matching the keys Print_Kitchen_Order updates on.
        Sql("insert into pos_job_order_tran (job_order_tran_id, branch_master_id, company_master_id, drawer_branch_master_id, job_order_id, item_master_id, qty, unit_master_id, job_order_tran_type_id, item_master_en_name, printed) values (" & job_order_tran_id & ", 1, 1, 1, 1, " & item & ", " & qty & ", 1, 1, N'" & name & "', 0)")
    End Sub

    Public Sub Add_Printer(ByVal id As Integer, ByVal path As String, ParamArray items As Integer())
        ' Each listed item is linked to this printer, so Print_Kitchen_Order writes that item's
        ' lines to this path. An item listed under two printers prints on both.
        Sql("insert into pos_kitchen_printer_master (pos_kitchen_printer_id, branch_master_id, pos_kitchen_printer_path) values (" & id & ", 1, N'" & path & "')")
        For Each item As Integer In items
            Sql("insert into pos_kitchen_printer_items (pos_kitchen_printer_id, item_master_id, branch_master_id) values (" & id & ", " & item & ", 1)")
        Next
    End Sub
End Module
