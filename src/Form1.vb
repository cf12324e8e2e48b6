Imports System.Data.Sql
Imports System.Data.SqlClient

Public Class Form1
    Dim da As System.Data.SqlClient.SqlDataAdapter
    Dim conn As System.Data.SqlClient.SqlConnection
    Dim bsource As New BindingSource
    Dim ds As DataSet = Nothing
    Dim sql As String

    '---Métodos e outros Procedimentos
    Private Sub btnSalvar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSalvar.Click
        Dim table As DataTable
        Try
            ' Before Carregar runs, ds is Nothing, so this throws and the Catch shows the error.
            table = ds.Tables.Item("Orders")
            ' Commits the row still being edited, so da.Update sees that change too.
            bsource.EndEdit()
            da.Update(table)
            MessageBox.Show("Banco de dados Atualizado com sucesso", "Atualizado", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        Catch ex As Exception
            MessageBox.Show("Erro : " + ex.Message, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnCarregar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCarregar.Click
        Dim cb As SqlCommandBuilder
        'cria uma connection ao banco de dados
        Dim parametro As String = My.Settings.NorthwindConnectionString
        conn = New SqlConnection(parametro)

        'Query Sql que pegaremos do banco de dados
        sql = "SELECT OrderID, CustomerID, EmployeeID, OrderDate, Freight, ShipName, ShipCountry FROM Orders"

        'Utilizamos um dataAdapter da Classe SqlClient, que utiliza uma connection e um comando em seu construtor
        da = New SqlDataAdapter(sql, conn)
        ' Since the connection is already open, Fill leaves it open afterwards, so it is closed after Fill.
        conn.Open()

        'Cria um dataset que será utilizado para preencher a tabela.
        'Será uma cópia da tabela criada no banco de dados.
        ds = New DataSet

        ' The builder generates the insert, update and delete commands that da.Update uses, so it
        ' must be created before saving; the query has to return the key column OrderID.
        cb = New SqlCommandBuilder(da)

        'Transfere os dados para o dataAdapter e depois ao dataset.
        da.Fill(ds, "Orders")
        conn.Close()

        bsource.DataSource = ds.Tables("Orders")
        'Transfere os dados ao dataGridView
        dgvDados.DataSource = bsource
    End Sub

    Private Sub dgvDados_UserDeletingRow(ByVal sender As Object,
    ByVal e As DataGridViewRowCancelEventArgs) _
     Handles dgvDados.UserDeletingRow

        ' The blank new row is not stored data, so deleting it asks nothing.
        If Not e.Row.IsNewRow Then
            Dim dr As DialogResult = MessageBox.Show(
            "Tem certeza de que deseja deletar esta linha ?", _
            "Deletar ?", MessageBoxButtons.YesNo, _
            MessageBoxIcon.Question)

            If dr = Windows.Forms.DialogResult.No Then e.Cancel = True
        End If
    End Sub

    Private Sub dgvDados_CellValidating(ByVal sender As Object, _
        ByVal e As DataGridViewCellValidatingEventArgs) _
        Handles dgvDados.CellValidating

        Dim coluna As String = _
            dgvDados.Columns(e.ColumnIndex).HeaderText

        ' The check depends on the header text, so renaming the ShipCountry header turns it off.
        If Not coluna.Equals("ShipCountry") Then Return

        If String.IsNullOrEmpty(e.FormattedValue.ToString()) Then
            dgvDados.Rows(e.RowIndex).ErrorText = _
                "O nome do país de destino não " + _
                "pode ser em branco"
            ' Cancelling keeps the cell in edit mode until a country is typed.
            e.Cancel = True
        End If

    End Sub

    Private Sub dgvDados_CellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) _
        Handles dgvDados.CellEndEdit

        dgvDados.Rows(e.RowIndex).ErrorText = _
            String.Empty
    End Sub

    Private Sub btnCalcularValorTotal_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCalcularValorTotal.Click
        If dgvDados.Rows.Count > 0 Then
            txtValorTotal.Text = _
                CalcularValorTotal().ToString("c")
        End If
    End Sub

    ''' <summary>
    ''' Rows.Count includes the blank new row, whose Freight is Nothing and adds 0, as does a Freight left
    ''' blank (DBNull). Two rows of 10.5 and 4.5 give 15.
    ''' </summary>
    Private Function CalcularValorTotal() As Double
        Dim total As Double = 0
        Dim contador As Integer = 0

        ' loop através de cada linha do DataGridView
        For contador = 0 To dgvDados.Rows.Count - 1
            ' adiciona o valor na coluna Freight do dataGridView
            ' à total
            If Not IsDBNull(dgvDados.Rows(contador).Cells("Freight").Value) Then total += Convert.ToDouble(dgvDados.Rows(contador).Cells("Freight").Value)
        Next

        Return total
    End Function

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
End Class
