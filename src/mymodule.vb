' Holds the session state shared by the POS screens (language, logged-in employee, POS id, formats
' and cached parameter and privilege DataSets) and the helpers that read it. Parameter and
' privilege lookups filter the cached DataSets; a parameter missing from the cache is inserted
' into the database with value 0 and added to the cache, so every lookup returns at least one row.
' The DataSets must be loaded before any lookup runs, since each lookup reads their tables
' directly. Time conversion, rounding, null substitution, exception text, drawer opening and call
' logging sit beside them.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.IO
Module mymodule
    ''' <summary>
    ''' Each value is the sys_privilage_id that get_emp_privilage matches in the privilege table.
    ''' </summary>
    Public Enum Privilage_parameters
        Collect_Sales_From_Customer = 1
        Return_Sales = 2
        Override_Price = 3
        Splite_Order = 4
        Merge_Order = 5
        Reteive_Order = 6
        Change_Order_Mode = 7
        Allow_Enter_Opening_Balance = 8
        Max_Discount = 9
        Allow_Modifiy_Opening_Balance_For_Other_Users = 10
        Delivery_Managment = 11
        Call_Centre_Button = 12
        Allow_Edit_GRN_Before_Post = 13
        Allow_Post_To_Account = 14
        Allow_To_Open_GRN_After_Post = 15
        Allow_Transfere_GRN = 16
        Allow_Edit_GRN_After_Post = 17
        Allow_Modify_Pos_Order = 18
        Allow_To_Create_Inventory_item = 19
        Allow_To_modifiy_Inventory_Item = 20
        Allow_To_Create_Or_Modifiy_Empoyee_Information = 21
        Allow_To_Change_Employee_Login = 22
        Staff_Food = 23
        Collect_Credit_Customer = 24
        Open_cash_drawer = 25
        Show_Price_List_Button = 26
        Show_Receipt_Button = 27
        Allow_Open_Summary_Report_From_Retriev_Screen = 28
        Allow_Transfere_Tables_in_Dine_In = 29
    End Enum

    ''' <summary>
    ''' Each value is the sys_parameter_id matched by get_parameter and get_sys_pos_parameter and
    ''' written by the insert helpers, so the numbers must stay equal to the database ids; they are
    ''' not contiguous.
    ''' </summary>
    Public Enum BranchParameters
        Default_Price_List = 1
        Assembly_Specifications = 2
        Pos_Items_Specifications = 3
        Closing_Inventory_Period = 4
        Profit_And_Lose_Account = 5
        Supplier_Genereal_Ledger_Account = 6
        Customer_Genereal_Ledger_Account = 7
        Salary_Account = 8
        Payment_Voucher_Account = 9
        Receipt_Voucher_Account = 10
        Cost_Of_Sales_Account = 11
        Inventory_Account = 12
        Purchase_Account = 13
        Pos_Groups = 14
        POS_CASH_CUSTOMER_ID = 15
        Default_Currency = 16
        Cashier_Printer_Name = 17
        Default_Comment_Item = 18
        Print_After_Done_Process = 20
        Print_To_Kitchen_After_Done_Process = 21
        Call_Centre_Screen_Delivery_Order_Mode_ID = 22
        Call_Centre_Screen_Pick_up_Order_Mode_ID = 23
        Branch_Menu_Type = 24
        Default_Delivery_City_ID = 25
        Waitres_and_Drivers_ID = 26
        Defaulte_Pos_Order_Mode_New_Order = 27
        Count_Of_Receipt = 28
        Print_Shift_End_During_Close_Time = 29
        Print_Day_End_During_Close_Time = 30
        Delivery_Man_ID = 31
        Delivery_Management_Mode_List = 32
        Car_Seller_List_Employee_Positions = 33
        Inventory_Item_Specifications = 34
        Recipe_Item_Specifications = 35
        LPO_Static_Sender_Branch_Master_ID = 36
        LPO_Static_Receiver_Branch_Master_ID = 37
        Branch_Mail_Sender_Details = 38
        LPO_Send_Mail_To_List = 39
        POS_Send_Mail_To_List = 40
        Default_Delivery_Item = 41
        Payment_Type_Auto_Declaration_In_Cashier_Shift_Declare = 43
        Auto_Logout_Screen_POS_Timer = 44
        Print_Receipt_After_Split_Order = 45
        PoleDisplay_Port_Name = 46
        VAT_Settings = 47
        Closing_Day_Mode = 48
        Receipt_Settings = 50
        PrintReceiptNoInXReport = 51
        PrintItemSoldInXReport = 52
        BlockCloseShiftWithPindingOrders = 53
        Default_Line_Discount_type = 54
    End Enum
    
    Public Structure Account_Period
        Dim acc_period_id As Integer
        Dim acc_period_from_date As Date
        Dim acc_period_to_date As Date
    End Structure
    ''' <summary>
    ''' Win32 call that synthesizes a keystroke; a key press is sent as a keydown (flag 0) followed
    ''' by a keyup (flag 2).
    ''' </summary>
    Private Declare Sub keybd_event Lib "user32.dll" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As UInt32, ByVal dwExtraInfo As UInt32)

    Private Const KEYEVENTF_KEYDOWN As Integer = &H0
    Private Const KEYEVENTF_KEYUP As Integer = &H2
    ''' <summary>
    ''' Rounds by formatting with currency_format and parsing back, e.g. 2.3456 with "0.000" gives
    ''' "2.346" and then 2.346.
    ''' </summary>
    Public Function Currency(ByVal vl As Double) As Double
        Return CDbl(Format(vl, currency_format))
    End Function

    ''' <summary>
    ''' Converts "hh:mm" to total minutes, e.g. "02:30" gives 2*60+30 = 150; input without a colon
    ''' fails on the second index.
    ''' </summary>
    Public Function GetTime(ByVal vl As String) As Integer
        Dim _array() As String = vl.Split(":")
        Return CInt(_array(0)) * 60 + CInt(_array(1))
    End Function
    ''' <summary>
    ''' Converts minutes back to "h:m" through hours with two decimals. For 150: 2.5 gives "2.50",
    ''' hour 2, minute ".50"*60 = 30, so "2:30". For 65: "1.08", minute ".08"*60 = 4.8 rounded to 5,
    ''' so "1:5"; minutes are not zero-padded.
    ''' </summary>
    Public Function SetTime(ByVal vl As Integer) As String
        Dim u As String = Format(CDec(vl / 60), "0.00")
        Dim hour, minute As Integer
        If u.Contains(".") Then
            Dim _pos As Integer = u.IndexOf(".")
            hour = u.Substring(0, _pos)


            minute = u.Replace(hour & ".", "")
            minute = Convert.ToInt32((CDec("." & Format(minute, "00")) * New Decimal(60)))
        Else
            hour = u
        End If


        Return hour & ":" & minute
    End Function

    Public Property Sales_Date As String
    Public Property Day_Mode As String
    Public Property default_language_master_id As Integer
    ''' <summary>
    ''' Stored as the id only: id 2 reads as "English" and any other id as "arabic". Setting the
    ''' exact text "English" stores 2 and anything else stores 1.
    ''' </summary>
    Public Property Selected_Language As String
        Get
            Select Case default_language_master_id

                Case 2
                    Return "English"
                Case Else
                    Return "arabic"
            End Select

        End Get
        Set(value As String)

            Select Case value
                Case "English"
                    default_language_master_id = 2
                Case Else
                    default_language_master_id = 1
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Starts at employee 1 until a login sets it.
    ''' </summary>
    Public Property login_emp_id As Integer = 1
    Public Property pos_id As Integer
    Public Property date_frmt As String = "dd/MMM/yyyy"
    ''' <summary>
    ''' Format used by Currency; three decimals unless changed.
    ''' </summary>
    Public Property currency_format As String = "0.000"
    Public Property Current_shift_emp_id As Integer
    Public Property kitchenprinters As DataSet
    Public Property itemprinters As DataSet
    Public Property dst_company_details As DataTable = Nothing
    Public Property dst_branches_details As DataTable = Nothing
    Public Property branch_parameters As DataSet
    Public Property user_privilage As DataSet
    Public Property sys_pos_parameters As DataSet

    ''' <summary>
    ''' Inserts a value-0 row for the current pos_id and the branch and company held in
    ''' Kitchen_Printing_Settings, so pos_id must be set first.
    ''' </summary>
    Public Sub Add_new_pos_parameter(ByVal sys_parameter_id As Integer)

        Dim _connection As SqlConnection = conn.Get_Connection
        ' When the connection is not open, nothing is inserted and no error is raised.
        If _connection.State = ConnectionState.Open Then
            Dim _string As String = "insert into sys_pos_parameter_value ( branch_master_id, company_master_id, sys_pos_id, sys_parameter_id, value) values  ( @branch_master_id, @company_master_id, @sys_pos_id, @sys_parameter_id, @value) "
            Dim _cmd As New SqlClient.SqlCommand(_string, _connection)

            _cmd.CommandType = CommandType.Text
            _cmd.Parameters.Add("@branch_master_id", code.Kitchen_Printing_Settings.Branch_master_id)
            _cmd.Parameters.Add("@company_master_id", code.Kitchen_Printing_Settings.Company_master_id)
            _cmd.Parameters.Add("@sys_pos_id", pos_id)
            _cmd.Parameters.Add("@value", 0)
            _cmd.Parameters.Add("@sys_parameter_id", sys_parameter_id)
            Try
                _cmd.ExecuteNonQuery()
            Finally
                ' ClearAllPools empties every pooled connection in the process, and the connection
                ' itself is closed and disposed here, so each call needs a fresh connection from
                ' Get_Connection.
                SqlConnection.ClearAllPools()
                _connection.Close()
                _connection.Dispose()
                _cmd.Dispose()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Same insert as Add_new_pos_parameter but into the branch-wide table, without a POS id.
    ''' </summary>
    Public Sub Add_new_branch_parameter(ByVal sys_parameter_id As Integer)

        Dim _connection As SqlConnection = conn.Get_Connection
        If _connection.State = ConnectionState.Open Then
            Dim _string As String = "insert into sys_parameter_value ( branch_master_id, company_master_id,  sys_parameter_id, value) values  ( @branch_master_id, @company_master_id,  @sys_parameter_id, @value) "
            Dim _cmd As New SqlClient.SqlCommand(_string, _connection)

            _cmd.CommandType = CommandType.Text
            _cmd.Parameters.Add("@branch_master_id", code.Kitchen_Printing_Settings.Branch_master_id)
            _cmd.Parameters.Add("@company_master_id", code.Kitchen_Printing_Settings.Company_master_id)
            _cmd.Parameters.Add("@value", 0)
            _cmd.Parameters.Add("@sys_parameter_id", sys_parameter_id)
            Try
                _cmd.ExecuteNonQuery()
            Finally
                SqlConnection.ClearAllPools()
                _connection.Close()
                _connection.Dispose()
                _cmd.Dispose()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads the named column from the first row of the second table, so that table needs at least
    ''' one row and a column with that name.
    ''' </summary>
    Public Function get_pos_parameter(ByVal parameter As String) As Object

        Dim _row As DataRow = sys_pos_parameters.Tables(1).Rows(0)

        Return _row.Item(parameter)

    End Function
    ''' <summary>
    ''' Returns the cached rows whose sys_parameter_id matches; callers read (0).Item("value"). A
    ''' missing parameter still yields one row with value 0, so callers never get an empty array.
    ''' </summary>
    Public Function get_parameter(ByVal parameter As BranchParameters, Optional ByVal Alert As Boolean = False) As DataRow()
        Dim _row As DataRow() = branch_parameters.Tables(0).Select("sys_parameter_id=" & CInt(parameter))
        If _row.Length = 0 Then
            If Alert Then
                code.Msgbox("Please ,set system parameter value for " & parameter.ToString, EventLogEntryType.Information)
            End If

            ' The new row goes to the database and to branch_parameters, so a later call for the
            ' same id finds it and inserts nothing.
            Add_new_branch_parameter(parameter)
            ' The cache row is added first and filled afterwards; its other columns keep their
            ' defaults.
            Dim _new As DataRow = branch_parameters.Tables(0).Rows.Add()
            _new.Item("sys_parameter_id") = CInt(parameter)
            _new.Item("value") = 0
            ' The returned row comes from a separate one-column table, not the cached row, so
            ' changes to it do not reach branch_parameters.
            Dim _dst As New DataTable
            _dst.Columns.Add("value")
            _dst.Rows.Add(0)
            Return _dst.Select

        End If
        Return _row


    End Function


    ''' <summary>
    ''' Like get_parameter, but the match also needs sys_pos_id equal to pos_id, so each POS keeps
    ''' its own value and a missing one is inserted only for this POS.
    ''' </summary>
    Public Function get_sys_pos_parameter(ByVal parameter As BranchParameters, Optional ByVal Alert As Boolean = False) As DataRow()

        Dim _row As DataRow() = sys_pos_parameters.Tables(0).Select("sys_parameter_id = " & CInt(parameter) & " and sys_pos_id = " & pos_id)
        If _row.Length = 0 Then
            If Alert Then

                code.Msgbox("Please ,set system parameter value for " & parameter.ToString, EventLogEntryType.Information)

            End If

            Add_new_pos_parameter(parameter)
            Dim _new As DataRow = sys_pos_parameters.Tables(0).Rows.Add()
            _new.Item("sys_parameter_id") = CInt(parameter)
            _new.Item("sys_pos_id") = pos_id
            _new.Item("value") = 0
            Dim _dst As New DataTable
            _dst.Columns.Add("value")
            _dst.Rows.Add(0)
            Return _dst.Select
        End If
        Return _row


    End Function
    ''' <summary>
    ''' Looks in dst when given, otherwise in the logged-in user's user_privilage. A privilege with
    ''' no row reads as sys_privilage_value 0.
    ''' </summary>
    Public Function get_emp_privilage(ByVal parameter As Privilage_parameters, Optional ByVal dst As DataSet = Nothing) As DataRow()
        Dim _row As DataRow()

        If IsNothing(dst) Then
            _row = user_privilage.Tables(0).Select("sys_privilage_id=" & CInt(parameter))
        Else
            _row = dst.Tables(0).Select("sys_privilage_id=" & CInt(parameter))

        End If
        If _row.Length > 0 Then
            Return _row
        Else
            Dim _dst As New DataTable
            _dst.Columns.Add("sys_privilage_value")
            _dst.Rows.Add(0)
            _row = _dst.Select
            _dst.Dispose()
            Return _row

        End If


    End Function
    ''' <summary>
    ''' Builds the type name, the HRESULT as eight hex digits, the message and the stack trace, then
    ''' one extra line per frame that carries a file line number; frames without debug symbols
    ''' report 0 and are left out.
    ''' </summary>
    Public Function GetExceptionInfo(ByVal ex As Exception) As String
        Dim exceptonInfo As String
        Dim hr As Integer = Marshal.GetHRForException(ex)
        exceptonInfo = ex.GetType().ToString() & "(0x" & hr.ToString("X8") & "): " & ex.Message & Environment.NewLine & ex.StackTrace & Environment.NewLine

        Dim trace As New StackTrace(ex, True)
        For Each frame As StackFrame In trace.GetFrames()
            If (frame.GetFileLineNumber() > 0) Then
                exceptonInfo = exceptonInfo & "Line:" & frame.GetFileLineNumber() & " Filename: " & Path.GetFileName(frame.GetFileName()) & Environment.NewLine
            End If
        Next
        Return exceptonInfo
    End Function
    ''' <summary>
    ''' Rounds to steps of 0.005 by working on the third decimal digit. Format gives three decimals,
    ''' so length is 3 and the divisor is 1000. On any error the message is shown and the function
    ''' returns 0.
    ''' </summary>
    Public Function Round(ByVal No As String, Optional ByVal state As Boolean = False) As Decimal
        Try

            Dim Var As Double
            Dim var_string As String = Format(CDec(No), "0.000")
            Dim str2 As String = var_string.Replace(".", "")
            Dim mystring() As String = var_string.Split(".")
            Dim length As Integer = mystring(1).Length
            If length > 2 Then
                Var = CLng(str2)

                If state Then


                    ' With state set: digit 1-2 drops to 0, 3-7 becomes 5, 8-9 carries up, e.g.
                    ' 2.348 gives 234+1 then "2350" and 2.350.
                    If Var Mod 10 < 3 And Var Mod 10 > 0 Then
                        str2 = str2.Substring(0, str2.Length - 1) & "0"
                    ElseIf Var Mod 10 <= 7 And Var Mod 10 >= 3 Then
                        str2 = str2.Substring(0, str2.Length - 1) & "5"

                    ElseIf Var Mod 10 <= 9 And Var Mod 10 > 7 Then
                        str2 = (CLng(str2.Substring(0, str2.Length - 1)) + 1).ToString & "0"

                    End If
                Else

                    ' Without state: digit 1-4 drops to 0 and 5-9 becomes 5, e.g. 2.347 gives
                    ' "2345" and 2.345. For negative input Mod returns a negative digit, so no
                    ' branch matches and the value stays at three decimals.
                    If Var Mod 10 < 5 And Var Mod 10 > 0 Then
                        str2 = str2.Substring(0, str2.Length - 1) & "0"
                    ElseIf Var Mod 10 <= 9 And Var Mod 10 >= 5 Then
                        str2 = str2.Substring(0, str2.Length - 1) & "5"
                    End If

                End If
                Var = CLng(str2) / (10 ^ length)


            Else
                Var = CDbl(No)
            End If

            Round = CDec(Format(Var, "0.000"))

        Catch ex As Exception
            code.Msgbox(ex.Message, EventLogEntryType.Error)
        End Try

    End Function

    ''' <summary>
    ''' Returns New_value for Nothing, DBNull or an empty string and the value itself otherwise.
    ''' Dates and numbers are returned before the string comparison, and DBNull is caught before it.
    ''' </summary>
    Public Function IsNull(ByVal Value As Object, Optional ByVal New_value As Object = "") As Object
        If IsNothing(Value) Then
            Return New_value
        ElseIf IsDate(Value) Then
            Return Value
        ElseIf IsDBNull(Value) Then
            Return New_value
        ElseIf IsNumeric(Value) = True Then
            Return Value
        ElseIf Value = "" Then
            Return New_value
        Else
            Return Value
        End If
    End Function
    Public Sub OpenDrawer()

        ' Any failure in the file write, the parameter lookup or Shell is skipped silently, so the
        ' drawer simply does not open.
        On Error Resume Next
        Dim Pfile As Integer
        'Set the print location of "escapes.txt"
        'you can use " LPT1 """ for normal printer 
        Pfile = FreeFile()
        FileOpen(1, "c:\escapes.txt", OpenMode.Output)
        ' ESC p is the ESC/POS drawer-kick command. The bytes are written to a file, which is then
        ' handed to the Windows print command for the cashier printer.
        PrintLine(1, Chr(27) & "p" & Chr(0))
        FileClose(1)
        Dim sCommand As String
        ' If Cashier_Printer_Name is not set, get_parameter inserts it with value 0 and the
        ' command becomes "print /d:0 c:\escapes.txt".
        sCommand = "print /d:" & get_parameter(BranchParameters.Cashier_Printer_Name)(0).Item("value") & " c:\escapes.txt"
        Shell(sCommand)

    End Sub

    ''' <summary>
    ''' Logs one call, passing phone number and customer id through IsNull so Nothing becomes an
    ''' empty string. Unlike the parameter inserts it does not check the connection state before
    ''' executing.
    ''' </summary>
    Public Sub update_sys_call_history_master(ByVal phone_no As String, ByVal customer_id As String, ByVal call_status As String, ByVal extension As String, ByVal emp_id As String)
        Dim _con As SqlConnection = conn.Get_Connection
        Dim _strInsert As String = "insert into sys_call_history_master ( phone_no, customer_id, call_status, extension, emp_id) values ( @phone_no, @customer_id, @call_status, @extension, @emp_id)"
        Dim _cmd As New SqlClient.SqlCommand(_strInsert, _con)
        _cmd.CommandType = CommandType.Text
        _cmd.Parameters.Add("@phone_no", IsNull(phone_no, ""))
        _cmd.Parameters.Add("@customer_id", IsNull(customer_id, ""))
        _cmd.Parameters.Add("@call_status", call_status)
        _cmd.Parameters.Add("@extension", extension)
        _cmd.Parameters.Add("@emp_id", emp_id)
        Try
            _cmd.ExecuteNonQuery()
        Finally
            SqlConnection.ClearAllPools()
            _con.Close()
            _con.Dispose()
            _cmd.Dispose()
        End Try
    End Sub

End Module
''' <summary>
''' Plain holder for the closing inventory period id and the purchase, cost-of-sales and inventory
''' account ids.
''' </summary>
Public Class invnetory_parameteres
    Public closing_inventory_period_id As Integer
    Public purchase_acc_id As Integer
    Public cost_of_sales_acc_id As Integer
    Public inventory_acc_id As Integer

End Class
