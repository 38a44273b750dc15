Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>
''' Drives FrmMain as the program joins it, on one UI thread of the tests' own, against the SQL Server
''' stand-in, answering its message boxes and folder dialog as a user would.
''' </summary>
Public Class FrmMainTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly server As String
    ' Nothing listens here: a server that can't be reached.
    Private ReadOnly deadServer As String

    Public Sub New(standIn As StandIn)
        server = "localhost," & standIn.Port
        deadServer = "localhost," & standIn.ClosedPort
    End Sub

    <Fact>
    Public Sub MainWindowOpensWithDefaults()
        OnUiThread(Sub(form, answers)
                       Assert.Equal("Exportar Clientes SKUDb", form.Text)
                       Assert.Equal(Net.Dns.GetHostName() & "\SQLexpress,1433", form.Controls("TxbSKUSvr").Text)
                       Assert.False(form.Controls("BtnCreaCsv").Enabled)
                   End Sub)
    End Sub

    <Fact>
    Public Sub LeerClientesJoinsEachAccountWithItsCompanion()
        OnUiThread(Sub(form, answers)
                       Dim rows = Read(form, "BtnHaLeer")
                       Assert.Equal(2, rows.Count)
                       Assert.Equal({"1", "1001", "Maria Lopez", "Av. Reforma 120  Depto 3", "Guadalajara", "3312345678", "maria.lopez@example.com", "Cliente mayorista", "Credito 30 dias"}, rows(0))
                       ' No "0001" companion: correo and info2 come out blank.
                       Assert.Equal({"2", "1002", "Juan Perez", "Calle 5 de Mayo 45", "Monterrey", "8187654321", "", "", ""}, rows(1))
                       Assert.True(form.Controls("BtnCreaCsv").Enabled)

                       ' A short record comes out padded with blanks and ends nothing.
                       Using odd As New StandIn("short")
                           rows = Read(form, "BtnHaLeer", "localhost," & odd.Port)
                       End Using
                       Assert.Equal({"1", "1000", "Luis Sosa", "", "", "", "", "", "VIP"}, rows(0))
                       Assert.Equal({"2", "1001", "Maria Lopez"}, rows(1).Take(3))
                       ' No house accounts at all: an empty grid.
                       Using empty As New StandIn("empty")
                           Assert.Empty(Read(form, "BtnHaLeer", "localhost," & empty.Port))
                       End Using
                   End Sub)
    End Sub

    <Fact>
    Public Sub LeerGiftcardsDecodesAmountsAndDates()
        OnUiThread(Sub(form, answers)
                       Dim rows = Read(form, "BtnGCLeer")
                       Assert.Equal(2, rows.Count)
                       Assert.Equal({"1", "5000000000000001", "150", "175.5", "-25.5", "0", "2023/03/01"}, rows(0))
                       Assert.Equal({"2", "5000000000000002", "50", "0", "50", "10", "2024/11/20"}, rows(1))
                   End Sub)
    End Sub

    <Fact>
    Public Sub LeerRewardsTotalsEachAccount()
        OnUiThread(Sub(form, answers)
                       Dim rows = Read(form, "BtnRwLeer")
                       Assert.Equal(2, rows.Count)
                       Assert.Equal({"1", "0000123", "100", "25", "75", "Ana Torres", "5551234567", "Insurgentes Sur 1500, 4B", "CDMX"}, rows(0).Take(9))
                       ' No amounts record: zero totals.
                       Assert.Equal({"2", "0000456", "0", "0", "0", "Pedro Ruiz"}, rows(1).Take(6))

                       ' A short customer record comes out padded with blanks and ends nothing.
                       Using odd As New StandIn("short")
                           rows = Read(form, "BtnRwLeer", "localhost," & odd.Port)
                       End Using
                       Assert.Equal({"1", "0000100", "0", "0", "0", "Luis Sosa", "", "", "", "", "", "", "", "", ""}, rows(0))
                       Assert.Equal({"2", "0000123", "0", "0", "0", "Ana Torres"}, rows(1).Take(6))
                   End Sub)
    End Sub

    <Fact>
    Public Sub CrearCsvWritesTheLastReadWithHeaders()
        OnUiThread(Sub(form, answers)
                       Dim folder = NewFolder()
                       Read(form, "BtnGCLeer")
                       CType(form.Controls("ChkCol"), CheckBox).Checked = True
                       answers.Folder = folder
                       Press(form, "BtnCreaCsv")
                       Assert.StartsWith("Proceso Completado!", answers.Messages.Single())
                       Assert.Equal({"id,numero,saldo,saldoPrevio,ultimoMov,cashout,fechaAlta",
                                     "1,5000000000000001,    150.00,    175.50,    -25.50,      0.00,2023/03/01",
                                     "2,5000000000000002,     50.00,      0.00,     50.00,     10.00,2024/11/20"}, File.ReadAllLines(Path.Combine(folder, "Giftcards.csv")))
                       Assert.Equal({"id,numero,fecha,importe",
                                     "1,5000000000000001,2023/03/01,    200.00",
                                     "2,5000000000000001,2023/08/15,    -24.50",
                                     "3,5000000000000001,2024/01/05,    -25.50",
                                     "4,5000000000000002,2024/11/20,     50.00"}, File.ReadAllLines(Path.Combine(folder, "GifcardsMovs.csv")))
                       Directory.Delete(folder, True)
                   End Sub)
    End Sub

    <Fact>
    Public Sub TodoACsvWritesEveryKindAndRemovesTheFilesOfKindsNotRead()
        OnUiThread(Sub(form, answers)
                       Dim folder = NewFolder()
                       Dim files = {"Clientes.csv", "Giftcards.csv", "GifcardsMovs.csv", "Rewards.csv", "RewardsMovs.csv"}
                       form.Controls("TxbSKUSvr").Text = server
                       answers.Folder = folder
                       Press(form, "BtnCreaCsvAll")
                       Assert.StartsWith("Proceso Completado!", answers.Messages.Single())
                       Assert.Equal("     1,1001      ,Maria Lopez             ,Av. Reforma 120  Depto 3,Guadalajara             ,3312345678      ,maria.lopez@example.com                 ,Cliente mayorista       ,Credito 30 dias         ",
                                    File.ReadAllLines(Path.Combine(folder, files(0)))(0))
                       Assert.Equal(2, File.ReadAllLines(Path.Combine(folder, files(1))).Length)
                       Assert.Equal(4, File.ReadAllLines(Path.Combine(folder, files(2))).Length)
                       ' A value holding the separator is quoted.
                       Assert.StartsWith("1,0000123         ,    100.00,     25.00,     75.00,Ana Torres              ,5551234567              ,""Insurgentes Sur 1500, 4B"",CDMX",
                                         File.ReadAllLines(Path.Combine(folder, files(3)))(0))
                       Assert.Equal({"1,0000123         ,2024/02/10,     60.00",
                                     "2,0000123         ,2024/03/01,     40.00",
                                     "3,0000123         ,2024/03/15,    -25.00"}, File.ReadAllLines(Path.Combine(folder, files(4))))

                       ' With nothing read, each kind's old file goes.
                       form.Controls("TxbSKUSvr").Text = deadServer
                       Press(form, "BtnCreaCsvAll")
                       Assert.Equal({"Base de datos no existe!", "Base de datos no existe!", "Base de datos no existe!"}, answers.Messages.Skip(1).Take(3))
                       Assert.Empty(Directory.GetFiles(folder))
                       Directory.Delete(folder)
                   End Sub)
    End Sub

    <Fact>
    Public Sub GuardsMissingDatabaseAndNothingToExport()
        OnUiThread(Sub(form, answers)
                       Read(form, "BtnHaLeer")
                       form.Controls("TxbSKUSvr").Text = deadServer
                       Press(form, "BtnGCLeer")
                       Assert.Equal("Base de datos no existe!", answers.Messages.Single())
                       Assert.True(form.Controls("BtnHaLeer").Enabled And form.Controls("BtnGCLeer").Enabled And form.Controls("BtnRwLeer").Enabled)
                       ' The failed read left nothing to export.
                       Press(form, "BtnCreaCsv")
                       Assert.Equal("No hay datos a exportar!", answers.Messages(1))
                   End Sub)
    End Sub

    <Fact>
    Public Sub CancellingTheFolderDialogExportsNothing()
        OnUiThread(Sub(form, answers)
                       Read(form, "BtnRwLeer")
                       Press(form, "BtnCreaCsv")
                       Press(form, "BtnCreaCsvAll")
                       Assert.Equal({"Proceso Cancelado!", "Proceso Cancelado!"}, answers.Messages)
                       Assert.Equal(0, CType(form.Controls("DGVClients"), DataGridView).Rows.Count)
                   End Sub)
    End Sub

    ''' <summary>Types the stand-in's address (or another), clicks a read button, waits for its worker and returns the grid's cells as trimmed text.</summary>
    Private Function Read(form As Form, button As String, Optional address As String = Nothing) As List(Of String())
        form.Controls("TxbSKUSvr").Text = If(address, server)
        Press(form, button)
        Dim limit = Date.Now.AddSeconds(60)
        While Not form.Controls(button).Enabled
            If Date.Now > limit Then Throw New TimeoutException()
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Return CType(form.Controls("DGVClients"), DataGridView).Rows.Cast(Of DataGridViewRow) _
            .Select(Function(row) row.Cells.Cast(Of DataGridViewCell).Select(Function(cell) Convert.ToString(cell.Value).Trim()).ToArray()).ToList()
    End Function

    Private Shared Sub Press(owner As Control, button As String)
        owner.Controls.OfType(Of Button).First(Function(b) b.Name = button OrElse b.Text = button).PerformClick()
    End Sub

    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ExportClientsTests-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    ' One UI thread for the whole run: Mono's WindowsFormsSynchronizationContext posts the workers'
    ' events to the thread that made the first form.
    Private Shared ReadOnly UiWork As BlockingCollection(Of Action) = StartUiThread()

    Private Shared Function StartUiThread() As BlockingCollection(Of Action)
        Dim work As New BlockingCollection(Of Action)
        Dim ui As New Thread(Sub()
                                 Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
                                 For Each item In work.GetConsumingEnumerable()
                                     item()
                                 Next
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Return work
    End Function

    Private Shared Sub OnUiThread(test As Action(Of Form, Answers))
        Dim failure As Exception = Nothing
        Using finished As New ManualResetEventSlim()
            UiWork.Add(Sub()
                           Try
                               Using answers As New Answers(), form As New FrmMain
                                   form.Show()
                                   test(form, answers)
                               End Using
                           Catch ex As Exception
                               failure = ex
                           Finally
                               finished.Set()
                           End Try
                       End Sub)
            finished.Wait()
        End Using
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>
    ''' While it lives, answers on the UI thread each message box with OK, keeping its text, and the
    ''' folder dialog by walking its tree to Folder and pressing OK, or Cancel while Folder is Nothing.
    ''' </summary>
    Private Class Answers
        Implements IDisposable

        Public ReadOnly Messages As New List(Of String)
        Public Folder As String
        Private WithEvents Timer As New Windows.Forms.Timer With {.Interval = 50, .Enabled = True}

        Private Sub Answer(sender As Object, e As EventArgs) Handles Timer.Tick
            For Each open In Application.OpenForms.Cast(Of Form).ToList()
                Dim tree = open.Controls.OfType(Of TreeView).FirstOrDefault()
                If open.GetType().Name = "MessageBoxForm" Then
                    Messages.Add(CStr(open.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(open)))
                    Press(open, "OK")
                ElseIf tree IsNot Nothing AndAlso Folder Is Nothing Then
                    Press(open, "Cancel")
                ElseIf tree IsNot Nothing Then
                    Dim node = tree.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) CStr(n.Tag) = "MyComputer://")
                    Do Until CStr(node.Tag) = Folder
                        node.Expand()
                        node = node.Nodes.Cast(Of TreeNode).First(Function(n) (Folder & "/").StartsWith(CStr(n.Tag).TrimEnd("/"c) & "/"))
                    Loop
                    tree.SelectedNode = node
                    Press(open, "OK")
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Timer.Dispose()
        End Sub
    End Class
End Class

''' <summary>Starts the SQL Server stand-in (stubs/SqlServer) on a free loopback port for the tests, and stops it after them.</summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Port, ClosedPort As Integer
    Private ReadOnly server As Process

    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>Serves the databases of the folder tests/data/(data) instead of the stand-in's sample.</summary>
    Friend Sub New(data As String)
        Dim probes = {New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0), New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)}
        Array.ForEach(probes, Sub(probe) probe.Start())
        Port = CType(probes(0).LocalEndpoint, Net.IPEndPoint).Port
        ClosedPort = CType(probes(1).LocalEndpoint, Net.IPEndPoint).Port
        Array.ForEach(probes, Sub(probe) probe.Stop())
        Dim root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Dim program = Path.Combine(root, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll")
        Dim arguments = """" & program & """ " & Port & If(data Is Nothing, "", " """ & Path.Combine(root, "tests", "data", data) & """")
        server = Process.Start(New ProcessStartInfo("dotnet", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' It prints a line once it listens.
        If server.StandardOutput.ReadLine() Is Nothing Then Throw New InvalidOperationException("The SQL Server stand-in did not start: " & program)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class
