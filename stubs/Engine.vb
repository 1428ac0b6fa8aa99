''' <summary>
''' 代用品(stand-in): 外部のネイティブ ENGINE (STInit/STEnd) の代わり。
''' The real engine is an outside native library that MainForm starts with the window handle in
''' frm_load and ends in frm_closed. This plain stand-in does nothing; sound output is a device,
''' so SoundBank keeps its own logic and plays nothing audible.
''' </summary>
Public Module Engine

    ' ENGINEの初期化 (hwnd: ウィンドウハンドル)
    Public Sub STInit(ByVal hwnd As Integer, ByVal flags As Integer)
    End Sub

    ' ENGINEの終了処理
    Public Sub STEnd()
    End Sub

End Module
