Imports System.Text
Imports System.Text.RegularExpressions
Imports eSFADocUploader

' Each test shows Form1 as the program does, in a fresh watched folder, and waits for its runs
' while pumping its messages. Uploads go to the SQL Server stand-in of stubs/SqlServer.
Public Class Form1Tests
    Implements IDisposable

    ' DirToWatch and DBConn of App.config.
    Private Const Dir As String = "/tmp/eSFADocUploader.Tests/"
    Private Const DBConn As String = "Server=127.0.0.1,14330;Database=eSFA;User ID=sa;pwd=YOUR_PASSWORD;Language=ENGLISH;"
    ' Series, routes and entries of this run, so that runs against the same databases don't meet.
    Private ReadOnly Stamp As String = Now.ToString("MMddHHmmssfff")
    ''' <summary>
    ''' Ticks modulo 1,000,000,000 stays at or below 999,999,999, and the tests add at most 2, so
    ''' CInt can't overflow and DOC_ENTRY values differ from run to run.
    ''' </summary>
    Private ReadOnly Entry As Integer = CInt(Now.Ticks Mod 1000000000)
    Private ReadOnly Form As Form1

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from an empty folder with no
    ''' REPETIDOS left over.
    ''' </summary>
    Public Sub New()
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        Directory.CreateDirectory(Dir)
        Form = New Form1()
        Form.Show()
    End Sub

    ''' <summary>
    ''' Watchers are switched off before disposal so that no further file events reach the form
    ''' while it is torn down.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Watchfolder.EnableRaisingEvents = False
        Form.Watchfolder_sfa.EnableRaisingEvents = False
        Form.Dispose()
    End Sub

    <Fact>
    Public Sub StartedFormWatchesItsFolder()
        Assert.Equal("eSFADocsUploader - " & Dir, Form.Text)
        Assert.True(Directory.Exists(Dir & "REPETIDOS"))
        Assert.True(Form.Controls("btnUpload").Visible)
        Assert.Equal(1000, Form.Tprocesar.Interval)

        ' Any .dll file starts the countdown through the watcher, and series X has no invoice row,
        ' so the run loads nothing.
        File.WriteAllText(Dir & "{X-1}.dll", "")
        WaitFor(Function() Status() = "Se iniciará proceso en 1 segundos... ")
        WaitFor(Function() Log().Contains("Proceso finalizado, Archivos Cargados: 0"))
    End Sub

    <Fact>
    Public Sub IniciarProcesoStartsTheCountdown()
        ' The click starts the countdown at once, and with an empty folder the end-of-day run
        ' finishes with 0 loaded.
        CType(Form.Controls("btnProcessNow"), Button).PerformClick()
        Assert.Equal("Se iniciará proceso en 1 segundos... ", Status())
        Assert.True(Form.Occupied)
        WaitFor(Function() Status() = "Listo, Esperando Archivos... " AndAlso Log().Contains("Fines de día Cargados: 0"))
    End Sub

    <Fact>
    Public Sub InvoicesAreUploadedByEitherNameAndUnknownOnesStay()
        Dim series = "S" & Stamp
        ' Invoices exist only for numbers 1, 2 and 4, so the file for 3 has none and stays.
        AddInvoice(Entry, series, 1)
        AddInvoice(Entry + 1, series, 2)
        AddInvoice(Entry + 2, series, 4)
        ' Latin-1 text, as the handhelds write it, with Windows and Unix line breaks.
        File.WriteAllBytes(Dir & "a$b$c$" & series & "$1.dll", Encoding.GetEncoding(28591).GetBytes("Telefónica" & vbCrLf & "Móviles" & vbLf))
        File.WriteAllText(Dir & "{" & series & "-2}.dll", "Teléfono")
        File.WriteAllText(Dir & "{" & series & "-3}.dll", "none")
        File.WriteAllText(Dir & "{" & series & "-4}.dll", "locked")
        ' A name in neither layout stays, as an unknown invoice does.
        File.WriteAllText(Dir & "nota.dll", "")
        ' File.Delete doesn't throw when the file is absent, and removing it lets the INSERT count
        ' below see only this run.
        File.Delete("errores.txt")
        ' A document still held open by its writer can't be read: it stays for a later run.
        Using writer As New FileStream(Dir & "{" & series & "-4}.dll", FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            ' The asserts follow without WaitFor, so the upload runs to its end inside this click
            ' while the writer still holds -4 open.
            CType(Form.Controls("btnUpload"), Button).PerformClick()
        End Using

        Assert.Contains("Proceso finalizado, Archivos Cargados: 2", Log())
        ' The ordinal order puts "nota.dll" first, because 'n' (0x6E) sorts before '{' (0x7B).
        Assert.Equal({"nota.dll", "{" & series & "-3}.dll", "{" & series & "-4}.dll"}, Directory.GetFiles(Dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        Dim docs = Sql("SELECT [DOC_NUM], [DOC_DATE], [DOC_TOTAL], [PRINTED_DOC] FROM [eSFA_Docs].[dbo].[T_INVOICE_DOC] WHERE [SERIES] = @p0 ORDER BY [DOC_NUM]", series)
        Assert.Equal(2, docs.Rows.Count)
        ' Both CRLF and LF become "$#", and the Latin-1 bytes come back as ó.
        Assert.Equal("Telefónica$#Móviles$#", docs.Rows(0)("PRINTED_DOC"))
        ' The date and total come from the T_INVOICE row added by AddInvoice, not from the file.
        Assert.Equal(New DateTime(2026, 12, 14, 10, 20, 30), docs.Rows(0)("DOC_DATE"))
        Assert.Equal(1234.5D, CDec(docs.Rows(0)("DOC_TOTAL")))
        Assert.Equal("Teléfono", docs.Rows(1)("PRINTED_DOC"))
        ' With inDebug, each insert's SQL text is appended to errores.txt.
        Assert.Equal(2, Regex.Matches(File.ReadAllText("errores.txt"), "INSERT INTO \[eSFA_Docs\]\.\[dbo\]\.\[T_INVOICE_DOC\]").Count)
        Assert.Contains("Sharing violation", File.ReadAllText("errores.txt"))
    End Sub

    <Fact>
    Public Sub RepeatedInvoiceGoesToRepetidosThenIsDeleted()
        Dim series = "R" & Stamp, name = "{" & series & "-1}.dll"
        AddInvoice(Entry, series, 1)
        ' The first drop loads. The second hits the primary key and is moved to REPETIDOS. The
        ' third finds that name already in REPETIDOS and is deleted.
        For Each expected In {"Archivos Cargados: 1", name & " movido a repetidos", name & " ELIMINADO ya existía"}
            File.WriteAllText(Dir & name, "doc")
            WaitForRun()
            Assert.Contains(expected, Log())
            Assert.False(File.Exists(Dir & name))
        Next
        Assert.Contains("ERROR: Violation of PRIMARY KEY constraint", Log())
        Assert.True(File.Exists(Dir & "REPETIDOS/" & name))
    End Sub

    <Fact>
    Public Sub EndOfDayFilesAreInsertedOnceAndRepeatsMoved()
        Dim route = "9" & Stamp, special = "RUTA " & Stamp
        ' The nfdd file's last write time supplies DOC_DATE, and its date part supplies
        ' CREATE_DATE.
        Dim day = New DateTime(2026, 12, 14, 10, 20, 30), nfdd = Dir & "nfdd$" & route & "$14_12_26.dll"
        File.WriteAllText(nfdd, "fin" & vbCrLf)
        File.SetLastWriteTime(nfdd, day)
        ' The stamp 08.00.00 comes before 10:20:30, so ORDER BY DOC_DATE puts the special route in
        ' row 0 and the nfdd route in row 1.
        File.WriteAllText(Dir & "{" & special & "-NORTHSTAR 2026.12.14.08.00.00fin_de_dia}.sfa", "ruta")
        ' A stamp with missing parts is left, and the other files are still handled.
        Dim unstamped = Dir & "{" & route & "-NORTHSTAR 2026.12.14fin_de_dia}.sfa"
        File.WriteAllText(unstamped, "")
        WaitForRun()

        Assert.Contains("Proceso finalizado, Fines de día Cargados: 2", Log())
        ' Both loaded files are gone from the folder, and only the unstamped one remains.
        Assert.Equal({unstamped}, Directory.GetFiles(Dir))
        File.Delete(unstamped)
        Dim days = Sql("SELECT [ROUTE_ID], [DOC_DATE], [CREATE_DATE], [PRINTED_DOC] FROM [eSFA_Docs].[dbo].[T_COMPLETE_DAY] WHERE [SYSTEM_COMPANY_ID] = @p0 AND [ROUTE_ID] IN (@p1, @p2) ORDER BY [DOC_DATE]", "NORTHSTAR", route, special)
        Assert.Equal({special, route}, days.Rows.Cast(Of DataRow).Select(Function(r) r("ROUTE_ID")))
        Assert.Equal(day, days.Rows(1)("DOC_DATE"))
        Assert.Equal(day.Date, days.Rows(1)("CREATE_DATE"))
        Assert.Equal("fin$#", days.Rows(1)("PRINTED_DOC"))

        ' The same day again is not inserted but moved to REPETIDOS. An nfdd file whose new name
        ' is still taken stays, with the error logged.
        Dim renamed = "{" & route & "-NORTHSTAR 2026.12.14.10.20.30fin_de_dia}.sfa"
        File.WriteAllText(nfdd, "fin")
        ' The time is set back to day, so the nfdd file's new name would equal renamed, which is
        ' already in the folder.
        File.SetLastWriteTime(nfdd, day)
        File.WriteAllText(Dir & renamed, "fin")
        WaitForRun()
        Assert.Contains("Fines de día Cargados: 0", Log())
        Assert.Matches("ERROR: .*already exists", Log())
        Assert.True(File.Exists(Dir & "REPETIDOS/" & renamed))
        Assert.True(File.Exists(nfdd))
    End Sub

    <Fact>
    Public Sub SalirAsksFirstAndNoKeepsTheProgram()
        Dim caption As String = Nothing
        ' The exit confirmation is modal and blocks PerformClick until answered, so this timer
        ' polls every 100 ms from within that modal loop.
        Dim answer As New Timer With {.Interval = 100}
        AddHandler answer.Tick, Sub()
                                    ' Any open form other than Form is taken to be the
                                    ' confirmation box.
                                    Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot Form)
                                    If box Is Nothing Then Return
                                    answer.Stop()
                                    caption = box.Text
                                    box.Controls.OfType(Of Button)().First(Function(b) b.Text = "No").PerformClick()
                                End Sub
        answer.Start()
        CType(Form.Controls("btnExit"), Button).PerformClick()
        Assert.Equal("eSFA Document Process", caption)
        Assert.True(Form.Visible)
    End Sub

    ''' <summary>
    ''' The fixed date and total set here are the values the upload test expects to find in
    ''' T_INVOICE_DOC.
    ''' </summary>
    Private Sub AddInvoice(entry As Integer, series As String, number As Integer)
        Sql("INSERT INTO [eSFA].[dbo].[T_INVOICE] ([DOC_ENTRY], [SYSTEM_COMPANY_ID], [DOC_NUM], [DOC_DATE], [DOC_TOTAL], [SERIES]) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
            entry, "NORTHSTAR", number, New DateTime(2026, 12, 14, 10, 20, 30), 1234.5D, series)
    End Sub

    Private Function Sql(text As String, ParamArray values() As Object) As DataTable
        Using connection As New SqlConnection(DBConn), cmd As New SqlCommand(text, connection)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            connection.Open()
            Dim table As New DataTable
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    Private Function Status() As String
        Return CType(Form.Controls("StatusStrip1"), StatusStrip).Items("StatusLbl").Text
    End Function

    Private Function Log() As String
        ' Joining with LF lets Contains look across entries, while Matches' "." stays within one
        ' entry.
        Return String.Join(vbLf, CType(Form.Controls("LstProcess"), ListBox).Items.Cast(Of String)())
    End Function

    ' The files just dropped start the countdown through the watcher; this waits for the run
    ' that follows and for the form to be idle again.
    Private Sub WaitForRun()
        ' Counting entries first keeps an earlier "Listo" status from satisfying the wait before
        ' the new run has logged.
        Dim entries = CType(Form.Controls("LstProcess"), ListBox).Items.Count
        WaitFor(Function() CType(Form.Controls("LstProcess"), ListBox).Items.Count > entries AndAlso Status() = "Listo, Esperando Archivos... ")
    End Sub

    Private Sub WaitFor(condition As Func(Of Boolean))
        ' After 30 seconds the assert fails, and its message carries the whole log.
        Dim timeout = Now.AddSeconds(30)
        Do Until condition()
            Assert.True(Now < timeout, "Timed out; log:" & vbLf & Log())
            ' Pumping messages here lets watcher events and timer ticks reach the form, which runs
            ' on this thread. The 20 ms sleep keeps the loop from spinning.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub
End Class
