''' <summary>
''' Lists the reports stored in the local reports table and copies report data into it from
''' VwFullReportMap in the CONTROLLER database. LoadReports builds LocalCn from ServerIP and DBName,
''' and the sync and save actions reuse it, so set the properties and call Run before any button or
''' menu is used. When DBType is "POS", the company filter comes from HeadOffice_DB_Name in the
''' local Config table; otherwise it is DBName. Rows are matched to local rows by Name, then updated
''' or added. Back is raised for the host to handle.
''' </summary>
Public Class ReportsManager
#Region "Declerations"
    Public Event Back()
    Private pServerIP As String
    Private pDBName As String
    Private pDBType As String
    ''' <summary>
    ''' Stays empty until LoadReports runs, so the other actions depend on Run having been called
    ''' first.
    ''' </summary>
    Private LocalCn As String
#End Region
#Region "Properties"
    Property ServerIP() As String
        Get
            Return pServerIP
        End Get
        Set(ByVal value As String)
            pServerIP = value
        End Set
    End Property
    Property DBName() As String
        Get
            Return pDBName
        End Get
        Set(ByVal value As String)
            pDBName = value
        End Set
    End Property
    Property DBType() As String
        Get
            Return pDBType
        End Get
        Set(ByVal value As String)
            pDBType = value
        End Set
    End Property
#End Region
#Region "SUBs and FUNCs"
    Sub Run()
        LoadReports()
    End Sub
    Private Sub LoadReports()
        On Error GoTo Hell
        LV.Items.Clear()
        ' The ServerLogin setting is inserted as is between the provider and the catalog, so it
        ' must hold the credential part of an OLE DB connection string.
        LocalCn = "Provider=SQLOLEDB.1;" & System.Configuration.ConfigurationManager.AppSettings("ServerLogin") & ";Initial Catalog=" & DBName & ";Data Source= " & ServerIP
        Dim Rs As New ADODB.Recordset
        Rs.Open("select * from reports Order By Name", LocalCn, Options:=ADODB.CommandTypeEnum.adCmdText)
        While Not Rs.EOF
            Dim Li As New ListViewItem
            With Li
                ' The ID kept in Tag is what the save handler later uses to fetch this row's Data.
                .Tag = Rs.Fields("ID").Value
                .Text = Rs.Fields("Name").Value
            End With
            LV.Items.Add(Li)
            Rs.MoveNext()
        End While
        Rs.Close() : Rs = Nothing
        Exit Sub
Hell:
        ' On failure LV keeps whatever items were added before the error.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
    ''' <summary>
    ''' An empty RptFileName syncs every report for the company and then reloads the list; a name
    ''' limits the sync to that one report.
    ''' </summary>
    Private Sub StartSynchronization(Optional ByVal RptFileName As String = "")
        On Error GoTo Hell
        If MsgBox("Are you sure ?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then Exit Sub
        Dim Sql As String, ErrMsg As String
        If DBType = "POS" Then
            Dim TmpHoDbName As String
            Dim Rs As New ADODB.Recordset
            Rs.Open("Select HeadOffice_DB_Name from Config ", LocalCn, Options:=ADODB.CommandTypeEnum.adCmdText)
            ' Appending "" turns a database Null into an empty string, so the test below catches
            ' both Null and blank.
            TmpHoDbName = Rs.Fields("HeadOffice_DB_Name").Value & ""
            Rs.Close() : Rs = Nothing
            If TmpHoDbName = "" Then
                MsgBox("Head Office DB Name Not Set.", MsgBoxStyle.Exclamation)
                Exit Sub
            Else
                If RptFileName = "" Then
                    ' Single quotes are doubled so that names containing apostrophes stay inside
                    ' the SQL literal.
                    Sql = "Select * from VwFullReportMap Where IsPOSReport = 1 AND CompanyName = '" & Replace(TmpHoDbName, "'", "''") & "'"
                Else
                    Sql = "Select * from VwFullReportMap Where IsPOSReport = 1 AND CompanyName = '" & Replace(TmpHoDbName, "'", "''") & "' AND Name = '" & Replace(RptFileName, "'", "''") & "'"
                End If
            End If
        Else
            If RptFileName = "" Then
                Sql = "Select * from VwFullReportMap Where IsPOSReport = 0 AND CompanyName = '" & Replace(DBName, "'", "''") & "'"
            Else
                Sql = "Select * from VwFullReportMap Where IsPOSReport = 0 AND CompanyName = '" & Replace(DBName, "'", "''") & "' AND Name = '" & Replace(RptFileName, "'", "''") & "'"
            End If
        End If

        Dim Rs1 As New ADODB.Recordset
        With Rs1
            .Open(Sql, "Provider=SQLOLEDB.1;" & System.Configuration.ConfigurationManager.AppSettings("ControllerLogin") & ";Initial Catalog=CONTROLLER;Data Source=sql.example,1090", ADODB.CursorLocationEnum.adUseClient, ADODB.LockTypeEnum.adLockOptimistic)
            ' BOF and EOF both true means the query returned no rows.
            If .BOF And .EOF Then
                .Close() : Rs1 = Nothing
                MsgBox("No update available for reports.", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

        End With
        With PB
            ' RecordCount sets the progress maximum, one step per remote row.
            .Minimum = 0 : .Maximum = Rs1.RecordCount : .Value = 0
        End With
        'local copy
        Dim RsTmp As New ADODB.Recordset
        ' With batch optimistic locking, edits are held and sent together by UpdateBatch after the
        ' loop. An error inside the loop therefore jumps past UpdateBatch.
        RsTmp.Open("select * from reports", LocalCn, Options:=ADODB.CommandTypeEnum.adCmdText, LockType:=ADODB.LockTypeEnum.adLockBatchOptimistic)
        Rs1.MoveFirst()
        While Not Rs1.EOF
            ' Find searches forward from the current row, so each search starts again from the
            ' first row. An empty set is not rewound, because MoveFirst would raise an error
            ' there.
            If Not (RsTmp.BOF And RsTmp.EOF) Then RsTmp.MoveFirst()
            RsTmp.Find("Name = '" & Replace(Rs1.Fields("Name").Value, "'", "''") & "'", 0, ADODB.SearchDirectionEnum.adSearchForward)
            ' A failed Find leaves EOF, so only unmatched names are added. For example, if the
            ' remote rows are A and B and the local rows hold only B, A is added and B's Data is
            ' replaced.
            If RsTmp.EOF Then RsTmp.AddNew()
            RsTmp.Fields("Name").Value = Rs1.Fields("Name").Value
            RsTmp.Fields("Data").Value = Rs1.Fields("Data").Value
            ' DoEvents lets the progress display repaint during the loop.
            PB.Value = PB.Value + 1 : Application.DoEvents()
            Rs1.MoveNext()
        End While
        Rs1.Close() : Rs1 = Nothing
        RsTmp.UpdateBatch(ADODB.AffectEnum.adAffectAll)
        RsTmp.Close() : RsTmp = Nothing
        MsgBox("Request Complete.", MsgBoxStyle.Information)
        ' Only a full sync reloads the list, because a single-report sync targets a name already
        ' shown.
        If RptFileName = "" Then LoadReports()
        Exit Sub
Hell:
        ' Err.Description is saved before the cleanup statements run.
        ErrMsg = Err.Description
        Rs1 = Nothing
        RsTmp = Nothing
        MsgBox(ErrMsg, MsgBoxStyle.Critical)
    End Sub
#End Region
    Private Sub CmdBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdBack.Click
        RaiseEvent Back()
    End Sub

    Private Sub CmdSyncronizeAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdSyncronizeAll.Click
        StartSynchronization()
    End Sub

    Private Sub SaveReportAsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveReportAsToolStripMenuItem.Click
        On Error GoTo Hell
        If LV.Items.Count = 0 Then Exit Sub
        If LV.SelectedItems.Count = 0 Then Exit Sub
        If LV.SelectedItems(0) Is Nothing Then Exit Sub
        ' Val gives 0 when Tag is not numeric.
        Dim RepID As Integer = Val(CStr(LV.SelectedItems(0).Tag))
        Dim FilePath As String
        Dim Sfd As New SaveFileDialog
        With Sfd
            .OverwritePrompt = True
            .FileName = LV.SelectedItems(0).Text
            ' Cancelling leaves FilePath unset, and the empty check below then exits.
            If .ShowDialog() = DialogResult.OK Then FilePath = .FileName
        End With
        Sfd.Dispose() : Sfd = Nothing
        If FilePath = "" Then Exit Sub
        Dim Rs As New ADODB.Recordset
        Rs.Open("Select * From Reports Where ID = " & RepID, LocalCn, Options:=ADODB.CommandTypeEnum.adCmdText)
        Dim S As New ADODB.Stream
        With S
            .Type = ADODB.StreamTypeEnum.adTypeBinary
            .Open()
            ' The stored Data is written as raw binary, overwriting any existing file.
            .Write(Rs.Fields("Data").Value)
            .SaveToFile(FilePath, ADODB.SaveOptionsEnum.adSaveCreateOverWrite)
            .Close()
        End With : S = Nothing
        Rs.Close() : Rs = Nothing
        MsgBox("Report Saved Successfully to :" & vbNewLine & FilePath)
        Exit Sub
Hell:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    Private Sub UpdateReportOnlineToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles UpdateReportOnlineToolStripMenuItem.Click
        ' An empty list falls through every branch and does nothing.
        If LV.Items.Count = 0 Then
        ElseIf LV.SelectedItems.Count = 0 Then
            Exit Sub
        ElseIf LV.SelectedItems(0) Is Nothing Then
            Exit Sub
        Else
            StartSynchronization(LV.SelectedItems(0).Text)
        End If
    End Sub
End Class
