' Imports one XML bill file, picked with the open-file dialog into edtName, as a D_ORDER header
' row plus one D_ORDER_DETAIL row per billdetail entry. The warehouse comes from TextBox1 and the
' account from TextBox2. Loading the form builds an empty two-table template. Each import copies
' that template, checks CUST_SO_NO against orders already stored for the same warehouse, and fills
' rows from matching element names. It then saves everything in one UpdateDataset call, and errors
' are appended to error.txt.
Imports System.Xml
Imports System.IO
Imports FTP

Public Class Form1

    ''' <summary>
    ''' ds holds the enabled warehouse rows, dsOri the empty order template, and dsOrder the working
    ''' copy an import fills and saves.
    ''' </summary>
    Private ds, dsOrder, dsOri As DataSet

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            edtName.Text = OpenFileDialog1.FileName
        End If
    End Sub

    Sub BeforeFtpDownload()
        ' WHERE 1=0 returns no rows, so the order queries bring only the column layout; merging
        ' puts both tables in one DataSet that UpdateDataset saves together.
        ds = DataAccess.ExecuteQuery("select * from D_WAREHOUSE WHERE NVL(B_DISABLE,0)=0 ", "D_WAREHOUSE")
        dsOri = DataAccess.ExecuteQuery("select * from D_ORDER WHERE 1=0 ", "D_ORDER")
        dsOri.Merge(DataAccess.ExecuteQuery("select * from D_ORDER_DETAIL WHERE 1=0 ", "D_ORDER_DETAIL"))
        dsOrder = dsOri.Copy()

    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        BeforeFtpDownload()
    End Sub


    Sub GetNewDataSet()
        ' A fresh empty copy drops rows left by an earlier import, including one whose save
        ' failed, so they are not sent again.
        dsOrder = dsOri.Copy
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ReadFile(edtName.Text)
    End Sub

    Sub ReadFile(ByVal filename As String)
        Try
            ' A WH_ID longer than eight characters stops the import with a message before the file
            ' is read.
            If Me.TextBox1.Text.Length > 8 Then
                MessageBox.Show("WH_ID没选")
                Return
            End If
            Dim xmlDoc As New XmlDocument
            ' With no resolver, the loader fetches no external DTD or entity named in the file.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(filename)
            Dim node As XmlNode
            Dim orderid As String
            ' If the file has no /bill/billhead/cust_so_no, node is Nothing, the next line throws,
            ' and the error lands in error.txt; an empty value ends the import silently with
            ' nothing saved.
            node = xmlDoc.SelectSingleNode("/bill/billhead/cust_so_no")
            Dim PONO As String
            PONO = node.InnerText
            If PONO = "" Then Exit Sub
            orderid = ""

            GetNewDataSet()
            ' Duplicates are checked per warehouse here, so the same CUST_SO_NO under another
            ' WH_ID is still imported.
            ' "" means the check failed, not a duplicate: it goes to error.txt.
            Dim count As String = DataAccess.GetSingleVal("SELECT COUNT(*) FROM D_ORDER WHERE CUST_SO_NO='" & PONO.Replace("'", "''") & "' AND WH_ID = '" & Me.TextBox1.Text.Replace("'", "''") & "'")
            If count = "" Then Throw New Exception("Duplicate check failed for CUST_SO_NO " & PONO)
            If count = "0" Then
                Dim drOrder As DataRow = dsOrder.Tables("D_ORDER").NewRow
                ' The new key is kept in orderid so that every detail row below points at this
                ' header.
                drOrder("ORDER_ID") = DataAccess.GetPKID()
                orderid = drOrder("ORDER_ID").ToString
                drOrder("FILE_NAME") = filename
                drOrder("CREATE_DATE") = DateTime.Now
                drOrder("WH_ID") = Me.TextBox1.Text
                drOrder("ACCOUNT_NAME") = Me.TextBox2.Text
                ' The fixed fields are set first; a billhead element named like ORDER_ID or WH_ID
                ' is skipped, so it can't replace the key or the warehouse. Elements with no
                ' matching column are ignored.
                For Each childnode As XmlNode In xmlDoc.SelectSingleNode("/bill/billhead").ChildNodes
                    If dsOrder.Tables("D_ORDER").Columns.Contains(childnode.Name.ToUpper) AndAlso childnode.Name.ToUpper <> "ORDER_ID" AndAlso childnode.Name.ToUpper <> "WH_ID" Then
                        drOrder(childnode.Name.ToUpper) = childnode.InnerText
                    End If
                Next
                dsOrder.Tables("D_ORDER").Rows.Add(drOrder)

                Dim nodes As XmlNodeList
                nodes = xmlDoc.SelectNodes("/bill/billdetail/entry")
                For Each nd As XmlNode In nodes

                    Dim drOrder_Detail As DataRow = dsOrder.Tables("D_ORDER_DETAIL").NewRow

                    drOrder_Detail("DETAIL_ID") = DataAccess.GetPKID()
                    drOrder_Detail("ORDER_ID") = orderid
                    For Each childnode As XmlNode In nd.ChildNodes
                        ' Element names are upper-cased before matching, so <qty> fills a QTY
                        ' column; each entry gets its own DETAIL_ID.
                        If dsOrder.Tables("D_ORDER_DETAIL").Columns.Contains(childnode.Name.ToUpper) Then
                            drOrder_Detail(childnode.Name.ToUpper) = childnode.InnerText
                        End If

                    Next
                    dsOrder.Tables("D_ORDER_DETAIL").Rows.Add(drOrder_Detail)
                Next

                '保存订单
                If DataAccess.UpdateDataset(dsOrder) Then
                    ' SUCCESS is shown only when UpdateDataset returns True; AcceptChanges then
                    ' marks the saved rows Unchanged.
                    dsOrder.AcceptChanges()
                    MessageBox.Show("SUCCESS")
                End If
            Else
                ' A duplicate saves nothing and only shows the query text in a message box.
                MessageBox.Show("SELECT COUNT(*) FROM D_ORDER WHERE CUST_SO_NO='" & PONO & "' AND WH_ID = " & Me.TextBox1.Text)
            End If

        Catch ex As Exception
            File.AppendAllText("error.txt", ex.Message & vbCrLf)
        End Try
    End Sub
End Class
