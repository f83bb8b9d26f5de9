Imports Tvw_SQLServer

Public Class Form1Tests

    ' The stand-in serves the tests' own databases AB (tables A: c1, c2 and B: c1) and Outra
    ' (table T: x); the dialog picks files of the same names from another folder.
    Private Shared ReadOnly pasta As String = Iniciar()

    Private Shared Function Iniciar() As String
        Dim raiz As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(raiz, "dados"))
        File.WriteAllText(Path.Combine(raiz, "dados", "AB.mdf"), "CREATE TABLE A (c1, c2); CREATE TABLE B (c1);")
        File.WriteAllText(Path.Combine(raiz, "dados", "Outra.mdf"), "CREATE TABLE T (x);")
        For Each nome As String In {"AB.mdf", "Outra.MDF", "Nenhuma.mdf"}
            File.WriteAllText(Path.Combine(raiz, nome), "")
        Next
        ' The path is resolved from the test assembly's folder, four levels up, to the stubs
        ' folder.
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../stubs/ntlm_user")))
        ' Runs once for the class because the field is Shared, so the UDP port 1434 and the
        ' listener are bound a single time for all tests.
        SqlExpress.Iniciar(Path.Combine(raiz, "dados"))
        Return raiz
    End Function

    ' Runs acao and answers each modal dialog it opens (Mono shows them as forms with buttons) with
    ' the next of botoes, typing arquivo into a file dialog first; returns the dialogs' texts.
    Private Shared Function Responder(ByVal acao As Action, ByVal arquivo As String, ByVal ParamArray botoes As String()) As List(Of String)
        Dim mensagens As New List(Of String)
        ' A Forms timer ticks on the UI thread, so its handler still runs inside the modal loop of
        ' a dialog that acao has opened and is blocking on.
        Dim relogio As New Timer With {.Interval = 100}
        AddHandler relogio.Tick,
            Sub()
                ' The last modal form is the dialog currently on top; if none is open the tick
                ' does nothing.
                Dim dialogo As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
                If dialogo Is Nothing Then Return
                ' Walks the list as it grows, so it ends up holding every nested control, not only
                ' the dialog's direct children.
                Dim controles As New List(Of Control) From {dialogo}
                Dim i As Integer = 0
                While i < controles.Count
                    controles.AddRange(controles(i).Controls.Cast(Of Control)())
                    i += 1
                End While
                ' Mono's message box form keeps its text in this private field; a form without it
                ' is treated as the file dialog.
                Dim texto = dialogo.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                If texto Is Nothing Then
                    ' The editable combo box is the file-name box; typing the full path there
                    ' makes Open choose that file.
                    controles.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = arquivo
                    mensagens.Add(dialogo.Text)
                Else
                    mensagens.Add(CStr(texto.GetValue(dialogo)))
                End If
                ' A dialog beyond the expected buttons is still recorded, so a test comparing the
                ' returned list sees it.
                If mensagens.Count > botoes.Length Then
                    dialogo.DialogResult = DialogResult.Cancel ' a dialog beyond those expected
                Else
                    controles.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = botoes(mensagens.Count - 1)).PerformClick()
                End If
            End Sub
        relogio.Start()
        ' Returns only after every dialog is closed; an action that opens none yields an empty
        ' list.
        acao()
        relogio.Dispose()
        Return mensagens
    End Function

    Private Shared Function Abrir() As Form1
        Dim form As New Form1()
        form.Show()
        Return form
    End Function

    Private Shared Sub Exibir(ByVal form As Form1, ByVal arquivo As String)
        ' Exactly one dialog is expected, so any error message shown after Open fails
        ' Assert.Single.
        Assert.Single(Responder(Sub() form.btnPopular.PerformClick(), Path.Combine(pasta, arquivo), "Open"))
    End Sub

    <Fact>
    Public Sub StartOpensTheWindowWithItsImages()
        Using form As Form1 = Abrir()
            Assert.Equal("Tabelas e Colunas - SQL Server", form.Text)
            Assert.Equal(3, form.Imgl.Images.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ExibirShowsTheChosenDatabaseWhateverTheExtensionCase()
        Using form As Form1 = Abrir()
            Exibir(form, "AB.mdf")
            Dim raiz As TreeNode = Assert.Single(form.tvwDados.Nodes.Cast(Of TreeNode)())
            Assert.Equal("AB", raiz.Text)
            Assert.Equal({"A", "B"}, raiz.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
            Assert.Equal({"c1", "c2"}, raiz.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
            Assert.Equal({"c1"}, raiz.Nodes(1).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
            Assert.Equal("2 Tabelas no arquivo", form.lblTabelas.Text)

            Exibir(form, "Outra.MDF")
            Assert.Equal("Outra", form.tvwDados.Nodes(0).Text)
            Assert.Equal("T", form.tvwDados.Nodes(0).Nodes(0).Text)
            Assert.Equal("1 Tabelas no arquivo", form.lblTabelas.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ExibirCancelledOrFailedLoadsNothing()
        Using form As Form1 = Abrir()
            ' Cancelling the file dialog makes the form show Arquivo Invalido, answered with OK.
            Assert.Equal({"Escolher Arquivo", "Arquivo Invalido"}, Responder(Sub() form.btnPopular.PerformClick(), "", "Cancel", "OK"))
            Dim mensagens As List(Of String) = Responder(Sub() form.btnPopular.PerformClick(), Path.Combine(pasta, "Nenhuma.mdf"), "Open", "OK")
            Assert.StartsWith("Erro ao realizar a operação com o arquivo : Cannot open database ""Nenhuma""", mensagens(1))
            Assert.Empty(form.tvwDados.Nodes)
        End Using
    End Sub

    <Fact>
    Public Sub ExpandirAndRetrairTheWholeTree()
        Using form As Form1 = Abrir()
            Exibir(form, "AB.mdf")
            Dim nos As TreeNode() = {form.tvwDados.Nodes(0), form.tvwDados.Nodes(0).Nodes(0), form.tvwDados.Nodes(0).Nodes(1)}
            form.btnExpandir.PerformClick()
            Assert.All(nos, Sub(n) Assert.True(n.IsExpanded))
            form.btnRetrair.PerformClick()
            Assert.All(nos, Sub(n) Assert.False(n.IsExpanded))
        End Using
    End Sub

    <Fact>
    Public Sub SelectingANodeShowsItsName()
        Using form As Form1 = Abrir()
            Exibir(form, "AB.mdf")
            Dim raiz As TreeNode = form.tvwDados.Nodes(0)
            ' A table node is shown as database.table, a column node by its own name, and the root
            ' node shows nothing.
            Assert.Equal({"AB.B"}, Responder(Sub() form.tvwDados.SelectedNode = raiz.Nodes(1), Nothing, "OK"))
            Assert.Equal({"c2"}, Responder(Sub() form.tvwDados.SelectedNode = raiz.Nodes(0).Nodes(1), Nothing, "OK"))
            Assert.Empty(Responder(Sub() form.tvwDados.SelectedNode = raiz, Nothing, "OK"))
        End Using
    End Sub

    <Fact>
    Public Sub SairAsksAndEndsOnYes()
        Using form As Form1 = Abrir()
            Assert.Equal({"Deseja encerrar a aplicação ?"}, Responder(Sub() form.btnSair.PerformClick(), Nothing, "No"))
            Assert.True(form.Visible)
            Responder(Sub() form.btnSair.PerformClick(), Nothing, "Yes")
            Assert.False(form.Visible)
            Application.DoEvents() ' takes the quit message that Application.Exit leaves for the next loop
        End Using
    End Sub

End Class
