Imports System.Data.OleDb

Partial Public Class frmConsole

    Private Sub frmConsole_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim reader As New System.Configuration.AppSettingsReader

        ApPath = Application.StartupPath
        DBPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\PrintDocumentMonitor"
        DBFullPath = DBPath + "\" + "pdmDatabase" + ".pdm"
        DBName = "pdmDatabase"
        Title1 = "pdmConsole"
        ClientInstall = ""
        Try
            ClientInstall = reader.GetValue("ClientInstall", Type.GetType("System.String")).ToString
        Catch ex As Exception
        End Try

        '期間：今年今月までの１ヶ月
        DispDataS = 0
        DispToY = Now.Year
        DispToM = Now.Month
        lbToY.Text = DispToY.ToString
        lbToM.Text = DispToM.ToString
        CB1.SelectedIndex = 0
        DispIndex = 0
        Call CB1Edit()
    End Sub

    ''' <summary>
    ''' The period's start from its end and the length chosen in CB1: 1 to 11 months, 1 year,
    ''' 2 years, or すべて (index 13), which has no start.
    ''' </summary>
    Private Sub CB1Edit()
        Dim Months As Integer
        Dim FromWk As Integer

        Select Case DispIndex
            Case 11
                Months = 12
            Case 12
                Months = 24
            Case 13
                lbFromY.Text = ""
                lbFromM.Text = ""
                Exit Sub
            Case Else
                Months = DispIndex + 1
        End Select
        FromWk = DispToY * 12 + DispToM - 1 - (Months - 1)
        DispFromY = FromWk \ 12
        DispFromM = FromWk Mod 12 + 1
        lbFromY.Text = DispFromY.ToString
        lbFromM.Text = DispFromM.ToString
    End Sub

    ''' <summary>
    ''' The period as a condition on dbDateTime, from the first day of the start month to before
    ''' the first day of the month after the end (すべて: the upper bound only), ending in a space.
    ''' </summary>
    Private Sub DateSQL(ByRef SQLSet As String)
        Dim ToDate As Date = New Date(DispToY, DispToM, 1).AddMonths(1)

        If DispIndex = 13 Then
            SQLSet = "dbDateTime < #" & ToDate.ToString("yyyy/MM/dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "# "
        Else
            SQLSet = "dbDateTime >= #" & New Date(DispFromY, DispFromM, 1).ToString("yyyy/MM/dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "# AND dbDateTime < #" & ToDate.ToString("yyyy/MM/dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "# "
        End If
    End Sub

    Private Shared Function DBText(ByVal Value As Object) As String
        If IsDBNull(Value) Then Return ""
        Return Value.ToString
    End Function

    Private Shared Function DBNumber(ByVal Value As Object) As Integer
        If IsDBNull(Value) Then Return 0
        Return CInt(Value)
    End Function

    ''' <summary>
    ''' Adds the AccessInfo rows that match SQLSet to AccessInfoTbl, after those already there,
    ''' sorts them, and shows the whole table in the tab DispNo's grid, which becomes the shown tab.
    ''' </summary>
    Private Sub DataEdit(ByVal SQLSet As String, ByVal SQLStrs As String, ByVal DispNo As Integer)
        Dim RecCnt As Integer
        Dim DataGrid As DataGridView = {dgvIchiran, dgvUser, dgvMachine, dgvFile, dgvOther}(DispNo - 1)
        Dim I As Integer
        Dim Before As Integer = AccessInfoTblCount

        If Not DBFunctionPdmR.DBOpen(DBFunctionPdmR.cn1, DBName, DBPath, SQLStrs & "1") Then
            Exit Sub
        End If
        If DBFunctionPdmR.RecordGet(DBFunctionPdmR.cn1, DBFunctionPdmR.cmd1, DBFunctionPdmR.dr1, DBName, "AccessInfo", SQLSet, RecCnt, SQLStrs & "2") Then
            Dim dr As OleDbDataReader = DBFunctionPdmR.dr1
            Do While RecCnt > 0
                AccessInfoTblCount = AccessInfoTblCount + 1
                ReDim Preserve AccessInfoTbl(AccessInfoTblCount)
                With AccessInfoTbl(AccessInfoTblCount)
                    .dbDateTime = dr("dbDateTime")
                    .DocumentName = DBText(dr("DocumentName"))
                    .TotalPage = DBNumber(dr("TotalPage"))
                    .SheetOfPaper = DBNumber(dr("SheetOfPaper"))
                    .SideOfPaper = DBNumber(dr("SideOfPaper"))
                    .UU = DBText(dr("UU"))
                    .MM = DBText(dr("MM"))
                    .PP = DBText(dr("PP"))
                    .TargetSection = SelectSection
                End With
                RecCnt = If(dr.Read(), 1, 0)
            Loop
            dr.Close()
        End If
        DBFunctionPdmR.DBClose(DBFunctionPdmR.cn1, SQLStrs & "3")

        Call TBLSort(DispNo)
        DataGrid.Rows.Clear()
        For I = 1 To AccessInfoTblCount
            With AccessInfoTbl(I)
                DataGrid.Rows.Add(Format(.dbDateTime, "yyyy/MM/dd HH:mm:ss"), .UU, .MM, .PP, .DocumentName, .TotalPage.ToString)
            End With
        Next

        '表示中のタブとその期間
        DispIndexFp(DispNo) = DispIndex
        DispFromYFp(DispNo) = DispFromY
        DispFromMFp(DispNo) = DispFromM
        DispToYFp(DispNo) = DispToY
        DispToMFp(DispNo) = DispToM
        DispDataS = DispNo

        '警告表示数を越えたら一度だけ知らせる
        Dim Limit As Integer = WarningNo()
        If Before <= Limit And AccessInfoTblCount > Limit Then
            MsgBox("表示データ数が警告表示数(" & Limit & "件)を越えました。", , "pdmConsole")
        End If
    End Sub

    Private Sub ReDraw()
        Tab.SelectedTab.Refresh()
    End Sub

    Private Sub btnReRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReRead.Click
        Button2_Click(sender, e)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click, 終了XToolStripMenuItem.Click
        Me.Close()
    End Sub

End Class
