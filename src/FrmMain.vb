Imports ADODB
Imports ADODB._Connection
Imports ADODB._Recordset
Imports System.ComponentModel


Public Class FrmMain

    ''' <summary>
    ''' Leaving the server address box reloads the database list; the event argument is never
    ''' cancelled, so focus moves on even when loading fails.
    ''' </summary>
    Private Sub TxtIP_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TxtIP.Validating
        LoadDataBases()
    End Sub
    ''' <summary>
    ''' Fills the database drop-down with user databases on the typed server that pass
    ''' DatabaseValidated for the currently chosen option, so switching options changes which names
    ''' appear. It connects to the master catalog with the login text from the ServerLogin app
    ''' setting. Any error jumps to L0, which shows the error text and then a generic connection
    ''' message.
    ''' </summary>
    Private Sub LoadDataBases()
        On Error GoTo L0
        Dim FileRecordSet As ADODB.Recordset
        Dim StrDBName As String
        Dim StrConnection As String
        ' A blank address returns before Clear, so the previous list is left as it was.
        If Trim(TxtIP.Text) = "" Then Exit Sub
        CboDataBase.Items.Clear()
        StrConnection = "Provider=SQLOLEDB.1;" & System.Configuration.ConfigurationManager.AppSettings("ServerLogin") & ";" & _
            "Initial Catalog=" & "Master" & _
            ";Data Source=" & Me.TxtIP.Text

        FileRecordSet = New ADODB.Recordset
        ' The four system databases are excluded by name. Each remaining name then costs two probe
        ' queries in DatabaseValidated, so a server with 10 user databases opens 20 more
        ' recordsets.
        FileRecordSet.Open("Select * from sysdatabases where name not in ('Master','TempDB','Model','MSDB')", StrConnection)

        While Not FileRecordSet.EOF
            StrDBName = FileRecordSet.Fields("Name").Value
            ' Names that fail validation are skipped without any message.
            If DatabaseValidated(StrDBName) Then
                CboDataBase.Items.Add(StrDBName)
            End If
            FileRecordSet.MoveNext()
        End While
        FileRecordSet.Close()
        FileRecordSet = Nothing
        Exit Sub
L0:
        MsgBox(Err.Description)
        MsgBox("Could not connect to defined server.")
    End Sub
    Private Sub CmdLastVersion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdLastVersion.Click
        ' The button stays disabled while the download runs. It is re-enabled on every exit path,
        ' both here and inside DownloadLastVersion.
        CmdLastVersion.Enabled = False
        If OptMaster.Checked = False And OptPOS.Checked = False Then
            MsgBox("Select option first.", MsgBoxStyle.Exclamation)
            CmdLastVersion.Enabled = True
            Exit Sub
        End If
        If MsgBox("This may take several time depending on your iternet connection." & vbCrLf & _
        "Continue", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then
            CmdLastVersion.Enabled = True
            Exit Sub
        End If
        DownloadLastVersion()
    End Sub
    ''' <summary>
    ''' Reads one binary field from the BIN table of the CONTROLLER catalog and saves it as a zip
    ''' file beside the executable. It then opens Explorer with that file selected. The column and
    ''' file name both follow the option: Master picks the Master column and master zip, anything
    ''' else picks POS.
    ''' </summary>
    Private Sub DownloadLastVersion()
        On Error GoTo L0
        Dim StrFilePath As String = Application.StartupPath & "\" & (IIf(OptMaster.Checked, "THE_MASTER_Last_Version.ZIP", "POS_Last_Version.ZIP"))
        Dim Rs As ADODB.Recordset = CreateObject("ADODB.RECORDSET")
        ' Only the first field of the first row is used.
        Rs.Open("select " & IIf(OptMaster.Checked, "[Master]", "[POS]") & "from [BIN] As FileBin ", _
        "Provider=SQLOLEDB.1;" & System.Configuration.ConfigurationManager.AppSettings("ControllerLogin") & ";" & _
            "Initial Catalog=CONTROLLER;Data Source=db.controller.example,1090", ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
        Dim Stream As ADODB.Stream = CreateObject("ADODB.Stream")
        With Stream
            .Type = ADODB.StreamTypeEnum.adTypeBinary
            .Open()
            ' The field value is written as bytes, and adSaveCreateOverWrite replaces any earlier
            ' download with the same name.
            .Write(Rs.Fields(0).Value)
            .SaveToFile(StrFilePath, ADODB.SaveOptionsEnum.adSaveCreateOverWrite)
            .Close()
        End With
        Stream = Nothing
        Rs.Close()
        Rs = Nothing
        MsgBox("Last version downloadded sucessfully to:" & vbCrLf & StrFilePath, MsgBoxStyle.Information + MsgBoxStyle.SystemModal)

        ' The doubled quotes wrap the path so that a path with spaces reaches /select as one
        ' argument.
        Shell("Explorer.exe /select,""" & StrFilePath & """", vbNormalFocus)

        CmdLastVersion.Enabled = True
        Exit Sub
L0:
        MsgBox(Err.Description & vbCrLf & "Download update failed.", MsgBoxStyle.Critical)
        CmdLastVersion.Enabled = True
    End Sub
    ''' <summary>
    ''' The checks run in order (option, address, database text, validation), and only the first
    ''' failure is reported. The database is probed again at click time because the option or
    ''' address may have changed since the list was loaded.
    ''' </summary>
    Private Sub CmdDatabaseUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdDatabaseUpdate.Click
        Me.CmdDatabaseUpdate.Enabled = False
        If OptMaster.Checked = False And OptPOS.Checked = False Then
            MsgBox("Select option first.", MsgBoxStyle.Exclamation)
        ElseIf Me.TxtIP.Text = "" Then
            MsgBox("Type Server IP.", MsgBoxStyle.Exclamation)
        ElseIf Me.CboDataBase.Text = "" Then
            MsgBox("Select database to update.", MsgBoxStyle.Exclamation)
        ElseIf Not DatabaseValidated(Me.CboDataBase.Text) Then
            MsgBox("Invalid database selected.", MsgBoxStyle.Exclamation)
        Else
            If OptPOS.Checked Then
                DoUpdate("POS")
            Else
                DoUpdate("MASTER")
            End If
        End If

        Me.CmdDatabaseUpdate.Enabled = True
    End Sub
    ''' <summary>
    ''' Treats a database as matching the selected option when both probe queries succeed. Master
    ''' probes PostStk and TransactionsDetails; otherwise it probes Header and Expenses. Only
    ''' reaching Return True yields True. Any failure, such as a missing table or a refused login,
    ''' jumps to L0, and the function ends with the Boolean default False.
    ''' </summary>
    Private Function DatabaseValidated(ByVal StrDbName As String) As Boolean
        On Error GoTo L0
        Dim FileRecordSet As ADODB.Recordset = New ADODB.Recordset
        Dim StrConnection As String

        StrConnection = "Provider=SQLOLEDB.1;" & System.Configuration.ConfigurationManager.AppSettings("ServerLogin") & ";" & _
            "Initial Catalog=" & StrDbName & _
            ";Data Source= " & Trim(Me.TxtIP.Text)


        If Me.OptMaster.Checked Then
            FileRecordSet.Open("Select top 1 * from PostStk", StrConnection)
            FileRecordSet.Close()

            FileRecordSet.Open("Select top 1 * from TransactionsDetails", StrConnection)
            FileRecordSet.Close()
            FileRecordSet = Nothing
        Else
            FileRecordSet.Open("Select top 1 * from Header", StrConnection)
            FileRecordSet.Close()

            FileRecordSet.Open("Select top 1 * from Expenses", StrConnection)
            FileRecordSet.Close()
            FileRecordSet = Nothing
        End If
        Return True

L0:
    End Function

    Private Sub CmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdExit.Click
        End
    End Sub

    Private Sub FrmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            End
        End If
    End Sub

    ''' <summary>
    ''' Runs every script row from POSScript or MasterScript in the CONTROLLER catalog, in ID order,
    ''' against the selected database. Each row runs in its own transaction and advances the
    ''' progress bar by one. Flag "POS" picks POSScript; any other value picks MasterScript.
    ''' </summary>
    Private Sub DoUpdate(ByVal Flag As String)
        On Error GoTo L0

        Dim ErrDesc As String
        Dim RsUpdate As ADODB.Recordset
        Dim Cn As ADODB.Connection
        Dim StrSql As String
        Dim lngID As Long
        Dim blnOpenTrans As Boolean
        Dim blnCommitTrans As Boolean
        Dim StrUpdate As String
        Dim StrTable As String

        If Flag = "POS" Then
            StrTable = "POSScript"
        Else
            StrTable = "MasterScript"
        End If
        With Me.PB
            .Minimum = 0
            .Value = 0
        End With

        RsUpdate = New ADODB.Recordset
        With RsUpdate
            ' A client cursor followed by clearing ActiveConnection gives a disconnected
            ' recordset. RecordCount is then known up front, and the controller connection is not
            ' held during the run.
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .LockType = ADODB.LockTypeEnum.adLockBatchOptimistic
            StrSql = "Select * from  " & StrTable & " ORDER BY ID"
            .Open(StrSql, "Provider=SQLOLEDB.1;" & System.Configuration.ConfigurationManager.AppSettings("ControllerLogin") & ";" & _
                "Initial Catalog=CONTROLLER;Data Source=db.controller.example,1090", ADODB.CursorTypeEnum.adOpenStatic)
            .ActiveConnection = Nothing
        End With
        Application.DoEvents()
        ' When there are no script rows, the form closes after the message.
        If RsUpdate.RecordCount = 0 Then
            MsgBox("No update is available.", MsgBoxStyle.Exclamation)
            RsUpdate.Close()
            RsUpdate = Nothing
            Me.Close()
            Exit Sub
        End If


        Cn = New ADODB.Connection
        With Cn

            Me.PB.Minimum = 0
            ' For example, 25 script rows set Maximum to 25, and each committed row adds 1, so the
            ' bar is full exactly when the loop ends.
            Me.PB.Maximum = RsUpdate.RecordCount
            Me.PB.Value = 0

            .Open("Provider=SQLOLEDB.1;" & System.Configuration.ConfigurationManager.AppSettings("ServerLogin") & ";" & _
            "Initial Catalog=" & Me.CboDataBase.Text & _
            ";Data Source= " & Trim(Me.TxtIP.Text))

            ' Set only after Open succeeds, so the handler closes Cn only if it was actually
            ' opened.
            blnOpenTrans = True

            Do Until RsUpdate.EOF = True
                .BeginTrans()
                ' This flag is true only between BeginTrans and CommitTrans, which tells the
                ' handler whether a transaction is still pending.
                blnCommitTrans = True
                lngID = RsUpdate.Fields("ID").Value
                ' Appending "" turns a Null script into an empty string, and an empty script is
                ' committed without executing anything.
                StrUpdate = RsUpdate.Fields("Script").Value & ""

                If StrUpdate <> "" Then
                    .Execute(StrUpdate)
                End If

                ' Each row commits on its own, so after a failure the earlier rows stay applied
                ' and only the current row is rolled back.
                .CommitTrans()

                blnCommitTrans = False

                Me.PB.Value = Me.PB.Value + 1

                RsUpdate.MoveNext()
                ' DoEvents lets the form repaint the progress bar between scripts.
                Application.DoEvents()

            Loop

            .Close()
        End With

        Cn = Nothing
        RsUpdate.Close()
        RsUpdate = Nothing

        MsgBox("Update Completeed successfully.", MsgBoxStyle.Information)
        Exit Sub

' The error path shows the message with lngID, which is the failing row's ID, or 0 if no row was
' read. It then rolls back a pending transaction, closes the connection if it was opened, and
' shows the error text a second time.
L0:
        ErrDesc = Err.Description
        MsgBox(ErrDesc & vbCrLf & "RecordID : " & lngID, MsgBoxStyle.Exclamation)
        RsUpdate = Nothing
        If blnOpenTrans = True Then
            If blnCommitTrans = True Then
                Cn.RollbackTrans()
            End If
            Cn.Close()
        End If

        Cn = Nothing
        MsgBox(ErrDesc, MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' The button stays disabled while ShowReportManager runs.
    ''' </summary>
    Private Sub CmdReports_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdReports.Click
        CmdReports.Enabled = False
        ShowReportManager()
        CmdReports.Enabled = True
    End Sub
    ''' <summary>
    ''' Uses the same validation chain as the update button. On success it passes the option type,
    ''' database name and trimmed address to ReportsManager1, runs it, and shows it in place of
    ''' Panel1; ReportsManager1_Back reverses that swap.
    ''' </summary>
    Private Sub ShowReportManager()
        If OptMaster.Checked = False And OptPOS.Checked = False Then
            MsgBox("Select option first.", MsgBoxStyle.Exclamation)
        ElseIf Me.TxtIP.Text = "" Then
            MsgBox("Type Server IP.", MsgBoxStyle.Exclamation)
        ElseIf Me.CboDataBase.Text = "" Then
            MsgBox("Select database to update.", MsgBoxStyle.Exclamation)
        ElseIf Not DatabaseValidated(Me.CboDataBase.Text) Then
            MsgBox("Invalid database selected.", MsgBoxStyle.Exclamation)
        Else
            With Me.ReportsManager1
                If OptMaster.Checked Then
                    .DBType = "MASTER"
                Else
                    .DBType = "POS"
                End If
                .DBName = CboDataBase.Text
                .ServerIP = Trim(Me.TxtIP.Text)
                .Run()
                .Visible = True
                Me.Panel1.Visible = False
            End With
        End If
    End Sub

    Private Sub ReportsManager1_Back() Handles ReportsManager1.Back
        Me.Panel1.Visible = True
        Me.ReportsManager1.Visible = False
    End Sub

    ''' <summary>
    ''' Changing either option enables the address box and reloads the list, because the probe
    ''' tables in DatabaseValidated differ per option.
    ''' </summary>
    Private Sub OptPOS_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptPOS.CheckedChanged
        Me.TxtIP.Enabled = True
        LoadDataBases()

    End Sub

    Private Sub OptMaster_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptMaster.CheckedChanged
        Me.TxtIP.Enabled = True
        LoadDataBases()
    End Sub
End Class
