''' <summary>
''' Checks the kitchen printing pass end to end against the database: each test resets the tables
''' with the Database helpers, registers printers whose paths are files in a temporary folder, calls
''' code.init and then code.Find_Orders, and reads back the ticket files and each line's printed
''' flag. Every printer path is a plain file, so a written ticket can be checked as text. xUnit
''' builds a new instance for each test, so each test gets its own folder.
''' </summary>
Public Class KitchenTests
    ''' <summary>
    ''' A random folder under the temp path keeps ticket files from one test out of the checks of
    ''' another.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    ''' <summary>
    ''' Reads the printed bit of one order line back from the database after a pass.
    ''' </summary>
    Private Function Printed(ByVal job_order_tran_id As Integer) As Boolean
        Return Scalar("select printed from pos_job_order_tran where job_order_tran_id = " & job_order_tran_id)
    End Function

    <Fact>
    Public Sub Each_printer_gets_one_ticket_with_its_own_lines_and_the_lines_are_marked_printed()
        New_Order()
        Add_Line(1, 101, "Burger", 2)
        Add_Line(2, 102, "Tea", 1)
        Sql("insert into pos_job_order_modifiers (job_order_modifier_id, branch_master_id, company_master_id, drawer_branch_master_id, job_order_tran_id, item_master_id, qty, unit_master_id, job_order_tran_type_id, item_master_en_name, pos_modifier_alt_name) values (1, 1, 1, 1, 1, 201, 1, 1, 2, N'Cheese', N'')")
        Add_Printer(1, Path.Combine(folder, "grill"), 101)
        Add_Printer(2, Path.Combine(folder, "bar"), 102)
        ' init runs only after every row is in place.
        code.init()

        code.Find_Orders()

        Dim grill As String() = File.ReadAllLines(Path.Combine(folder, "grill"))
        Dim bar As String = File.ReadAllText(Path.Combine(folder, "bar"))
        ' The first three ticket lines are the reference, the mode followed by the order alias,
        ' and the waiter; the fourth line is skipped by Skip(4) below.
        Assert.Equal({"R-0001", "Dine In Table 4", "Sara"}, grill.Take(3))
        ' Quantity 2 prints as "2", the modifier is indented three spaces under its line, and the
        ' order comment follows the lines.
        Assert.Equal({"2 Burger", "   1 Cheese", "No salt"}, grill.Skip(4).Take(3))
        Assert.Contains("1 Tea", bar)
        Assert.DoesNotContain("Burger", bar)
        Assert.True(Printed(1) AndAlso Printed(2))

        ' Both lines are now marked printed, so a second pass must leave both files exactly as
        ' they were.
        code.Find_Orders()

        Assert.Equal(grill, File.ReadAllLines(Path.Combine(folder, "grill")))
        Assert.Equal(bar, File.ReadAllText(Path.Combine(folder, "bar")))
    End Sub

    <Fact>
    Public Sub A_line_whose_item_has_no_printer_is_marked_printed_without_a_ticket()
        New_Order()
        Add_Line(1, 103, "Water", 1)
        Add_Printer(1, Path.Combine(folder, "grill"), 101)
        code.init()

        code.Find_Orders()

        Assert.True(Printed(1))
        ' The line counts as done even though no printer takes item 103, and no file is created
        ' for printer 1.
        Assert.False(File.Exists(Path.Combine(folder, "grill")))
    End Sub

    <Fact>
    Public Sub A_ticket_that_cannot_be_written_leaves_its_line_unprinted_and_logs_an_error()
        ' The "missing" folder is never created, so the ticket file cannot be written.
        Dim printer As String = Path.Combine(folder, "missing", "grill")
        New_Order()
        Add_Line(1, 101, "Burger", 1)
        Add_Printer(1, printer, 101)
        code.init()

        code.Find_Orders()

        Assert.False(Printed(1))
        ' The busy flag must be cleared again after the failed write.
        Assert.False(code.IsBussy)
        ' The error entry's message must begin with the printer path that failed.
        Assert.Contains(New EventLog("Application").Entries.Cast(Of EventLogEntry), Function(e) e.EntryType = EventLogEntryType.Error AndAlso e.Message.StartsWith(printer))
    End Sub
End Class
