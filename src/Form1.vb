' Lets the user pick a SQL Server .mdf file, then connects to the local SQLEXPRESS instance with
' the file's base name as the catalog and shows its tables and columns in a tree. btnPopular_Click
' stores that name in the shared nomeArquivo field and passes it to popularTreeView, which builds
' a three-level tree of database root, tables and columns. Selecting a node shows its name,
' prefixed with the database for table nodes, which depends on nomeArquivo matching the root text.
' The expand and collapse buttons are enabled once a file is accepted, and exiting asks for
' confirmation.
Imports System.Data.SqlClient

Public Class Form1

    Dim nomeArquivo As String

    Private Sub btnPopular_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPopular.Click

        Dim ofdPasta As New OpenFileDialog
        Dim resultado As DialogResult
        Dim arquivo As String

        With ofdPasta
            .InitialDirectory = "c:\dados\"
            .Title = "Escolher Arquivo"
            .FileName = "Nome Arquivo"
            .Filter = "Arquivos SQL Server (*.mdf)|*.mdf"
        End With
        resultado = ofdPasta.ShowDialog()
        arquivo = ofdPasta.FileName

        ' Cancelling the dialog or ending with an empty file name shows an error and leaves the
        ' current tree and buttons as they were.
        If resultado <> Windows.Forms.DialogResult.OK OrElse arquivo = vbNullString Then
            MessageBox.Show("Arquivo Invalido", "Abrir Arquivo", MessageBoxButtons.OK)
        Else
            ' The database is named after the chosen file, without its extension in any case. The
            ' table-node check in tvwDados_AfterSelect compares against this same value.
            nomeArquivo = System.IO.Path.GetFileNameWithoutExtension(arquivo)
            popularTreeView(nomeArquivo.Replace(".MDF", ""))
            btnRetrair.Enabled = True
            btnExpandir.Enabled = True
        End If

    End Sub

    Private Sub popularTreeView(ByVal DBSQLServer As String)

        Dim cnDBSQLServer As SqlConnection = Nothing
        Dim cmdDBSQLServer As SqlCommand
        Dim dtaDBSQLServer As SqlDataAdapter = New SqlDataAdapter
        Dim dstDBSQLServer As DataSet = New DataSet

        ' Only the base name reaches the server, as Initial Catalog, so the database must already
        ' exist on the local SQLEXPRESS instance under that name; the chosen path itself is not
        ' used.
        Dim strConexao As String = "Data Source= .\SQLEXPRESS;Initial Catalog=" & DBSQLServer & ";Integrated Security=True"
        ' Ordering by table and then column keeps each table's rows together, which the
        ' node-building loop relies on to open one node per table.
        Dim strSQL As String = "SELECT TABLE_NAME, COLUMN_NAME FROM information_schema.columns ORDER BY TABLE_NAME, COLUMN_NAME"
        Dim tvnDBRoot As TreeNode = Nothing
        Dim tvnDBTable As TreeNode = Nothing
        Dim tvnDBColumn As TreeNode = Nothing
        ' Starts empty, so the first row opens a table node.
        Dim strTableName As String = String.Empty

        Try
            cnDBSQLServer = New SqlConnection(strConexao)
            cnDBSQLServer.Open()
            cmdDBSQLServer = New SqlCommand(strSQL, cnDBSQLServer)
            dtaDBSQLServer.SelectCommand = cmdDBSQLServer
            dtaDBSQLServer.Fill(dstDBSQLServer, "Dados_Sistema")

            ' Limpa o controle treeview
            tvwDados.Nodes.Clear()

            ' Cria o nó root com o nome do Arquivo
            tvnDBRoot = tvwDados.Nodes.Add("Root", DBSQLServer, 0, 0)

            ' Percorre as tabelas e retorna o nome da tabela e do campo.
            ' Cria a estrutura de nós do treeview.
            Dim intTabelas As Integer = 0
            For Each row As DataRow In dstDBSQLServer.Tables("Dados_Sistema").Rows
                ' A new table node opens only when the name changes. For rows (A,id), (A,nome),
                ' (B,id), nodes A and B are created, A holds two columns, and intTabelas ends at
                ' 2.
                If strTableName <> row(0).ToString() Then
                    tvnDBTable = tvnDBRoot.Nodes.Add("Table", row(0).ToString(), 1, 1)
                    strTableName = row(0).ToString
                    intTabelas = intTabelas + 1
                End If
                ' tvnDBTable is the most recently opened table node, so each column attaches to
                ' its own table.
                tvnDBColumn = tvnDBTable.Nodes.Add("Column", row(1).ToString(), 2, 2)
            Next
            lblTabelas.Text = intTabelas.ToString & " Tabelas no arquivo"
            tvwDados.Nodes.Item(0).EnsureVisible()
        Catch ex As Exception
            ' If the connection or query fails, the previous tree stays in place, because the tree
            ' is cleared only after Fill succeeds.
            MessageBox.Show("Erro ao realizar a operação com o arquivo : " & ex.Message)
        Finally
            ' The connection is closed and disposed whether or not loading succeeded.
            cnDBSQLServer.Close()
            cnDBSQLServer.Dispose()
            cnDBSQLServer = Nothing
        End Try

    End Sub

    Private Sub btnExpandir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExpandir.Click

        tvwDados.ExpandAll()

    End Sub

    Private Sub btnRetrair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRetrair.Click

        tvwDados.CollapseAll()

    End Sub

    Private Sub btnSair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSair.Click

        ' Button2 is the default, so pressing Enter answers No and keeps the application open.
        Dim resultado As DialogResult = Windows.Forms.MessageBox.Show("Deseja encerrar a aplicação ?", _
                                                                      "Encerrar", _
                                                                      MessageBoxButtons.YesNo, _
                                                                      MessageBoxIcon.Question, _
                                                                      MessageBoxDefaultButton.Button2)

        If resultado = Windows.Forms.DialogResult.Yes Then
            Application.Exit()
        End If

    End Sub

    Private Sub tvwDados_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwDados.AfterSelect

        Dim treeNo As String

        ' TreeNode.ToString returns "TreeNode: " followed by the node text; removing that prefix
        ' leaves just the text.
        treeNo = tvwDados.SelectedNode.ToString
        treeNo = treeNo.Replace("TreeNode: ", "")

        If Not e.Node.Parent Is Nothing Then
            If e.Node.Parent.GetType() Is GetType(TreeNode) Then
                ' A table node's parent is the root, whose text is nomeArquivo, so tables show
                ' "Database.Table" and columns show only their own name. The root has no parent
                ' and shows nothing.
                If e.Node.Parent.Text = nomeArquivo Then
                    MessageBox.Show(e.Node.Parent.Text & "." & treeNo)
                Else
                    MessageBox.Show(treeNo)
                End If
            End If
        End If

    End Sub

End Class
