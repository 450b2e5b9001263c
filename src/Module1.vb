' Runs either Form1, when started with the form argument, or a batch job. The batch reads every
' enabled warehouse and lists its FTP server. It downloads each file into
' Backup/<WH_NAME>/<yyyyMMdd> and imports it as an order. The remote file is deleted only if the
' import did not throw. The batch then adds one D_TRANS row per driver with none created today.
' BeforeFtpDownload must run first, because it fills the module fields that FtpDownload and
' ReadFile read.
Imports System.Xml
Imports System.Collections.Generic
Imports System.IO

Module Module1
    ''' <summary>
    ''' ds is the warehouse list that FtpDownload loops over; dsOri is the empty order template, and
    ''' dsOrder is the copy ReadFile fills.
    ''' </summary>
    Private ds, dsOrder, dsOri As DataSet
    Sub Main()
        ' "form" opens the import screen; a run with no argument is the batch load.
        If Array.IndexOf(Environment.GetCommandLineArgs(), "form") > 0 Then
            Application.Run(New Form1)
            Exit Sub
        End If
        ' An exception escaping any step skips the later steps and is logged.
        Try
            BeforeFtpDownload()
            FtpDownload()
            InitTrans()
            CalculateFreight()
        Catch ex As Exception
            File.AppendAllText("error.txt", ex.Message & vbCrLf)
        End Try
    End Sub

    Sub CalculateFreight()

    End Sub

    Sub InitTrans()
        Dim ds As DataSet
        ' The WHERE 1=0 query yields an empty D_TRANS table with the right columns for new rows.
        Dim strsql As String = "select * from D_TRANS WHERE 1=0 "
        ds = DataAccess.ExecuteQuery(strsql, "D_TRANS")

        ' Drivers already named in a D_TRANS row created today are left out, comparing
        ' calendar-date strings, so a second run on the same day adds no new row for them once the
        ' first was saved.
        Dim td As DataSet = DataAccess.ExecuteQuery("SELECT * FROM D_DRIVER where " _
                                       & "DRIVER_NAME NOT IN (SELECT DRIVER FROM D_TRANS" _
                                       & " WHERE TO_CHAR(CREATE_DATE,'yyyy-MM-dd') = TO_CHAR(SYSDATE,'yyyy-MM-dd'))", "D_DRIVER")
        For Each dr As DataRow In td.Tables(0).Rows
            Dim dr1 As DataRow = ds.Tables(0).NewRow
            dr1("TRANS_ID") = DataAccess.GetPKID()
            dr1("DRIVER") = dr("DRIVER_NAME")
            dr1("CREATE_DATE") = DateTime.Now
            dr1("TRANS_DATE") = DateTime.Now
            ds.Tables(0).Rows.Add(dr1)
        Next
        DataAccess.UpdateDataset(ds)
    End Sub

    Sub BeforeFtpDownload()
        ds = DataAccess.ExecuteQuery("select * from D_WAREHOUSE WHERE NVL(B_DISABLE,0)=0 ", "D_WAREHOUSE")
        ' WHERE 1=0 fetches only the column layout of both order tables, merged so UpdateDataset
        ' saves them together.
        dsOri = DataAccess.ExecuteQuery("select * from D_ORDER WHERE 1=0 ", "D_ORDER")
        dsOri.Merge(DataAccess.ExecuteQuery("select * from D_ORDER_DETAIL WHERE 1=0 ", "D_ORDER_DETAIL"))
        dsOrder = dsOri.Copy()
    End Sub

    Sub GetNewDataSet()
        ' Each file starts from a fresh empty copy, so rows from a previous file, whether saved or
        ' failed, are not sent again.
        dsOrder = dsOri.Copy
    End Sub

    Sub FtpDownload()
        Try
            For Each dr As DataRow In ds.Tables(0).Rows
                Dim pwd As String = dr.Item("FTP_PWD").ToString
                Dim usr As String = dr.Item("FTP_USER").ToString
                Dim whurl As String = dr.Item("FTP_URL").ToString
                Dim ftpClient As New FTP.FtpClient(whurl, usr, pwd)
                Dim list As List(Of String)
                ' A warehouse whose server can't be reached or listed is skipped; the others go on.
                Try
                    list = ftpClient.GetFileList()
                Catch ex As Exception
                    File.AppendAllText("error.txt", ex.Message & vbCrLf)
                    Continue For
                End Try
                For Each n As String In list
                    ' The date is taken per file, so in a run crossing midnight, later files go to
                    ' the next day's folder; an empty WH_NAME uses the folder EMPTY.
                    Dim d As String = DateTime.Now.ToString("yyyyMMdd")
                    Dim whname As String = dr.Item("WH_NAME").ToString
                    If whname = "" Then
                        whname = "EMPTY"
                    End If

                    Dim cpath As String = "Backup/" & whname & "/" & d

                    If Not IO.Directory.Exists(cpath) Then
                        IO.Directory.CreateDirectory(cpath)
                    End If

                    ' A listed name that resolves outside the backup folder, such as ../x, is
                    ' skipped: it is not downloaded, imported or deleted.
                    If Not IsInsideFolder(cpath, cpath & "/" & n) Then
                        Continue For
                    End If


                    ' A file whose download or import failed is not deleted remotely, so the next
                    ' run fetches it again.
                    Try
                        ftpClient.Download(n, cpath & "/" & n)
                    Catch ex As Exception
                        File.AppendAllText("error.txt", ex.Message & vbCrLf)
                        Continue For
                    End Try

                    Try
                        ' ReadFile has already logged its error, so a failure only keeps the
                        ' remote file for the next run; a duplicate or empty CUST_SO_NO returns
                        ' normally, so that file is deleted.
                        ReadFile(cpath & "/" & n, dr)
                    Catch ex As Exception
                        Continue For
                    End Try


                    Try
                        ' A failed delete is ignored; the next run fetches the file again, and the
                        ' duplicate check then skips it.
                        ftpClient.DeleteFile(n)
                    Catch ex As Exception

                    End Try


                Next
            Next
        Catch ex As Exception
            File.AppendAllText("error.txt", ex.Message & vbCrLf)
        End Try
    End Sub

    Private Function IsInsideFolder(ByVal folder As String, ByVal target As String) As Boolean
        Try
            ' The root ends in exactly one separator, so a sibling such as Backup/W/D2 does not
            ' pass as inside Backup/W/D, and neither does the folder itself; case is ignored.
            Dim root As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim full As String = Path.GetFullPath(target)
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' A path that GetFullPath rejects, such as one with invalid characters, counts as
            ' outside, so its file is skipped.
            Return False
        End Try
    End Function

    Sub ReadFile(ByVal filename As String, ByVal row As DataRow)
        Try
            Dim xmlDoc As New XmlDocument
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(filename)
            Dim node As XmlNode
            Dim orderid As String
            node = xmlDoc.SelectSingleNode("/bill/billhead/cust_so_no")
            Dim PONO As String
            ' A missing cust_so_no element makes node Nothing and throws here, so the remote file
            ' is kept.
            PONO = node.InnerText
            If PONO = "" Then Exit Sub
            orderid = ""

            GetNewDataSet()
            ' Unlike the form, this duplicate check spans all warehouses, so a CUST_SO_NO already
            ' imported for any warehouse is skipped.
            ' "" means the check failed, not a duplicate: the caller then keeps the remote file.
            Dim count As String = DataAccess.GetSingleVal("SELECT COUNT(*) FROM D_ORDER WHERE CUST_SO_NO='" & PONO.Replace("'", "''") & "'")
            If count = "" Then Throw New Exception("Duplicate check failed for CUST_SO_NO " & PONO)
            If count = "0" Then
                Dim drOrder As DataRow = dsOrder.Tables("D_ORDER").NewRow
                drOrder("ORDER_ID") = DataAccess.GetPKID()
                orderid = drOrder("ORDER_ID").ToString
                drOrder("FILE_NAME") = filename
                drOrder("CREATE_DATE") = DateTime.Now
                ' WH_ID and ACCOUNT_NAME come from the warehouse row being downloaded, not from
                ' the file.
                drOrder("WH_ID") = row("WH_ID")
                drOrder("ACCOUNT_NAME") = row("ACCOUNT_NAME")
                ' The fixed fields are set first; a billhead element named like ORDER_ID or WH_ID
                ' is skipped, so it can't replace the key or the warehouse.
                For Each childnode As XmlNode In xmlDoc.SelectSingleNode("/bill/billhead").ChildNodes
                    If dsOrder.Tables("D_ORDER").Columns.Contains(childnode.Name.ToUpper) AndAlso childnode.Name.ToUpper <> "ORDER_ID" AndAlso childnode.Name.ToUpper <> "WH_ID" Then
                        drOrder(childnode.Name.ToUpper) = childnode.InnerText
                    End If
                Next
                dsOrder.Tables("D_ORDER").Rows.Add(drOrder)

                Dim nodes As XmlNodeList
                nodes = xmlDoc.SelectNodes("/bill/billdetail/entry")
                ' Each entry becomes one detail row with its own DETAIL_ID and this header's
                ' ORDER_ID; child names are upper-cased, so <qty> fills QTY, and names with no
                ' matching column are ignored.
                For Each nd As XmlNode In nodes

                    Dim drOrder_Detail As DataRow = dsOrder.Tables("D_ORDER_DETAIL").NewRow

                    drOrder_Detail("DETAIL_ID") = DataAccess.GetPKID()
                    drOrder_Detail("ORDER_ID") = orderid
                    For Each childnode As XmlNode In nd.ChildNodes
                        If dsOrder.Tables("D_ORDER_DETAIL").Columns.Contains(childnode.Name.ToUpper) Then
                            drOrder_Detail(childnode.Name.ToUpper) = childnode.InnerText
                        End If
                    Next
                    dsOrder.Tables("D_ORDER_DETAIL").Rows.Add(drOrder_Detail)
                Next

                '保存订单
                If DataAccess.UpdateDataset(dsOrder) Then
                    ' A failed save throws: the error is logged below and passed on, so the caller
                    ' keeps the remote file. The rows are dropped by the next GetNewDataSet.
                    dsOrder.AcceptChanges()
                End If
            End If

        Catch ex As Exception
            ' Rethrowing after logging is what makes FtpDownload skip the remote delete for this
            ' file.
            File.AppendAllText("error.txt", ex.Message & vbCrLf)
            Throw
        End Try
    End Sub
End Module
