' Watches a configured folder for .dll and .sfa files and, after a countdown, stores them through
' clsData, deleting each file once it is stored and moving duplicates to a subfolder. Creation
' events from two FileSystemWatchers reach logchange. If the form is idle, it starts the countdown
' through iniciaProceso; if a run is in progress, it counts the file in PendingFilesToProcess.
' Tprocesar's tick runs btnUpload_Click, which first renames nfdd end-of-day .dll files to the
' .sfa layout and then loads invoice files and end-of-day files in two passes. Occupied and
' PendingFilesToProcess are shared by these handlers on the UI thread, and they decide whether a
' finished run goes idle or restarts the countdown.
Imports System.Text
Public Class Form1
    ''' <summary>
    ''' Every invoice and end-of-day lookup and insert goes through this one instance.
    ''' </summary>
    Dim cData As clsData = New clsData
    ''' <summary>
    ''' Form1_Load points both watchers at DirToWatch, one for *.dll and one for *.sfa, and attaches
    ''' a handler only to their Created events.
    ''' </summary>
    Public Watchfolder As New IO.FileSystemWatcher
    Public Watchfolder_sfa As New IO.FileSystemWatcher

    ''' <summary>
    ''' Compares the main window title of every running process with titletext. On the first exact
    ''' match it calls ShowWindow on that window with command 9 and returns True; otherwise it
    ''' returns False.
    ''' </summary>
    Private Function CheckProcess(ByVal titletext As String) As Boolean
        Dim result As Boolean = False
        Dim curr_process As System.Diagnostics.Process
        Dim processList As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcesses()
        For Each curr_process In processList

            If curr_process.MainWindowTitle = titletext Then
                result = True
                ShowWindow(curr_process.MainWindowHandle, 9)
                Application.DoEvents()
                Exit For
            End If

        Next

        Return result
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim fd As New OpenFileDialog
        fd.FileName = ""
        fd.ShowDialog()
    End Sub

    ''' <summary>
    ''' Reads the whole file and turns every line break into the two-character marker "$#". CRLF is
    ''' replaced first so that it becomes one marker and not two, and then any lone CR or LF is
    ''' replaced. For example, "a" CRLF "b" LF "c" becomes "a$#b$#c".
    ''' </summary>
    Public Function GetFileContents(ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As String
        Dim strContents As String
        Dim objReader As IO.StreamReader
        strContents = ""
        Try
            objReader = New System.IO.StreamReader(FullPath)
            strContents = objReader.ReadToEnd()

            If strContents.Contains(vbCrLf) Then
                strContents = strContents.Replace(vbCrLf, "$#")
            End If

            If strContents.Contains(vbCr) Then
                strContents = strContents.Replace(vbCr, "$#")
            End If

            If strContents.Contains(vbLf) Then
                strContents = strContents.Replace(vbLf, "$#")
            End If

            strContents = strContents.Replace("Telef�nica", "Telefónica")
            strContents = strContents.Replace("M�viles", "Móviles")
            strContents = strContents.Replace("An�nima", "Anónima")
            strContents = strContents.Replace("Pr�ceres", "Próceres")
            strContents = strContents.Replace("Tel�fono", "Teléfono")
            objReader.Close()
            Return strContents
        Catch Ex As Exception
            ErrInfo = Ex.Message
            ' On failure the error is appended to errores.txt in the current directory, given back
            ' in ErrInfo, and an empty string is returned. The callers then leave the file.
            Dim sw As New IO.StreamWriter("errores.txt", True)
            sw.WriteLine(ErrInfo)
            sw.Close()
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs at the start of each run: once the log holds 1000 or more entries, it is emptied.
    ''' </summary>
    Public Sub checkList()
        If LstProcess.Items.Count >= 1000 Then
            LstProcess.Items.Clear()
        End If
    End Sub
    Public Sub AddtoList(ByVal mytext As String)
        ' The newest entry goes on top, stamped with the local time.
        LstProcess.Items.Insert(0, Format(Now(), "yyyy-MM-dd HH:mm:ss ") & mytext)
    End Sub
    ''' <summary>
    ''' Returns a copy of s with the character at idx replaced. idx must lie inside the string, so a
    ''' -1 from a failed LastIndexOf throws.
    ''' </summary>
    Public Function ChangeCharacter(ByVal s As String, ByVal replaceWith As Char, _
            ByVal idx As Integer) As String

        Dim sb As New StringBuilder(s)
        sb.Chars(idx) = replaceWith
        Return sb.ToString()

    End Function
    ''' <summary>
    ''' Runs one full processing pass. It handles the debug-only button and is also called directly
    ''' by Tprocesar_Tick.
    ''' </summary>
    Private Sub btnUpload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpload.Click
        ' The culture is never restored, so it stays in force on the UI thread after the run. The
        ' UI culture also selects the language of framework exception texts, which the "EXISTS"
        ' checks below read.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en-US")
        Dim dirInfo As IO.DirectoryInfo = New IO.DirectoryInfo(My.Settings.DirToWatch)
        Dim FileSfa As IO.FileInfo


        Dim Counter As Long = 0
        Dim TotalCounter As Long = 0
        Dim SkippedCounter As Long = 0
        checkList()
        Cursor.Current = Cursors.WaitCursor
        ' Arrivals counted before this point are covered by the directory listings below. Only
        ' files created during the run make the Finally block restart the countdown.
        PendingFilesToProcess = 0
        Dim serie As String
        Dim docNum As String
        Dim fileContents As String
        Dim input As String
        Dim dtInvoice As DataTable
        Dim nameParts() As String
        Dim dollarCount As Integer

        Try
            ' Must run before the listings below: renamed nfdd files no longer match *.dll, and
            ' the .sfa pass of this same run loads them.
            ChangeEoDfn()
            AddtoList("Proceso iniciado, Archivos: " & dirInfo.GetFiles("*.dll").Length)
            StatusLbl.Text = ("Procesando... ")
            Me.Refresh()
            Application.DoEvents()


            ' GetFiles returns a snapshot, so this loop does not see a file created during it;
            ' logchange counts such a file in PendingFilesToProcess.
            For Each FileSfa In dirInfo.GetFiles("*.dll")

                ' The count of "$" picks the name layout. With four or more, the fourth and fifth
                ' fields are series and number, as in "a$b$c$P$7.dll" giving P and 7.
                dollarCount = FileSfa.Name.Length - FileSfa.Name.Replace("$", "").Length

                If dollarCount > 3 Then
                    nameParts = FileSfa.Name.Split("$")
                    serie = nameParts(3)
                    docNum = nameParts(4).Replace(".dll", "")
                ElseIf FileSfa.Name.LastIndexOf("-") = -1 Then
                    ' A name in neither layout has no invoice to look up: GetInvoice returns
                    ' Nothing for it, so the file is skipped and stays.
                    serie = Nothing
                    docNum = Nothing
                Else
                    ' Only the last "-" splits the name, so the series part may itself contain
                    ' "-". "{P-X-7}.dll" gives "P-X" and "7".
                    input = ChangeCharacter(FileSfa.Name, "^", FileSfa.Name.LastIndexOf("-"))
                    serie = input.Split("^")(0).Replace("{", "")
                    docNum = input.Split("^")(1).Replace("}", "").Replace(".dll", "")
                End If

                ' serie and docNum may both be Nothing here. This call sits outside the inner Try,
                ' so an exception from it ends the whole run in the outer Catch.
                dtInvoice = cData.GetInvoice(serie, docNum)

                ' Only the first matching row is passed to the insert.
                If Not dtInvoice Is Nothing AndAlso dtInvoice.Rows.Count > 0 Then
                    'Documento existente, lo cargo 
                    'Solo si cargo iuno suprimo
                    Dim readError As String = ""
                    fileContents = GetFileContents(IO.Path.Combine(My.Settings.DirToWatch, FileSfa.Name), readError)
                    Try
                        ' The file is deleted only when it was read and the insert reports
                        ' success. Otherwise it stays and is retried on the next run.
                        If readError = "" AndAlso cData.InsertInDB(dtInvoice.Rows(0), fileContents) Then
                            FileSfa.Delete()
                            TotalCounter = TotalCounter + 1
                        End If
                    Catch insertEx As System.Exception
                        AddtoList("ERROR: " & insertEx.Message)
                        'Pongo los archivos repetidos en el directorio archivos repetidos
                        If (insertEx.Message.ToUpper.Contains("PRIMARY")) Then
                            Try
                                FileSfa.MoveTo(IO.Path.Combine(My.Settings.DirToWatch, IO.Path.Combine(My.Settings.RepeatedDir, FileSfa.Name)))
                                AddtoList("Archivo: " & FileSfa.Name & " movido a repetidos")
                            Catch moveEx As Exception
                                ' If the move fails because RepeatedDir already holds that name,
                                ' the original, still unmoved, is deleted instead.
                                If (moveEx.Message.ToUpper.Contains("EXISTS")) Then
                                    FileSfa.Delete()
                                    AddtoList("Archivo: " & FileSfa.Name & " ELIMINADO ya existía")
                                Else
                                    AddtoList("ERROR: " & moveEx.Message)
                                End If
                            End Try

                        End If


                    End Try
                Else
                    'NO EXISTE 
                    SkippedCounter = SkippedCounter + 1
                End If
                ' Counter counts every file, loaded or skipped, and the label is refreshed on
                ' every 25th.
                Counter = Counter + 1
                If Counter Mod 25 = 0 Then
                    StatusLbl.Text = ("Procesados: " & Counter)
                    Me.Refresh()
                End If
                ' Lets the window repaint and lets queued watcher calls to logchange run; this is
                ' how PendingFilesToProcess grows during a run.
                Application.DoEvents()
            Next
            AddtoList("Proceso finalizado, Archivos Cargados: " & TotalCounter)

            'Ahora fines de día.
            AddtoList("Proceso iniciado, Fines de Día: " & dirInfo.GetFiles("*.sfa").Length)
            StatusLbl.Text = ("Procesando... ")
            Me.Refresh()
            Application.DoEvents()
            'Limpiar contadores
            TotalCounter = 0
            Counter = 0


            For Each FileSfa In dirInfo.GetFiles("*.sfa")
                'Copiar a la DB. 

                'Checamos estado e insertamos
                Dim dtCompleteDay As DataTable
                Dim eodInput As String
                Dim eodParts() As String
                Dim stampParts() As String
                Dim Route, Company As String
                Dim eodDate As DateTime
                Try
                    ' The index comes from the unreplaced name, so for it to land on the
                    ' separator, replacing SpecialString must not change the length before it. If
                    ' RouteCompSep were "-", "{R7-C1 <stamp>fin_de_dia}.sfa" would become "{R7^C1
                    ' <stamp>fin_de_dia}.sfa" and then the parts R7, C1 and <stamp>. A missing
                    ' separator gives -1, which throws and is caught below.
                    eodInput = (ChangeCharacter(FileSfa.Name.Replace(My.Settings.SpecialString, My.Settings.SpecialStringReplace), "^", FileSfa.Name.LastIndexOf(My.Settings.RouteCompSep)))
                    ' After the "^" becomes a space, the split must give exactly route, company and
                    ' a "yyyy.MM.dd.HH.mm.ss" stamp, so neither the route (after replacement) nor the
                    ' company may contain a space.
                    eodParts = eodInput.Replace("{", "").Replace("^", " ").Replace("fin_de_dia}.sfa", "").Split(" ")
                    ' The route gets its SpecialString back, so the lookup and insert use the real
                    ' name.
                    Route = eodParts(0).Replace(My.Settings.SpecialStringReplace, My.Settings.SpecialString)
                    Company = eodParts(1)
                    stampParts = eodParts(2).Split(".")
                    ' The six stamp parts become year, month, day, hour, minute and second. A
                    ' malformed name throws here: it is logged, the file stays and the run goes on.
                    eodDate = New DateTime(CInt(stampParts(0)), CInt(stampParts(1)), CInt(stampParts(2)), CInt(stampParts(3)), CInt(stampParts(4)), CInt(stampParts(5)))
                Catch ex As Exception
                    AddtoList("ERROR: " & ex.Message)
                    Continue For
                End Try

                ' A complete-day record already on file means this file was loaded before, so it
                ' is moved to RepeatedDir without being read.
                dtCompleteDay = cData.GetCompleteDay(Route, Company, eodDate)

                If Not dtCompleteDay Is Nothing AndAlso dtCompleteDay.Rows.Count > 0 Then
                    Try
                        FileSfa.MoveTo(IO.Path.Combine(My.Settings.DirToWatch, IO.Path.Combine(My.Settings.RepeatedDir, FileSfa.Name)))
                        AddtoList("Archivo: " & FileSfa.Name & " movido a repetidos")
                    Catch ex As Exception
                        If ex.Message.ToUpper.Contains("EXISTS") Then
                            FileSfa.Delete()
                            AddtoList("Archivo: " & FileSfa.Name & " ELIMINADO ya existía")
                        Else
                            AddtoList("ERROR: " & ex.Message)
                        End If
                    End Try
                Else
                    Dim readError As String = ""
                    fileContents = GetFileContents(IO.Path.Combine(My.Settings.DirToWatch, FileSfa.Name), readError)
                    Try
                        ' Same rule as in the invoice pass: the file is deleted only after a clean
                        ' read and a successful insert.
                        If readError = "" AndAlso cData.InsertCompDayInDB(Route, Company, eodDate, fileContents) Then
                            FileSfa.Delete()
                            TotalCounter = TotalCounter + 1
                        End If
                    Catch insertEx As System.Exception
                        AddtoList("ERROR: " & insertEx.Message)
                        'Pongo los archivos repetidos en el directorio archivos repetidos
                        If (insertEx.Message.ToUpper.Contains("PRIMARY")) Then
                            Try
                                FileSfa.MoveTo(IO.Path.Combine(My.Settings.DirToWatch, IO.Path.Combine(My.Settings.RepeatedDir, FileSfa.Name)))
                                AddtoList("Archivo: " & FileSfa.Name & " movido a repetidos")
                            Catch moveEx As Exception
                                If (moveEx.Message.ToUpper.Contains("EXISTS")) Then
                                    FileSfa.Delete()
                                    AddtoList("Archivo: " & FileSfa.Name & " ELIMINADO ya existía")
                                Else
                                    AddtoList("ERROR: " & moveEx.Message)
                                End If
                            End Try

                        End If
                    End Try
                End If
                Counter = Counter + 1
                ' Progress is shown on every 10th file here, against every 25th in the invoice
                ' pass.
                If Counter Mod 10 = 0 Then
                    StatusLbl.Text = ("Procesados: " & Counter)
                    Me.Refresh()
                End If
                Application.DoEvents()

            Next
            AddtoList("Proceso finalizado, Fines de día Cargados: " & TotalCounter)

        Catch ex As Exception
            ' Catches errors outside the per-file handlers, such as a missing DirToWatch or a
            ' failing lookup; the rest of the run is abandoned.
            AddtoList("ERROR: " & ex.Message)
        Finally
            Cursor.Current = Cursors.Arrow
            Me.Refresh()
            Application.DoEvents()
            ' With no arrivals during the run, the form goes idle. Otherwise Occupied stays True
            ' and a new countdown starts, and its tick runs this handler again.
            If PendingFilesToProcess = 0 Then
                Occupied = False
                StatusLbl.Text = ("Listo, Esperando Archivos... ")
            Else
                iniciaProceso(Nothing, Nothing)
            End If
        End Try
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim hMenu As IntPtr
        'Disable the Windows Close button and/or remove the close item from the system menu
        'Obtain the handle to the system menu
        hMenu = GetSystemMenu(Me.Handle, 0) ' strip the X off the form
        'Now delete the entry representing the Close item of the system
        'menu
        DeleteMenu(hMenu, SC_CLOSE, MF_BYCOMMAND)
        'Check if there is already an instance running for this folder
        Dim title As String = "eSFADocsUploader - " & My.Settings.DirToWatch
        ' Every instance titles its window after its folder, so CheckProcess finds an instance
        ' that already watches the same folder.
        Me.Text = title
        If CheckProcess(title) Then
            Application.Exit()
        Else
            Watchfolder.Path = My.Settings.DirToWatch
            Watchfolder.NotifyFilter = IO.NotifyFilters.DirectoryName
            Watchfolder.NotifyFilter = Watchfolder.NotifyFilter Or IO.NotifyFilters.FileName
            Watchfolder.NotifyFilter = Watchfolder.NotifyFilter Or IO.NotifyFilters.Attributes
            Watchfolder.Filter = "*.dll"
            ' Both watchers feed logchange, so an arrival of either type starts or extends the
            ' same cycle.
            AddHandler Watchfolder.Created, AddressOf logchange
            Watchfolder.EnableRaisingEvents = True
            'Vamos con la del sfa

            Watchfolder_sfa.Path = My.Settings.DirToWatch
            Watchfolder_sfa.NotifyFilter = IO.NotifyFilters.DirectoryName
            Watchfolder_sfa.NotifyFilter = Watchfolder_sfa.NotifyFilter Or IO.NotifyFilters.FileName
            Watchfolder_sfa.NotifyFilter = Watchfolder_sfa.NotifyFilter Or IO.NotifyFilters.Attributes
            Watchfolder_sfa.Filter = "*.sfa"
            AddHandler Watchfolder_sfa.Created, AddressOf logchange
            Watchfolder_sfa.EnableRaisingEvents = True

            btnUpload.Visible = My.Settings.inDebug

            ' Countdown is in seconds and the interval in milliseconds, so 30 gives 30000.
            Tprocesar.Interval = My.Settings.Countdown * 1000
            lblDateTime.Text = GetAssemTime()

            ' Ensures that RepeatedDir exists under DirToWatch before any run moves files into it.
            checkRepeatDir()
        End If

    End Sub

    Private Sub checkRepeatDir()
        ' Path.Combine returns RepeatedDir unchanged when it is an absolute path, and the moves in
        ' btnUpload_Click combine it the same way.
        If Not IO.Directory.Exists(IO.Path.Combine(My.Settings.DirToWatch, My.Settings.RepeatedDir)) Then
            IO.Directory.CreateDirectory(IO.Path.Combine(My.Settings.DirToWatch, My.Settings.RepeatedDir))
        End If
    End Sub

    Private Declare Function DeleteMenu Lib "user32.dll" ( _
      ByVal hMenu As IntPtr, _
      ByVal lPosition As Integer, _
      ByVal lFlags As Integer) As Integer

    Private Declare Function GetSystemMenu Lib "user32.dll" ( _
      ByVal hWnd As IntPtr, _
      ByVal bRevert As Integer) As IntPtr
    Private Const SC_CLOSE As Int32 = &HF060
    Private Const MF_BYCOMMAND As Int32 = &H0
    ''' <summary>
    ''' Counts files created while the form is busy. If it is nonzero when a run ends, the Finally
    ''' block starts another countdown.
    ''' </summary>
    Public PendingFilesToProcess As Integer = 0
    ''' <summary>
    ''' True from the moment a countdown starts until a run ends with nothing pending. While it is
    ''' set, new files only raise PendingFilesToProcess.
    ''' </summary>
    Public Occupied As Boolean = False
    Private Declare Function ShowWindow Lib "user32" ( _
                ByVal handle As IntPtr, _
                ByVal nCmdShow As Integer) As Integer
    Private Sub logchange(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)
        If e.ChangeType = IO.WatcherChangeTypes.Created Then

            If Me.InvokeRequired Then
                ' Watcher events arrive on a worker thread, so the flags are read and the
                ' countdown started on the UI thread.
                Me.Invoke(New IO.FileSystemEventHandler(AddressOf logchange), source, e)
            ElseIf Not Occupied Then
                ' During a countdown Occupied is already True, so later files are only counted,
                ' and Tprocesar_Tick then zeroes that count because the run's listing includes
                ' them.
                iniciaProceso(Nothing, Nothing)
            Else
                PendingFilesToProcess = PendingFilesToProcess + 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only marks the form busy and arms the timer; the work itself happens in Tprocesar_Tick.
    ''' </summary>
    Private Sub iniciaProceso(ByVal s As System.Object, ByVal e As System.EventArgs)
        Occupied = True
        Tprocesar.Enabled = True
        StatusLbl.Text = ("Se iniciará proceso en " & My.Settings.Countdown.ToString & " segundos... ")
    End Sub

    Private Sub Tprocesar_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tprocesar.Tick
        ' The timer is disabled before the run, so that no further tick can enter the run again
        ' while it pumps DoEvents.
        Tprocesar.Enabled = False
        PendingFilesToProcess = 0
        btnUpload_Click(Nothing, Nothing)
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Dim response As String
        response = MessageBox.Show("Esta seguro de cerrar el programa? se dejaran de procesar archivos", _
                                  "eSFA Document Process", _
                                   MessageBoxButtons.YesNo, _
                                   MessageBoxIcon.Exclamation, _
                                   MessageBoxDefaultButton.Button1)

        ' Only Yes exits; any other answer leaves the watchers running.
        If response = vbYes Then
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Starts the usual countdown instead of processing at once, and does nothing while the form is
    ''' busy.
    ''' </summary>
    Private Sub btnProcessNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProcessNow.Click
        If Not Occupied Then
            iniciaProceso(Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Shows the build time as the last write time of the running executable's file.
    ''' </summary>
    Private Function GetAssemTime() As String
        Dim assem As System.Reflection.Assembly
        assem = System.Reflection.Assembly.GetExecutingAssembly()
        Dim fi As New IO.FileInfo(assem.Location)
        Return fi.LastWriteTime.ToString("dd-MM-yyyy HH:mm")
    End Function

    ''' <summary>
    ''' Renames each nfdd$*.dll file to "{Route-Company 20yy.MM.dd.HH.mm.ssfin_de_dia}.sfa", the
    ''' layout the .sfa pass parses. The date comes from the name, the time from the file's last
    ''' write time, and Company from the settings.
    ''' </summary>
    Private Sub ChangeEoDfn()
        Dim dirInfo As IO.DirectoryInfo = New IO.DirectoryInfo(My.Settings.DirToWatch)
        For Each fileDll As IO.FileInfo In dirInfo.GetFiles("nfdd$*.dll")
            Dim dateParts() As String
            Dim nameParts() As String
            Dim loadDate As String
            Dim Route As String
            Dim mytime As String
            Try
                ' A write at 14:05:09 gives "14.05.09", which follows the date to complete the
                ' six-part stamp.
                mytime = fileDll.LastWriteTime.ToString("HH.mm.ss")
                nameParts = fileDll.Name.Split("$")
                Route = nameParts(1)
                dateParts = nameParts(2).Replace(".dll", "").Split("_")
                ' The name looks like "nfdd$<Route>$dd_MM_yy.dll". The parts are reversed
                ' and "20" is prefixed, so "dd_MM_yy" becomes "20yy.MM.dd".
                loadDate = "20" & dateParts(2) & "." & dateParts(1) & "." & dateParts(0)
                ' The renamed file no longer matches *.dll, and because only Created events are
                ' handled, the rename does not start another countdown. A failure, such as a name
                ' with too few parts, is logged and leaves that file as it is.
                System.IO.File.Move(IO.Path.Combine(My.Settings.DirToWatch, fileDll.Name), IO.Path.Combine(My.Settings.DirToWatch, "{" & Route & "-" & My.Settings.Company & " " & loadDate & "." & mytime) & "fin_de_dia}.sfa")
            Catch ex As Exception
                AddtoList("ERROR: " & ex.Message)
            End Try

        Next

    End Sub
End Class
