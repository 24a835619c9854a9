''' <summary>
''' Shift_JIS byte lengths and byte-based substrings, shared by pdmSub2 and pdmConsole.
''' </summary>
Module ByteString
    ''' <summary>
    ''' Byte-based substring in Shift_JIS with a 1-based Start. A Length of 0, or one past the end,
    ''' takes the rest: 40 bytes from Start 1 gives 40.
    ''' </summary>
    Function MidB(ByVal str As String, ByVal Start As Integer, Optional ByVal Length As Integer = 0) As String
        '0: 検索文字列ByStr
        '1: 開始位置Start
        '2: 取得する文字列の長さLength。省略時は文字数ALL
        Dim lWk As Integer
        Dim i As Integer
        Dim dataWk() As Byte
        Dim strbuf As System.Text.Encoding
        If (str = "") Then
            MidB = ""
            Exit Function
        End If
        '文字列の長さを取得
        lWk = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(str) - Start + 1
        '取得する文字列の長さが0（or省略）であれば文字列全体の長さとする
        If Length = 0 OrElse Length > lWk Then
            Length = lWk
        End If
        'バイト型配列に文字列情報を展開
        strbuf = System.Text.Encoding.GetEncoding("Shift-JIS")
        ReDim dataWk(Length - 1)
        Array.Copy(strbuf.GetBytes(str), Start - 1, dataWk, 0, Length)
        'String化
        MidB = strbuf.GetString(dataWk)
        '文字列の長さを取得
        i = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(MidB) - Start + 1
        '全角文字の場合は長さ-1
        If Asc(Right(MidB, 1)) = 0 Then
            Return MidB.Substring(0, MidB.Length - 1)
        ElseIf Length = i - 1 Then
            Return MidB.Substring(0, MidB.Length - 1)
        End If
        Return MidB
    End Function
    ''' <summary>
    ''' For example, "ab" gives 2 and "あ" gives 2.
    ''' </summary>
    Public Function LenB(ByVal strValue As String) As Integer
        '半角文字の長さを返します（全角文字は2バイトで計算されます）
        LenB = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(strValue)
    End Function
End Module
