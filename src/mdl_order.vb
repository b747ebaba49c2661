''' <summary>
''' Builds and runs the SQL that loads and saves point-of-sale job orders with their lines,
''' modifiers, bookings, car numbers, payments and call-centre status. load_pos_job_order runs
''' either the bill batch or the kitchen batch, names its seven result sets by position and merges
''' the modifiers into the line table. The savers share one SqlCommand that the caller has already
''' bound to its connection and transaction. Each saver clears the parameters, sets its own SQL and
''' executes, and those given the transaction roll it back on failure. Loaded rows carry status
''' 'old', while "new" (or "discount" for lines) decides between a fresh server id and an existing
''' one. Service charges come from the shared order mode list and from city settings.
''' </summary>
Module mdl_order
    ''' <summary>
    ''' Order mode table read by get_service_charge. Tables(0) must have job_order_mode_id,
    ''' srv_percentage and srv_amount columns. While this is Nothing, get_service_charge returns 0
    ''' for every order.
    ''' </summary>
    Public job_order_mode_list As DataSet
    ''' <summary>
    ''' Module-wide setting that starts as POS_SHift, the ShiftMode member with value 0.
    ''' </summary>
    Public Shift_Mode As ShiftMode = ShiftMode.POS_SHift
    ''' <summary>
    ''' WaitForStatus is called without a timeout, so the calling thread blocks until the service
    ''' really reaches Stopped, and a service that never stops keeps this call from returning.
    ''' Exceptions from ServiceController, such as a missing service or missing rights, are not
    ''' caught here and reach the caller.
    ''' </summary>
    Sub RestartService()
        ' The controller targets the local machine, and its constructor accepts either the service
        ' name or its display name.
        Dim sc As New ServiceProcess.ServiceController("Grapes Central Printing Service")
        ' When the service is stopped or stopping it is only started, once it reports Stopped.
        ' Otherwise it is stopped, then started again once it reports Stopped.
        If sc.Status.Equals(ServiceProcess.ServiceControllerStatus.Stopped) Or sc.Status.Equals(ServiceProcess.ServiceControllerStatus.StopPending) Then
            sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
            sc.Start()
        Else
            sc.[Stop]()
            sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
            sc.Start()
        End If
    End Sub
    ''' <summary>
    ''' These values are stored in pos_job_order_type_id columns. update_pos_job_order_tran compares
    ''' against Return_order to flip the sign of quantities, so a return of 2 items is saved with
    ''' qty -2.
    ''' </summary>
    Public Enum pos_job_order_type_id
        Sales_order = 1
        Return_order = 2
    End Enum
    ''' <summary>
    ''' Numbering starts at 1, and the integer value is what reaches the status procedure.
    ''' update_pos_job_order_payment always sends Paid, which is 7, after a successful payment save.
    ''' </summary>
    Public Enum Call_centre_order_status

        Send_To_Branch = 1
        Received_Order_In_ICG = 2
        Sent_To_Kitchen = 3
        Ready_To_Deliver = 4
        On_The_Way = 5
        Delivered = 6
        Paid = 7
    End Enum

    ''' <summary>
    ''' Reuses the caller's command, and so its connection and transaction. Errors are reported and
    ''' thrown on to the caller, which rolls back.
    ''' </summary>
    Public Sub udpate_order_status(ByVal cmd As SqlClient.SqlCommand, ByVal job_order_id As Integer, ByVal branch_master_id As Integer, ByVal st As Call_centre_order_status, Optional ByVal emp_id As Integer = 0)
        Try
            ' The command is shared with the caller's other steps, so parameters left from an
            ' earlier call must be cleared before this procedure's four are added.
            cmd.Parameters.Clear()
            cmd.CommandText = "update_sys_call_centre_order_status_details"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add("@job_order_id", job_order_id)
            ' The enum is boxed into the parameter, which then takes its underlying Integer type.
            ' Ready_To_Deliver, for example, is sent as 4.
            cmd.Parameters.Add("@job_order_status_id", st)
            cmd.Parameters.Add("@branch_master_id", branch_master_id)
            ' emp_id defaults to 0 when the caller leaves it out, and 0 is sent as an ordinary
            ' value, not as NULL.
            cmd.Parameters.Add("@emp_id", emp_id)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' The stack trace, not the message, is what gets reported. Throw then rethrows the
            ' original exception with its stack intact.
            Msgbox(ex.StackTrace, EventLogEntryType.Error)
            Throw
        End Try
    End Sub
    Public Function Get_update_pos_job_order_master() As String
        ' The current time is read once per batch, so the insert's modifiy_date, or the update's
        ' modifiy_date and last_modifiy_stamp, get one identical value within a run.
        Get_update_pos_job_order_master += "declare @getdate datetime;set @getdate = (select getdate());"
        ' A customer or address value of 0 is stored as NULL, so orders without a customer or
        ' delivery address leave those columns empty. Any other value is kept as sent.
        Get_update_pos_job_order_master += "if @customer_id ='0' set @customer_id = null;if @address_id  = '0' set @address_id = null ;"
        ' @check counts rows with this id in the same branch and company. The insert block runs
        ' when it is 0 and the update block when it is above 0, so exactly one of them executes.
        Get_update_pos_job_order_master += "declare @check int ; set @check = (select count(job_order_id) from pos_job_order_master where job_order_id=@job_order_id and branch_master_id=@branch_master_id and company_master_id=@company_master_id);"
        Get_update_pos_job_order_master += "if @check = 0   begin "
        ' A zero id marks a new order. Its id becomes the highest id in this branch and company
        ' plus one, or 1 when there is none, so a highest id of 120 gives 121. A non-zero id that
        ' is not yet in the table is inserted as given.
        Get_update_pos_job_order_master += "if @job_order_id  = 0  begin  set @job_order_id = (select isnull(max(job_order_id),0)+1 from pos_job_order_master where branch_master_id=@branch_master_id and  company_master_id=@company_master_id) end ;"
        Get_update_pos_job_order_master += "insert into pos_job_order_master  (job_order_id,job_order_ref,pos_shift_id,job_order_mode_id,job_order_status_id,job_order_discount,job_order_amt ,job_order_service_charge,emp_id,customer_id,address_id,job_order_alias,job_order_comment,paid_status,job_order_tran_amt,cover,pos_job_order_type_id ,branch_master_id,company_master_id,emp_waiter_id,drawer_branch_master_id,fire,price_list_master_id,vat_amt,sales_date,modifiy_date,open_drawer_master_id,sys_pos_id)   "
        ' On insert, sales_date comes from the parameter and modifiy_date from @getdate. The
        ' @emp_id value goes into emp_id here but into last_modifiy_emp_id in the update.
        Get_update_pos_job_order_master += "values  (@job_order_id, @job_order_ref,@pos_shift_id,@job_order_mode_id,@job_order_status_id,@job_order_discount ,@job_order_amt,@job_order_service_charge,@emp_id,@customer_id,@address_id,@job_order_alias,@job_order_comment,@paid_status,@job_order_tran_amt, @cover,@pos_job_order_type_id,@branch_master_id,@company_master_id,@emp_waiter_id,@drawer_branch_master_id,@fire,@price_list_master_id,@vat_amt,@sales_date,@getdate,@open_drawer_master_id,@sys_pos_id); "
        Get_update_pos_job_order_master += "end ;"
        ' The update leaves emp_id, sales_date, open_drawer_master_id and sys_pos_id untouched, so
        ' they keep their values from the first save. @open_drawer_master_id, @sales_date and
        ' @sys_pos_id must still be bound, because the server compiles the whole batch, including
        ' the insert text that names them.
        Get_update_pos_job_order_master += "if @check > 0   begin  update pos_job_order_master set job_order_ref=@job_order_ref,pos_shift_id=@pos_shift_id,job_order_mode_id=@job_order_mode_id, job_order_status_id=@job_order_status_id,job_order_discount=@job_order_discount,job_order_amt=@job_order_amt,job_order_service_charge=@job_order_service_charge, last_modifiy_emp_id=@emp_id,customer_id=@customer_id,address_id=@address_id,last_modifiy_stamp=@getdate ,job_order_alias=@job_order_alias,job_order_comment=@job_order_comment,paid_status=@paid_status,job_order_tran_amt=@job_order_tran_amt ,cover=@cover,pos_job_order_type_id=@pos_job_order_type_id ,modifiy_date=@getdate,emp_waiter_id=@emp_waiter_id ,drawer_branch_master_id=@drawer_branch_master_id,fire=@fire ,price_list_master_id=@price_list_master_id   ,vat_amt=@vat_amt "
        Get_update_pos_job_order_master += " where job_order_id=@job_order_id and branch_master_id=@branch_master_id and company_master_id=@company_master_id; end "
    End Function

    Public Function Get_Load_Order_SQL() As String
        ' The master row comes with its mode names and with the cashier and waiter names, each
        ' looked up by a scalar subquery. TOP (1) keeps a subquery from failing when more than one
        ' row matches, and no match yields NULL.
        Get_Load_Order_SQL += "SELECT     job_order_id, branch_master_id, company_master_id, job_order_ref, pos_shift_id, job_order_mode_id, job_order_status_id, job_order_tran_amt, job_order_service_charge, job_order_discount,                        job_order_amt, emp_id, job_order_alias, job_order_comment, customer_id, address_id, last_modifiy_emp_id, last_modifiy_stamp, stamp, paid_status, cover, pos_job_order_type_id, modifiy_date,                        emp_waiter_id, drawer_branch_master_id, fire, job_order_cost, price_list_master_id, vat_amt, sales_date, open_drawer_master_id, sys_pos_id, 'old' AS status,                           (SELECT     TOP (1) job_order_mode_en_name                             FROM          dbo.pos_job_order_mode_list                             WHERE      (job_order_mode_id = dbo.pos_job_order_master.job_order_mode_id)) AS job_order_mode_en_name,                           (SELECT     TOP (1) job_order_mode_ar_name                             FROM          dbo.pos_job_order_mode_list AS pos_job_order_mode_list_1                             WHERE      (job_order_mode_id = dbo.pos_job_order_master.job_order_mode_id)) AS job_order_mode_ar_name,                           (SELECT     TOP (1) emp_name                             FROM          dbo.hr_employee_master                             WHERE      (emp_id = dbo.pos_job_order_master.emp_id)) AS emp_name, cover AS Expr1, emp_waiter_id AS Expr2,                           (SELECT     TOP (1) emp_name                             FROM          dbo.hr_employee_master AS hr_employee_master_1                             WHERE      (emp_id = dbo.pos_job_order_master.emp_waiter_id)) AS waiter_name, ISNULL(vat_amt, 0) AS vat_amt FROM         dbo.pos_job_order_master WHERE     (job_order_id = @job_order_id) AND (branch_master_id = @branch_master_id)   "

        ' No semicolon ends the previous SELECT, but T-SQL accepts the next statement straight
        ' after it. The two tab characters only serve as whitespace before WHERE.
        Get_Load_Order_SQL += "select * ,'old' as status from pos_job_order_car_no_list" & vbTab & vbTab & "where job_order_id=@job_order_id and branch_master_id=@branch_master_id ;"
        ' Line rows carry fixed placeholder columns: modifires_amt is 0.000 and from_tran is 0.
        ' printer is the path of a kitchen printer that pos_kitchen_printer_items maps to the
        ' item, or NULL when none is mapped. Because of the INNER JOINs, a line whose unit or item
        ' is missing from the master tables is not returned.
        Get_Load_Order_SQL += "SELECT isnull(stickered,0) as stickered,ISNULL(pos_job_order_tran.tax_group_id,0) AS tax_group_id,0.000 as modifires_amt, inv_item_master.modifire_group_id,  isnull(pos_job_order_tran.stnd_cost,0) as cost , pos_job_order_tran.job_order_tran_id, pos_job_order_tran.job_order_id, pos_job_order_tran.item_master_id, pos_job_order_tran.barcode_master_id,                        pos_job_order_tran.barcode, pos_job_order_tran.qty, pos_job_order_tran.unit_price, pos_job_order_tran.line_discount, pos_job_order_tran.unit_master_id,                        pos_job_order_tran.job_order_tran_type_id, pos_job_order_tran.job_order_tran_status_id, pos_job_order_tran.emp_id, inv_unit_master.unit_master_en_name,                        inv_unit_master.unit_master_ar_name, pos_job_order_tran.price_list_master_id                       , 'old' AS status, pos_job_order_tran.barcode_name,                           (SELECT     pos_kitchen_printer_path                             FROM          pos_kitchen_printer_master                             WHERE      (pos_kitchen_printer_id =                                                        (SELECT     TOP (1) pos_kitchen_printer_id                                                          FROM          pos_kitchen_printer_items                                                          WHERE      (item_master_id = pos_job_order_tran.item_master_id)))) AS printer,                           (SELECT     emp_name                             FROM          hr_employee_master                             WHERE      (emp_id = pos_job_order_tran.emp_id)) AS emp_name, pos_job_order_tran.item_master_en_name, pos_job_order_tran.item_master_ar_name,                        pos_job_order_tran.net_price, inv_item_master.item_code,                        pos_job_order_tran.branch_master_id, pos_job_order_tran.company_master_id,                         isnull(pos_job_order_tran.printed,0) as printed ,pos_job_order_tran.drawer_branch_master_id,0 as from_tran,isnull(pos_job_order_tran.vat_amt,0) as vat_amt,isnull(inv_item_master.vat_mode,0) as vat_mode FROM         pos_job_order_tran INNER JOIN                       inv_unit_master ON pos_job_order_tran.unit_master_id = inv_unit_master.unit_master_id INNER JOIN                       inv_item_master ON pos_job_order_tran.item_master_id = inv_item_master.item_master_id WHERE     (pos_job_order_tran.job_order_id = @job_order_id) AND  (pos_job_order_tran.branch_master_id = @branch_master_id)   ;"
        ' Each booking linked to the order comes with its booking header and the section captions.
        ' The diagram names are looked up per row and are NULL when the section's diagram has no
        ' match.
        Get_Load_Order_SQL += "SELECT      (select company_diagram_en_name from sys_company_diagram where sys_section_component_master.company_diagram_id= sys_company_diagram.company_diagram_id) as company_diagram_en_name  , (select company_diagram_ar_name from sys_company_diagram where sys_section_component_master.company_diagram_id= sys_company_diagram.company_diagram_id) as company_diagram_ar_name  ,pos_job_order_book.book_master_id, pos_book_master.customer_id, pos_book_master.from_date, pos_book_master.to_date,                        sys_section_component_master.section_component_en_caption, sys_section_component_master.section_component_ar_caption, pos_book_master.section_component_id,                        pos_book_master.guest_count, 'old' AS status, pos_job_order_book.tran_id FROM         pos_job_order_book INNER JOIN                       pos_book_master ON pos_job_order_book.book_master_id = pos_book_master.book_master_id INNER JOIN                       sys_section_component_master ON pos_book_master.section_component_id = sys_section_component_master.section_component_id WHERE     (pos_job_order_book.job_order_id = @job_order_id) and  (pos_job_order_book. branch_master_id=@branch_master_id)   ;"
        ' Each payment comes with its payment type and cashier. Customer details and
        ' assigned-employee details arrive through LEFT OUTER JOINs, so they are NULL when the
        ' payment has no such link. The assigned employee's id is aliased employee_id so it does
        ' not clash with the cashier's emp_id, and update_pos_job_order_payment reads that alias
        ' for staff settlements. voucher_no is a scalar subquery, so it allows at most one voucher
        ' row per payment.
        Get_Load_Order_SQL += "SELECT        dbo.pos_job_order_payment.job_payment_id, dbo.pos_job_order_payment.job_order_id, dbo.pos_job_order_payment.paid, dbo.pos_job_order_payment.net_amt, dbo.pos_job_order_payment.rounding,                           dbo.pos_job_order_payment.pos_shift_id, dbo.pos_job_order_payment.emp_id, dbo.pos_job_order_payment.branch_payment_type_id, dbo.pos_job_order_payment.acc_id,                           dbo.pos_job_order_payment.journal_id, dbo.pos_job_order_payment.assign_to, dbo.sys_branch_payment_type_master.branch_payment_type_en_name,                           dbo.sys_branch_payment_type_master.branch_payment_type_ar_name, 'old' AS status, dbo.pos_job_order_payment.payment_type_rate, dbo.sl_customer_master.customer_name_en,                           hr_employee_master_1.emp_name, hr_employee_master_1.emp_id AS employee_id, dbo.sl_customer_master.customer_id, dbo.sys_branch_payment_type_master.decimal,                           dbo.pos_job_order_payment.pos_job_order_type_id, dbo.pos_job_order_payment.open_drawer_master_id, dbo.pos_job_order_payment.branch_master_id, dbo.pos_job_order_payment.company_master_id,                              (SELECT        voucher_no                                FROM            dbo.pos_job_order_payment_voucher                                WHERE        (dbo.pos_job_order_payment.job_payment_id = job_payment_id) AND (dbo.pos_job_order_payment.branch_master_id = branch_master_id) AND                                                           (dbo.pos_job_order_payment.job_order_id = job_order_id)) AS voucher_no, dbo.hr_employee_master.emp_name AS cashier_name,pos_job_order_payment_customer.card_ref  FROM            dbo.pos_job_order_payment INNER JOIN                          dbo.sys_branch_payment_type_master ON dbo.pos_job_order_payment.branch_payment_type_id = dbo.sys_branch_payment_type_master.branch_payment_type_id INNER JOIN                          dbo.hr_employee_master ON dbo.pos_job_order_payment.emp_id = dbo.hr_employee_master.emp_id LEFT OUTER JOIN                          sl_customer_master INNER JOIN                          pos_job_order_payment_customer ON sl_customer_master.customer_id = pos_job_order_payment_customer.customer_id ON                           pos_job_order_payment.job_order_id = pos_job_order_payment_customer.job_order_id AND                           pos_job_order_payment.branch_master_id = pos_job_order_payment_customer.branch_master_id AND                           dbo.pos_job_order_payment.job_payment_id = dbo.pos_job_order_payment_customer.job_payment_id LEFT OUTER JOIN                          dbo.hr_employee_master AS hr_employee_master_1 INNER JOIN                          dbo.pos_job_order_payment_employee ON hr_employee_master_1.emp_id = dbo.pos_job_order_payment_employee.emp_id ON                           dbo.pos_job_order_payment.company_master_id = dbo.pos_job_order_payment_employee.company_master_id AND                           dbo.pos_job_order_payment.job_order_id = dbo.pos_job_order_payment_employee.job_order_id AND                           dbo.pos_job_order_payment.branch_master_id = dbo.pos_job_order_payment_employee.branch_master_id WHERE        (dbo.pos_job_order_payment.job_order_id = @job_order_id) AND (dbo.pos_job_order_payment.branch_master_id = @branch_master_id)  ;"
        ' Modifiers are matched to their line on line id, branch and company. They are kept only
        ' when the line belongs to this order and branch and shares the modifier's drawer branch.
        ' The quantity is aliased modifiers_qty, so it stays separate from the line's qty after
        ' load_pos_job_order merges these rows into the line table.
        Get_Load_Order_SQL += "SELECT   ISNULL(pos_job_order_tran.tax_group_id,0) AS tax_group_id,pos_job_order_modifiers.barcode_master_id,isnull(pos_job_order_modifiers.cost,0) as cost,  pos_job_order_modifiers.job_order_modifier_id, pos_job_order_modifiers.job_order_tran_id, pos_job_order_modifiers.item_master_id,                        pos_job_order_modifiers.qty AS modifiers_qty, pos_job_order_modifiers.unit_price, pos_job_order_modifiers.unit_master_id,                        pos_job_order_modifiers.job_order_tran_type_id, 'old' AS status, inv_unit_master.unit_master_en_name, inv_unit_master.unit_master_ar_name,                        ISNULL(pos_job_order_modifiers.pos_modifier_alt_name, '') AS pos_modifier_alt_name, pos_job_order_modifiers.item_master_en_name,                        pos_job_order_modifiers.item_master_ar_name,  pos_job_order_tran.job_order_id,                        pos_job_order_modifiers.branch_master_id, pos_job_order_modifiers.company_master_id,                       pos_job_order_modifiers.drawer_branch_master_id,0 as from_tran,pos_job_order_modifiers.factor,isnull(pos_job_order_modifiers.vat_amt,0) as vat_amt FROM         pos_job_order_modifiers INNER JOIN                       inv_unit_master ON pos_job_order_modifiers.unit_master_id = inv_unit_master.unit_master_id INNER JOIN                       pos_job_order_tran ON pos_job_order_modifiers.job_order_tran_id = pos_job_order_tran.job_order_tran_id AND                        pos_job_order_modifiers.branch_master_id = pos_job_order_tran.branch_master_id AND                        pos_job_order_modifiers.company_master_id = pos_job_order_tran.company_master_id WHERE     (pos_job_order_modifiers.job_order_tran_id IN                           (SELECT     job_order_tran_id                             FROM          pos_job_order_tran AS pos_job_order_tran_1  WHERE      (job_order_id = @job_order_id)  AND (pos_job_order_tran.branch_master_id = @branch_master_id)   and pos_job_order_modifiers.drawer_branch_master_id=pos_job_order_tran .drawer_branch_master_id))                             and  (pos_job_order_tran.branch_master_id = @branch_master_id)                               and  (pos_job_order_tran.job_order_id = @job_order_id)                              and pos_job_order_modifiers.drawer_branch_master_id=pos_job_order_tran .drawer_branch_master_id ;"
        ' The delivery row INNER JOINs the order to sl_customer_master, so an order without a
        ' matching customer yields no row here. Country, city, area, branch and member data come
        ' through outer joins and may be NULL. The city's srv_percentage and srv_amount are
        ' returned with the address.
        Get_Load_Order_SQL += " SELECT   pos_job_order_master.customer_id,  sys_address_master.address_id, sys_address_master.country_id, sys_address_master.city_id, sys_address_master.area_id, sys_address_master.block,  sys_address_master.road, sys_address_master.building, sys_address_master.flat, sys_address_master.fax, sys_address_master.mobile, sys_address_master.phone, sys_address_master.email, sys_address_master.website, sys_address_master.other, sys_country_master.country_en_name, sys_country_master.country_ar_name,  sys_city_master.city_en_name, sys_city_master.city_ar_name, sys_area_master.area_en_name, sys_area_master.area_ar_name, sl_customer_master.cr_no, sl_customer_master.customer_name_en, sl_customer_master.customer_name_ar, pos_job_order_master.job_order_id, pos_job_order_master.job_order_ref, sys_city_master.srv_percentage, sys_city_master.srv_amount, sys_branch_master.branch_master_en_name, sys_branch_master.company_master_id,pos_job_order_master.branch_master_id, sys_address_master.startdate, sys_address_master.end_date, sys_address_master.Saturday, sys_address_master.Sunday, sys_address_master.Monday, sys_address_master.Tuesday, sys_address_master.Wednesday, sys_address_master.Thursday, sys_address_master.Friday, sys_address_master.duration, sys_member_master.member_en_name, sys_member_master.member_ar_name, sys_member_master.credit_limit,          sys_member_master.discount_perc, sys_member_master.point_system, sys_member_master.reservation_delay_time FROM         sys_member_master RIGHT OUTER JOIN     pos_job_order_master INNER JOIN   sl_customer_master ON pos_job_order_master.customer_id = sl_customer_master.customer_id ON sys_member_master.member_ref = sl_customer_master.member_ref LEFT OUTER JOIN   sys_country_master RIGHT OUTER JOIN  sys_branch_master RIGHT OUTER JOIN                       sys_city_master ON sys_branch_master.branch_master_id = sys_city_master.branch_master_id RIGHT OUTER JOIN                       sys_area_master RIGHT OUTER JOIN                       sys_address_master ON sys_area_master.area_id = sys_address_master.area_id ON sys_city_master.city_id = sys_address_master.city_id ON                        sys_country_master.country_id = sys_address_master.country_id ON pos_job_order_master.address_id = sys_address_master.address_id   "

        ' Requiring address_id to match makes the outer join to sys_address_master act as a strict
        ' one, so an order with no address also returns no delivery row.
        Get_Load_Order_SQL += " WHERE     (sys_address_master.address_id = pos_job_order_master.address_id) AND (pos_job_order_master.branch_master_id = @branch_master_id)  AND (pos_job_order_master.job_order_id = @job_order_id) and       (pos_job_order_master.job_order_id = @job_order_id)    and pos_job_order_master.branch_master_id=@branch_master_id ;"
    End Function
    ''' <summary>
    ''' Returns the same seven result sets in the same order as Get_Load_Order_SQL, so
    ''' load_pos_job_order names them identically. A few columns differ: the line SELECT has no
    ''' stickered or tax_group_id, the modifier SELECT has no tax_group_id, and the delivery SELECT
    ''' has no customer_id. Code that reads those columns works only on data loaded with the Bill
    ''' batch.
    ''' </summary>
    Public Function Get_Load_Kitchen_Order_SQL() As String
        Get_Load_Kitchen_Order_SQL += "SELECT     job_order_id, branch_master_id, company_master_id, job_order_ref, pos_shift_id, job_order_mode_id, job_order_status_id, job_order_tran_amt, job_order_service_charge, job_order_discount,                        job_order_amt, emp_id, job_order_alias, job_order_comment, customer_id, address_id, last_modifiy_emp_id, last_modifiy_stamp, stamp, paid_status, cover, pos_job_order_type_id, modifiy_date,                        emp_waiter_id, drawer_branch_master_id, fire, job_order_cost, price_list_master_id, vat_amt, sales_date, open_drawer_master_id, sys_pos_id, 'old' AS status,                           (SELECT     TOP (1) job_order_mode_en_name                             FROM          dbo.pos_job_order_mode_list                             WHERE      (job_order_mode_id = dbo.pos_job_order_master.job_order_mode_id)) AS job_order_mode_en_name,                           (SELECT     TOP (1) job_order_mode_ar_name                             FROM          dbo.pos_job_order_mode_list AS pos_job_order_mode_list_1                             WHERE      (job_order_mode_id = dbo.pos_job_order_master.job_order_mode_id)) AS job_order_mode_ar_name,                           (SELECT     TOP (1) emp_name                             FROM          dbo.hr_employee_master                             WHERE      (emp_id = dbo.pos_job_order_master.emp_id)) AS emp_name, cover AS Expr1, emp_waiter_id AS Expr2,                           (SELECT     TOP (1) emp_name                             FROM          dbo.hr_employee_master AS hr_employee_master_1                             WHERE      (emp_id = dbo.pos_job_order_master.emp_waiter_id)) AS waiter_name, ISNULL(vat_amt, 0) AS vat_amt FROM         dbo.pos_job_order_master WHERE     (job_order_id = @job_order_id) AND (branch_master_id = @branch_master_id)   "

        Get_Load_Kitchen_Order_SQL += "select * ,'old' as status from pos_job_order_car_no_list" & vbTab & vbTab & "where job_order_id=@job_order_id and branch_master_id=@branch_master_id ;"
        ' Here a missing printed flag becomes 'False' instead of the 0 used in the bill batch. For
        ' a bit column, SQL Server converts both to the same false value.
        Get_Load_Kitchen_Order_SQL += "SELECT 0.000 as modifires_amt, inv_item_master.modifire_group_id,  isnull(pos_job_order_tran.stnd_cost,0) as cost , pos_job_order_tran.job_order_tran_id, pos_job_order_tran.job_order_id, pos_job_order_tran.item_master_id, pos_job_order_tran.barcode_master_id,                        pos_job_order_tran.barcode, pos_job_order_tran.qty, pos_job_order_tran.unit_price, pos_job_order_tran.line_discount, pos_job_order_tran.unit_master_id,                        pos_job_order_tran.job_order_tran_type_id, pos_job_order_tran.job_order_tran_status_id, pos_job_order_tran.emp_id, inv_unit_master.unit_master_en_name,                        inv_unit_master.unit_master_ar_name, pos_job_order_tran.price_list_master_id                       , 'old' AS status, pos_job_order_tran.barcode_name,                           (SELECT     pos_kitchen_printer_path                             FROM          pos_kitchen_printer_master                             WHERE      (pos_kitchen_printer_id =                                                        (SELECT     TOP (1) pos_kitchen_printer_id                                                          FROM          pos_kitchen_printer_items                                                          WHERE      (item_master_id = pos_job_order_tran.item_master_id)))) AS printer,                           (SELECT     emp_name                             FROM          hr_employee_master                             WHERE      (emp_id = pos_job_order_tran.emp_id)) AS emp_name, pos_job_order_tran.item_master_en_name, pos_job_order_tran.item_master_ar_name,                        pos_job_order_tran.net_price, inv_item_master.item_code,                        pos_job_order_tran.branch_master_id, pos_job_order_tran.company_master_id,                         isnull(pos_job_order_tran.printed,'False') as printed ,pos_job_order_tran.drawer_branch_master_id,0 as from_tran,isnull(pos_job_order_tran.vat_amt,0) as vat_amt,isnull(inv_item_master.vat_mode,0) as vat_mode FROM         pos_job_order_tran INNER JOIN                       inv_unit_master ON pos_job_order_tran.unit_master_id = inv_unit_master.unit_master_id INNER JOIN                       inv_item_master ON pos_job_order_tran.item_master_id = inv_item_master.item_master_id WHERE     (pos_job_order_tran.job_order_id = @job_order_id) AND  (pos_job_order_tran.branch_master_id = @branch_master_id)   ;"
        Get_Load_Kitchen_Order_SQL += "SELECT      (select company_diagram_en_name from sys_company_diagram where sys_section_component_master.company_diagram_id= sys_company_diagram.company_diagram_id) as company_diagram_en_name  , (select company_diagram_ar_name from sys_company_diagram where sys_section_component_master.company_diagram_id= sys_company_diagram.company_diagram_id) as company_diagram_ar_name  ,pos_job_order_book.book_master_id, pos_book_master.customer_id, pos_book_master.from_date, pos_book_master.to_date,                        sys_section_component_master.section_component_en_caption, sys_section_component_master.section_component_ar_caption, pos_book_master.section_component_id,                        pos_book_master.guest_count, 'old' AS status, pos_job_order_book.tran_id FROM         pos_job_order_book INNER JOIN                       pos_book_master ON pos_job_order_book.book_master_id = pos_book_master.book_master_id INNER JOIN                       sys_section_component_master ON pos_book_master.section_component_id = sys_section_component_master.section_component_id WHERE     (pos_job_order_book.job_order_id = @job_order_id) and  (pos_job_order_book. branch_master_id=@branch_master_id)   ;"
        Get_Load_Kitchen_Order_SQL += "SELECT        dbo.pos_job_order_payment.job_payment_id, dbo.pos_job_order_payment.job_order_id, dbo.pos_job_order_payment.paid, dbo.pos_job_order_payment.net_amt, dbo.pos_job_order_payment.rounding,                           dbo.pos_job_order_payment.pos_shift_id, dbo.pos_job_order_payment.emp_id, dbo.pos_job_order_payment.branch_payment_type_id, dbo.pos_job_order_payment.acc_id,                           dbo.pos_job_order_payment.journal_id, dbo.pos_job_order_payment.assign_to, dbo.sys_branch_payment_type_master.branch_payment_type_en_name,                           dbo.sys_branch_payment_type_master.branch_payment_type_ar_name, 'old' AS status, dbo.pos_job_order_payment.payment_type_rate, dbo.sl_customer_master.customer_name_en,                           hr_employee_master_1.emp_name, hr_employee_master_1.emp_id AS employee_id, dbo.sl_customer_master.customer_id, dbo.sys_branch_payment_type_master.decimal,                           dbo.pos_job_order_payment.pos_job_order_type_id, dbo.pos_job_order_payment.open_drawer_master_id, dbo.pos_job_order_payment.branch_master_id, dbo.pos_job_order_payment.company_master_id,                              (SELECT        voucher_no                                FROM            dbo.pos_job_order_payment_voucher                                WHERE        (dbo.pos_job_order_payment.job_payment_id = job_payment_id) AND (dbo.pos_job_order_payment.branch_master_id = branch_master_id) AND                                                           (dbo.pos_job_order_payment.job_order_id = job_order_id)) AS voucher_no, dbo.hr_employee_master.emp_name AS cashier_name,pos_job_order_payment_customer.card_ref  FROM            dbo.pos_job_order_payment INNER JOIN                          dbo.sys_branch_payment_type_master ON dbo.pos_job_order_payment.branch_payment_type_id = dbo.sys_branch_payment_type_master.branch_payment_type_id INNER JOIN                          dbo.hr_employee_master ON dbo.pos_job_order_payment.emp_id = dbo.hr_employee_master.emp_id LEFT OUTER JOIN                          sl_customer_master INNER JOIN                          pos_job_order_payment_customer ON sl_customer_master.customer_id = pos_job_order_payment_customer.customer_id ON                           pos_job_order_payment.job_order_id = pos_job_order_payment_customer.job_order_id AND                           pos_job_order_payment.branch_master_id = pos_job_order_payment_customer.branch_master_id AND                           dbo.pos_job_order_payment.job_payment_id = dbo.pos_job_order_payment_customer.job_payment_id LEFT OUTER JOIN                          dbo.hr_employee_master AS hr_employee_master_1 INNER JOIN                          dbo.pos_job_order_payment_employee ON hr_employee_master_1.emp_id = dbo.pos_job_order_payment_employee.emp_id ON                           dbo.pos_job_order_payment.company_master_id = dbo.pos_job_order_payment_employee.company_master_id AND                           dbo.pos_job_order_payment.job_order_id = dbo.pos_job_order_payment_employee.job_order_id AND                           dbo.pos_job_order_payment.branch_master_id = dbo.pos_job_order_payment_employee.branch_master_id WHERE        (dbo.pos_job_order_payment.job_order_id = @job_order_id) AND (dbo.pos_job_order_payment.branch_master_id = @branch_master_id)  ;"
        Get_Load_Kitchen_Order_SQL += "SELECT   pos_job_order_modifiers.barcode_master_id,isnull(pos_job_order_modifiers.cost,0) as cost,  pos_job_order_modifiers.job_order_modifier_id, pos_job_order_modifiers.job_order_tran_id, pos_job_order_modifiers.item_master_id,                        pos_job_order_modifiers.qty AS modifiers_qty, pos_job_order_modifiers.unit_price, pos_job_order_modifiers.unit_master_id,                        pos_job_order_modifiers.job_order_tran_type_id, 'old' AS status, inv_unit_master.unit_master_en_name, inv_unit_master.unit_master_ar_name,                        ISNULL(pos_job_order_modifiers.pos_modifier_alt_name, '') AS pos_modifier_alt_name, pos_job_order_modifiers.item_master_en_name,                        pos_job_order_modifiers.item_master_ar_name,  pos_job_order_tran.job_order_id,                        pos_job_order_modifiers.branch_master_id, pos_job_order_modifiers.company_master_id,                       pos_job_order_modifiers.drawer_branch_master_id,0 as from_tran,pos_job_order_modifiers.factor,isnull(pos_job_order_modifiers.vat_amt,0) as vat_amt FROM         pos_job_order_modifiers INNER JOIN                       inv_unit_master ON pos_job_order_modifiers.unit_master_id = inv_unit_master.unit_master_id INNER JOIN                       pos_job_order_tran ON pos_job_order_modifiers.job_order_tran_id = pos_job_order_tran.job_order_tran_id AND                        pos_job_order_modifiers.branch_master_id = pos_job_order_tran.branch_master_id AND                        pos_job_order_modifiers.company_master_id = pos_job_order_tran.company_master_id WHERE     (pos_job_order_modifiers.job_order_tran_id IN                           (SELECT     job_order_tran_id                             FROM          pos_job_order_tran AS pos_job_order_tran_1  WHERE      (job_order_id = @job_order_id)  AND (pos_job_order_tran.branch_master_id = @branch_master_id)   and pos_job_order_modifiers.drawer_branch_master_id=pos_job_order_tran .drawer_branch_master_id))                             and  (pos_job_order_tran.branch_master_id = @branch_master_id)                               and  (pos_job_order_tran.job_order_id = @job_order_id)                              and pos_job_order_modifiers.drawer_branch_master_id=pos_job_order_tran .drawer_branch_master_id ;"
        Get_Load_Kitchen_Order_SQL += " SELECT     sys_address_master.address_id, sys_address_master.country_id, sys_address_master.city_id, sys_address_master.area_id, sys_address_master.block,  sys_address_master.road, sys_address_master.building, sys_address_master.flat, sys_address_master.fax, sys_address_master.mobile, sys_address_master.phone, sys_address_master.email, sys_address_master.website, sys_address_master.other, sys_country_master.country_en_name, sys_country_master.country_ar_name,  sys_city_master.city_en_name, sys_city_master.city_ar_name, sys_area_master.area_en_name, sys_area_master.area_ar_name, sl_customer_master.cr_no, sl_customer_master.customer_name_en, sl_customer_master.customer_name_ar, pos_job_order_master.job_order_id, pos_job_order_master.job_order_ref, sys_city_master.srv_percentage, sys_city_master.srv_amount, sys_branch_master.branch_master_en_name, sys_branch_master.company_master_id,pos_job_order_master.branch_master_id, sys_address_master.startdate, sys_address_master.end_date, sys_address_master.Saturday, sys_address_master.Sunday, sys_address_master.Monday, sys_address_master.Tuesday, sys_address_master.Wednesday, sys_address_master.Thursday, sys_address_master.Friday, sys_address_master.duration, sys_member_master.member_en_name, sys_member_master.member_ar_name, sys_member_master.credit_limit,          sys_member_master.discount_perc, sys_member_master.point_system, sys_member_master.reservation_delay_time FROM         sys_member_master RIGHT OUTER JOIN     pos_job_order_master INNER JOIN   sl_customer_master ON pos_job_order_master.customer_id = sl_customer_master.customer_id ON sys_member_master.member_ref = sl_customer_master.member_ref LEFT OUTER JOIN   sys_country_master RIGHT OUTER JOIN  sys_branch_master RIGHT OUTER JOIN                       sys_city_master ON sys_branch_master.branch_master_id = sys_city_master.branch_master_id RIGHT OUTER JOIN                       sys_area_master RIGHT OUTER JOIN                       sys_address_master ON sys_area_master.area_id = sys_address_master.area_id ON sys_city_master.city_id = sys_address_master.city_id ON                        sys_country_master.country_id = sys_address_master.country_id ON pos_job_order_master.address_id = sys_address_master.address_id   "

        Get_Load_Kitchen_Order_SQL += " WHERE     (sys_address_master.address_id = pos_job_order_master.address_id) AND (pos_job_order_master.branch_master_id = @branch_master_id)  AND (pos_job_order_master.job_order_id = @job_order_id) and       (pos_job_order_master.job_order_id = @job_order_id)    and pos_job_order_master.branch_master_id=@branch_master_id ;"
    End Function
    ''' <summary>
    ''' Chooses which SQL load_pos_job_order runs: Bill selects Get_Load_Order_SQL and Kitchen
    ''' selects Get_Load_Kitchen_Order_SQL.
    ''' </summary>
    Public Enum PrintMode
        Bill = 0
        Kitchen = 1
    End Enum
    ''' <summary>
    ''' Runs the chosen load batch for one order and returns a DataSet with tables order, car, tran,
    ''' booking, payment, modifiers and delivery, where tran also holds the modifier rows. All rows
    ''' are accepted before returning, so each one starts as Unchanged and any later edit shows up
    ''' in its RowState.
    ''' </summary>
    Public Function load_pos_job_order(ByVal job_order_id As Integer, ByVal branch_master_id As Integer, ByVal _Printmode As PrintMode) As DataSet
        Try
            ' Fill opens a closed connection by itself and closes it again afterwards, so this
            ' method never opens it. A connection that is already open is left open until the
            ' Close call further down.
            Dim cn As SqlClient.SqlConnection = Get_Connection()
            Dim dst As New DataSet
            Dim strsql As String
            Select Case _Printmode
                Case PrintMode.Bill
                    strsql = Get_Load_Order_SQL()
                Case PrintMode.Kitchen
                    strsql = Get_Load_Kitchen_Order_SQL()
            End Select
            ' The whole seven-statement batch goes into one command, so a single Fill returns all
            ' the result sets.
            Dim cmd As New SqlClient.SqlCommand(strsql, cn)
            cmd.CommandType = CommandType.Text
            ' Only @job_order_id and @branch_master_id are bound, and these two are the only
            ' parameters that either batch uses.
            Dim param0 As New SqlClient.SqlParameter("@job_order_id", job_order_id)
            cmd.Parameters.Add(param0)
            If dst.Tables.Count > 0 Then
                If dst.Tables("order").Rows.Count > 0 Then
                    Dim param1 As New SqlClient.SqlParameter("@branch_master_id", dst.Tables("order").Rows(0).Item("branch_master_id"))
                    cmd.Parameters.Add(param1)
                Else
                    Dim param1 As New SqlClient.SqlParameter("@branch_master_id", branch_master_id)
                    cmd.Parameters.Add(param1)
                End If
            Else
                Dim param1 As New SqlClient.SqlParameter("@branch_master_id", branch_master_id)
                cmd.Parameters.Add(param1)
            End If
            Dim adp As New SqlClient.SqlDataAdapter(cmd)
            ' Fill names the result tables load_pos_job_order, load_pos_job_order1,
            ' load_pos_job_order2 and so on. The lines below replace those names by position.
            adp.Fill(dst, "load_pos_job_order")
            ' Tables(6) must exist, so each batch has to return seven result sets even when some
            ' are empty. An empty result set still creates its table with its columns.
            dst.Tables(0).TableName = "order"
            dst.Tables(1).TableName = "car"
            dst.Tables(2).TableName = "tran"
            dst.Tables(3).TableName = "booking"
            dst.Tables(4).TableName = "payment"
            dst.Tables(5).TableName = "modifiers"
            dst.Tables(6).TableName = "delivery"
            ' Merge copies the modifier rows into tran and adds the modifier-only columns, such as
            ' modifiers_qty, factor and job_order_modifier_id, which are DBNull on the original
            ' line rows. No primary key is defined, so modifier rows are appended, not matched.
            ' update_pos_job_order_tran later finds them in tran by job_order_tran_id and type 2
            ' or 3.
            dst.Tables("tran").Merge(dst.Tables("modifiers"), True, MissingSchemaAction.Add)
            ' AcceptChanges makes the merged rows Unchanged, like the filled ones.
            dst.AcceptChanges()
            cn.Close()
            cn.Dispose()
            adp.Dispose()
            cmd.Dispose()
            Return dst
        Catch ex As Exception
            ' On any error, the stack trace is reported and the function ends without a Return, so
            ' the caller receives Nothing instead of a DataSet.
            Msgbox("load_pos_job_order:" & ex.StackTrace, System.Diagnostics.EventLogEntryType.Error)
        End Try
    End Function
    Public Function get_update_pos_book_master() As String
        ' Ids are strings, and the lookup is by id alone, across all companies and branches.
        get_update_pos_book_master += "declare @check int ; set @check = (select count(book_master_id) from pos_book_master where book_master_id=@book_master_id);"
        ' New ids are 'L' followed by the table's row count plus one, or the next number after it
        ' that no booking holds yet. Example: 57 bookings give 'L58', or 'L59' if 'L58' is taken.
        get_update_pos_book_master += "if @check = 0   begin   declare @next int ; set @next = (SELECT count(*) from pos_book_master )+1 ; while exists (select book_master_id from pos_book_master where book_master_id = N'L' + convert(varchar(50),@next)) set @next = @next + 1 ; set @book_master_id = N'L' + convert(varchar(50),@next) "
        ' On insert, modifiy_date is the server's current time, and company and branch come from
        ' the parameters.
        get_update_pos_book_master += "insert into pos_book_master (book_master_id,customer_id,from_date,to_date,section_component_id,company_master_id, branch_master_id,emp_id,guest_count,modifiy_date)  values (@book_master_id, @customer_id,@from_date,@to_date,@section_component_id,@company_master_id ,@branch_master_id,@emp_id,@guest_count,( getdate()));  end  "
        ' An existing booking has every column except its id overwritten, including company and
        ' branch.
        get_update_pos_book_master += "if @check > 0   begin   update pos_book_master set customer_id=@customer_id,from_date=@from_date,to_date=@to_date, section_component_id=@section_component_id,company_master_id=@company_master_id,branch_master_id=@branch_master_id ,emp_id=@emp_id,guest_count=@guest_count,modifiy_date=(getdate())  where book_master_id=@book_master_id;  end  "
    End Function
    ''' <summary>
    ''' Saves one booking row and links it to the order. The command must already carry the
    ''' transaction, because this method never sets cmd.Transaction. Errors roll back the caller's
    ''' transaction and are thrown on to the caller.
    ''' </summary>
    Public Sub update_pos_book_master(ByVal transaction As SqlClient.SqlTransaction, ByVal cmd As SqlClient.SqlCommand, ByVal dr As DataRow, ByVal job_order_id As Integer)
        Try
            cmd.Parameters.Clear()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = get_update_pos_book_master()
            ' The 50-character VarChar size also caps the id that comes back through the
            ' parameter.
            Dim book_master_id As New SqlClient.SqlParameter("@book_master_id", SqlDbType.VarChar, 50)
            book_master_id.Direction = ParameterDirection.InputOutput
            cmd.Parameters.Add(book_master_id)
            ' A "new" row (matched in any letter case) sends the id "0", which leads the batch
            ' into its insert path. Any other status sends the row's own id. If that id is not
            ' found, the row is also inserted, but under a freshly generated 'L' id, not its own.
            If dr.Item("status").ToString.ToLower = "new" Then
                cmd.Parameters("@book_master_id").Value = "0"
            Else
                cmd.Parameters("@book_master_id").Value = dr.Item("book_master_id")
            End If
            ' Customer, dates, section and guest count are sent as the row holds them, and each
            ' parameter's type is inferred from its value.
            Dim customer_id As New SqlClient.SqlParameter("@customer_id", dr.Item("customer_id"))
            cmd.Parameters.Add(customer_id)
            Dim from_date As New SqlClient.SqlParameter("@from_date", dr.Item("from_date"))
            cmd.Parameters.Add(from_date)
            Dim to_date As New SqlClient.SqlParameter("@to_date", dr.Item("to_date"))
            cmd.Parameters.Add(to_date)
            Dim section_component_id As New SqlClient.SqlParameter("@section_component_id", dr.Item("section_component_id"))
            cmd.Parameters.Add(section_component_id)
            ' Company and branch come from Kitchen_Printing_Settings, not from the row, and the
            ' employee comes from login_emp_id.
            Dim company_master_id As New SqlClient.SqlParameter("@company_master_id", Kitchen_Printing_Settings.Company_master_id)
            cmd.Parameters.Add(company_master_id)
            Dim branch_master_id As New SqlClient.SqlParameter("@branch_master_id", Kitchen_Printing_Settings.Branch_master_id)
            cmd.Parameters.Add(branch_master_id)
            Dim emp_id As New SqlClient.SqlParameter("@emp_id", login_emp_id)
            cmd.Parameters.Add(emp_id)
            Dim guest_count As New SqlClient.SqlParameter("@guest_count", dr.Item("guest_count"))
            cmd.Parameters.Add(guest_count)
            cmd.ExecuteNonQuery()
            ' After ExecuteNonQuery, the InputOutput parameter holds the id the batch used: the
            ' generated one for an insert, or the unchanged one for an update. It must be read
            ' before Clear drops the parameter.
            Dim book_master_id_value As String = cmd.Parameters("@book_master_id").Value
            cmd.Parameters.Clear()
            ' The second step links the booking to the order through a stored procedure. It reuses
            ' the same command and transaction, so both writes commit or roll back together.
            cmd.CommandText = "update_pos_job_order_book"
            cmd.CommandType = CommandType.StoredProcedure
            ' tran_id comes from the row, and loaded rows get it from the booking SELECT.
            Dim tran_id1 As New SqlClient.SqlParameter("@tran_id", dr.Item("tran_id"))
            cmd.Parameters.Add(tran_id1)
            Dim book_master_id1 As New SqlClient.SqlParameter("@book_master_id", book_master_id_value)
            cmd.Parameters.Add(book_master_id1)
            Dim job_order_id1 As New SqlClient.SqlParameter("@job_order_id", job_order_id)
            cmd.Parameters.Add(job_order_id1)
            Dim emp_id1 As New SqlClient.SqlParameter("@emp_id", login_emp_id)
            cmd.Parameters.Add(emp_id1)
            ' The link's status id is fixed at 1 on every save.
            Dim pos_job_order_book_status_id As New SqlClient.SqlParameter("@pos_job_order_book_status_id", 1)
            cmd.Parameters.Add(pos_job_order_book_status_id)
            Dim company_master_id1 As New SqlClient.SqlParameter("@company_master_id", Kitchen_Printing_Settings.Company_master_id)
            cmd.Parameters.Add(company_master_id1)
            Dim branch_master_id1 As New SqlClient.SqlParameter("@branch_master_id", Kitchen_Printing_Settings.Branch_master_id)
            cmd.Parameters.Add(branch_master_id1)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            transaction.Rollback()
            Msgbox(ex.Message, System.Diagnostics.EventLogEntryType.Error)
            Throw
        End Try
    End Sub


    Public Function Get_update_pos_job_order_tran() As String

        ' A negative quantity turns a positive net price negative, so returns reduce totals.
        ' update_pos_job_order_tran applies the same rule before binding, so a price it has
        ' already negated is left as it is.
        Get_update_pos_job_order_tran += "If (@qty < 0) And (@net_price>0) Set @net_price=(@net_price*-1);"
        Get_update_pos_job_order_tran += "Declare @minus int ; "
        Get_update_pos_job_order_tran += " Set @minus = 1 ; "
        ' @minus is -1 for negative quantities and 1 otherwise, including qty 0. It is used only
        ' to scale vat_amt.
        Get_update_pos_job_order_tran += "If @qty < 0  Set   @minus = -1 ; "
        ' The line key is the tran id plus drawer branch, branch and company, so the same tran id
        ' can exist under another drawer branch.
        Get_update_pos_job_order_tran += "Declare @check int ;Set @check = (Select count(job_order_tran_id) from pos_job_order_tran where job_order_tran_id=@job_order_tran_id And  drawer_branch_master_id=@drawer_branch_master_id And branch_master_id=@branch_master_id And  company_master_id=@company_master_id);"
        Get_update_pos_job_order_tran += "If @check = 0   begin   "
        Get_update_pos_job_order_tran += "If @job_order_tran_id =  0 begin  "
        ' Ids are numbered per drawer branch, branch and company, not per order. If the highest
        ' existing id for that drawer branch is 57, the new line gets 58, and with no lines yet it
        ' gets 1.
        Get_update_pos_job_order_tran += "Set @job_order_tran_id = (Select isnull(MAX(job_order_tran_id),0)+1 from pos_job_order_tran where  drawer_branch_master_id=@drawer_branch_master_id And  company_master_id=@company_master_id And branch_master_id=@branch_master_id) "
        Get_update_pos_job_order_tran += " End  "
        Get_update_pos_job_order_tran += "insert into pos_job_order_tran (stnd_cost,job_order_tran_id,job_order_id,item_master_id,barcode_master_id,barcode,qty,unit_price,line_discount,unit_master_id,job_order_tran_type_id, job_order_tran_status_id,emp_id,price_list_master_id,barcode_name,item_master_en_name,item_master_ar_name,net_price,branch_master_id,company_master_id,drawer_branch_master_id,vat_amt,sales_date,modifiy_date,vat_mode) "
        ' VAT is stored with the line's sign, so a vat_amt of 0.15 with qty -2 is stored as -0.15.
        ' net_price, by contrast, arrives already signed.
        Get_update_pos_job_order_tran += "values (@cost,@job_order_tran_id, @job_order_id,@item_master_id,@barcode_master_id,@barcode,@qty,@unit_price,@line_discount, @unit_master_id,@job_order_tran_type_id,@job_order_tran_status_id,@emp_id,@price_list_master_id,@barcode_name,@item_master_en_name, @item_master_ar_name,@net_price,@branch_master_id,@company_master_id,@drawer_branch_master_id,(@vat_amt*@minus),@sales_date,(getdate()),@vat_mode );"
        Get_update_pos_job_order_tran += " End "
        Get_update_pos_job_order_tran += " If @check > 0  begin "
        ' The update rewrites every column except the key columns and sales_date, so sales_date
        ' keeps the value from the insert.
        Get_update_pos_job_order_tran += "update pos_job_order_tran Set stnd_cost=@cost,job_order_id=@job_order_id,item_master_id=@item_master_id,barcode_master_id=@barcode_master_id,barcode=@barcode, qty=@qty,unit_price=@unit_price,line_discount=@line_discount,unit_master_id=@unit_master_id,job_order_tran_type_id=@job_order_tran_type_id, job_order_tran_status_id=@job_order_tran_status_id,emp_id=@emp_id,price_list_master_id=@price_list_master_id ,barcode_name=@barcode_name,item_master_en_name=@item_master_en_name,item_master_ar_name=@item_master_ar_name ,net_price=@net_price,modifiy_date=(getdate()) ,vat_amt=(@vat_amt*@minus),vat_mode=@vat_mode  where job_order_tran_id=@job_order_tran_id And  branch_master_id=@branch_master_id And  company_master_id=@company_master_id And drawer_branch_master_id=@drawer_branch_master_id;  End "

        ' Both totals are sums over every line of the order in pos_job_order_tran, so they include
        ' the line just saved. For example, lines with net prices 10, 5 and -2 give a
        ' job_order_tran_amt of 13.
        Get_update_pos_job_order_tran += "  update pos_job_order_master Set vat_amt = (Select sum(vat_amt) from pos_job_order_tran where branch_master_id=@branch_master_id And  company_master_id=@company_master_id And job_order_id=@job_order_id),job_order_tran_amt = (Select sum(net_price) from pos_job_order_tran where branch_master_id=@branch_master_id And  company_master_id=@company_master_id And job_order_id=@job_order_id)  where branch_master_id=@branch_master_id And  company_master_id=@company_master_id And job_order_id=@job_order_id ;"

        ' This statement must run after the update above, because it reads the new
        ' job_order_tran_amt. A NULL service charge or discount counts as 0. For example, 13 + 1.3
        ' service charge - 0.5 discount = 13.8.
        Get_update_pos_job_order_tran += "  update pos_job_order_master Set job_order_amt = (job_order_tran_amt+isnull(job_order_service_charge,0)-isnull(job_order_discount,0))  where branch_master_id=@branch_master_id And  company_master_id=@company_master_id And job_order_id=@job_order_id ;"
    End Function
    ''' <summary>
    ''' Saves one order line, then inserts its modifiers whose status is "new". It expects cmd to be
    ''' bound to the caller's connection and transaction already. On any error it rolls back that
    ''' transaction and throws the exception on to the caller.
    ''' </summary>
    Public Sub update_pos_job_order_tran(ByVal transaction As SqlClient.SqlTransaction, ByVal cmd As SqlClient.SqlCommand, ByVal dr As DataRow, ByVal job_order_id As Integer, ByVal dst_job_order As DataSet, ByVal tran_mode As pos_job_order_type_id, Optional ByVal original_invoice As Original_invoice_details = Nothing, Optional ByVal Is_Split_Order As Boolean = False)
        Try
            cmd.Parameters.Clear()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Get_update_pos_job_order_tran()
            ' The id goes in and comes out through the same Int parameter.
            Dim job_order_tran_id As New SqlClient.SqlParameter("@job_order_tran_id", SqlDbType.Int)
            job_order_tran_id.Direction = ParameterDirection.InputOutput
            cmd.Parameters.Add(job_order_tran_id)
            ' Only a "discount" row sends its own id and can reach the update branch. Every other
            ' status sends 0, which makes the batch insert the line under a new id.
            Select Case dr.Item("status")
                Case "discount"
                    cmd.Parameters("@job_order_tran_id").Value = dr.Item("job_order_tran_id")
                Case Else
                    cmd.Parameters("@job_order_tran_id").Value = 0
            End Select
            Dim job_order_id1 As New SqlClient.SqlParameter("@job_order_id", job_order_id)
            cmd.Parameters.Add(job_order_id1)
            Dim item_master_id As New SqlClient.SqlParameter("@item_master_id", dr.Item("item_master_id"))
            cmd.Parameters.Add(item_master_id)
            Dim barcode_master_id As New SqlClient.SqlParameter("@barcode_master_id", IsNull(dr.Item("barcode_master_id"), 0))
            cmd.Parameters.Add(barcode_master_id)
            Dim barcode As New SqlClient.SqlParameter("@barcode", IsNull(dr.Item("barcode"), ""))
            cmd.Parameters.Add(barcode)
            Dim barcode_name As New SqlClient.SqlParameter("@barcode_name", IsNull(dr.Item("barcode_name"), ""))
            cmd.Parameters.Add(barcode_name)
            ' For returns, the quantity is negated and written back into the row, so the caller's
            ' DataSet shows the sign that was saved. For example, qty 2 on a return becomes -2.
            Dim qty As Decimal = IsNull(dr.Item("qty"), 0)
            If tran_mode = pos_job_order_type_id.Return_order Then
                qty = qty * -1
                dr.Item("qty") = qty
            End If
            Dim net_price As Decimal = IsNull(dr.Item("net_price"), 0)
            ' Net price follows the sign of qty, so with qty -2 and net price 7.000 the bound
            ' value is -7.000. A net price that is already negative, or zero, is left as it is.
            If qty < 0 AndAlso IsNull(dr.Item("net_price"), 0) > 0 Then
                net_price = net_price * -1
            End If
            Dim qty1 As New SqlClient.SqlParameter("@qty", qty)
            cmd.Parameters.Add(qty1)
            Dim unit_price As New SqlClient.SqlParameter("@unit_price", IsNull(dr.Item("unit_price"), 0))
            cmd.Parameters.Add(unit_price)
            Dim line_discount As New SqlClient.SqlParameter("@line_discount", IsNull(dr.Item("line_discount"), 0))
            cmd.Parameters.Add(line_discount)
            Dim unit_master_id As New SqlClient.SqlParameter("@unit_master_id", IsNull(dr.Item("unit_master_id"), 1))
            cmd.Parameters.Add(unit_master_id)
            Dim net_price1 As New SqlClient.SqlParameter("@net_price", net_price)
            cmd.Parameters.Add(net_price1)
            Dim job_order_tran_type_id As New SqlClient.SqlParameter("@job_order_tran_type_id", dr.Item("job_order_tran_type_id"))
            cmd.Parameters.Add(job_order_tran_type_id)
            Dim job_order_tran_status_id As New SqlClient.SqlParameter("@job_order_tran_status_id", dr.Item("job_order_tran_status_id"))
            cmd.Parameters.Add(job_order_tran_status_id)
            Dim emp_id As New SqlClient.SqlParameter("@emp_id", dr.Item("emp_id"))
            cmd.Parameters.Add(emp_id)
            Dim price_list_master_id As New SqlClient.SqlParameter("@price_list_master_id", dr.Item("price_list_master_id"))
            cmd.Parameters.Add(price_list_master_id)
            Dim item_master_en_name As New SqlClient.SqlParameter("@item_master_en_name", dr.Item("item_master_en_name"))
            cmd.Parameters.Add(item_master_en_name)
            Dim item_master_ar_name As New SqlClient.SqlParameter("@item_master_ar_name", dr.Item("item_master_ar_name"))
            cmd.Parameters.Add(item_master_ar_name)
            Dim branch_master_id As New SqlClient.SqlParameter("@branch_master_id", dr.Item("branch_master_id"))
            cmd.Parameters.Add(branch_master_id)
            Dim company_master_id As New SqlClient.SqlParameter("@company_master_id", dr.Item("company_master_id"))
            cmd.Parameters.Add(company_master_id)
            Dim drawer_branch_master_id As New SqlClient.SqlParameter("@drawer_branch_master_id", dr.Item("drawer_branch_master_id"))
            cmd.Parameters.Add(drawer_branch_master_id)
            Dim cost As New SqlClient.SqlParameter("@cost", dr.Item("cost"))
            cmd.Parameters.Add(cost)
            ' vat_amt is bound unsigned, as read from the row, and the batch applies @minus to it.
            Dim vat_amt1 As New SqlClient.SqlParameter("@vat_amt", dr.Item("vat_amt"))
            cmd.Parameters.Add(vat_amt1)
            Dim vat_mode1 As New SqlClient.SqlParameter("@vat_mode", dr.Item("vat_mode"))
            cmd.Parameters.Add(vat_mode1)
            ' sales_date comes from the shared Sales_Date value for every line, not from the row.
            Dim sales_date1 As New SqlClient.SqlParameter("@sales_date", Sales_Date)
            cmd.Parameters.Add(sales_date1)
            cmd.ExecuteNonQuery()
            ' The InputOutput parameter now holds the line's id, whether new or existing. That id
            ' is used for the modifiers and for the write-back at the end.
            Dim job_order_tran_id_value As Integer = cmd.Parameters("@job_order_tran_id").Value
            ' For a split order, the saved line is marked printed straight away, using the id just
            ' obtained.
            If Is_Split_Order Then
                cmd.Parameters.Clear()
                cmd.CommandText = "update pos_job_order_tran Set printed=1 where job_order_tran_id=" & job_order_tran_id_value
                cmd.ExecuteNonQuery()
            End If
            ' After load_pos_job_order's merge, modifier rows sit in the tran table with type 2 or
            ' 3 and their parent line's id. This lookup uses the row's id before the write-back at
            ' the end of the method replaces it, so modifiers still keyed by the earlier id are
            ' found.
            Dim drs_modifiers() As DataRow = dst_job_order.Tables("tran").Select(" job_order_tran_id=" & dr.Item("job_order_tran_id") & " And job_order_tran_type_id In (2,3)")
            For Each dr_modifier As DataRow In drs_modifiers
                ' Only modifiers whose status is "new" are sent, so loaded 'old' modifiers are not
                ' written again.
                If dr_modifier.Item("status").ToString.ToLower = "new" Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = "update_pos_job_order_modifiers"
                    cmd.CommandType = CommandType.StoredProcedure
                    ' Every call sends a modifier id of 0. The parent link is the line's server
                    ' id, not the row's earlier one.
                    Dim job_order_modifier_id As New SqlClient.SqlParameter("@job_order_modifier_id", 0)
                    cmd.Parameters.Add(job_order_modifier_id)
                    Dim job_order_tran_id1 As New SqlClient.SqlParameter("@job_order_tran_id", job_order_tran_id_value)
                    cmd.Parameters.Add(job_order_tran_id1)
                    Dim item_master_id1 As New SqlClient.SqlParameter("@item_master_id", dr_modifier.Item("item_master_id"))
                    cmd.Parameters.Add(item_master_id1)
                    Dim factor As New SqlClient.SqlParameter("@factor", dr_modifier.Item("factor"))
                    cmd.Parameters.Add(factor)
                    Dim job_order_id2 As New SqlClient.SqlParameter("@job_order_id", job_order_id)
                    cmd.Parameters.Add(job_order_id2)
                    ' For returns, modifier quantities are negated like the line's, and the row is
                    ' updated to match.
                    Dim qty2 As Decimal = dr_modifier.Item("modifiers_qty")
                    If tran_mode = pos_job_order_type_id.Return_order Then
                        qty2 = qty2 * -1
                        dr_modifier.Item("modifiers_qty") = qty2
                    End If
                    Dim modifiers_qty As New SqlClient.SqlParameter("@qty", qty2)
                    cmd.Parameters.Add(modifiers_qty)
                    Dim unit_price2 As New SqlClient.SqlParameter("@unit_price", dr_modifier.Item("unit_price"))
                    cmd.Parameters.Add(unit_price2)
                    Dim unit_master_id2 As New SqlClient.SqlParameter("@unit_master_id", dr_modifier.Item("unit_master_id"))
                    cmd.Parameters.Add(unit_master_id2)
                    Dim job_order_tran_type_id2 As New SqlClient.SqlParameter("@job_order_tran_type_id", dr_modifier.Item("job_order_tran_type_id"))
                    cmd.Parameters.Add(job_order_tran_type_id2)
                    Dim pos_modifier_alt_name2 As New SqlClient.SqlParameter("@pos_modifier_alt_name", dr_modifier.Item("pos_modifier_alt_name"))
                    cmd.Parameters.Add(pos_modifier_alt_name2)
                    Dim item_master_en_name2 As New SqlClient.SqlParameter("@item_master_en_name", dr_modifier.Item("item_master_en_name"))
                    cmd.Parameters.Add(item_master_en_name2)
                    Dim item_master_ar_name2 As New SqlClient.SqlParameter("@item_master_ar_name", dr_modifier.Item("item_master_ar_name"))
                    cmd.Parameters.Add(item_master_ar_name2)
                    Dim barcode_master_id2 As New SqlClient.SqlParameter("@barcode_master_id", dr_modifier.Item("barcode_master_id"))
                    cmd.Parameters.Add(barcode_master_id2)
                    Dim branch_master_id2 As New SqlClient.SqlParameter("@branch_master_id", dr_modifier.Item("branch_master_id"))
                    cmd.Parameters.Add(branch_master_id2)
                    Dim company_master_id2 As New SqlClient.SqlParameter("@company_master_id", dr_modifier.Item("company_master_id"))
                    cmd.Parameters.Add(company_master_id2)
                    Dim drawer_branch_master_id2 As New SqlClient.SqlParameter("@drawer_branch_master_id", dr_modifier.Item("drawer_branch_master_id"))
                    cmd.Parameters.Add(drawer_branch_master_id2)
                    Dim cost1 As New SqlClient.SqlParameter("@cost", dr_modifier.Item("cost"))
                    cmd.Parameters.Add(cost1)
                    cmd.ExecuteNonQuery()
                End If
            Next

            ' The row takes the server id last, so the modifier lookup above still worked with the
            ' earlier id. Later saves of this row then carry the stored id.
            dr.Item("job_order_tran_id") = job_order_tran_id_value
        Catch ex As Exception
            ' The caller's transaction is already rolled back when the exception reaches it, so
            ' calling Commit or Rollback on it there throws.
            transaction.Rollback()
            Msgbox(ex.Message, System.Diagnostics.EventLogEntryType.Error)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Saves one payment row. For credit settlements it also saves a credit record, and it always
    ''' marks the order Paid. It has the same rollback-and-throw behaviour as the other savers.
    ''' </summary>
    Public Sub update_pos_job_order_payment(ByVal transaction As SqlClient.SqlTransaction, ByVal cmd As SqlClient.SqlCommand, ByVal job_order_id As Integer, ByVal dr As DataRow, ByVal job_order_ref As String, ByVal open_drawer_master_id As Integer, Optional ByVal Re_settle As Boolean = False)
        Try
            cmd.Parameters.Clear()
            cmd.CommandText = "update_pos_job_order_payment"
            cmd.CommandType = CommandType.StoredProcedure
            Dim job_payment_id As New SqlClient.SqlParameter("@job_payment_id", SqlDbType.Int)
            job_payment_id.Direction = ParameterDirection.InputOutput
            cmd.Parameters.Add(job_payment_id)
            ' A "new" row sends id 0 and lets the procedure assign one, while other rows send
            ' their stored job_payment_id.
            If dr.Item("status").ToString.ToLower = "new" Then
                cmd.Parameters("@job_payment_id").Value = 0
            Else
                cmd.Parameters("@job_payment_id").Value = dr.Item("job_payment_id")
            End If
            Dim job_order_id1 As New SqlClient.SqlParameter("@job_order_id", job_order_id)
            cmd.Parameters.Add(job_order_id1)
            Dim paid As New SqlClient.SqlParameter("@paid", dr.Item("paid"))
            cmd.Parameters.Add(paid)
            Dim net_amt As New SqlClient.SqlParameter("@net_amt", dr.Item("net_amt"))
            cmd.Parameters.Add(net_amt)
            Dim rounding As New SqlClient.SqlParameter("@rounding", dr.Item("rounding"))
            cmd.Parameters.Add(rounding)
            Dim pos_shift_id As New SqlClient.SqlParameter("@pos_shift_id", dr.Item("pos_shift_id"))
            cmd.Parameters.Add(pos_shift_id)
            ' The employee recorded is the logged-in one, not the row's emp_id.
            Dim emp_id As New SqlClient.SqlParameter("@emp_id", login_emp_id)
            cmd.Parameters.Add(emp_id)
            Dim branch_payment_type_id As New SqlClient.SqlParameter("@branch_payment_type_id", dr.Item("branch_payment_type_id"))
            cmd.Parameters.Add(branch_payment_type_id)
            Dim acc_id As New SqlClient.SqlParameter("@acc_id", dr.Item("acc_id"))
            cmd.Parameters.Add(acc_id)
            Dim journal_id As New SqlClient.SqlParameter("@journal_id", dr.Item("journal_id"))
            cmd.Parameters.Add(journal_id)
            Dim assign_to1 As New SqlClient.SqlParameter("@assign_to", dr.Item("assign_to"))
            cmd.Parameters.Add(assign_to1)
            Dim payment_type_rate As New SqlClient.SqlParameter("@payment_type_rate", dr.Item("payment_type_rate"))
            cmd.Parameters.Add(payment_type_rate)
            Dim pos_job_order_type_id As New SqlClient.SqlParameter("@pos_job_order_type_id", dr.Item("pos_job_order_type_id"))
            cmd.Parameters.Add(pos_job_order_type_id)
            ' Branch and company come from the row, but the drawer branch comes from
            ' Kitchen_Printing_Settings and the POS id from pos_id, so the drawer branch can
            ' differ from the payment's branch.
            Dim branch_master_id As New SqlClient.SqlParameter("@branch_master_id", dr.Item("branch_master_id"))
            cmd.Parameters.Add(branch_master_id)
            Dim company_master_id As New SqlClient.SqlParameter("@company_master_id", dr.Item("company_master_id"))
            cmd.Parameters.Add(company_master_id)
            Dim open_drawer_master_id1 As New SqlClient.SqlParameter("@open_drawer_master_id", open_drawer_master_id)
            cmd.Parameters.Add(open_drawer_master_id1)
            Dim drawer_branch_master_id As New SqlClient.SqlParameter("@drawer_branch_master_id", Kitchen_Printing_Settings.Branch_master_id)
            cmd.Parameters.Add(drawer_branch_master_id)
            Dim sys_pos_id As New SqlClient.SqlParameter("@sys_pos_id", pos_id)
            cmd.Parameters.Add(sys_pos_id)
            Dim sales_date1 As New SqlClient.SqlParameter("@sales_date", Sales_Date)
            cmd.Parameters.Add(sales_date1)
            cmd.ExecuteNonQuery()
            ' Only payments with assign_to above 0 also get a credit record, keyed by the payment
            ' id that the first call returned.
            If IsNull(dr.Item("assign_to"), 0) > 0 Then
                Dim job_payment_id_value As Integer = cmd.Parameters("@job_payment_id").Value
                cmd.Parameters.Clear()
                cmd.CommandText = "update_pos_job_order_credit_payment"
                cmd.CommandType = CommandType.StoredProcedure
                Dim job_order_id2 As New SqlClient.SqlParameter("@job_order_id", job_order_id)
                cmd.Parameters.Add(job_order_id2)
                Dim job_payment_id1 As New SqlClient.SqlParameter("@job_payment_id", job_payment_id_value)
                cmd.Parameters.Add(job_payment_id1)
                Dim assign_to As New SqlClient.SqlParameter("@assign_to", dr.Item("assign_to"))
                cmd.Parameters.Add(assign_to)
                Dim pos_job_order_type_id1 As New SqlClient.SqlParameter("@pos_job_order_type_id", dr.Item("pos_job_order_type_id"))
                cmd.Parameters.Add(pos_job_order_type_id1)
                ' voucher_no and card_ref are sent as the row holds them. For loaded rows they
                ' come from the payment SELECT and may be DBNull.
                Dim voucher_no As New SqlClient.SqlParameter("@voucher_no", dr.Item("voucher_no"))
                cmd.Parameters.Add(voucher_no)
                Dim net_amt2 As New SqlClient.SqlParameter("@net_amt", dr.Item("net_amt"))
                cmd.Parameters.Add(net_amt2)
                Dim emp_id1 As New SqlClient.SqlParameter("@emp_id", login_emp_id)
                cmd.Parameters.Add(emp_id1)
                ' The creditor depends on the settle type: the payment's customer for room
                ' service, the assigned employee for staff, the customer plus card_ref for card
                ' guests, and 0 for any other type. Only the card-guest case sends @card_ref.
                Select Case IsNull(dr.Item("assign_to"), 0)
                    Case pos_settle_type.Room_service
                        Dim creditor_id As New SqlClient.SqlParameter("@creditor_id", dr.Item("customer_id"))
                        cmd.Parameters.Add(creditor_id)
                    Case pos_settle_type.staff
                        ' employee_id is the alias that the load SQL gives the assigned employee,
                        ' which is distinct from the cashier's emp_id.
                        Dim creditor_id As New SqlClient.SqlParameter("@creditor_id", dr.Item("employee_id"))
                        cmd.Parameters.Add(creditor_id)
                    Case pos_settle_type.Visa_Master_guest

                        Dim creditor_id As New SqlClient.SqlParameter("@creditor_id", dr.Item("customer_id"))
                        cmd.Parameters.Add(creditor_id)
                        Dim card_ref As New SqlClient.SqlParameter("@card_ref", dr.Item("card_ref"))
                        cmd.Parameters.Add(card_ref)
                    Case Else
                        Dim creditor_id As New SqlClient.SqlParameter("@creditor_id", 0)
                        cmd.Parameters.Add(creditor_id)
                End Select

                Dim branch_master_id1 As New SqlClient.SqlParameter("@branch_master_id", dr.Item("branch_master_id"))
                cmd.Parameters.Add(branch_master_id1)
                Dim company_master_id1 As New SqlClient.SqlParameter("@company_master_id", dr.Item("company_master_id"))
                cmd.Parameters.Add(company_master_id1)
                cmd.ExecuteNonQuery()


            End If
            ' Every payment save, credit or not, sets the order status to Paid.
            ' udpate_order_status clears cmd's parameters, and its errors reach the Catch below.
            udpate_order_status(cmd, job_order_id, dr.Item("branch_master_id"), Call_centre_order_status.Paid)
        Catch ex As Exception
            transaction.Rollback()
            Msgbox(ex.Message, System.Diagnostics.EventLogEntryType.Error)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Asks generate_document_ref for the next order reference for the branch in
    ''' Kitchen_Printing_Settings, and returns it as read from the output parameter. The document
    ''' type id is fixed in code.
    ''' </summary>
    Public Function generate_job_order_ref(ByVal transaction As SqlClient.SqlTransaction, ByVal cmd As SqlClient.SqlCommand) As String
        Try


            cmd.Parameters.Clear()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "generate_document_ref"
            Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter("@branch_master_id", SqlDbType.Int)
            param.Value = Kitchen_Printing_Settings.Branch_master_id
            cmd.Parameters.Add(param)
            Dim param1 As SqlClient.SqlParameter = New SqlClient.SqlParameter("@document_type_id", SqlDbType.Int)
            param1.Value = 11
            cmd.Parameters.Add(param1)
            Dim new_ref As SqlClient.SqlParameter = New SqlClient.SqlParameter("@new_doc_ref", SqlDbType.NVarChar, 50)
            new_ref.Direction = ParameterDirection.InputOutput
            cmd.Parameters.Add(new_ref)
            ' An InputOutput parameter is also sent as input, so it gets a starting value before
            ' the call.
            cmd.Parameters("@new_doc_ref").Value = ""
            cmd.ExecuteNonQuery()
            Return cmd.Parameters("@new_doc_ref").Value
        Catch ex As Exception
            ' Unlike the other savers, this Catch does not rethrow. After rolling back and
            ' reporting, the function returns Nothing, so the caller sees a missing reference
            ' instead of an exception.
            transaction.Rollback()
            Msgbox(ex.Message, System.Diagnostics.EventLogEntryType.Error)
        End Try
    End Function
    ''' <summary>
    ''' Returns an upsert batch for one car number row, keyed by car id, branch and company. The Sub
    ''' of the same name below calls this parameterless overload to get its text.
    ''' </summary>
    Public Function update_pos_job_order_car_no_list() As String
        update_pos_job_order_car_no_list = "Declare @check int ; Set @check = (Select count(pos_job_order_car_id) from pos_job_order_car_no_list where pos_job_order_car_id=@pos_job_order_car_id And branch_master_id=@branch_master_id  And company_master_id = @company_master_id);"
        ' The insert does not name pos_job_order_car_id, so the table supplies the id. A row with
        ' an unknown car id is therefore inserted under a new id.
        update_pos_job_order_car_no_list += "If @check = 0    begin   insert into pos_job_order_car_no_list (job_order_id,car_no,job_order_ref,branch_master_id,company_master_id,modifiy_date) values  ( @job_order_id,@car_no,@job_order_ref,@branch_master_id,@company_master_id,( getdate()));   End  "
        update_pos_job_order_car_no_list += "If @check > 0   begin   update pos_job_order_car_no_list Set job_order_id=@job_order_id,car_no=@car_no,job_order_ref=@job_order_ref  ,modifiy_date=(getdate()) where pos_job_order_car_id=@pos_job_order_car_id And branch_master_id=@branch_master_id  And company_master_id = @company_master_id;  End "
    End Function
    ''' <summary>
    ''' Saves one car number row for the order, scoped to the company and branch in
    ''' Kitchen_Printing_Settings. On failure it rolls back and rethrows.
    ''' </summary>
    Public Sub update_pos_job_order_car_no_list(ByVal transaction As SqlClient.SqlTransaction, ByVal cmd As SqlClient.SqlCommand, ByVal job_order_id As Integer, ByVal dr As DataRow, ByVal job_order_ref As String)
        Try
            cmd.Parameters.Clear()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = update_pos_job_order_car_no_list()
            Dim job_order_id1 As New SqlClient.SqlParameter("@job_order_id", job_order_id)
            cmd.Parameters.Add(job_order_id1)
            Dim car_no As New SqlClient.SqlParameter("@car_no", dr.Item("car_no"))
            cmd.Parameters.Add(car_no)
            Dim job_order_ref1 As New SqlClient.SqlParameter("@job_order_ref", job_order_ref)
            cmd.Parameters.Add(job_order_ref1)
            ' pos_job_order_car_id is sent as the row holds it, and it decides between insert and
            ' update in the batch.
            Dim pos_job_order_car_id As New SqlClient.SqlParameter("@pos_job_order_car_id", dr.Item("pos_job_order_car_id"))
            cmd.Parameters.Add(pos_job_order_car_id)
            Dim company_master_id As New SqlClient.SqlParameter("@company_master_id", Kitchen_Printing_Settings.Company_master_id)
            cmd.Parameters.Add(company_master_id)
            Dim branch_master_id As New SqlClient.SqlParameter("@branch_master_id", Kitchen_Printing_Settings.Branch_master_id)
            cmd.Parameters.Add(branch_master_id)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            transaction.Rollback()
            Msgbox(ex.Message, System.Diagnostics.EventLogEntryType.Error)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Runs delete_pos_job_order_customers with only the order id, and no branch or company is
    ''' passed.
    ''' </summary>
    Public Sub delete_pos_job_order_customers(ByVal transaction As SqlClient.SqlTransaction, ByVal cmd As SqlClient.SqlCommand, ByVal job_order_id As Integer)
        Try
            cmd.Parameters.Clear()
            cmd.CommandText = "delete_pos_job_order_customers"
            Dim param0 As New SqlClient.SqlParameter("@job_order_id", job_order_id)
            cmd.Parameters.Add(param0)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            transaction.Rollback()
            Msgbox(ex.Message, System.Diagnostics.EventLogEntryType.Error)
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Removes the order's car numbers for the company and branch in Kitchen_Printing_Settings,
    ''' inside the caller's transaction.
    ''' </summary>
    Public Sub delete_pos_job_order_car_no_list(ByVal transaction As SqlClient.SqlTransaction, ByVal cmd As SqlClient.SqlCommand, ByVal job_order_id As Integer)
        Try
            cmd.Parameters.Clear()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "delete_pos_job_order_car_no_list"
            Dim param0 As New SqlClient.SqlParameter("@job_order_id", job_order_id)
            cmd.Parameters.Add(param0)
            Dim param1 As New SqlClient.SqlParameter("@company_master_id", Kitchen_Printing_Settings.Company_master_id)
            cmd.Parameters.Add(param1)
            Dim param2 As New SqlClient.SqlParameter("@branch_master_id", Kitchen_Printing_Settings.Branch_master_id)
            cmd.Parameters.Add(param2)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Msgbox(ex.Message, System.Diagnostics.EventLogEntryType.Error)
            transaction.Rollback()
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Per-city service charge settings. For order mode 1, get_service_charge lets a positive
    ''' percentage or amount here replace the mode's own values.
    ''' </summary>
    Public Structure city_service
        Public city_id As String
        Public srv_percentage As Decimal
        Public srv_amount As Decimal
    End Structure
    ''' <summary>
    ''' Returns the service charge for a bill total. The result is 0 when there is no mode list or
    ''' the mode is 0; otherwise it is the mode's percentage or fixed amount, and for mode 1 the
    ''' city's values override those in turn. At each level, a positive fixed amount wins over a
    ''' percentage because it is assigned last.
    ''' </summary>
    Public Function get_service_charge(ByVal total_bill As Decimal, ByVal job_order_mode_id As Integer, ByVal cityservice As city_service) As Decimal
        Dim amt As Decimal
        If IsNothing(job_order_mode_list) Then
            Return 0
        Else
            Dim srv As Decimal
            ' The Integer is tested as a Boolean, so any non-zero mode id counts as true, and 0
            ' leaves srv at 0.
            If job_order_mode_id Then
                ' Select returns every matching row. Indexing (0) throws when the mode id is not
                ' in the list, and that exception is not caught here.
                Dim dr As DataRow = job_order_mode_list.Tables(0).Select("job_order_mode_id=" & job_order_mode_id)(0)
                Select Case job_order_mode_id
                    Case 1
                        'City master setup  should have precedence over order mode 
                        If dr.Item("srv_percentage") > 0 Then
                            ' A bill of 50 with srv_percentage 10 gives 50 * 10 / 100 = 5, which
                            ' is then formatted with currency_format and passed to Round.
                            srv = Round(Format(CDec(total_bill * (dr.Item("srv_percentage") / 100)), currency_format), False)
                        End If
                        ' A positive fixed amount replaces the percentage result, so
                        ' srv_percentage 10 and srv_amount 2 on a bill of 50 give 2, not 5.
                        If dr.Item("srv_amount") > 0 Then
                            srv = Round(Format(CDec(dr.Item("srv_amount")), currency_format), False)
                        End If
                        ' city_service is a structure, so IsNothing on it is False and this block
                        ' runs every time for mode 1. A default value's zero fields leave srv
                        ' unchanged.
                        If Not IsNothing(cityservice) Then
                            If cityservice.srv_percentage > 0 Then
                                ' A city percentage of 5 on a bill of 200 gives 10, replacing the
                                ' mode's charge.
                                srv = Round(Format(total_bill * (cityservice.srv_percentage / 100), currency_format), False)
                            End If
                            If cityservice.srv_amount > 0 Then
                                srv = Round(Format(cityservice.srv_amount, currency_format), False)
                            End If
                        End If
                    ' Other modes ignore the city and use only the mode's own settings.
                    Case Else
                        If dr.Item("srv_percentage") > 0 Then
                            srv = Round(Format(CDec(total_bill * (dr.Item("srv_percentage") / 100)), currency_format), False)
                        End If
                        If dr.Item("srv_amount") > 0 Then
                            srv = Round(Format(CDec(dr.Item("srv_amount")), currency_format), False)
                        End If
                End Select
            End If
            amt = srv
        End If
        Return amt
    End Function

    ''' <summary>
    ''' Carries an order id together with its branch, company and drawer branch ids, the same key
    ''' fields that the SQL above filters on.
    ''' </summary>
    Public Structure Original_invoice_details
        Dim job_order_id As Integer
        Dim branch_master_id As Integer
        Dim company_master_id As Integer
        Dim drawer_branch_master_id As Integer
    End Structure
    ''' <summary>
    ''' POS_SHift is 0 and User_Shift is 1, since no values are given.
    ''' </summary>
    Public Enum ShiftMode
        POS_SHift
        User_Shift
    End Enum
    ''' <summary>
    ''' Members take the values 0 to 9 in the order listed, so inserting one in the middle renumbers
    ''' the members after it.
    ''' </summary>
    Public Enum Print_Mode
        Copy_Process
        Don_Process
        Don_With_Additional
        Settle_Process
        Return_Process
        Modifiy_Process
        Split_Process
        Merge_Process
        Resettle_Bill
        Delivery_Multi_Settle
    End Enum
    ''' <summary>
    ''' Pairs a success flag with a DataSet so that one value can return both.
    ''' </summary>
    Public Structure Submit_status
        Dim Status As Boolean
        Dim dst As DataSet
    End Structure
End Module
