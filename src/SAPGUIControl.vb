''' <summary>
''' Captures a SAP GUI table or grid control as a series of PNG screenshots, one per vertical and
''' horizontal scroll page. ScrollCapture binds the first session of the first connection through
''' GetSapguiSession and reads the control type. It then hands off to TableScrollCapture or
''' GridScrollCapture. Each of these validates or creates the target folder with CheckFilePathName,
''' steps through row pages and, within each, column pages, and calls CaptureGuiWindow to save a
''' hard copy of the whole window. The session field must be set before any other method runs;
''' ErrMessage keeps the latest error text and ImageFileName collects the saved names.
''' </summary>
Public Class SAPGUIControl

    ''' <summary>
    ''' Set only by GetSapguiSession; every findById call in the class goes through it, so
    ''' ScrollCapture fetches it before anything else.
    ''' </summary>
    Private session As SAPFEWSELib.GuiSession
    ''' <summary>
    ''' Never cleared on success, so after a True result it can still hold text from an earlier
    ''' failure.
    ''' </summary>
    Public ErrMessage As String                    'エラーメッセージ
    ''' <summary>
    ''' Names are joined with "\" in capture order, e.g. "A_V001H001.png\A_V001H002.png", and reset
    ''' to empty at the start of each table or grid capture.
    ''' </summary>
    Public ImageFileName As String                 'ファイルがセーブされた名前リスト

    ''' <summary>
    ''' メインメソッド(テーブルコントロール、グリッドコントロールのスクロールキャプチャー)
    ''' </summary>
    ''' <param name="ID">キャプチャーをとりたいテーブルコントロールまたはグリッドコントロールのID</param>
    ''' <param name="SaveFilePath">キャプチャー結果をセーブするフォルダ</param>
    ''' <param name="SaveFileName">キャプチャー結果をセーブするときのイメージファイル名</param>
    ''' <returns>スクロールキャプチャー成功時   : True
    ''' 　　　　 スクロールキャプチャー失敗時　: False</returns>

    Public Function ScrollCapture(ByVal ID As String, ByVal SaveFilePath As String, ByVal SaveFileName As String) As Boolean

        '変数宣言
        Dim obj_ctrl_Type As Integer      'テーブル、グリッドを特定するためのタイプ
        Dim Control_ID As String          'ウィンドウ直下からのID

        'SAPLogon画面のSessionオブジェクトが取得出来なかったら終了
        If Me.GetSapguiSession = False Then
            ' ErrMessage already holds the reason set in GetSapguiSession.
            Return False
        End If

        '入力されたテーブルID、グリッドIDをwindowからの値に変換
        If Left(ID, 4) = "/app" Then
            ' Cuts the ID down to its window-relative part, e.g.
            ' "/app/con[0]/ses[0]/wnd[0]/usr/tblX" becomes "wnd[0]/usr/tblX".
            Control_ID = ID.Substring(ID.IndexOf("/wnd") + 1)
        Else
            Control_ID = ID
        End If

        ' The type is looked up with the ID exactly as passed, while the capture methods receive
        ' the shortened Control_ID.
        obj_ctrl_Type = Me.session.findById(ID).TypeAsNumber

        '指定IDの種類で処理を分ける　テーブル80・グリッド122
        If obj_ctrl_Type = 80 Then
            Return TableScrollCapture(Control_ID, SaveFilePath, SaveFileName)
        ElseIf obj_ctrl_Type = 122 Then
            Return GridScrollCapture(Control_ID, SaveFilePath, SaveFileName)
        Else
            ' No file is written for other control types, although the session has already been
            ' bound.
            Me.ErrMessage = "The setting ID is neither for Table nor for Grid"
            Return False
        End If
    End Function

    ''' <summary>
    ''' SapGUIセッションオブジェクトを取得する
    ''' </summary>
    ''' <returns>正常終了時   : True
    ''' 　　　　 エラー発生時　: False</returns>

    Private Function GetSapguiSession() As Boolean

        '変数宣言
        Dim SapGui As Object         'Sapguiオブジェクト
        Dim Application As Object    'スクリプティングエンジン
        Dim Connection As Object     'コネクション

        ' Any failure, such as no running SAP GUI or no open connection or session, falls into the
        ' Catch and returns False.
        Try
            ' Get SAP GUI's scripting object
            SapGui = GetObject("SAPGUI")

            ' Get current scripting engine
            Application = SapGui.GetScriptingEngine

            ' Get the first connection
            Connection = Application.Children(0)

            ' Get the first session
            Me.session = Connection.Children(0)

            Return True

        Catch ex As Exception
            ErrMessage = Err.Description
            Return False
        End Try

    End Function

    ''' <summary>
    ''' テーブルコントロールを指定した範囲分スクロールキャプチャーする
    ''' </summary>
    ''' <param name="Table_ID">キャプチャーをとりたいテーブルコントロールのID(Window直下からのID)</param>
    ''' <returns>正常終了時   : True
    ''' 　　　　 エラー発生時　: False</returns>

    Private Function TableScrollCapture(ByVal Table_ID As Object, ByVal SaveFilePath As Object, ByVal SaveFileName As Object) As Boolean

        ' Cleared before the path check, so a failed check also leaves the list empty.
        ImageFileName = ""

        Dim ColsArray As Object                 'テーブルの列要素アレイ
        Dim Col_Index As Object                 'ColsArrayのカウンタ
        Dim ScanCol_Index As Object             'ColsArrayのカウンタ
        Dim ImagePartName As String             'イメージファイル名
        Dim SaveNameCounterH As Integer         '横スクロールキャプチャー回数(保存されるイメージファイルの上位桁)
        Dim SaveNameCounterV As Integer         '縦スクロールキャプチャー回数(保存されるイメージファイルの下位桁)
        Dim Win_ID As String                    'キャプチャーを行なうSAPLogonWindowを指定するためのID
        Dim Table_pagesize As Integer           'テーブルの１ページに収まる行数
        Dim Table_maxsize As String             'テーブルの最大スクロール範囲(行数)
        Dim Table_charwdth As Integer           'テーブルの１キャラクタUnit
        Dim i_lastFrzCol As Integer             '最後の固定列のインデックス
        Dim i_frzCols_w As Integer              '固定列幅

        Dim i_line_w As Integer                 '現在表示されている行内の列幅累計
        Dim i_last_col_pos As Integer           '横スクロールの起点となる列位置
        Dim bln_ScrollH As Boolean              '横スクロール位置の計算を行なう限りTrue
        Dim bln_ScrollV As Boolean              '縦スクロール動作を行なう限りTrue

        Dim TemPositionH As Object              '横スクロールをキャプチャさせるためのポジショニング
        Dim TemPositionV As Integer             '縦スクロールをキャプチャさせるためのポジショニング

        Dim bln_result As Boolean = True        'メソッドのリターン値

        Dim counter As Integer                  '固定列数

        'スクロールキャプチャーをとるフォルダ名の取得
        If Me.CheckFilePathName(SaveFilePath, SaveFileName) = False Then
            bln_result = False
            ' Leaves without touching any scroll position.
            GoTo OutArea
        End If
        'スクロールキャプチャーをとるTableのウィンドウIDの取得(ウィンドウインデックス番号の取得)
        Win_ID = Mid(Table_ID, InStr(1, Table_ID, "]/wnd", vbBinaryCompare) + 1, InStr(1, Table_ID, "]/usr", vbBinaryCompare) - InStr(1, Table_ID, "]/wnd", vbBinaryCompare))

        SaveNameCounterV = 1                                    '保存名の下位桁を初期化
        SaveNameCounterH = 1                                    '保存名の上位桁を初期化
        bln_ScrollV = True                                      '縦スクロール動作を行なうことを初期化
        bln_ScrollH = True                                      '横スクロール位置の計算を行なうことを初期化
        i_lastFrzCol = -1                                       '最後の固定列のインデックスを初期化
        counter = 0                                             '固定列数を初期化
        i_frzCols_w = 0                                         '固定列幅を初期化
        i_last_col_pos = 0                                      '横スクロールの起点となる列位置を初期化
        TemPositionV = 0                                        '縦スクロールをキャプチャさせるためのポジショニング

        '縦スクロールの計算をおこなう
        Try
            'スクロールの動作範囲と１ページに収まる範囲を取得
            Table_pagesize = Me.session.findById(Table_ID).VerticalScrollbar.pagesize
            ' pagesize is the number of rows shown per page, and Maximum is the highest vertical
            ' position the loop below may reach.
            Table_maxsize = Me.session.findById(Table_ID).VerticalScrollbar.Maximum

            '横スクロールの計算をおこなう
            Table_charwdth = Me.session.findById(Table_ID).CharWidth
            ' CharWidth is the visible width in character units and is compared with the column
            ' widths summed below.
            ColsArray = Me.session.findById(Table_ID).Columns

            '先頭から続く固定列の数と固定列の幅の総和を取得
            For Col_Index = 0 To ColsArray.count - 1
                ' Only the leading run of fixed columns counts. The loop stops at the first
                ' unfixed column. With none, i_lastFrzCol stays -1, so scanning starts at column
                ' 0.
                If ColsArray(Col_Index).fixed = True Then
                    i_lastFrzCol = Col_Index
                    counter = counter + 1
                    i_frzCols_w = i_frzCols_w + ColsArray(Col_Index).width
                Else
                    Exit For
                End If
            Next

            '横スクロールのposition値の配列を初期化
            Dim sHPosition() As Object = {0}

            ' Splits the columns into horizontal pages by width, in character units, against
            ' CharWidth. 13 covers the row header. Each entry is the first column that no longer
            ' fits, minus the fixed-column count, because the scrollbar counts only scrollable
            ' columns. Example: CharWidth 100, no fixed columns, widths 30,40,50,20 gives
            ' 13+30+40+50=133, so sHPosition is {0,2}. The next pass, 13+50+20, reaches the last
            ' column and ends the loop.
            ' A page's first column stays on it even when it alone is wider than CharWidth.
            Do While bln_ScrollH = True
                i_line_w = 0
                i_line_w = i_line_w + 13                                        '行頭の所定の幅を加算
                If counter <> 0 Then i_line_w = i_line_w + i_frzCols_w          '固定列がある -> その幅を行幅に加算

                If i_last_col_pos = 0 Then
                    ' Only the first pass starts right after the fixed columns; later passes start
                    ' at the column that overflowed on the pass before.
                    i_last_col_pos = i_lastFrzCol + 1
                End If

                '表示幅を超える列位置を取得
                For ScanCol_Index = i_last_col_pos To ColsArray.count - 1
                    i_line_w = i_line_w + ColsArray(ScanCol_Index).width
                    If i_line_w >= Table_charwdth And ScanCol_Index > i_last_col_pos Then
                        i_last_col_pos = ScanCol_Index
                        ReDim Preserve sHPosition(UBound(sHPosition) + 1)       '配列（１次）サイズ変更
                        sHPosition(UBound(sHPosition)) = ScanCol_Index - counter '固定列数を差し引いてから値を格納
                        Exit For
                    ElseIf ScanCol_Index = ColsArray.count - 1 Then
                        ' Reaching the last column without overflowing means the remaining columns
                        ' fit on the current page, so no further start position is added.
                        bln_ScrollH = False
                    End If
                Next ScanCol_Index
            Loop

            '縦スクロール実施
            Do While bln_ScrollV = True                                     'stop at end of scroll
                ' Example: pagesize 10 and Maximum 25 capture at positions 0, 10 and 20; the next
                ' value, 30, exceeds 25, so the pass at 20 is the last one.
                Me.session.findById(Table_ID).VerticalScrollbar.position = TemPositionV
                TemPositionV = TemPositionV + Table_pagesize
                If TemPositionV > Table_maxsize Then
                    bln_ScrollV = False
                End If
                '横スクロール実施
                For Each TemPositionH In sHPosition
                    ' Jumping to a far position first means the next assignment is always a
                    ' change, even when the target equals the current position.
                    Me.session.findById(Table_ID).HorizontalScrollbar.position = ColsArray.count - 1
                    Me.session.findById(Table_ID).HorizontalScrollbar.position = TemPositionH
                    Me.session.findById(Table_ID).setfocus
                    ' Example: SaveFileName "Tbl" on the second row page and third column page
                    ' gives "Tbl_V002H003.png"; the format pads counters to three digits.
                    ImagePartName = SaveFileName & "_V" & Format(SaveNameCounterV, "000") & "H" & Format(SaveNameCounterH, "000") & ".png"
                    '一枚ごとのキャプチャー
                    If Me.CaptureGuiWindow(Win_ID, SaveFilePath, ImagePartName) = True Then
                        If ImageFileName = "" Then
                            ImageFileName = ImagePartName
                        Else
                            ImageFileName = ImageFileName & "\" & ImagePartName
                        End If
                    Else
                        bln_result = False
                        ' A failed shot stops the whole capture; scroll positions stay where they
                        ' are, and ImageFileName keeps the names saved so far.
                        GoTo OutArea
                    End If
                    SaveNameCounterH = SaveNameCounterH + 1
                Next
                ' The column counter restarts for each row page, so H numbers repeat under every V
                ' number.
                SaveNameCounterH = 1
                SaveNameCounterV = SaveNameCounterV + 1
            Loop
            'スクロールポジションを元に戻す
            Me.session.findById(Table_ID).VerticalScrollbar.position = 0
            Me.session.findById(Table_ID).HorizontalScrollbar.position = 0
        Catch ex As Exception
            bln_result = False
            ErrMessage = Err.Description
        End Try
OutArea:
        Return bln_result
    End Function

    ''' <summary>
    ''' グリッドコントロールを指定した範囲分スクロールキャプチャーする
    ''' </summary>
    ''' <param name="GC_ID">キャプチャーをとりたいグリッドコントロールのID(Window直下からのID)</param>
    ''' <returns>正常終了時   : True
    ''' 　　　　 エラー発生時　: False</returns>

    Private Function GridScrollCapture(ByVal GC_ID As Object, ByVal SaveFilePath As Object, ByVal SaveFileName As Object) As Boolean

        ' Reset here so the list describes only this call, including when the path check fails.
        ImageFileName = ""                                      'ファイルがセーブされた名前リスト初期化

        Dim ColumnOrderList As Object                           '現在の論理順で並べた列のIDリスト
        Dim SaveNameCounterV As Integer                         '縦スクロールキャプチャー回数(保存されるイメージファイルの下位桁)
        Dim SaveNameCounterH As Integer                         '横スクロールキャプチャー回数(保存されるイメージファイルの上位桁)
        Dim ImagePartName As Object                             'イメージファイル名
        Dim end_ColmnName As String                             '最後の列情報の設置
        Dim first_ColmnName As String                           '最初の列情報の設置
        Dim left_ColmnName As String                            '現在表示されている左端の列
        Dim ScrollableRows As Integer                           '縦スクロール時の１ページに収まるローカウント（常に1を減じた数をキャプチャーする)
        Dim RowcountStack As Integer                            '縦スクロールの現在行
        Dim TotalRowCount As Integer                            '取得された全行数

        Dim bln_result As Boolean = True                        'メソッドのリターン値

        Dim Win_ID As Object                                    'キャプチャーを行なうSAPLogonWindowを指定するためのID
        Dim col_field_ID As String                              '列のID
        Dim TemPositionH As Object                              '横スクロールをキャプチャさせるためのポジショニング

        'スクロールキャプチャーをとるフォルダ名の取得
        If Me.CheckFilePathName(SaveFilePath, SaveFileName) = False Then
            bln_result = False
            GoTo OutArea
        End If
        'スクロールキャプチャーをとるTableのウィンドウIDの取得(ウィンドウインデックス)
        Win_ID = Mid(GC_ID, InStr(1, GC_ID, "]/wnd", vbBinaryCompare) + 1, InStr(1, GC_ID, "]/usr", vbBinaryCompare) - InStr(1, GC_ID, "]/wnd", vbBinaryCompare))

        SaveNameCounterV = 1                                    '保存名の下位桁を初期化
        SaveNameCounterH = 1                                    '保存名の上位桁を初期化
        Dim bln_ScrollFlg As Boolean = True                     'Do処理を行なうかの判定

        Try
            ' Column IDs in the order they are currently displayed; the navigation below follows
            ' this order rather than the internal definition order.
            ColumnOrderList = Me.session.findById(GC_ID).ColumnOrder       '現在の列順序リストを取得

            'コントロールの最終列名をend_ColmnNameに格納
            end_ColmnName = ColumnOrderList(ColumnOrderList.count - 1)

            '固定列数
            Dim i_fixedCols As Integer
            i_fixedCols = Me.session.findById(GC_ID).FrozenColumnCount

            '固定されていない最初の列
            first_ColmnName = ColumnOrderList(i_fixedCols)
            '現在表示されている左端の列
            left_ColmnName = Me.session.findById(GC_ID).FirstVisibleColumn

            '縦スクロールの計算をおこなう
            RowcountStack = 0
            'スクロールの動作範囲と１ページに収まる範囲を取得
            ScrollableRows = Me.session.findById(GC_ID).VisibleRowCount
            ' VisibleRowCount sets the row step per page and RowCount sets where the loop stops.
            TotalRowCount = Me.session.findById(GC_ID).RowCount

            While bln_ScrollFlg = True

                '最終行を経由して縦スクロール位置を設定
                Me.session.findById(GC_ID).setCurrentCell(TotalRowCount - 1, first_ColmnName)
                ' Going to the last row first forces the grid to scroll back up to reach
                ' RowcountStack, instead of staying where the previous step left it.
                Me.session.findById(GC_ID).setCurrentCell(RowcountStack, first_ColmnName)
                left_ColmnName = Me.session.findById(GC_ID).FirstVisibleColumn

                '横スクロール時の左端列の一覧
                Dim sLeftColmns() As Object = {left_ColmnName}

                For Each col_field_ID In ColumnOrderList
                    Me.session.findById(GC_ID).setCurrentCell(RowcountStack, col_field_ID)

                    ' A changed first visible column means moving to this cell scrolled the grid
                    ' right, which starts a new horizontal page.
                    If Me.session.findById(GC_ID).FirstVisibleColumn <> left_ColmnName Then

                        'カーソルを最終列に移してから再度セット
                        Me.session.findById(GC_ID).setCurrentCell(RowcountStack, end_ColmnName)
                        ' Jumping to the last column and back again settles the view on the new
                        ' column before its left edge is recorded.
                        Me.session.findById(GC_ID).setCurrentCell(RowcountStack, col_field_ID)
                        left_ColmnName = Me.session.findById(GC_ID).FirstVisibleColumn

                        ReDim Preserve sLeftColmns(UBound(sLeftColmns) + 1)
                        sLeftColmns(UBound(sLeftColmns)) = Me.session.findById(GC_ID).FirstVisibleColumn
                    End If
                Next

                '横スクロール実施
                For Each TemPositionH In sLeftColmns
                    ' Moving to the last row and last column first makes the following move scroll
                    ' back up and left, so the recorded column becomes the left edge again.
                    Me.session.findById(GC_ID).setCurrentCell(TotalRowCount - 1, end_ColmnName)
                    Me.session.findById(GC_ID).setCurrentCell(RowcountStack, TemPositionH)

                    '一枚ごとのキャプチャー
                    ImagePartName = SaveFileName & "_V" & Format(SaveNameCounterV, "000") & "H" & Format(SaveNameCounterH, "000") & ".png"
                    If Me.CaptureGuiWindow(Win_ID, SaveFilePath, ImagePartName) = True Then
                        If ImageFileName = "" Then
                            ImageFileName = ImagePartName
                        Else
                            ' Same "\"-joined list as in the table capture.
                            ImageFileName = ImageFileName + "\" + ImagePartName
                        End If
                    Else
                        bln_result = False
                        GoTo OutArea
                    End If
                    SaveNameCounterH = SaveNameCounterH + 1
                Next

                SaveNameCounterH = 1
                SaveNameCounterV = SaveNameCounterV + 1

                '縦スクロールのキャプチャー処理
                RowcountStack = RowcountStack + ScrollableRows - 1

                If TotalRowCount = ScrollableRows Then
                    ' When all rows fit exactly on one page, that single page is captured and
                    ' nothing more.
                    bln_ScrollFlg = False
                ElseIf RowcountStack >= TotalRowCount Then
                    '縦スクロール最後の行が表示単位行よりも大きくなった場合
                    bln_ScrollFlg = False
                End If
            End While
            'スクロール座標を初期化する
            Me.session.findById(GC_ID).setCurrentCell(0, first_ColmnName)

        Catch ex As Exception
            bln_result = False
            ErrMessage = Err.Description
        End Try
OutArea:
        Return bln_result
    End Function

    ''' <summary>
    ''' Saves a hard copy of the window Window_ID as the file FilePath\FileName and returns False,
    ''' with ErrMessage set, on any failure.
    ''' </summary>
    Private Function CaptureGuiWindow(ByVal Window_ID As String, ByVal FilePath As String, ByVal FileName As String) As Boolean
        Dim Result As Boolean = True
        Dim objStream As Object
        Dim Img_data As Object
        Try
            ' Create stream object
            objStream = CreateObject("ADODB.Stream")
            'Create GUI hard copy
            Img_data = Me.session.findById(Window_ID).HardCopyToMemory(2)
            ' Type 1 is the binary ADODB stream type, so the image bytes are written unchanged.
            objStream.Type = 1
            objStream.Open
            objStream.Write(Img_data)
            ' Option 2 makes SaveToFile overwrite an existing file, so rerunning with the same
            ' name replaces earlier images.
            objStream.SaveToFile(FilePath & "\" & FileName, 2)

        Catch ex As Exception
            ErrMessage = Err.Description
            Result = False
        Finally
            ' ADODB stream state 1: open. The stream is closed after a failed save too.
            If objStream IsNot Nothing AndAlso objStream.State = 1 Then objStream.Close
        End Try
        ' Callers stop their page loop on False, so one failed file ends the whole capture.
        Return Result
    End Function

    ''' <summary>
    ''' Both the folder and the file name are checked before any capture and the folder is created
    ''' if needed; False means no image is taken.
    ''' </summary>
    Private Function CheckFilePathName(ByVal FilePath As String, ByVal FileName As String) As Boolean
        Dim Result As Boolean = True
        Dim invalidChars As Char()
        Try
            invalidChars = IO.Path.GetInvalidPathChars()
            If FilePath.IndexOfAny(invalidChars) >= 0 Then
                ' The two checks are independent, so if both fail ErrMessage ends up holding the
                ' file name message.
                ErrMessage = "フォルダ名に使用できない文字が使われています。"
                'Invalid folder name
                Result = False
            End If
            invalidChars = IO.Path.GetInvalidFileNameChars()
            If FileName.IndexOfAny(invalidChars) >= 0 Then
                ErrMessage = "ファイル名に使用できない文字が使われています。"
                'Invalid filename
                Result = False
            End If
            ' This runs even after a failed name check, and CreateDirectory also creates any
            ' missing parent folders.
            If IO.Directory.Exists(FilePath) = False Then
                IO.Directory.CreateDirectory(FilePath)
            End If
        Catch ex As Exception
            ' Exceptions, such as a null path or a folder that cannot be created, also give False
            ' here.
            Result = False
        End Try

        Return Result

    End Function

End Class
