' Tests of the jobs in ../shared/JOBS.md, through FrmMain and its ReportsManager as the program joins
' them, on fresh sample servers (stubs/make-servers.sh) for each test. Ends on "N passed, N failed".
Module Tests
    ''' <summary>
    ''' Counts that Test updates and Main prints at the end; they add up over every test in the run.
    ''' </summary>
    Private Passed, Failed As Integer
    ''' <summary>
    ''' The sample servers live here, and make-servers.sh rebuilds the folder before each test so no
    ''' test sees another's changes.
    ''' </summary>
    Private ReadOnly Servers As String = Path.Combine(Path.GetTempPath(), "adodb-test-servers")

    Sub Main(ByVal Args() As String)
        ' With an argument, this process is the child that StartAndExit starts, so it runs the
        ' program instead of the tests.
        If Args.Length > 0 Then RunProgram(Args(0)) : Return
        ' OpenDatabase reads ADODB_SERVERS, so from here on every Data Source resolves to a folder
        ' under Servers.
        Environment.SetEnvironmentVariable("ADODB_SERVERS", Servers)
        ' The stubs folder goes first on PATH, so anything started by name is looked up there
        ' first, and child processes inherit this PATH.
        Environment.SetEnvironmentVariable("PATH", Path.GetFullPath("stubs") & ":" & Environment.GetEnvironmentVariable("PATH"))

        Test("Start opens FrmMain; Exit and Escape end the program", AddressOf StartAndExit)
        Test("Picking an option lists the server's databases of that kind", AddressOf ListDatabases)
        Test("Listing: empty server box does nothing, unknown server says so", AddressOf ListDatabasesErrors)
        Test("Start Database Update runs the scripts on the chosen database", AddressOf DatabaseUpdate)
        Test("Update: the checks, no scripts, a failing script", AddressOf DatabaseUpdateErrors)
        Test("Get last version saves the BIN blob", AddressOf LastVersion)
        Test("Get last version: no option, No at the confirmation", AddressOf LastVersionErrors)
        Test("Manage Reports lists the database's reports", AddressOf ManageReports)
        Test("Manage Reports: the checks", AddressOf ManageReportsErrors)
        Test("Syncronize All pulls the head office's POS reports", AddressOf SyncronizeAll)
        Test("Syncronize All: No, no head office, Master reports, nothing to pull", AddressOf SyncronizeAllBranches)
        Test("Update This Report Online changes that report alone", AddressOf UpdateReportOnline)
        Test("Save Report As writes the report's Data", AddressOf SaveReportAs)
        Test("Back shows the main panel", AddressOf Back)

        Console.WriteLine(Passed & " passed, " & Failed & " failed")
        ' The exit code is 0 only when no test failed, else 1.
        Environment.Exit(If(Failed = 0, 0, 1))
    End Sub

    ''' <summary>
    ''' A body passes if it returns and fails if it throws; the exception is caught so the remaining
    ''' tests still run.
    ''' </summary>
    Sub Test(ByVal Name As String, ByVal Body As Action)
        Process.Start("sh", "stubs/make-servers.sh " & Servers).WaitForExit()
        Try
            Body()
            Passed += 1 : Console.WriteLine("pass: " & Name)
        Catch Ex As Exception
            Failed += 1 : Console.WriteLine("FAIL: " & Name & ": " & Ex.Message)
        End Try
        ' ToList copies the list first, because disposing a form removes it from
        ' Application.OpenForms during the loop.
        For Each F As Form In Application.OpenForms.Cast(Of Form).ToList()
            F.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Object.Equals compares type as well as value, so Same(3, 3L) fails. Expected must not be
    ''' Nothing, since its ToString builds the failure message.
    ''' </summary>
    Sub Same(ByVal Expected As Object, ByVal Actual As Object)
        If Not Equals(Expected, Actual) Then Throw New Exception("expected <" & Expected.ToString() & "> but was <" & If(Actual, "Nothing").ToString() & ">")
    End Sub

    ''' <summary>
    ''' Searches all nested controls and returns the first match; a missing name throws from
    ''' indexing the empty array. The result is Object, so callers use late-bound members such as
    ''' Text, Checked and PerformClick.
    ''' </summary>
    Function Ctl(ByVal F As Control, ByVal Name As String) As Object
        Return F.Controls.Find(Name, True)(0)
    End Function

    ' Runs Action, answering each message box it shows with the next of Answers that the box offers,
    ' else OK, and each file dialog with the next of Answers as the file's name, or "Cancel" to cancel it;
    ' returns the boxes' texts.
    Function Answering(ByVal Action As Action, ByVal ParamArray Answers() As String) As List(Of String)
        Dim Texts As New List(Of String)
        Dim Queue As New Queue(Of String)(Answers)
        ' This Windows Forms timer ticks on the UI thread, so it still fires while Action is
        ' blocked inside a modal box's message loop, and it can close that box.
        Dim Clock As New Timer With {.Interval = 100}
        AddHandler Clock.Tick, Sub()
                                   ' The file dialog is found by its form's type name, and its
                                   ' name box and buttons are private fields read through
                                   ' reflection. This ties the helper to the inner workings of the
                                   ' Windows Forms library in use.
                                   Dim Dialog As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(F) F.GetType().Name = "DialogForm")
                                   If Dialog IsNot Nothing Then
                                       Dim Owner As Object = Dialog.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Dialog)
                                       ' The answer is typed into the name box even when it is
                                       ' "Cancel"; Dequeue then chooses between the cancel and
                                       ' save buttons.
                                       GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Owner).Text = Queue.Peek()
                                       GetType(FileDialog).GetField(If(Queue.Dequeue() = "Cancel", "cancelButton", "openSaveButton"), BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Owner).PerformClick()
                                   End If
                                   ' One tick can handle a file dialog and then a message box; a
                                   ' tick that finds neither does nothing.
                                   Dim Box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(F) F.GetType().Name.Contains("MessageBox"))
                                   If Box Is Nothing Then Return
                                   Texts.Add(Box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box))
                                   Dim Buttons = Box.Controls.OfType(Of Button)()
                                   ' A button is chosen only if its caption, without the &
                                   ' accelerator marker, equals the next answer. Otherwise OK is
                                   ' clicked and the answer stays queued. For example, with
                                   ' answers "Yes": the first box offers Yes and takes it, and the
                                   ' next box with only OK gets OK.
                                   Dim Pick = Buttons.FirstOrDefault(Function(B) Queue.Count > 0 AndAlso B.Text.Replace("&", "") = Queue.Peek())
                                   If Pick Is Nothing Then Pick = Buttons.First(Function(B) B.Text.Replace("&", "") = "OK") Else Queue.Dequeue()
                                   Pick.PerformClick()
                               End Sub
        Clock.Start()
        Action()
        ' Action returns only after its modal boxes have closed, so the timer is no longer needed.
        Clock.Stop()
        Return Texts
    End Function

    ' A shown FrmMain with Server typed in its server box and, when Opt names one, that option picked.
    Function Open(Optional ByVal Opt As String = "", Optional ByVal Server As String = "127.0.0.1") As FrmMain
        Dim F As New FrmMain
        F.Show()
        Ctl(F, "TxtIP").Text = Server
        ' Opt is a control name such as "OptPOS". Picking it must show no box at all, hence the
        ' count of 0.
        If Opt <> "" Then Same(0, Answering(Sub() Ctl(F, Opt).Checked = True).Count)
        Return F
    End Function

    ' Runs Sql on the sample database Db ("server/catalog") and returns its rows' first column.
    Function Query(ByVal Db As String, ByVal Sql As String) As List(Of Object)
        AppDomain.CurrentDomain.SetData("DataDirectory", Path.Combine(Servers, Path.GetDirectoryName(Db)))
        Using Cn As New SqliteConnection("Data Source=|DataDirectory|/" & Path.GetFileName(Db) & ".db")
            Cn.Open()
            Dim Rows As New List(Of Object)
            Using R As SqliteDataReader = New SqliteCommand(Sql, Cn).ExecuteReader()
                While R.Read()
                    ' Only the first column of each row is kept.
                    Rows.Add(R(0))
                End While
            End Using
            Return Rows
        End Using
    End Function

    Function Joined(ByVal Db As String, ByVal Sql As String) As String
        ' Example: rows 1 and 2 give "1,2"; a count(*) gives a single number such as "0".
        Return String.Join(",", Query(Db, Sql))
    End Function

    Function Click(ByVal F As Control, ByVal Name As String, ByVal ParamArray Answers() As String) As String
        ' Returns the boxes' texts in the order shown, joined by "|", or "" when no box appeared.
        Return String.Join("|", Answering(Sub() Ctl(F, Name).PerformClick(), Answers))
    End Function

    Function Listed(ByVal F As FrmMain) As String
        Return String.Join(",", CType(Ctl(F, "CboDataBase"), ComboBox).Items.Cast(Of String))
    End Function

    ' The child process of StartAndExit: the program's own Main, with a timer that shows its window's
    ' title and then ends it by Mode (Exit's click or the Escape key).
    Sub RunProgram(ByVal Mode As String)
        Dim Clock As New Timer With {.Interval = 500}
        AddHandler Clock.Tick, Sub()
                                   ' The program's first open form is its main window.
                                   Dim F As Form = Application.OpenForms(0)
                                   Console.WriteLine(F.GetType().Name & ": " & F.Text & "; server box enabled: " & Ctl(F, "TxtIP").Enabled)
                                   If Mode = "exit" Then
                                       Ctl(F, "CmdExit").PerformClick()
                                   Else
                                       ' OnKeyDown is protected, so it is called through
                                       ' reflection to hand Escape to the form as if the key were
                                       ' pressed.
                                       F.GetType().GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(F, {New KeyEventArgs(Keys.Escape)})
                                   End If
                                   ' StartAndExit expects no "still running" line, so the program
                                   ' must end inside the click or key handling itself.
                                   Console.WriteLine("still running")
                               End Sub
        Clock.Start()
        ' The timer starts first and fires once the program's message loop runs. Invoke with no
        ' arguments needs a Main without parameters.
        GetType(FrmMain).Assembly.EntryPoint.Invoke(Nothing, Nothing)
    End Sub

    Sub StartAndExit()
        For Each Mode As String In {"exit", "escape"}
            ' The child is this same test executable under mono, given the mode, so the program's
            ' own ending cannot end the test run; its output is captured.
            Dim P As Process = Process.Start(New ProcessStartInfo("mono", """" & Assembly.GetEntryAssembly().Location & """ " & Mode) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' If the child still runs after 30 seconds, it is killed and the test fails.
            If Not P.WaitForExit(30000) Then P.Kill() : Throw New Exception(Mode & " did not end the program")
            ' The output must be exactly one line: the main form's type and title, with the server
            ' box disabled at start.
            Same("FrmMain: THE MASTER DATABASE ONLINE UPDATE; server box enabled: False" & vbLf, P.StandardOutput.ReadToEnd())
        Next
    End Sub

    Sub ListDatabases()
        Dim F As FrmMain = Open("OptMaster")
        ' Picking an option enables the server box.
        Same(True, Ctl(F, "TxtIP").Enabled)
        Same("HeadOffice", Listed(F))
        Ctl(F, "OptPOS").Checked = True
        Same("Branch1_POS,Branch2_POS", Listed(F))
    End Sub

    Sub ListDatabasesErrors()
        Dim F As FrmMain = Open("OptPOS", "")
        ' With an empty server box, the list stays empty, and Open has already checked that no box
        ' appeared.
        Same("", Listed(F))
        ' Leaving the server box lists the databases of the server typed in.
        Dim Box As TextBox = Ctl(F, "TxtIP")
        Box.Focus()
        Box.Text = "127.0.0.1"
        ' Moving focus to the list makes the server box lose focus.
        Ctl(F, "CboDataBase").Focus()
        Same("Branch1_POS,Branch2_POS", Listed(F))

        Dim G As FrmMain = Open("", "10.9.9.9")
        Dim Texts As List(Of String) = Answering(Sub() Ctl(G, "OptMaster").Checked = True)
        ' An unknown server shows two boxes: first OpenDatabase's own error text, then the form's
        ' message.
        Same("SQL Server 10.9.9.9 does not exist or can't be reached.|Could not connect to defined server.", String.Join("|", Texts))
    End Sub

    Sub DatabaseUpdate()
        Dim F As FrmMain = Open("OptPOS")
        Ctl(F, "CboDataBase").SelectedItem = "Branch1_POS"
        Same("Update Completeed successfully.", Click(F, "CmdDatabaseUpdate"))
        Same("2", Joined("127.0.0.1/Branch1_POS", "select Script from UpdateLog"))
        Same("1", Joined("127.0.0.1/Branch1_POS", "select count(*) from pragma_table_info('Header') where name = 'Discount'"))
        Same("0", Joined("127.0.0.1/Branch2_POS", "select count(*) from sqlite_master where name = 'UpdateLog'"))
        ' The progress bar ends at 3 after this update.
        Same(3, Ctl(F, "PB").Value)
    End Sub

    Sub DatabaseUpdateErrors()
        ' Each check is reached by meeting the ones before it: option, then server, then database,
        ' then that the database opens.
        Same("Select option first.", Click(Open(), "CmdDatabaseUpdate"))
        Same("Type Server IP.", Click(Open("OptPOS", ""), "CmdDatabaseUpdate"))
        Dim F As FrmMain = Open("OptPOS")
        Same("Select database to update.", Click(F, "CmdDatabaseUpdate"))
        Ctl(F, "CboDataBase").SelectedItem = "Branch1_POS"
        ' The name is still listed, but its file is gone, so OpenDatabase throws and the form
        ' reports an invalid database.
        File.Move(Path.Combine(Servers, "127.0.0.1/Branch1_POS.db"), Path.Combine(Servers, "127.0.0.1/Gone.db"))
        Same("Invalid database selected.", Click(F, "CmdDatabaseUpdate"))

        ' A failing script stops the update; the scripts before it stay applied, its own changes are rolled
        ' back and the database is left free.
        Ctl(F, "CboDataBase").SelectedItem = "Branch2_POS"
        ' "||" is SQLite concatenation. It appends a statement on a missing table to script 2, so
        ' that script fails partway.
        Query("db.controller.example,1090/CONTROLLER", "update POSScript set Script = Script || '; insert into Missing values (1)' where ID = 2")
        ' Like's * matches any text. Two boxes are expected: one ending in the error and "RecordID
        ' : 2", then one ending in the error alone.
        Same(True, Click(F, "CmdDatabaseUpdate") Like "*no such table: Missing" & vbCrLf & "RecordID : 2|*no such table: Missing")
        Same("0", Joined("127.0.0.1/Branch2_POS", "select count(*) from UpdateLog"))
        Same("0", Joined("127.0.0.1/Branch2_POS", "select count(*) from pragma_table_info('Header') where name = 'Discount'"))
        ' This write succeeds only if no transaction on the file is still holding its lock.
        Query("127.0.0.1/Branch2_POS", "insert into Expenses values (1, 5)")

        Query("db.controller.example,1090/CONTROLLER", "delete from POSScript")
        Same("No update is available.", Click(F, "CmdDatabaseUpdate"))
        ' With no scripts, the message is shown and the form is left disposed.
        Same(True, F.IsDisposed)
    End Sub

    Sub LastVersion()
        ' The expected message uses a backslash, but the file itself is found through
        ' Path.Combine.
        Dim Saved As String = Path.Combine(Application.StartupPath, "THE_MASTER_Last_Version.ZIP")
        Dim F As FrmMain = Open("OptMaster")
        Same("This may take several time depending on your iternet connection." & vbCrLf & "Continue|" &
             "Last version downloadded sucessfully to:" & vbCrLf & Application.StartupPath & "\THE_MASTER_Last_Version.ZIP", Click(F, "CmdLastVersion", "Yes"))
        ' The saved file must match the Master column of BIN byte for byte.
        Dim Blob As Byte() = Query("db.controller.example,1090/CONTROLLER", "select [Master] from BIN")(0)
        Same(True, Blob.SequenceEqual(File.ReadAllBytes(Saved)))
    End Sub

    Sub LastVersionErrors()
        Same("Select option first.", Click(Open(), "CmdLastVersion"))
        Dim Saved As String = Path.Combine(Application.StartupPath, "POS_Last_Version.ZIP")
        ' Deleting any leftover file first means the check below depends only on this run;
        ' File.Delete does not throw when the file is missing.
        File.Delete(Saved)
        ' "No" at the confirmation must leave nothing written.
        Click(Open("OptPOS"), "CmdLastVersion", "No")
        Same(False, File.Exists(Saved))
    End Sub

    ' FrmMain with the reports panel of Db shown, and the report named Selected selected in its list.
    Function Reports(ByVal Opt As String, ByVal Db As String, Optional ByVal Selected As String = "") As FrmMain
        Dim F As FrmMain = Open(Opt)
        Ctl(F, "CboDataBase").SelectedItem = Db
        Same("", Click(F, "CmdReports"))
        ' FindItemWithText picks the first item whose text starts with Selected.
        If Selected <> "" Then CType(Ctl(F, "LV"), ListView).FindItemWithText(Selected).Selected = True
        Return F
    End Function

    Function ReportsListed(ByVal Manager As Control) As String
        Return String.Join(",", CType(Ctl(Manager, "LV"), ListView).Items.Cast(Of ListViewItem).Select(Function(I) I.Text))
    End Function

    Function Menu(ByVal F As FrmMain, ByVal Item As String, ByVal ParamArray Answers() As String) As String
        ' The item is found by its name in the list's context menu.
        Return String.Join("|", Answering(Sub() CType(Ctl(F, "LV"), ListView).ContextMenuStrip.Items(Item).PerformClick(), Answers))
    End Function

    Function ReportData(ByVal Db As String) As String
        ' Rows come out sorted by name as "Name=Data", such as "Z Report=z report", with the blob
        ' read as text.
        Return Joined("127.0.0.1/" & Db, "select Name || '=' || cast(Data as text) from reports order by Name")
    End Function

    Sub ManageReports()
        Dim F As FrmMain = Reports("OptPOS", "Branch1_POS")
        Same(True, Ctl(F, "ReportsManager1").Visible)
        Same(False, Ctl(F, "Panel1").Visible)
        ' The list shows every report of the selected database, in the order the panel lists them.
        Same("Daily Sales,Z Report", ReportsListed(Ctl(F, "ReportsManager1")))
    End Sub

    Sub ManageReportsErrors()
        Same("Select option first.", Click(Open(), "CmdReports"))
        Dim F As FrmMain = Open("OptMaster")
        Ctl(F, "CboDataBase").SelectedItem = "HeadOffice"
        ' The file is deleted after the database was listed and selected, so only the opening
        ' check can catch it.
        File.Delete(Path.Combine(Servers, "127.0.0.1/HeadOffice.db"))
        Same("Invalid database selected.", Click(F, "CmdReports"))
        Same(False, Ctl(F, "ReportsManager1").Visible)
    End Sub

    Sub SyncronizeAll()
        ' The doubled quote is an escaped quote in SQL, so the report is named Manager's Report
        ' and the test covers a name with an apostrophe.
        Query("db.controller.example,1090/CONTROLLER", "insert into VwFullReportMap values ('Manager''s Report', cast('manager' as blob), 1, 'HeadOffice')")
        Dim F As FrmMain = Reports("OptPOS", "Branch1_POS")
        Same("Are you sure ?|Request Complete.", Click(F, "CmdSyncronizeAll", "Yes"))
        ' After the pull, Daily Sales has new data and two reports were added; Z Report is kept
        ' unchanged.
        Same("Cash Drawer=cash drawer,Daily Sales=new daily sales,Manager's Report=manager,Z Report=z report", ReportData("Branch1_POS"))
        ' The panel's list is refreshed to match the database.
        Same("Cash Drawer,Daily Sales,Manager's Report,Z Report", ReportsListed(Ctl(F, "ReportsManager1")))
    End Sub

    Sub SyncronizeAllBranches()
        Dim Pos As FrmMain = Reports("OptPOS", "Branch1_POS")
        ' Answering No shows only the question and leaves the data as it was.
        Same("Are you sure ?", Click(Pos, "CmdSyncronizeAll", "No"))
        Same("Daily Sales=old daily sales,Z Report=z report", ReportData("Branch1_POS"))
        ' Branch2_POS has no head office set, so nothing is pulled and its data stays the same.
        Same("Are you sure ?|Head Office DB Name Not Set.", Click(Reports("OptPOS", "Branch2_POS"), "CmdSyncronizeAll", "Yes"))
        Same("Daily Sales=branch 2 daily sales,X Report=x report", ReportData("Branch2_POS"))

        Dim Master As FrmMain = Reports("OptMaster", "HeadOffice")
        Same("Are you sure ?|Request Complete.", Click(Master, "CmdSyncronizeAll", "Yes"))
        Same("Item List=item list,Stock Balance=new stock balance,Transfers=transfers", ReportData("HeadOffice"))
        ' Removing the mapped non-POS reports leaves nothing for a Master database to pull.
        Query("db.controller.example,1090/CONTROLLER", "delete from VwFullReportMap where IsPOSReport = 0")
        Same("Are you sure ?|No update available for reports.", Click(Master, "CmdSyncronizeAll", "Yes"))
    End Sub

    Sub UpdateReportOnline()
        Dim F As FrmMain = Reports("OptPOS", "Branch1_POS", "Daily Sales")
        Same("Are you sure ?|Request Complete.", Menu(F, "UpdateReportOnlineToolStripMenuItem", "Yes"))
        ' Only the selected report changes; Z Report keeps its data.
        Same("Daily Sales=new daily sales,Z Report=z report", ReportData("Branch1_POS"))
    End Sub

    Sub SaveReportAs()
        ' The file is saved into the Servers folder, not the working folder.
        Dim Saved As String = Path.Combine(Servers, "saved report")
        Dim F As FrmMain = Reports("OptMaster", "HeadOffice", "Stock Balance")
        Same("Report Saved Successfully to :" & vbCrLf & Saved, Menu(F, "SaveReportAsToolStripMenuItem", Saved))
        Same("old stock balance", File.ReadAllText(Saved))
        File.Delete(Saved)
        ' Cancelling the file dialog shows no message box.
        Same("", Menu(F, "SaveReportAsToolStripMenuItem", "Cancel"))
        ' A total of zero means the cancelled save wrote no file, neither in Servers nor under the
        ' report's name in the working folder.
        Same(0, Directory.GetFiles(Servers).Length + Directory.GetFiles(".", "Stock Balance").Length)
    End Sub

    Sub Back()
        Dim F As FrmMain = Reports("OptPOS", "Branch2_POS")
        Click(F, "CmdBack")
        ' Back hides the reports panel and shows the main panel again.
        Same(False, Ctl(F, "ReportsManager1").Visible)
        Same(True, Ctl(F, "Panel1").Visible)
    End Sub
End Module
