' Shared helpers for tax calculation, rounding, parsing, file copying, label shaping and SQL
' Server access, all reading one connection string that callers must set through ConectionString
' before any database call. Calc_消費税 looks up the rate in force on a given day through Get_税率,
' works out the external or included tax, then passes the result to Calc_端数処理 for rounding. The
' database helpers each open and close their own connection, except Get_SqlConnecttion, which
' opens a connection the caller supplies. Most failures are reported with message boxes rather
' than exceptions, but ExecQuery and GetQueryDataSet rethrow.
Imports System.Data.SqlClient

Class cls_PelnotraCommonFunction

    Public Enum EN_年齢 As Integer
        年齢_歳のみ = 0
        年齢_月のみ = 1
    End Enum


    '端数処理用
    Public Enum 端数処理 As Integer
        四捨五入 = 1
        切捨 = 2
        切上 = 3
    End Enum
    Public Enum 税込区分 As Integer
        外消費税 = 1
        内消費税 = 2
    End Enum

    Private Structure STRUCT_LOCAL
        Public int基本開始時間 As Integer
        Public int基本終了時間 As Integer
        Public strConnectionString As String
    End Structure

    ''' <summary>
    ''' Holds the connection string read by Get_税率, Get_SqlConnecttion, ExecQuery and
    ''' GetQueryDataSet.
    ''' </summary>
    Private m_Local As STRUCT_LOCAL
    ''' <summary>
    ''' Lists the characters rejected by CheckStringRestricted, in a form that can be shown to
    ''' users.
    ''' </summary>
    Public RestrictedMsg As String = "※"" , ' ; ="
    Public WriteOnly Property ConectionString() As String
        Set(ByVal Value As String)
            m_Local.strConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the tax as a whole number. Example for external tax: an amount of 1,234 at a rate of
    ''' 0.08 gives 98.72, which the default truncation turns into 98. An amount of 0, or a 税込区分
    ''' value matching neither case, yields 0.
    ''' </summary>
    Function Calc_消費税(ByVal int計算日 As Integer, _
                            ByVal dbl金額 As Double, _
                            Optional ByVal int税込区分 As 税込区分 = 税込区分.内消費税, _
                            Optional ByVal int端数処理 As 端数処理 = 端数処理.切捨) As Integer
        Dim dbl税率 As Double = Get_税率(int計算日)
        Dim dbl消費税額 As Double
        If dbl金額 <> 0 Then
            Select Case int税込区分
                Case 税込区分.外消費税
                    dbl消費税額 = dbl金額 * dbl税率
                Case 税込区分.内消費税
                    ' In Decimal, so that e.g. 1,100 at 10% gives exactly 100 and not 99.99….
                    dbl消費税額 = CDec(dbl金額) * CDec(dbl税率) / (1 + CDec(dbl税率))
            End Select
        Else : dbl消費税額 = 0
        End If

        ' The rounded value is already whole, so the Integer return loses nothing further.
        dbl消費税額 = Calc_端数処理(dbl消費税額, int端数処理)
        Return dbl消費税額

    End Function
    ''' <summary>
    ''' Rounds to a whole number by shifting the value away from zero and then truncating toward
    ''' zero with Fix. Rounding up adds 0.9, so 12.3 gives Fix(13.2) = 13. Rounding half up adds
    ''' 0.5, so 2.5 gives 3. Negative values use the mirrored shifts, keeping results symmetric, so
    ''' -2.5 gives -3. 四捨五入 and any unlisted value take the half-up branch.
    ''' </summary>
    Function Calc_端数処理(ByVal dbl数値 As Double, ByVal int端数処理 As 端数処理) As Double
        Dim 答 As Double
        If dbl数値 >= 0 Then
            Select Case int端数処理
                Case 端数処理.切捨
                    答 = Fix(dbl数値)
                Case 端数処理.切上
                    答 = Fix(dbl数値 + 0.9)
                Case Else
                    答 = Fix(dbl数値 + 0.5)
            End Select
        Else
            Select Case int端数処理
                Case 端数処理.切捨
                    答 = Fix(dbl数値)
                Case 端数処理.切上
                    答 = Fix(dbl数値 - 0.9)
                Case Else
                    答 = Fix(dbl数値 - 0.5)
            End Select
        End If
        Return 答
    End Function
    ''' <summary>
    ''' Picks the latest revision whose 消費税改定日 is not after the given day. Because the day is
    ''' compared as a number, it must use the same numeric form as 消費税改定日. 税No1 holds a percentage,
    ''' so 10 becomes 0.1. A blank connection string or no matching row shows a message and returns
    ''' 0, which makes the tax 0.
    ''' </summary>
    Private Function Get_税率(ByVal lng計算日 As Long) As Double
        Dim dbl税率 As Double
        Dim strSQL As String = ""
        Dim adoCn As SqlConnection
        Dim cmd As SqlCommand
        Dim DR As SqlDataReader
        If m_Local.strConnectionString.Trim = "" Then
            MsgBox("DBへの接続文字列エラーです", MsgBoxStyle.Critical, "Class_ICF:Get_税率()")
            Return 0
        End If

        strSQL = strSQL & " SELECT TOP 1 税No1"
        strSQL = strSQL & " FROM "
        strSQL = strSQL & " M_90_消費税"
        strSQL = strSQL & " WHERE"
        strSQL = strSQL & " 消費税改定日<=" & lng計算日
        strSQL = strSQL & " ORDER BY 消費税改定日 DESC"

        adoCn = New SqlConnection(m_Local.strConnectionString)
        cmd = New SqlCommand(strSQL, adoCn)
        Try
            adoCn.Open()
            DR = cmd.ExecuteReader()
            If DR.Read Then
                dbl税率 = DR("税No1") / 100
            Else
                MsgBox("税率が見つかりません[計算日=" & lng計算日, MsgBoxStyle.Information, "エラー")
                dbl税率 = 0
            End If
            DR.Close()
        Finally
            cmd.Dispose()
            adoCn.Close()
            adoCn.Dispose()
        End Try
        Return dbl税率
    End Function
#Region "本年度開始日、終了日の文字列を"

    ''' <summary>
    ''' Returns the folder that holds the running assembly, not the process's current directory.
    ''' </summary>
    Public ReadOnly Property AppPath() As String
        Get
            Return IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        End Get
    End Property

    ''' <summary>
    ''' メッセージダイアログ
    ''' </summary>
    Public Function ShowErrMsg(ByVal ex As Exception, _
                               ByVal strMsg As String, _
                               ByVal strTitle As String) As Windows.Forms.DialogResult

        ' The exception text is added in brackets below the caller's message.
        Return System.Windows.Forms.MessageBox.Show(strMsg & vbCrLf & "[" & ex.Message & "]", _
                                             strTitle, _
                                             System.Windows.Forms.MessageBoxButtons.OK, _
                                             System.Windows.Forms.MessageBoxIcon.Exclamation)

    End Function

    ''' <summary>
    ''' Clips the label to a rectangle with corners rounded by 10×10 arcs, so each corner has a
    ''' radius of 5. The region is built from the current size and must be rebuilt if the label is
    ''' resized.
    ''' </summary>
    Public Sub SetRegionToLabel(ByVal lbl As Label)
        Dim gp As New System.Drawing.Drawing2D.GraphicsPath
        Dim rg As System.Drawing.Region

        gp.StartFigure()
        gp.AddArc(New Rectangle(0, 0, 10, 10), 180, 90)
        gp.AddArc(New Rectangle(lbl.Width - 10, 0, 10, 10), -90, 90)
        gp.AddArc(New Rectangle(lbl.Width - 10, lbl.Height - 10, 10, 10), 0, 90)
        gp.AddArc(New Rectangle(0, lbl.Height - 10, 10, 10), 90, 90)
        gp.CloseFigure()

        rg = New System.Drawing.Region(gp)
        lbl.Region = rg
    End Sub

    '統一表記 Valに統一 
    Public Function ValEx(ByVal Value As String) As Double
        ' 数字に変換して返す
        Dim ret As Double = 0
        ' Any unparsable input, including Nothing, gives 0, so 0 cannot be told apart from a
        ' failed parse. Parsing follows the current culture.
        Try
            ret = Double.Parse(Value)
        Catch ex As Exception
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' NumberStyles.Any with invariant formatting accepts signs, thousands separators, a decimal
    ''' point, exponents and currency symbols. On failure ret is set to 0.
    ''' </summary>
    Public Function IsNumericEx(ByVal Value As String, ByRef ret As Double) As Boolean
        ' 半角数字列か判定する
        Return Double.TryParse(Value, _
            System.Globalization.NumberStyles.Any, _
            System.Globalization.NumberFormatInfo.InvariantInfo, _
            ret)
    End Function

    ''' <summary>
    ''' Uses invariant formatting, so the accepted date layouts do not depend on the machine's
    ''' regional settings.
    ''' </summary>
    Public Function IsDateEx(ByVal Value As String, ByRef ret As Date) As Boolean
        '日付文字列か判定する
        Return Date.TryParse(Value, _
            System.Globalization.DateTimeFormatInfo.InvariantInfo, _
            System.Globalization.DateTimeStyles.None, _
            ret)

    End Function

    ''' <summary>
    ''' Era specifiers in FormatStr, such as "gg" and "yy", resolve against Japanese eras rather
    ''' than Gregorian years.
    ''' </summary>
    Public Function WarekiFormat(ByVal tday As Date, ByVal FormatStr As String) As String
        Dim jpCulture As New System.Globalization.CultureInfo("ja-JP")
        '現在の設定の日本の暦をJapaneseCalendarに変更します
        jpCulture.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar()

        Return tday.ToString(FormatStr, jpCulture)
    End Function

    ''' <summary>
    ''' Returns True only when the copy succeeds. The source must exist and the target must not, and
    ''' an existing target is never overwritten. A missing destination folder is created first
    ''' through IsFileFolder. If reading the folder name throws, the message is shown and the copy
    ''' is still attempted.
    ''' </summary>
    Public Function FileCopy(ByVal strPathFrom As String, ByVal strPathTo As String) As Boolean
        Dim ret As Boolean = False
        If IsFileExists(strPathFrom, "") = False Then
            MsgBox("コピー元ファイルが見つかりません" & vbCrLf & "FILE:" & strPathFrom)
        ElseIf IsFileExists(strPathTo, "") = True Then
            MsgBox("既にファイルが存在します" & vbCrLf & "FILE:" & strPathTo)
        Else
            '   フォルダーチェック
            Try
                Dim strTmp As String = System.IO.Path.GetDirectoryName(strPathTo)
                If IsFileFolder(strTmp, True) = False Then
                    MsgBox("コピー先フォルダーが不正です" & vbCrLf & "DIR:" & strTmp)
                    Return ret
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            'ここでコピーします
            Try
                System.IO.File.Copy(strPathFrom, strPathTo, False)
                ret = True
            Catch et As Exception
                MsgBox("コピーに失敗しました")
            End Try
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Returns False for an empty path. If the existence check throws, Exit Function leaves the
    ''' default False. When blnCreate is set, a missing folder is created and then checked again, so
    ''' True means the folder really exists afterwards.
    ''' </summary>
    Function IsFileFolder(ByVal strPath As String, Optional ByVal blnCreate As Boolean = True) As Boolean
        Dim blnReturn As Boolean = False
        If strPath.Length > 0 Then
            'チェック
            Try
                blnReturn = System.IO.Directory.Exists(strPath)
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Function
            End Try
            If blnReturn = False And blnCreate Then
                'ないから作成
                Try
                    System.IO.Directory.CreateDirectory(strPath)
                    'チェック
                    blnReturn = System.IO.Directory.Exists(strPath)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If
        End If
        Return blnReturn
    End Function

    ''' <summary>
    ''' Joins path and name with no separator, so strPath must end with one when strFileNm is not
    ''' empty. Callers here pass a full path and "".
    ''' </summary>
    Public Function IsFileExists(ByVal strPath As String, ByVal strFileNm As String) As Boolean
        Dim strResult As String = ""
        Dim blnReturn As Boolean = False
        strResult = strPath & strFileNm

        If strResult.Length > 0 Then
            'チェック
            Try
                blnReturn = System.IO.File.Exists(strResult)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
        Return blnReturn
    End Function
#End Region
#Region "DB接続"
    ''' <summary>
    ''' Opens the caller's connection and leaves it open; the caller must close it. Returns False
    ''' after showing the error if opening fails.
    ''' </summary>
    Public Function Get_SqlConnecttion(ByVal cn As SqlConnection) As Boolean
        Dim ret As Boolean = False
        Try
            cn.ConnectionString = m_Local.strConnectionString
            cn.Open()
            ret = True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "DB接続エラー")
        End Try
        Return ret
    End Function
    '*************************************************
    '機能説明：YYYYMMDD -> YYYY/MM/DD
    'IN:YYYYMMDD
    'OUT:YYYY/MM/DD
    Public Function LongToDate(ByVal FromDate As String) As String
        Dim strResult As String = ""
        If FromDate.Length = 8 Then
            strResult = FromDate.Substring(0, 4) & "/" & FromDate.Substring(4, 2) & "/" & FromDate.Substring(6, 2)
        End If
        Return strResult
    End Function


    ''' <summary>
    ''' Runs the statement inside its own transaction. It returns True on success; on failure it
    ''' rolls back if the transaction was started and rethrows, so it never returns False.
    ''' </summary>
    Public Function ExecQuery(ByVal strSQL As String) As Boolean
        Dim adoCn As New SqlConnection()
        Dim adoTr As SqlTransaction
        Dim ret As Boolean = False
        Try
            adoCn.ConnectionString = m_Local.strConnectionString
            adoCn.Open()
            adoTr = adoCn.BeginTransaction()
            Dim cmd As New SqlCommand(strSQL, adoCn, adoTr)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            adoTr.Commit()
            adoTr.Dispose()
            adoCn.Close()
            ret = True
        Catch ex As Exception
            ' adoTr is still Nothing when opening the connection or beginning the transaction
            ' failed, so there is nothing to roll back.
            If IsNothing(adoTr) = False Then
                adoTr.Rollback()
            End If
            Throw ex
        Finally
            adoTr = Nothing
            adoCn.Dispose()
            adoCn = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' A blank or Nothing connection string returns Nothing; appending "" handles the Nothing case.
    ''' Results go into a table named strTableName, which defaults to t_Tmp.
    ''' </summary>
    Public Function GetQueryDataSet(ByVal strSQL As String, Optional ByVal strTableName As String = "t_Tmp") As DataSet
        If m_Local.strConnectionString & "" = "" Then
            Return Nothing
        End If
        Dim cn As System.Data.Common.DbConnection
        Dim adapter As System.Data.Common.DbDataAdapter
        Dim cmd As System.Data.Common.DbCommand
        Dim strProvider As String = String.Empty
        Dim ds As DataSet
        Dim dt As DataSet
        Dim factory As System.Data.Common.DbProviderFactory
        ' The provider is chosen by a case-sensitive search for "OLEDB" in the connection string,
        ' and SqlClient is used otherwise.
        If m_Local.strConnectionString.IndexOf("OLEDB") < 0 Then
            strProvider = "System.Data.SqlClient"
        Else
            strProvider = "System.Data.OleDb"
        End If
        factory = System.Data.Common.DbProviderFactories.GetFactory(strProvider)
        cn = factory.CreateConnection()
        ds = New DataSet
        Try
            cn.ConnectionString = m_Local.strConnectionString
            cn.Open()
            adapter = factory.CreateDataAdapter()
            cmd = factory.CreateCommand()
            dt = New DataSet(strTableName)
            cmd.Connection = cn
            cmd.CommandText = strSQL
            adapter.SelectCommand = cmd
            adapter.Fill(dt, strTableName)
            ds = dt
            adapter.Dispose()
            dt.Dispose()
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try
        Return ds
    End Function

#End Region
#Region "禁止文字列?"
    ''' <summary>
    ''' Returns True when none of the characters in RestrictedMsg appear. The input is narrowed
    ''' first, so the full-width forms of " , ' ; = are caught as well.
    ''' </summary>
    Public Function CheckStringRestricted(ByVal TargetStr As String) As Boolean
        CheckStringRestricted = True
        TargetStr = StrConv(TargetStr, VbStrConv.Narrow)
        If InStr(TargetStr, """") > 0 Then
            Return False
        End If
        If InStr(TargetStr, ",") > 0 Then
            Return False
        End If
        If InStr(TargetStr, "'") > 0 Then
            Return False
        End If
        If InStr(TargetStr, ";") > 0 Then
            Return False
        End If
        If InStr(TargetStr, "=") > 0 Then
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the age as text: either whole years, or the months since the last birthday.
    ''' </summary>
    Public Function Get_年齢(ByVal dt生年月日 As Date, ByVal intMode As EN_年齢) As String
        Dim int年齢 As Integer
        Dim curDate As Date
        Dim str年齢 As String
        curDate = Date.Now.Date
        str年齢 = String.Empty
        Select Case intMode
            Case EN_年齢.年齢_歳のみ
                '誕生日は計算対象外
                int年齢 = DateDiff(DateInterval.Year, dt生年月日, curDate)
                ' Example: the year difference is 30, today's MMdd is 0305 and the birth MMdd is
                ' 1120, so the birthday has not come yet and the age is 29.
                If CInt(curDate.ToString("MMdd")) < CInt(dt生年月日.ToString("MMdd")) Then
                    int年齢 -= 1
                End If
                str年齢 = int年齢.ToString
            Case EN_年齢.年齢_月のみ
                ' Months since the last birthday: reduced by one when today's day is before
                ' the birth day, then taken Mod 12.
                int年齢 = DateDiff(DateInterval.Month, dt生年月日, curDate)
                If CInt(curDate.ToString("dd")) < CInt(dt生年月日.ToString("dd")) Then
                    int年齢 -= 1
                End If
                ' Example: a month difference of 27, with today's day 10 before birth day 20,
                ' gives 26, and 26 Mod 12 is 2.
                str年齢 = (int年齢 Mod 12).ToString
        End Select

        Return str年齢
    End Function

#End Region
End Class
