Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' The tests run the real WTMSLOAD.exe or Form1 against the tables behind DataAccess. xUnit builds
''' a new instance for each test, so the constructor empties the five tables before every test.
''' </summary>
Public Class JobTests
    ' The build output holds WTMSLOAD.exe and ora.txt; DataAccess reads ora.txt from here.
    Private Shared ReadOnly Out As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New()
        ' The directory must be set before the DELETEs because DataAccess looks for ora.txt there.
        ' ExecuteNonQuery reports failure as False instead of throwing, so Assert.True is what
        ' catches a failed cleanup.
        Environment.CurrentDirectory = Out
        For Each table As String In {"D_WAREHOUSE", "D_ORDER", "D_ORDER_DETAIL", "D_DRIVER", "D_TRANS"}
            Assert.True(DataAccess.ExecuteNonQuery("DELETE FROM " & table))
        Next
    End Sub

    Private Shared Function Table(ByVal name As String) As DataTable
        ' The DataSet's only table is named after the database table, and the whole table is
        ' returned.
        Return DataAccess.ExecuteQuery("SELECT * FROM " & name, name).Tables(0)
    End Function

    Private Shared Sub Save(ByVal name As String, ByVal ParamArray rows As Object()())
        ' WHERE 1=0 yields the table's columns with no rows. Each Object() is added by position,
        ' so its values must follow the table's column order, and UpdateDataset then inserts them.
        Dim ds As DataSet = DataAccess.ExecuteQuery("SELECT * FROM " & name & " WHERE 1=0", name)
        For Each values As Object() In rows
            ds.Tables(0).Rows.Add(values)
        Next
        DataAccess.UpdateDataset(ds)
    End Sub

    ' The batch load, as a scheduler starts it: no argument, from the folder holding ora.txt.
    Private Shared Sub RunBatch()
        ' The exit code is never checked; each test judges the run only by the files and rows it
        ' leaves behind.
        Dim run As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Out, "WTMSLOAD.exe") & """") With {.WorkingDirectory = Out, .UseShellExecute = False})
        run.WaitForExit()
    End Sub

    Private Shared Sub WriteOrder(ByVal file As String, ByVal custSoNo As String, ByVal entries As Integer)
        ' With entries = 2 the bill holds two identical detail entries, and the import is expected
        ' to write one detail row per entry.
        Dim detail As String = String.Concat(Enumerable.Repeat("<entry><sku>a</sku></entry>", entries))
        IO.File.WriteAllText(file, "<bill><billhead><cust_so_no>" & custSoNo & "</cust_so_no></billhead><billdetail>" & detail & "</billdetail></bill>")
    End Sub

    <Fact>
    Public Sub BatchLoadImportsEnabledWarehousesOnce()
        ' The FTP root and Backup are removed first so that files left by an earlier run can't
        ' satisfy the backup checks below.
        Dim root As String = Path.Combine(Out, "ftp")
        For Each folder As String In {root, Path.Combine(Out, "Backup")}
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
        For Each wh As String In {"wh1", "wh2", "wh3"}
            Directory.CreateDirectory(Path.Combine(root, wh))
        Next
        WriteOrder(Path.Combine(root, "wh1/o1.xml"), "SO1", 2)
        WriteOrder(Path.Combine(root, "wh2/o2.xml"), "SO2", 1)
        ' dup.xml repeats SO1 under a different warehouse. It is expected to be backed up and
        ' deleted without adding a second SO1 order.
        WriteOrder(Path.Combine(root, "wh2/dup.xml"), "SO1", 1)
        WriteOrder(Path.Combine(root, "wh3/o3.xml"), "SO3", 1)
        ' A file that can't be imported, and one that can't be fetched though an older backup of
        ' its name is there: both stay on the server.
        IO.File.WriteAllText(Path.Combine(root, "wh2/bad.xml"), "<bill>")
        ' A dangling symlink is still listed by the server, but downloading it fails.
        Process.Start("ln", "-s missing """ & Path.Combine(root, "wh1/gone.xml") & """").WaitForExit()
        Dim day As String = DateTime.Now.ToString("yyyyMMdd")
        Directory.CreateDirectory(Path.Combine(Out, "Backup/A", day))
        WriteOrder(Path.Combine(Out, "Backup/A", day, "gone.xml"), "SO0", 1)
        ' Warehouse 0 refuses the login; the others are still loaded.
        Save("D_WAREHOUSE", New Object() {0, "Z", "accZ", "ftp://127.0.0.1:2121/wh1/", "u", "wrong", 0},
             New Object() {1, "A", "accA", "ftp://127.0.0.1:2121/wh1/", "u", "p", 0},
             New Object() {2, "", "accB", "ftp://127.0.0.1:2121/wh2/", "u", "p", DBNull.Value},
             New Object() {3, "C", "accC", "ftp://127.0.0.1:2121/wh3/", "u", "p", 1})

        ' -w gives the user write permission, which the batch needs to delete imported files.
        ' Warehouses 0 and 1 share the wh1 folder, and only warehouse 0 has the wrong password.
        Dim ftp As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 2121 -w -u u -P p -d """ & root & """") With {.UseShellExecute = False})
        Try
            ' The loop polls the port up to 100 times at 100 ms, about ten seconds. If the server
            ' never answers, the batch still runs and the assertions fail.
            For i As Integer = 1 To 100
                Try
                    Using New TcpClient("127.0.0.1", 2121)
                    End Using
                    Exit For
                Catch ex As SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            RunBatch()
        Finally
            ' Kill runs in the Finally block so that the server is stopped even when RunBatch
            ' throws.
            ftp.Kill()
        End Try

        ' Backups land under Backup/<warehouse code>/<yyyyMMdd>/, and an empty code maps to EMPTY.
        ' No backup is expected for warehouse 3, whose last column is 1; rows with 0 or null in
        ' that column are loaded.
        For Each backup As String In {"A/" & day & "/o1.xml", "EMPTY/" & day & "/o2.xml", "EMPTY/" & day & "/dup.xml"}
            Assert.True(IO.File.Exists(Path.Combine(Out, "Backup", backup)), backup)
        Next
        ' o1.xml was deleted after its import. gone.xml stays because its download failed, even
        ' though a backup of that name already existed.
        Assert.Equal({"gone.xml"}, Directory.GetFiles(Path.Combine(root, "wh1")).Select(Function(f) Path.GetFileName(f)))
        Assert.Equal({"bad.xml"}, Directory.GetFiles(Path.Combine(root, "wh2")).Select(Function(f) Path.GetFileName(f)))
        Assert.True(IO.File.Exists(Path.Combine(root, "wh3/o3.xml")))

        Dim orders As DataTable = Table("D_ORDER")
        ' Expected orders are SO1 once, from warehouse 1 with accA, and SO2 from warehouse 2 with
        ' accB. The duplicate SO1, bad.xml and anything from warehouse 3 add no order.
        Assert.Equal({"SO1 1 accA", "SO2 2 accB"}, orders.Rows.Cast(Of DataRow).Select(Function(r) r("CUST_SO_NO") & " " & r("WH_ID") & " " & r("ACCOUNT_NAME")).OrderBy(Function(s) s))
        Dim details As DataTable = Table("D_ORDER_DETAIL")
        For Each order As DataRow In orders.Rows
            ' SO1 had two entries and SO2 had one, so the total of 3 also shows that the duplicate
            ' and the bad file added no detail rows.
            Assert.Equal(If(order("CUST_SO_NO") = "SO1", 2, 1), details.Select("ORDER_ID = " & order("ORDER_ID")).Length)
        Next
        Assert.Equal(3, details.Rows.Count)
    End Sub

    <Fact>
    Public Sub InitTransOpensOneRowADayForEachDriver()
        Save("D_DRIVER", New Object() {"d1"}, New Object() {"d2"})
        ' d2 already has a row from yesterday; d1 has none.
        Save("D_TRANS", New Object() {1, "d2", DateTime.Now.AddDays(-1), DateTime.Now.AddDays(-1)})
        RunBatch()
        ' The second run must add nothing. That gives 3 rows: yesterday's d2 row plus one row
        ' today for each driver.
        RunBatch()
        Dim today As String = DateTime.Now.ToString("yyyy-MM-dd")
        Dim trans As DataTable = Table("D_TRANS")
        Assert.Equal(3, trans.Rows.Count)
        For Each driver As String In {"d1", "d2"}
            Assert.Single(trans.Rows.Cast(Of DataRow).Where(Function(r) r("DRIVER") = driver AndAlso CDate(r("CREATE_DATE")).ToString("yyyy-MM-dd") = today))
        Next
    End Sub

    <Fact>
    Public Sub DataAccessSavesThroughEveryOverload()
        Dim drivers As DataSet = DataAccess.ExecuteQuery("SELECT * FROM D_DRIVER WHERE 1=0", "D_DRIVER")
        Dim t As DataTable = drivers.Tables(0)
        Assert.True(DataAccess.ExecuteNonQuery(New DataRow() {t.Rows.Add("rows")}))
        t.Rows.Add("table")
        ' Saving accepts the rows it wrote, so each call inserts only its newly added row. The
        ' count of 3 proves nothing was inserted twice.
        Assert.True(DataAccess.ExecuteNonQuery(t))
        t.Rows.Add("set")
        Assert.True(DataAccess.ExecuteNonQuery(drivers))
        Assert.Equal("3", DataAccess.ExecuteScalar("SELECT COUNT(*) FROM D_DRIVER"))
        ' A failure is logged and answered with False or "", not thrown.
        Assert.False(DataAccess.ExecuteNonQuery("DELETE FROM NO_SUCH_TABLE"))
        ' A query that returns no row gives "" rather than Nothing.
        Assert.Equal("", DataAccess.ExecuteScalar("SELECT DRIVER_NAME FROM D_DRIVER WHERE 1=0"))
        ' UpdateDataset saves all tables or none: an order whose detail fails is not kept.
        Dim order As DataSet = DataAccess.ExecuteQuery("SELECT * FROM D_ORDER WHERE 1=0", "D_ORDER")
        order.Merge(DataAccess.ExecuteQuery("SELECT * FROM D_ORDER_DETAIL WHERE 1=0", "D_ORDER_DETAIL"))
        order.Tables("D_ORDER").Rows.Add(1)
        ' The two identical (1, 1) detail rows make the save throw. A D_ORDER count of 0 then
        ' shows that the order row inserted in the same call was rolled back.
        order.Tables("D_ORDER_DETAIL").Rows.Add(1, 1)
        order.Tables("D_ORDER_DETAIL").Rows.Add(1, 1)
        Assert.ThrowsAny(Of Exception)(Function() DataAccess.UpdateDataset(order))
        Assert.Equal("0", DataAccess.ExecuteScalar("SELECT COUNT(*) FROM D_ORDER"))
    End Sub

    <Fact>
    Public Sub ReadImportsForTypedWarehouseOnce()
        Dim file As String = Path.Combine(Out, "order.xml")
        WriteOrder(file, "F1", 2)
        ' edtName takes the file path, TextBox1 the warehouse id, and Button1 starts the import.
        Dim form As New Form1
        form.Show()
        ' MessageBox.Show is modal: a timer reads each box's text (Mono's MessageBoxForm) and closes it.
        Dim shown As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        ' Ticks still fire while a modal box runs its message loop. Each tick records and closes
        ' at most one box other than the main form.
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms
                                       If f IsNot form Then
                                           shown.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                                           f.Close()
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Dim read = Sub(whId As String)
                       form.Controls("edtName").Text = file
                       If whId IsNot Nothing Then form.Controls("TextBox1").Text = whId
                       CType(form.Controls("Button1"), Button).PerformClick()
                   End Sub
        ' Four reads give four boxes: no id, then success for 7, then the duplicate check's SQL
        ' for the repeated 7, then success for 8. TextBox1 keeps its last value between reads.
        read(Nothing)
        read("7")
        read("7")
        read("8")
        timer.Stop()
        form.Close()
        Assert.Equal({"WH_ID没选", "SUCCESS", "SELECT COUNT(*) FROM D_ORDER WHERE CUST_SO_NO='F1' AND WH_ID = 7", "SUCCESS"}, shown)
        Dim orders As DataTable = Table("D_ORDER")
        ' Both imports store the same fixed account name. Only the warehouse id differs.
        Assert.Equal({"7 德清，慈溪", "8 德清，慈溪"}, orders.Rows.Cast(Of DataRow).Select(Function(r) r("WH_ID") & " " & r("ACCOUNT_NAME")).OrderBy(Function(s) s))
        ' Two entries imported for two warehouses give 4 detail rows.
        Assert.Equal(4, Table("D_ORDER_DETAIL").Rows.Count)
    End Sub
End Class
