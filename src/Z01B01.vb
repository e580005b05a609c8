' Runs one SAP query through the .NET connector and turns its result into tab-separated text files
' in an output folder. Main reads a parameter file of five key:value pairs into dicRFC, moves
' earlier outputs aside by timestamp, then calls the one-argument TextWrite with the config value
' as the destination name. That TextWrite calls getsap, which invokes RSAQ_REMOTE_QUERY_CALL and
' leaves the raw LDATA and LISTDESC text in module fields. It then strips and reshapes both with
' the Reg functions and writes each stage beside the final .dat, _FLD.dat and .OK files. Log lines
' collect in bulLogText and reach the .log file at the end or on failure, and _ex decides the exit
' code.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports SAP.Middleware.Connector
Imports System.Windows.Forms


Module Z01B01
    ''' <summary>
    ''' Filled once by Main with exactly the keys WORKSPACE, QUERY, USERGROUP, VARIANT and config;
    ''' the QUERY value names every output file and config is used as the RFC destination name.
    ''' </summary>
    Private dicRFC As New Dictionary(Of String, String) '分解したRFCのパラメタ情報を格納しておく箱
    ''' <summary>
    ''' Raw table text set by getsap and then rewritten stage by stage by the one-argument
    ''' TextWrite; these fields carry the data between the two methods.
    ''' </summary>
    Private txtLDATA, txtLISTDESC As String

    Dim rfcParaPath As String 'RFCのパラメタ情報を定義したファイルへのフルパス
    Dim outFolder As String '作成したファイルやログを出力するフォルダ
    ''' <summary>
    ''' Only Main writes this to &lt;QUERY&gt;.log, so lines added by any other method reach the
    ''' file only if Main gets to one of its log writes.
    ''' </summary>
    Private bulLogText As New StringBuilder() 'ログファイルにかくテキストを追記していく
    ''' <summary>
    ''' Built and written by the one-argument TextWrite as the transposed field definition in
    ''' _FLD.dat.
    ''' </summary>
    Private bulHeadText As New StringBuilder() 'フィールド定義ファイルにかくテキストを追記していく
    ''' <summary>
    ''' Set only by Main's Catch blocks; the Finally reads it to choose exit code 100 or 0.
    ''' </summary>
    Private _ex As Exception = Nothing 'アプリケーションの戻り値
    Private _message As New StringBuilder() 'メッセージ
    Private strNow As String = Format(Now, "yyyy/MM/dd HH:mm:ss") 'ログに刻む現在時刻
    Sub Main(args As String())
        Dim sw As Stopwatch
        sw = Stopwatch.StartNew() '処理速度を計測
        Try
            ' Exactly two arguments are required: the parameter file path first, then an output
            ' folder that already exists.
            If args.Length <> 2 Then
                _message.Clear()
                With _message
                    .Append("コマンドライン引数がないか不足しています。")
                    .Append("引数１：RFCのパラメタ情報を定義したファイルへのフルパス、")
                    .Append("引数２：作成したファイルやログを出力するフォルダ")
                End With
                Throw New InvalidOperationException(_message.ToString())
            End If
            rfcParaPath = args(0) 'RFCのパラメタ情報を定義したファイルへのフルパス
            outFolder = args(1) '作成したファイルやログを出力するフォルダ
            If System.IO.Directory.Exists(outFolder) = False Then
                _message.Clear()
                With _message
                    .Append(outFolder & "が見つかりませんでした。")
                End With
                Throw New InvalidOperationException(_message.ToString())
            End If

            If File.Exists(rfcParaPath) = False Then
                _message.Clear()
                With _message
                    .Append(rfcParaPath & "が見つかりませんでした。")
                End With
                Throw New InvalidOperationException(_message.ToString())
            End If

            ' The whole file is read as UTF-8 in one piece and treated as a single tab-separated
            ' record.
            Dim readFile As StreamReader = New StreamReader(rfcParaPath, Encoding.GetEncoding("UTF-8"))
            Dim strBuff As String = readFile.ReadToEnd() '読み込んだ中身を一気に取得
            readFile.Close() '閉じる

            Dim strArray1() As String '一時的に使ってる文字列配列
            Dim strArrayMaster() As String 'マスタデータ
            ' Only tabs separate the pairs, not line breaks: a newline at the end of the file
            ' stays on the last value and is cut by TrimEnd below.
            strArray1 = Split(strBuff, vbTab)
            ' Exactly five parts are needed, so a trailing tab or a sixth pair fails here before
            ' any key is checked.
            If strArray1.Length <> 5 Then
                _message.Clear()
                With _message
                    .Append(rfcParaPath & "の内容が想定外です。")
                    .Append("<WORKSPACE>、<QUERY>、<USERGROUP>、<VARIANT>、<config>の情報が必要です。")
                End With
                Throw New InvalidOperationException(_message.ToString())
            End If

            '1件分のデータ毎に読み込む
            For index As Integer = LBound(strArray1) To UBound(strArray1)
                strArrayMaster = Split(strArray1(index), ":")
                ' The key is compared before trimming, so a key with surrounding spaces falls to
                ' Case Else.
                Select Case strArrayMaster(0)
                    Case "WORKSPACE", "QUERY", "USERGROUP", "VARIANT", "config"
                        ' Only the text between the first and second colon becomes the value, so a
                        ' value holding a colon is cut there, and a part with no colon has no
                        ' index 1. A repeated key makes Dictionary.Add throw, so after this loop
                        ' each of the five keys is present exactly once.
                        dicRFC.Add(strArrayMaster(0).TrimEnd(), strArrayMaster(1).TrimEnd())
                    Case Else
                        _message.Clear()
                        With _message
                            .Append(rfcParaPath & "の内容が想定外です。")
                            .Append("<WORKSPACE>、<QUERY>、<USERGROUP>、<VARIANT>、<config>")
                            .Append("以外の情報が含まれています。")
                        End With
                        Throw New InvalidOperationException(_message.ToString())
                End Select
            Next index

            ' From here on bulLogText is non-empty, which is how the Catch blocks know QUERY is
            ' already in dicRFC when they build the log path.
            bulLogText.AppendLine(My.Application.Info.AssemblyName & "<" & dicRFC("QUERY").ToString & "> ***** START ***** " & Format(Now, "yyyy/MM/dd HH:mm:ss"))
            Console.Out.WriteLine(My.Application.Info.AssemblyName & "<" & dicRFC("QUERY").ToString & "> ***** START ***** " & Format(Now, "yyyy/MM/dd HH:mm:ss"))

            ' Moving older outputs aside first keeps an earlier run of the same query from being
            ' overwritten by this run.
            CanFileNameChanged()
            ' The one-argument overload runs the whole fetch and reshaping, with the config value
            ' as the destination name.
            TextWrite(dicRFC("config").ToString())

            bulLogText.AppendLine(My.Application.Info.AssemblyName & "<" & dicRFC("QUERY").ToString & "> ***** END   ***** " & Format(Now, "yyyy/MM/dd HH:mm:ss"))
            Console.Out.WriteLine(My.Application.Info.AssemblyName & "<" & dicRFC("QUERY").ToString & "> ***** END   ***** " & Format(Now, "yyyy/MM/dd HH:mm:ss"))
            ' When an exception reaches the Catch blocks after the START line, the buffered log
            ' text, with the error lines, is saved there.
            TextWrite(outFolder & "\" & dicRFC("QUERY").ToString & ".log", bulLogText.ToString)

        Catch FileNotFoundEx As FileNotFoundException
            Console.WriteLine(FileNotFoundEx.Message)
            _ex = FileNotFoundEx
            If bulLogText.Length > 0 Then TextWrite(outFolder & "\" & dicRFC("QUERY").ToString & ".log", bulLogText.ToString)
            Exit Sub
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            _ex = ex
            If bulLogText.Length > 0 Then TextWrite(outFolder & "\" & dicRFC("QUERY").ToString & ".log", bulLogText.ToString)
            Exit Sub
        Finally
            Console.WriteLine(String.Format("Z01B01:処理は {0} ミリ秒かかりました。(1秒=1000ミリ秒)", sw.ElapsedMilliseconds))
            sw = Nothing
            ' The exit code is 100 for a caught exception with a nonzero HResult and 0 otherwise,
            ' including an exception whose HResult is zero; Environment.Exit ends the process
            ' here.
            If _ex Is Nothing = False Then
                If _ex.HResult <> 0 Then
                    Environment.Exit(100)
                Else
                    Environment.Exit(0)
                End If
            Else
                Environment.Exit(0)
            End If
        End Try
    End Sub
    ' <summary>
    '  ざっくりと接続先のアプリケーションサーバの文字列と、まず、接続先のテーブル名だけわかれば、
    '  テーブル名を叩くだけで結果セットを返してくるメソッド
    ' </summary>
    ' <param name="appServer">接続先のアプリケーションサーバ名称を引数に指定する</param>
    ' <returns>取得したフィールド情報のレコード数をかえします</returns>
    Private Function getsap(appServer As String) As Integer
        Dim destination As RfcDestination
        Dim rfcFunc As IRfcFunction
        Dim ldataTABLE As IRfcTable
        Dim listdescTABLE As IRfcTable
        Try
            ' appServer is the config value from the parameter file, looked up as a destination
            ' name in the connector's configuration.
            destination = RfcDestinationManager.GetDestination(appServer)
            rfcFunc = destination.Repository.CreateFunction("RSAQ_REMOTE_QUERY_CALL")

            ' The four selection values come from the parameter file; the remaining flags are the
            ' same on every run.
            rfcFunc.SetValue("WORKSPACE", dicRFC("WORKSPACE").ToString)          ' TEXT60
            rfcFunc.SetValue("QUERY", dicRFC("QUERY").ToString)            ' TEXT30
            rfcFunc.SetValue("USERGROUP", dicRFC("USERGROUP").ToString)       ' TEXT12
            rfcFunc.SetValue("VARIANT", dicRFC("VARIANT").ToString)        ' TEXT14
            rfcFunc.SetValue("DBACC", 0)   ' XFELD
            rfcFunc.SetValue("SKIP_SELSCREEN", "X")            ' XFELD
            rfcFunc.SetValue("DATA_TO_MEMORY", "X")            ' XFELD
            rfcFunc.SetValue("EXTERNAL_PRESENTATION", "Z") ' CHAR01

            rfcFunc.Invoke(destination)

            ldataTABLE = rfcFunc.GetTable("LDATA")

            listdescTABLE = rfcFunc.GetTable("LISTDESC")

            ' The tables are kept in their ToString form, and the one-argument TextWrite strips
            ' the TABLE and STRUCTURE wrapper text with patterns written for that layout, so every
            ' later step depends on it.
            txtLDATA = ldataTABLE.ToString()
            txtLISTDESC = listdescTABLE.ToString()

            '最初に取得したままの形式で残しておく
            TextWrite(outFolder & "\" & dicRFC("QUERY").ToString & "moto0.dat", txtLDATA)
            TextWrite(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto0.dat", txtLISTDESC)
            Application.DoEvents()
            ' The caller uses the LISTDESC row count as the number of values per line of the .dat
            ' file.
            Return listdescTABLE.Count '取得レコード数を返してる。
        Catch ex As Exception
            ' Any failure in this block, a file write included, is logged and rethrown as
            ' RfcAbapClassException with the original HResult and message only in its text; the
            ' original exception object is not passed on.
            bulLogText.AppendLine("SAP への接続、データ取得時にエラーが発生しました。" & "エラーコード=" & ex.HResult.ToString() & ",エラー内容=" & ex.Message)
            Console.Out.WriteLine("SAP への接続、データ取得時にエラーが発生しました。" & "エラーコード=" & ex.HResult.ToString() & ",エラー内容=" & ex.Message)
            Throw New SAP.Middleware.Connector.RfcAbapClassException("SAP への接続、データ取得時にエラーが発生しました。" & "エラーコード=" & ex.HResult.ToString() & ",エラー内容=" & ex.Message)
        End Try
    End Function

    ' <summary>
    '  正規表現に合致する部分を削除する
    ' </summary>
    Public Function RegCopy(ByVal inputText As String, ByVal regularPattem As String) As String
        Dim outputText As String
        Dim regularExpression As String
        Dim myRegex As Regex

        outputText = inputText

        ' The pattern is wrapped in a named group and a "?" is appended, so its last element
        ' becomes optional; for "...FIELD LINE=" the "=" may be absent. Replace removes every
        ' match, and without Multiline the ^ and $ anchors refer to the whole string, so anchored
        ' patterns strip only its start or end.
        regularExpression = "(?<url>" + regularPattem + "?)"
        myRegex = New Regex(regularExpression, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        outputText = myRegex.Replace(outputText, "")

        Return outputText
    End Function

    ' <summary>
    '  置換する
    ' </summary>
    Public Function RegReplace(ByVal inputText As String) As String
        Dim outputText As String
        Dim regularExpression As String
        Dim myRegex As Regex

        Dim myRegexHead As Regex

        outputText = inputText

        ' Each ";NNN:" or ",NNN:" becomes a line break, NNN and a tab, so "005:ABCDE;003:XYZ" ends
        ' as "005<tab>ABCDE" and "003<tab>XYZ" on separate lines after the second step. Value text
        ' that itself holds a separator, three digits and a colon is split too, and then fails the
        ' count or length checks in TextWrite.
        Const regularPattem000 As String = "[;,](\d{3}):"
        regularExpression = regularPattem000

        myRegex = New Regex(regularExpression, RegexOptions.Singleline)
        ' The replacement inserts a real CRLF and tab, so a "\t" in the data stays as it is.
        outputText = myRegex.Replace(outputText, vbCrLf & "$1" & vbTab)

        ' The first item has no separator before it, and ^ without Multiline matches only at the
        ' start of the whole string, so this step handles just that item.
        Const regularPattem00 As String = "^(\d{3}):"
        regularExpression = regularPattem00

        myRegexHead = New Regex(regularExpression, RegexOptions.Singleline)
        outputText = myRegexHead.Replace(outputText, "$1" & vbTab)

        Return outputText
    End Function

    ' <summary>
    '  フィールド情報を置換する
    ' </summary>
    Public Function RegReplaceFLD(ByVal inputText As String) As String
        Dim outputText As String
        Dim regularExpression As String
        Dim myRegex As Regex

        outputText = inputText

        ' Each "FIELD X=" marker becomes a line break, "FIELD X" and a tab, giving one line per
        ' attribute value. The required "=" lets FCURPOS, FNAMENEW and FNUMBT match although
        ' shorter alternatives come first: FNAME matches, "=" fails against "N", and the regex
        ' backtracks to the longer one.
        Const regularPattem000 As String = "(FIELD LID|FIELD FPOS|FIELD FCONT|FIELD FCURPOS|FIELD FGRAF|FIELD FTYP|FIELD FLEN|FIELD FDEC|FIELD FOLEN|FIELD FCUR|FIELD FADD|FIELD FDESC|FIELD FNAME|FIELD FCOL|FIELD FNAMENEW|FIELD FNAMEINT|FIELD FKEY|FIELD FGTYP|FIELD FNZERO|FIELD FSUM|FIELD FSONLY|FIELD FSORT|FIELD FSODS|FIELD FSUBT|FIELD FLPOS|FIELD FNUMB|FIELD FNUMBT|FIELD FNOSUM|FIELD FSONP)="
        regularExpression = regularPattem000

        myRegex = New Regex(regularExpression, RegexOptions.Singleline)
        outputText = myRegex.Replace(outputText, vbCrLf & "$1" & vbTab)

        Return outputText
    End Function
    ' <summary>
    '  テキストファイルの作成を行う
    ' </summary>
    ' <param name="appServer">接続先のアプリケーションサーバ名称</param>
    ' <remarks></remarks>
    Private Sub TextWrite(ByVal appServer As String)
        Dim _outMessage As New StringBuilder '最後にテキストファイルに出力するためのバッファ用
        Dim strArray1() As String '一時的に使ってる文字列配列
        Dim strArrayMaster() As String 'マスタデータ
        Dim flagi As Integer = 1 '改行指示用
        Dim HoldintLen As Integer 'タイトル1行にでるレコード数

        Dim strArrayFLD() As String 'フィールド分解用
        Dim GrpFLD As List(Of String)
        Dim NumBullTE As Integer
        Dim bulHeadTextFLD() As StringBuilder

        Dim i As Integer

        ' HoldintLen is the LISTDESC row count, which is also the number of values written on each
        ' line of the .dat file.
        HoldintLen = getsap(appServer) 'SAPから直接取得する

        ' These three steps remove the leading wrapper, each wrapper between rows and the trailing
        ' ";/ }]", leaving the LINE contents of all rows run together; each moto file keeps one
        ' stage as it was.
        txtLDATA = RegCopy(txtLDATA, "^TABLE  \[STRUCTURE RSAQLDATA { FIELD LINE=")
        txtLDATA = RegCopy(txtLDATA, " }] \[STRUCTURE RSAQLDATA { FIELD LINE=")
        txtLDATA = RegCopy(txtLDATA, ";/ }]$")
        TextWrite(outFolder & "\" & dicRFC("QUERY").ToString & "moto1.dat", txtLDATA)

        txtLISTDESC = RegCopy(txtLISTDESC, "^TABLE  \[STRUCTURE RSAQLDESC { ")
        txtLISTDESC = RegCopy(txtLISTDESC, "}] \[STRUCTURE RSAQLDESC { ")
        txtLISTDESC = RegCopy(txtLISTDESC, "}]$")
        TextWrite(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto1.dat", txtLISTDESC)

        txtLISTDESC = RegReplaceFLD(txtLISTDESC)
        TextWrite(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto2.dat", txtLISTDESC)

        Application.DoEvents()

        'フィールドの定義部の分解
        'タイトルのチェック開始
        'グループ部のタイトル
        GrpFLD = New List(Of String)
        ' Indexes 0 to 28 give one builder per FIELD attribute, in the same order as the Select
        ' Case below and the output lines.
        ReDim bulHeadTextFLD(28)

        For NumBullTE = LBound(bulHeadTextFLD) To UBound(bulHeadTextFLD)
            bulHeadTextFLD(NumBullTE) = New StringBuilder
        Next

        strArrayFLD = Split(txtLISTDESC, vbCrLf)
        ' Starts one past LBound because RegReplaceFLD's output begins with a line break, so
        ' element 0 is only the text before the first marker.
        For NumBullTE = LBound(strArrayFLD) + 1 To UBound(strArrayFLD)
            GrpFLD.Add(strArrayFLD(NumBullTE))
        Next
        strArrayFLD = GrpFLD.ToArray
        For i = LBound(strArrayFLD) To UBound(strArrayFLD)
            strArray1 = Split(strArrayFLD(i), vbTab)

            ' This value is always replaced: every listed key sets its own index, and any other
            ' key throws.
            NumBullTE = i Mod 29

            Select Case strArray1(0)
                Case "FIELD LID"
                    NumBullTE = 0
                Case "FIELD FPOS"
                    NumBullTE = 1
                Case "FIELD FCONT"
                    NumBullTE = 2
                Case "FIELD FCURPOS"
                    NumBullTE = 3
                Case "FIELD FGRAF"
                    NumBullTE = 4
                Case "FIELD FTYP"
                    NumBullTE = 5
                Case "FIELD FLEN"
                    NumBullTE = 6
                Case "FIELD FDEC"
                    NumBullTE = 7
                Case "FIELD FOLEN"
                    NumBullTE = 8
                Case "FIELD FCUR"
                    NumBullTE = 9
                Case "FIELD FADD"
                    NumBullTE = 10
                Case "FIELD FDESC"
                    NumBullTE = 11
                Case "FIELD FNAME"
                    NumBullTE = 12
                Case "FIELD FCOL"
                    NumBullTE = 13
                Case "FIELD FNAMENEW"
                    NumBullTE = 14
                Case "FIELD FNAMEINT"
                    NumBullTE = 15
                Case "FIELD FKEY"
                    NumBullTE = 16
                Case "FIELD FGTYP"
                    NumBullTE = 17
                Case "FIELD FNZERO"
                    NumBullTE = 18
                Case "FIELD FSUM"
                    NumBullTE = 19
                Case "FIELD FSONLY"
                    NumBullTE = 20
                Case "FIELD FSORT"
                    NumBullTE = 21
                Case "FIELD FSODS"
                    NumBullTE = 22
                Case "FIELD FSUBT"
                    NumBullTE = 23
                Case "FIELD FLPOS"
                    NumBullTE = 24
                Case "FIELD FNUMB"
                    NumBullTE = 25
                Case "FIELD FNUMBT"
                    NumBullTE = 26
                Case "FIELD FNOSUM"
                    NumBullTE = 27
                Case "FIELD FSONP"
                    NumBullTE = 28
                Case Else
                    bulLogText.AppendLine("フィールド情報の整形失敗。分解エラー")
                    Console.Out.WriteLine("フィールド情報の整形失敗。分解エラー")
                    Throw New SAP.Middleware.Connector.RfcAbapClassException("フィールド情報の整形失敗。分解エラー")

            End Select

            ' Each "FIELD X<tab>value" line appends its value and a tab to builder X, so builder X
            ' collects one value per LISTDESC row in row order; only the text between the first
            ' and second tab is kept.
            bulHeadTextFLD(NumBullTE).Append(strArray1(1) & vbTab)
        Next
        ' _FLD.dat gets 29 lines, each an attribute name followed by its collected values.
        bulHeadText.Clear()
        With bulHeadText
            .AppendLine("FIELD LID" & vbTab & bulHeadTextFLD(0).ToString)
            .AppendLine("FIELD FPOS" & vbTab & bulHeadTextFLD(1).ToString)
            .AppendLine("FIELD FCONT" & vbTab & bulHeadTextFLD(2).ToString)
            .AppendLine("FIELD FCURPOS" & vbTab & bulHeadTextFLD(3).ToString)
            .AppendLine("FIELD FGRAF" & vbTab & bulHeadTextFLD(4).ToString)
            .AppendLine("FIELD FTYP" & vbTab & bulHeadTextFLD(5).ToString)
            .AppendLine("FIELD FLEN" & vbTab & bulHeadTextFLD(6).ToString)
            .AppendLine("FIELD FDEC" & vbTab & bulHeadTextFLD(7).ToString)
            .AppendLine("FIELD FOLEN" & vbTab & bulHeadTextFLD(8).ToString)
            .AppendLine("FIELD FCUR" & vbTab & bulHeadTextFLD(9).ToString)
            .AppendLine("FIELD FADD" & vbTab & bulHeadTextFLD(10).ToString)
            .AppendLine("FIELD FDESC" & vbTab & bulHeadTextFLD(11).ToString)
            .AppendLine("FIELD FNAME" & vbTab & bulHeadTextFLD(12).ToString)
            .AppendLine("FIELD FCOL" & vbTab & bulHeadTextFLD(13).ToString)
            .AppendLine("FIELD FNAMENEW" & vbTab & bulHeadTextFLD(14).ToString)
            .AppendLine("FIELD FNAMEINT" & vbTab & bulHeadTextFLD(15).ToString)
            .AppendLine("FIELD FKEY" & vbTab & bulHeadTextFLD(16).ToString)
            .AppendLine("FIELD FGTYP" & vbTab & bulHeadTextFLD(17).ToString)
            .AppendLine("FIELD FNZERO" & vbTab & bulHeadTextFLD(18).ToString)
            .AppendLine("FIELD FSUM" & vbTab & bulHeadTextFLD(19).ToString)
            .AppendLine("FIELD FSONLY" & vbTab & bulHeadTextFLD(20).ToString)
            .AppendLine("FIELD FSORT" & vbTab & bulHeadTextFLD(21).ToString)
            .AppendLine("FIELD FSODS" & vbTab & bulHeadTextFLD(22).ToString)
            .AppendLine("FIELD FSUBT" & vbTab & bulHeadTextFLD(23).ToString)
            .AppendLine("FIELD FLPOS" & vbTab & bulHeadTextFLD(24).ToString)
            .AppendLine("FIELD FNUMB" & vbTab & bulHeadTextFLD(25).ToString)
            .AppendLine("FIELD FNUMBT" & vbTab & bulHeadTextFLD(26).ToString)
            .AppendLine("FIELD FNOSUM" & vbTab & bulHeadTextFLD(27).ToString)
            .AppendLine("FIELD FSONP" & vbTab & bulHeadTextFLD(28).ToString)
        End With

        TextWrite(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD.dat", bulHeadText.ToString)

        txtLDATA = RegReplace(txtLDATA)
        TextWrite(outFolder & "\" & dicRFC("QUERY").ToString & "moto2.dat", txtLDATA)

        ' After RegReplace each element is "NNN<tab>value".
        strArrayMaster = Split(txtLDATA, vbCrLf)

        ' 項目数（タイトルに出力する数）で割り切れなかったらエラー
        If ((UBound(strArrayMaster) + 1) Mod HoldintLen) <> 0 Then
            bulLogText.AppendLine("データ整形失敗。正規表現に合致するテキストデータあり")
            Console.Out.WriteLine("データ整形失敗。正規表現に合致するテキストデータあり")
            Throw New SAP.Middleware.Connector.RfcAbapClassException("データ整形失敗。正規表現に合致するテキストデータあり")
        End If

        _outMessage.Clear()

        For i = LBound(strArrayMaster) To UBound(strArrayMaster)
            strArray1 = Split(strArrayMaster(i), vbTab)

            ' 最後か、単位レコードの数に達した時に改行
            If (strArray1(1).Length = Integer.Parse(strArray1(0))) Then
                ' Both half-width and full-width spaces are trimmed from the end.
                _outMessage.Append(strArray1(1).TrimEnd(" "c, "　"c) & vbTab)
            Else
                ' The item number in the message is the zero-based element index.
                bulLogText.AppendLine("データ整形失敗。データの長さが指定と違っています。" & i.ToString & "件目,<" & strArray1(0) & ">,<" & strArray1(1) & ">")
                Console.Out.WriteLine("データ整形失敗。データの長さが指定と違っています。" & i.ToString & "件目,<" & strArray1(0) & ">,<" & strArray1(1) & ">")
                Throw New SAP.Middleware.Connector.RfcAbapClassException("データ整形失敗。データの長さが指定と違っています。" & i.ToString & "件目,<" & strArray1(0) & ">,<" & strArray1(1) & ">")
            End If

            ' flagi counts items on the current line from 1; with HoldintLen 3 and 6 items, line
            ' breaks follow items 3 and 6, and each line ends with a tab before its CRLF.
            flagi += 1

            If flagi > HoldintLen Then
                _outMessage.Append(vbCrLf)
                flagi = 1
            End If

        Next i
        TextWrite(outFolder & "\" & dicRFC("QUERY").ToString & ".dat", _outMessage.ToString)
        ' .OK is written last, only after every earlier step has succeeded, and holds "OK:" with
        ' the current time.
        TextWrite(outFolder & "\" & dicRFC("QUERY").ToString & ".OK", "OK:" & Format(Now, "yyyy/MM/dd HH:mm:ss"))
    End Sub

    ' <summary>
    '  テキストファイルの作成を行う
    ' </summary>
    ' <param name="fileName">保存するファイル名</param>
    ' <param name="out">書き込む内容</param>
    ' <remarks></remarks>
    Private Sub TextWrite(ByVal fileName As String, ByVal out As String)
        Try
            ' Append is False, so an existing file is replaced; Encoding.Unicode writes UTF-16
            ' little-endian with a byte order mark.
            Dim writeFile As New System.IO.StreamWriter(fileName, False, System.Text.Encoding.Unicode)
            writeFile.Write(out)
            writeFile.Close()
        Catch ex As Exception
            bulLogText.AppendLine(fileName & "の書き込みに失敗しました")
            Console.Out.WriteLine(fileName & "の書き込みに失敗しました")
            ' The caller gets a plain Exception that names only the file; the original error is
            ' not passed on.
            Throw New System.Exception(fileName & "の書き込みに失敗しました")
        End Try
    End Sub

    ' <summary>
    '  ファイルをリネームする
    ' </summary>
    ' <remarks></remarks>
    Private Sub CanFileNameChanged()
        Try
            ' Each of the ten output names a run can create is moved to the same name with a
            ' yyMMddHHmmss stamp before the extension. Every move has its own Try, so a failure,
            ' such as a stamped name already taken by a run in the same second, is only logged;
            ' the file left in place is then overwritten by this run's TextWrite.
            If File.Exists(outFolder & "\" & dicRFC("QUERY").ToString & ".OK") Then
                ' Now is read again for each file, so the stamps from one call can differ by a
                ' second.
                File.Move(outFolder & "\" & dicRFC("QUERY").ToString & ".OK", outFolder & "\" & dicRFC("QUERY").ToString & Format(Now, "yyMMddHHmmss") & ".OK")
            End If
        Catch ex As Exception
            bulLogText.AppendLine(outFolder & "\" & dicRFC("QUERY").ToString & ".OKファイルのリネームに失敗しましたので、上書きします。")
            Console.Out.WriteLine(outFolder & "\" & dicRFC("QUERY").ToString & ".OKファイルのリネームに失敗しましたので、上書きします。")
        End Try

        Try
            If File.Exists(outFolder & "\" & dicRFC("QUERY").ToString & ".log") Then
                File.Move(outFolder & "\" & dicRFC("QUERY").ToString & ".log", outFolder & "\" & dicRFC("QUERY").ToString & Format(Now, "yyMMddHHmmss") & ".log")
            End If
        Catch ex As Exception
            bulLogText.AppendLine(outFolder & "\" & dicRFC("QUERY").ToString & ".logファイルのリネームに失敗しましたので、上書きします。")
            Console.Out.WriteLine(outFolder & "\" & dicRFC("QUERY").ToString & ".logファイルのリネームに失敗しましたので、上書きします。")
        End Try

        Try
            If File.Exists(outFolder & "\" & dicRFC("QUERY").ToString & ".dat") Then
                File.Move(outFolder & "\" & dicRFC("QUERY").ToString & ".dat", outFolder & "\" & dicRFC("QUERY").ToString & Format(Now, "yyMMddHHmmss") & ".dat")
            End If
        Catch ex As Exception
            bulLogText.AppendLine(outFolder & "\" & dicRFC("QUERY").ToString & ".datファイルのリネームに失敗しましたので、上書きします。")
            Console.Out.WriteLine(outFolder & "\" & dicRFC("QUERY").ToString & ".datファイルのリネームに失敗しましたので、上書きします。")
        End Try

        Try
            If File.Exists(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD.dat") Then
                File.Move(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD.dat", outFolder & "\" & dicRFC("QUERY").ToString & "_FLD" & Format(Now, "yyMMddHHmmss") & ".dat")
            End If
        Catch ex As Exception
            bulLogText.AppendLine(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD.datファイルのリネームに失敗しましたので、上書きします。")
            Console.Out.WriteLine(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD.datファイルのリネームに失敗しましたので、上書きします。")
        End Try

        Try
            If File.Exists(outFolder & "\" & dicRFC("QUERY").ToString & "moto0.dat") Then
                File.Move(outFolder & "\" & dicRFC("QUERY").ToString & "moto0.dat", outFolder & "\" & dicRFC("QUERY").ToString & "moto0" & Format(Now, "yyMMddHHmmss") & ".dat")
            End If
        Catch ex As Exception
            bulLogText.AppendLine(outFolder & "\" & dicRFC("QUERY").ToString & "moto0.datファイルのリネームに失敗しましたので、上書きします。")
            Console.Out.WriteLine(outFolder & "\" & dicRFC("QUERY").ToString & "moto0.datファイルのリネームに失敗しましたので、上書きします。")
        End Try

        Try
            If File.Exists(outFolder & "\" & dicRFC("QUERY").ToString & "moto1.dat") Then
                File.Move(outFolder & "\" & dicRFC("QUERY").ToString & "moto1.dat", outFolder & "\" & dicRFC("QUERY").ToString & "moto1" & Format(Now, "yyMMddHHmmss") & ".dat")
            End If
        Catch ex As Exception
            bulLogText.AppendLine(outFolder & "\" & dicRFC("QUERY").ToString & "moto1.datファイルのリネームに失敗しましたので、上書きします。")
            Console.Out.WriteLine(outFolder & "\" & dicRFC("QUERY").ToString & "moto1.datファイルのリネームに失敗しましたので、上書きします。")
        End Try

        Try
            If File.Exists(outFolder & "\" & dicRFC("QUERY").ToString & "moto2.dat") Then
                File.Move(outFolder & "\" & dicRFC("QUERY").ToString & "moto2.dat", outFolder & "\" & dicRFC("QUERY").ToString & "moto2" & Format(Now, "yyMMddHHmmss") & ".dat")
            End If
        Catch ex As Exception
            bulLogText.AppendLine(outFolder & "\" & dicRFC("QUERY").ToString & "moto2.datファイルのリネームに失敗しましたので、上書きします。")
            Console.Out.WriteLine(outFolder & "\" & dicRFC("QUERY").ToString & "moto2.datファイルのリネームに失敗しましたので、上書きします。")
        End Try

        Try
            If File.Exists(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto0.dat") Then
                File.Move(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto0.dat", outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto0" & Format(Now, "yyMMddHHmmss") & ".dat")
            End If
        Catch ex As Exception
            bulLogText.AppendLine(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto0.datファイルのリネームに失敗しましたので、上書きします。")
            Console.Out.WriteLine(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto0.datファイルのリネームに失敗しましたので、上書きします。")
        End Try

        Try
            If File.Exists(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto1.dat") Then
                File.Move(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto1.dat", outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto1" & Format(Now, "yyMMddHHmmss") & ".dat")
            End If
        Catch ex As Exception
            bulLogText.AppendLine(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto1.datファイルのリネームに失敗しましたので、上書きします。")
            Console.Out.WriteLine(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto1.datファイルのリネームに失敗しましたので、上書きします。")
        End Try

        Try
            If File.Exists(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto2.dat") Then
                File.Move(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto2.dat", outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto2" & Format(Now, "yyMMddHHmmss") & ".dat")
            End If
        Catch ex As Exception
            bulLogText.AppendLine(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto2.datファイルのリネームに失敗しましたので、上書きします。")
            Console.Out.WriteLine(outFolder & "\" & dicRFC("QUERY").ToString & "_FLD_moto2.datファイルのリネームに失敗しましたので、上書きします。")
        End Try

    End Sub

End Module
