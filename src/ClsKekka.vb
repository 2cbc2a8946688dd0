''' <summary>
''' One step's result: made by the functions of ClsYoyaku and shown by FrmMain as a grid row.
''' </summary>
Public Class ClsKekka
    '更新テーブル
    Public TableName As String = ""
    '更新対象件数
    Public TaisyoCnt As Integer = 0
    '更新結果件数
    Public KekkaCnt As Integer = 0
    '結果（"成功" または "失敗"）
    Public strKekka As String = ""
    '内容
    Public DelDetail As String = ""
    '削除したデータのログのパス
    Public LogExists As String = ""
    'エラーログのパス
    Public ErrLogExists As String = ""
End Class
