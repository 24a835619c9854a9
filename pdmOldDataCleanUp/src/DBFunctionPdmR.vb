Imports System.Data.OleDb

''' <summary>
''' Database access of the server parts. Each function reports a failure with the code that its
''' caller passes (Sno) and returns False.
''' </summary>
Module DBFunctionPdmR
    Public cn1 As New OleDbConnection
    Public cmd1 As OleDbCommand
    Public dr1 As OleDbDataReader

    Private Sub DBError(ByVal Sno As String, ByVal ex As Exception)
        MessageBox.Show("データベースエラー(" & Sno & ")" & vbCrLf & ex.Message, Title1)
    End Sub

    Private Function Where(ByVal SQLWhere As String) As String
        If SQLWhere = "" Then Return ""
        Return " WHERE " & SQLWhere
    End Function

    Public Function DBOpen(ByRef cn As OleDbConnection, ByVal DBName As String, ByVal DBPath As String, ByVal Sno As String) As Boolean
        Try
            cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password='<DB_PASSWORD>';Data Source=" + DBPath + "\" + DBName + "." + Ext
            cn.Open()
            Return True
        Catch ex As Exception
            DBError(Sno, ex)
            Return False
        End Try
    End Function

    Public Function DBClose(ByRef cn As OleDbConnection, ByVal Sno As String) As Boolean
        Try
            cn.Close()
            Return True
        Catch ex As Exception
            DBError(Sno, ex)
            Return False
        End Try
    End Function

    ''' <summary>Counts the table's rows that match SQLWhere (all rows when it is empty); cmd stays set.</summary>
    Public Function RecordCountGet(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal Table As String, ByVal SQLWhere As String, ByRef RecCnt As Integer, ByVal Sno As String) As Boolean
        Try
            cmd = New OleDbCommand("SELECT COUNT(*) FROM " & Table & Where(SQLWhere), cn)
            RecCnt = CInt(cmd.ExecuteScalar())
            Return True
        Catch ex As Exception
            DBError(Sno, ex)
            Return False
        End Try
    End Function

    ''' <summary>Reads the table's rows that match SQLWhere, leaving dr on the first; RecCnt is 1 when there is one.</summary>
    Public Function RecordGet(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal Table As String, ByVal SQLWhere As String, ByRef RecCnt As Integer, ByVal Sno As String) As Boolean
        Try
            If dr IsNot Nothing Then dr.Close()
            cmd = New OleDbCommand("SELECT * FROM " & Table & Where(SQLWhere), cn)
            dr = cmd.ExecuteReader()
            RecCnt = If(dr.Read(), 1, 0)
            Return True
        Catch ex As Exception
            DBError(Sno, ex)
            Return False
        End Try
    End Function

    ''' <summary>Sets SQLSet ("column = value, ...") on the rows that match SQLWhere.</summary>
    Public Function RecordUpdate(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal Table As String, ByVal SQLWhere As String, ByVal SQLSet As String, ByVal SQLOption As String, ByVal Sno As String) As Boolean
        Try
            If dr IsNot Nothing Then dr.Close()
            cmd = New OleDbCommand("UPDATE " & Table & " SET " & SQLSet & Where(SQLWhere) & SQLOption, cn)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            DBError(Sno, ex)
            Return False
        End Try
    End Function

    ''' <summary>Deletes the rows that match SQLWhere; cmd stays set.</summary>
    Public Function RecordDelete(ByRef cn As OleDbConnection, ByRef cmd As OleDbCommand, ByRef dr As OleDbDataReader, ByVal DBName As String, ByVal Table As String, ByVal SQLWhere As String, ByVal Sno As String) As Boolean
        Try
            cmd = New OleDbCommand("DELETE FROM " & Table & Where(SQLWhere), cn)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            DBError(Sno, ex)
            Return False
        End Try
    End Function
End Module
