' Each test shows Form1 against the SQL Server stand-in of stubs/, started on a fresh copy of src/Northwind.sql.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test binary folder (tests/bin/Debug/&lt;target&gt;/) is the folder
    ''' holding stubs/ and src/, so both paths below resolve from there.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Private ReadOnly database As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
    Private ReadOnly server As Process
    Private ReadOnly form As New Form1()

    Public Sub New()
        server = Process.Start(New ProcessStartInfo("dotnet", String.Format("""{0}/stubs/bin/Debug/net10.0/SqlServerStandIn.dll"" ""{0}/src/Northwind.sql"" ""{1}""", Root, database)) With {.UseShellExecute = False})
        For attempt = 1 To 100
            Try
                Using probe As New Net.Sockets.TcpClient("127.0.0.1", 1433)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        ' Pooled connections would still point at the server about to be killed, and the next test
        ' starts a new one on the same port.
        SqlConnection.ClearAllPools()
        server.Kill()
        server.WaitForExit()
        File.Delete(database)
    End Sub

    ' Answers every message box that action shows with result and returns their captions.
    Private Function Answer(result As DialogResult, action As Action) As List(Of String)
        Dim captions As New List(Of String)
        ' A Windows Forms timer ticks on the UI thread, so it keeps firing inside the modal loop
        ' of each message box that action opens.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each box In Application.OpenForms.OfType(Of Form)().ToArray()
                                           ' A box already given a result is skipped, so a box
                                           ' still closing on the next tick is not counted twice.
                                           If box IsNot form AndAlso box.DialogResult = DialogResult.None Then
                                               captions.Add(box.Text)
                                               box.DialogResult = result
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return captions
    End Function

    ' Types text into a cell as a user does, and returns whether the edit ended.
    Private Function Type(row As Integer, column As String, text As String) As Boolean
        form.dgvDados.CurrentCell = form.dgvDados.Rows(row).Cells(column)
        form.dgvDados.BeginEdit(True)
        form.dgvDados.EditingControl.Text = text
        ' EndEdit gives False when the form's validation cancels the edit, leaving the cell in
        ' edit mode.
        Return form.dgvDados.EndEdit()
    End Function

    ' Deletes a row as the Delete key does on .NET: UserDeletingRow first (Mono's grid never raises it), then the row goes unless cancelled.
    Private Sub Delete(row As Integer)
        Dim e As New DataGridViewRowCancelEventArgs(form.dgvDados.Rows(row))
        ' OnUserDeletingRow is protected, so it is called by reflection; the form's handler can
        ' set e.Cancel, for example after a No answer.
        GetType(DataGridView).GetMethod("OnUserDeletingRow", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form.dgvDados, {e})
        ' RemoveAt uses the grid row index as the BindingSource position, which holds only while
        ' the grid is not sorted.
        If Not e.Cancel AndAlso Not e.Row.IsNewRow Then CType(form.dgvDados.DataSource, BindingSource).RemoveAt(row)
    End Sub

    Private Function Query(sql As String) As DataTable
        Dim table As New DataTable()
        Using adapter As New SqlDataAdapter(sql, Global.DataGridViewe_Revisao_VBNET.My.MySettings.Default.NorthwindConnectionString)
            adapter.Fill(table)
        End Using
        Return table
    End Function

    <Fact>
    Public Sub CarregarFillsTheGridWithTheOrders()
        form.btnCarregar.PerformClick()
        ' The grid is expected to hold one row per INSERT line of the script plus the new row at
        ' the end.
        Dim inserts = File.ReadAllLines(Path.Combine(Root, "src/Northwind.sql")).Count(Function(line) line.StartsWith("INSERT"))
        Assert.Equal(inserts + 1, form.dgvDados.Rows.Count)
        Assert.Equal(7, form.dgvDados.Columns.Count)
        Assert.Equal(10248, form.dgvDados.Rows(0).Cells("OrderID").Value)
        Assert.Equal("Vins et alcools Chevalier", form.dgvDados.Rows(0).Cells("ShipName").Value)
    End Sub

    <Fact>
    Public Sub SalvarWritesEditsNewRowsAndDeletions()
        ' Saving before anything is loaded shows a single box captioned Erro.
        Assert.Equal({"Erro"}, Answer(DialogResult.OK, AddressOf form.btnSalvar.PerformClick))
        form.btnCarregar.PerformClick()
        ' Row 2 is order 10250 (rows start 10248, 10249, 10250), checked at the end of the test.
        Assert.True(Type(2, "ShipCountry", "Spain"))
        ' Mono's DataGridView fails when a row is typed into its new row, so the row goes in through the grid's BindingSource.
        Dim source = CType(form.dgvDados.DataSource, BindingSource)
        Dim added = CType(source.AddNew(), DataRowView)
        added("OrderID") = 11000
        added("ShipCountry") = "Italy"
        added.EndEdit()
        ' Row 1 is 10249, so after it goes, position 3 below is 10252.
        Assert.Equal({"Deletar ?"}, Answer(DialogResult.Yes, Sub() Delete(1)))
        ' A row still in edit through the BindingSource is saved too.
        source.Position = 3
        ' The edit is left open on purpose; saving must still write it.
        CType(source.Current, DataRowView).BeginEdit()
        CType(source.Current, DataRowView)("ShipName") = "Pendente"
        Assert.Equal({"Atualizado"}, Answer(DialogResult.OK, AddressOf form.btnSalvar.PerformClick))
        Dim saved = Query("SELECT OrderID, ShipName, ShipCountry FROM Orders")
        Assert.Equal("Spain", saved.Select("OrderID = 10250")(0)("ShipCountry"))
        Assert.Equal("Italy", saved.Select("OrderID = 11000")(0)("ShipCountry"))
        Assert.Empty(saved.Select("OrderID = 10249"))
        Assert.Equal("Pendente", saved.Select("OrderID = 10252")(0)("ShipName"))
    End Sub

    <Fact>
    Public Sub DeletingARowAsksFirst()
        form.btnCarregar.PerformClick()
        Dim count = form.dgvDados.Rows.Count
        Assert.Equal({"Deletar ?"}, Answer(DialogResult.No, Sub() Delete(0)))
        Assert.Equal(count, form.dgvDados.Rows.Count)
        Assert.Equal({"Deletar ?"}, Answer(DialogResult.Yes, Sub() Delete(0)))
        Assert.Equal(count - 1, form.dgvDados.Rows.Count)
        ' The new row raises no question at all, so no box is answered.
        Assert.Empty(Answer(DialogResult.No, Sub() Delete(form.dgvDados.NewRowIndex)))
    End Sub

    <Fact>
    Public Sub ABlankShipCountryIsRefused()
        form.btnCarregar.PerformClick()
        ' A blank ShipCountry must stop the edit, set the row's error text and keep the cell in
        ' edit mode until a valid value is typed.
        Assert.False(Type(0, "ShipCountry", ""))
        Assert.NotEmpty(form.dgvDados.Rows(0).ErrorText)
        Assert.True(form.dgvDados.IsCurrentCellInEditMode)
        form.dgvDados.EditingControl.Text = "Spain"
        Assert.True(form.dgvDados.EndEdit())
        Assert.Empty(form.dgvDados.Rows(0).ErrorText)
    End Sub

    <Fact>
    Public Sub CalcularSumsTheFreight()
        form.txtValorTotal.Text = "vazio"
        form.btnCalcularValorTotal.PerformClick()
        ' With no data loaded the button leaves the text box untouched.
        Assert.Equal("vazio", form.txtValorTotal.Text)
        form.btnCarregar.PerformClick()
        ' A new row with its Freight left blank adds 0.
        CType(form.dgvDados.DataSource, BindingSource).AddNew()
        form.btnCalcularValorTotal.PerformClick()
        ' The expected total is the sum of Freight as stored, formatted as currency in the current
        ' culture, the same way the form's text is compared.
        Dim total = CDbl(Query("SELECT Freight FROM Orders").Compute("SUM(Freight)", ""))
        Assert.Equal(total.ToString("c"), form.txtValorTotal.Text)
    End Sub
End Class
