Module code
    ''' <summary>
    ''' Values are stored in pos_job_order_payment.assign_to; every one is above 0, so
    ''' update_pos_job_order_payment treats each as a credit settlement.
    ''' </summary>
    Public Enum pos_settle_type
        Room_service = 1
        staff = 2
        Visa_Master_guest = 3
    End Enum

    Public Class Printing_Settings
        ''' <summary>
        ''' Seconds between two looks for new order lines.
        ''' </summary>
        Public Property Synch_Rate As Integer
        Public Property Branch_master_id As Integer
        Public Property Company_master_id As Integer
    End Class

    Public Property Kitchen_Printing_Settings As New Printing_Settings
    ''' <summary>
    ''' True while Find_Orders runs, so a timer tick does not start a second one.
    ''' </summary>
    Public Property IsBussy As Boolean = False

    ''' <summary>
    ''' Writes the message to the Application event log under the source that ProjectInstaller
    ''' installs.
    ''' </summary>
    Public Sub Msgbox(ByVal message As String, ByVal type As EventLogEntryType)
        EventLog.WriteEntry("NorlaDor", message, type)
    End Sub

    ''' <summary>
    ''' Reads the settings from App.config, then loads the branch's kitchen printers.
    ''' </summary>
    Public Sub init()
        Kitchen_Printing_Settings.Synch_Rate = ConfigurationManager.AppSettings("Synch_Rate")
        Kitchen_Printing_Settings.Branch_master_id = ConfigurationManager.AppSettings("Branch_master_id")
        Kitchen_Printing_Settings.Company_master_id = ConfigurationManager.AppSettings("Company_master_id")
        load_pos_kitchen_printer_master(Kitchen_Printing_Settings.Branch_master_id)
        load_pos_kitchen_printer_items(Kitchen_Printing_Settings.Branch_master_id)
    End Sub

    Public Sub load_pos_kitchen_printer_master(ByVal branch_master_id As Integer)
        kitchenprinters = load_branch_rows("select * from pos_kitchen_printer_master where branch_master_id=@branch_master_id", branch_master_id)
    End Sub

    Public Sub load_pos_kitchen_printer_items(ByVal branch_master_id As Integer)
        itemprinters = load_branch_rows("select * from pos_kitchen_printer_items where branch_master_id=@branch_master_id", branch_master_id)
    End Sub

    ''' <summary>
    ''' Runs a query that takes @branch_master_id and @company_master_id. On an error the message
    ''' is logged and Nothing is returned.
    ''' </summary>
    Private Function load_branch_rows(ByVal strsql As String, ByVal branch_master_id As Integer) As DataSet
        Try
            Dim cn As SqlClient.SqlConnection = conn.Get_Connection
            Dim dst As New DataSet
            Dim cmd As New SqlClient.SqlCommand(strsql, cn)
            cmd.Parameters.AddWithValue("@branch_master_id", branch_master_id)
            cmd.Parameters.AddWithValue("@company_master_id", Kitchen_Printing_Settings.Company_master_id)
            Dim adp As New SqlClient.SqlDataAdapter(cmd)
            adp.Fill(dst)
            cn.Close()
            cn.Dispose()
            adp.Dispose()
            cmd.Dispose()
            Return dst
        Catch ex As Exception
            Msgbox(ex.Message, EventLogEntryType.Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Prints the lines not yet sent to the kitchen of every order of the branch and company, one
    ''' ticket per order and kitchen printer, and marks them printed.
    ''' </summary>
    Public Sub Find_Orders()
        IsBussy = True
        Try
            Dim orders As DataSet = load_branch_rows("select distinct job_order_id from pos_job_order_tran where branch_master_id=@branch_master_id and company_master_id=@company_master_id and (printed=0 or printed is null)", Kitchen_Printing_Settings.Branch_master_id)
            If IsNothing(orders) Then Exit Sub
            For Each order As DataRow In orders.Tables(0).Rows
                ' Nothing means the load failed, and load_pos_job_order has logged why.
                Dim dst As DataSet = load_pos_job_order(order.Item("job_order_id"), Kitchen_Printing_Settings.Branch_master_id, PrintMode.Kitchen)
                If Not IsNothing(dst) Then Print_Kitchen_Order(dst)
            Next
        Catch ex As Exception
            Msgbox(ex.Message, EventLogEntryType.Error)
        Finally
            IsBussy = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes one ticket per kitchen printer for the order's unprinted lines, then marks printed
    ''' every line whose tickets were all written. Lines whose item has no printer are marked too.
    ''' </summary>
    Private Sub Print_Kitchen_Order(ByVal dst As DataSet)
        Dim tran As DataTable = dst.Tables("tran")
        ' Modifier rows carry a job_order_modifier_id and have no printed flag of their own.
        Dim lines() As DataRow = tran.Select("job_order_modifier_id Is Null And printed = False")
        Dim failed As New List(Of DataRow)
        For Each printer As DataRow In kitchenprinters.Tables(0).Rows
            Dim items() As DataRow = itemprinters.Tables(0).Select("pos_kitchen_printer_id=" & printer.Item("pos_kitchen_printer_id"))
            Dim ticket_lines = lines.Where(Function(l) items.Any(Function(i) i.Item("item_master_id") = l.Item("item_master_id"))).ToList
            If ticket_lines.Count = 0 Then Continue For
            Try
                Write_Ticket(printer.Item("pos_kitchen_printer_path"), dst.Tables("order").Rows(0), ticket_lines, tran)
            Catch ex As Exception
                FileClose()
                failed.AddRange(ticket_lines)
                Msgbox(printer.Item("pos_kitchen_printer_path") & ": " & ex.Message, EventLogEntryType.Error)
            End Try
        Next
        Dim cn As SqlClient.SqlConnection = conn.Get_Connection
        Dim cmd As New SqlClient.SqlCommand("update pos_job_order_tran set printed=1 where job_order_tran_id=@job_order_tran_id and branch_master_id=@branch_master_id and company_master_id=@company_master_id and drawer_branch_master_id=@drawer_branch_master_id", cn)
        For Each line As DataRow In lines.Except(failed)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@job_order_tran_id", line.Item("job_order_tran_id"))
            cmd.Parameters.AddWithValue("@branch_master_id", line.Item("branch_master_id"))
            cmd.Parameters.AddWithValue("@company_master_id", line.Item("company_master_id"))
            cmd.Parameters.AddWithValue("@drawer_branch_master_id", line.Item("drawer_branch_master_id"))
            cmd.ExecuteNonQuery()
        Next
        cn.Close()
        cn.Dispose()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Appends a ticket as plain text lines to the printer's path, a shared printer or port at a
    ''' branch.
    ''' </summary>
    Private Sub Write_Ticket(ByVal path As String, ByVal order As DataRow, ByVal lines As List(Of DataRow), ByVal tran As DataTable)
        Dim Pfile As Integer = FreeFile()
        FileOpen(Pfile, path, OpenMode.Append)
        PrintLine(Pfile, IsNull(order.Item("job_order_ref")))
        PrintLine(Pfile, IsNull(order.Item("job_order_mode_en_name")) & " " & IsNull(order.Item("job_order_alias")))
        PrintLine(Pfile, IsNull(order.Item("waiter_name")))
        PrintLine(Pfile, Format(Now, date_frmt & " HH:mm"))
        For Each line As DataRow In lines
            PrintLine(Pfile, Format(line.Item("qty"), "0.###") & " " & line.Item("item_master_en_name"))
            For Each modifier As DataRow In tran.Select("job_order_tran_id=" & line.Item("job_order_tran_id") & " And job_order_tran_type_id In (2,3)")
                Dim name As String = IsNull(modifier.Item("pos_modifier_alt_name"), modifier.Item("item_master_en_name"))
                PrintLine(Pfile, "   " & Format(modifier.Item("modifiers_qty"), "0.###") & " " & name)
            Next
        Next
        If IsNull(order.Item("job_order_comment")) <> "" Then PrintLine(Pfile, order.Item("job_order_comment"))
        PrintLine(Pfile, "")
        FileClose(Pfile)
    End Sub
End Module
