''' <summary>
''' Shared integer return codes for the print path. 0 means success and every failure is negative,
''' from -1 (unclassified) through -18. btnPrint_Click treats -17, a cancelled file selection, as
''' silent and reports every other failure to the user.
''' </summary>
Module UPIC_common

#Region "リターン値定義"
    Public Const RET_OK As Integer = 0      '成功
    Public Const RET_NG As Integer = -1         'エラー（未分類）

    Public Const RET_NG_UPIC_conv As Integer = -10      '  UPIC変換依頼エラー
    Public Const RET_NG_convUPIC As Integer = -11       'ADFバッチ変換（UPIC変換）エラー
    Public Const RET_NG_convPrintOut As Integer = -12   'ADFバッチ変換（印刷変換）エラー
    Public Const RET_NG_deleteTEMP0 As Integer = -13    'テンポラリファイル削除エラー
    Public Const RET_NG_deleteTEMP1 As Integer = -14    'テンポラリファイル削除エラー
    Public Const RET_NG_deleteTEMP2 As Integer = -15    'テンポラリファイル削除エラー

    Public Const RET_NG_Input As Integer = -16          ' 入力ファイルなし
    Public Const RET_NG_NoSelect As Integer = -17       ' ファイル未選択時（キャンセル時）
    Public Const RET_NG_PrintAbort As Integer = -18     '印刷中断（印刷ダイアログでキャンセル）


#End Region

End Module
