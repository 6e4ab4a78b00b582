' Converts holiday rows in MstHoliday between a weekday-rule form (Month, Week, DayOfTheWeek) and
' a fixed-day form (Month, Day), or back again, depending on the executable's file name. Main
' opens one clsDB connection and runs a fixed sequence of UPDATE statements through it. It then
' reports completion and asks PF_CheckCollectKind whether MstCollectKind holds live rows at or
' past a threshold billing period; if so, it shows a contact notice. An exception skips the
' remaining steps, and the connection is closed afterwards either way.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Data

Module modMain
    Sub Main()
        Dim DBSV As clsDB = New clsDB
        Dim cmdLineArgs() As String
        Dim WkApprName As String
        Dim strSQL As String = ""
        cmdLineArgs = System.Environment.GetCommandLineArgs()
        ' Element 0 of GetCommandLineArgs is the executable path, so only its file name decides
        ' the mode.
        WkApprName = System.IO.Path.GetFileName(cmdLineArgs(0))        '実行EXE名
        Dim blnRe As Boolean = False
        DBSV.LoginID = "APP_DB"
        DBSV.LoginPass = "YOUR_DB_PASSWORD"

        ' A file name containing "ReUpdate" selects reverse mode, which restores the weekday-rule
        ' columns and tags rows with a different PCNAME.
        If InStr(WkApprName, "ReUpdate") > 0 Then
            blnRe = True
        End If

        DBSV.GF_DBOpen()
        Try
            If blnRe = False Then
                strSQL = "Update MstHoliday Set Month=7, Day=23, Week=Null, DayOfTheWeek=Null, "
                strSQL += "ModDate=GetDate(),PCNAME='UpdateHoliday2020_Tool' "
                strSQL += "WHERE Month = 7 And Week=3 And DayOfTheWeek=2 And DEL_FLG=0"
            Else
                ' Reverse mode matches fixed day 22, not the day 23 that forward mode writes, so
                ' it only restores rows holding day 22.
                strSQL = "Update MstHoliday Set Month = 7, Week=3, DayOfTheWeek=2, Day=Null, "
                strSQL += "ModDate=GetDate(),PCNAME='ReUpdateHoliday_Tool' "
                strSQL += "WHERE Month=7 And Day=22 And DEL_FLG=0"
            End If
            DBSV.GF_DBExecute(strSQL, False)

            ' In reverse mode step one has already moved day-22 rows back to a weekday rule, so
            ' this day-23 match cannot pick them up again.
            If blnRe = False Then
                strSQL = "Update MstHoliday Set Month=7, Day=24, Week=Null, DayOfTheWeek=Null, HolidayName='スポーツの日', "
                strSQL += "ModDate=GetDate(),PCNAME='UpdateHoliday2020_Tool' "
                strSQL += "WHERE Month = 10 And Week=2 And DayOfTheWeek=2 And DEL_FLG=0"
            Else
                strSQL = "Update MstHoliday Set Month = 10, Week=2, DayOfTheWeek=2, Day=Null, "
                strSQL += "ModDate=GetDate(),PCNAME='ReUpdateHoliday_Tool' "
                strSQL += "WHERE Month=7 And Day=23 And DEL_FLG=0"
            End If

            DBSV.GF_DBExecute(strSQL, False)

            If blnRe = False Then
                strSQL = "Update MstHoliday Set Month=8, Day=10, Week=Null, DayOfTheWeek=Null , "
                strSQL += "ModDate=GetDate(),PCNAME='UpdateHoliday2020_Tool' "
                strSQL += "WHERE Month = 8 And Day = 11 And DEL_FLG=0"
            Else
                ' Reverse mode here changes only Day; the weekday columns are left as they are.
                strSQL = "Update MstHoliday Set Month = 8, Day = 11, "
                strSQL += "ModDate=GetDate(),PCNAME='ReUpdateHoliday_Tool' "
                strSQL += "WHERE Month = 8 And Day = 8 And DEL_FLG=0"
            End If
            DBSV.GF_DBExecute(strSQL, False)

            ' This runs in both modes and always writes the forward PCNAME; it has no DEL_FLG
            ' filter, so rows that are already deleted are updated again.
            strSQL = "Update MstHoliday Set DEL_FLG=1, "
            strSQL += "ModDate=GetDate(),PCNAME='UpdateHoliday2020_Tool' "
            strSQL += "WHERE Month = 10 And Day = 22"
            DBSV.GF_DBExecute(strSQL, False)

            MsgBox("祝日データの修正が完了しました。", vbOKOnly, "祝日変更プログラム")

            If PF_CheckCollectKind(DBSV) = True Then
                GS_OkOnlyBranezaInfoMSG("祭日休配を設定している顧客の確認が必要です。")
            End If

        Catch ex As Exception
            ' Any failure in the updates or in the check lands here, skipping every later
            ' statement.
            MsgBox("エラーが発生しました。" & vbCrLf & "サンプルソフトまでご連絡ください。", vbOKOnly, "祝日変更プログラム")
        End Try
        DBSV.GS_DBClose()

    End Sub

    ''' <summary>
    ''' Returns True when at least one live row still carries the forward tool's PCNAME; a failed
    ''' reader or any error leaves False.
    ''' </summary>
    Private Function PF_CheckHoliday(clsDBInfo As clsDB) As Boolean
        PF_CheckHoliday = False

        Dim strSQL As String = ""
        Dim OdbcDR As OdbcDataReader = Nothing

        On Error GoTo ExitSub

        strSQL = "" & _
          "SELECT PCName From MstHoliday Where DEL_FLG = 0 And PCName = 'UpdateHoliday2020_Tool'"

        '実行
        If clsDBInfo.GF_DBReader(strSQL, OdbcDR, CType(-1, CommandBehavior)) = False Then
            GoTo ExitSub
        End If

        '残っている場合
        If OdbcDR.Read = True Then
            PF_CheckHoliday = True
        End If

        '読込の終了
        clsDBInfo.GS_DRClose(OdbcDR)

ExitSub:


    End Function

    ''' <summary>
    ''' Returns True on the first distinct (ManegementYM, SeikyuSime) pair at or past the threshold;
    ''' an empty result, a reader failure or an error gives False.
    ''' </summary>
    Private Function PF_CheckCollectKind(clsDBInfo As clsDB) As Boolean
        PF_CheckCollectKind = False

        Dim strSQL As String = ""
        Dim OdbcDR As OdbcDataReader = Nothing

        On Error GoTo ExitSub

        strSQL = "" & _
          "SELECT ManegementYM, SeikyuSime From MstCollectKind Where DEL_FLG = 0 "

        ' With descending ManegementYM, any later-month row comes first and ends the loop at once.
        strSQL += " Group By ManegementYM, SeikyuSime Order By ManegementYM Desc, SeikyuSime"

        '実行
        If clsDBInfo.GF_DBReader(strSQL, OdbcDR, CType(-1, CommandBehavior)) = False Then
            GoTo ExitSub
        End If

        Do Until OdbcDR.Read = False
            ' ManegementYM is a six-digit year-month; a threshold-month pair with SeikyuSime 25
            ' passes, one with 15 does not, and any later month passes the next test.
            If 202205 = OdbcDR("ManegementYM") And 20 <= OdbcDR("SeikyuSime") Then    '2022年5月20日締以降
                PF_CheckCollectKind = True
                Exit Do
            ElseIf 202206 <= OdbcDR("ManegementYM") Then '2022年6月以降
                PF_CheckCollectKind = True
                Exit Do
            End If

        Loop

        '読込の終了
        clsDBInfo.GS_DRClose(OdbcDR)

ExitSub:
        ' Closes the reader when an error skipped the normal close; the IsClosed test prevents a
        ' second close.
        If OdbcDR IsNot Nothing AndAlso Not OdbcDR.IsClosed Then clsDBInfo.GS_DRClose(OdbcDR)

    End Function

    ''' <summary>
    ''' Appends fixed contact lines to the caller's text and returns the button chosen in the
    ''' single-OK information box.
    ''' </summary>
    Public Function GS_OkOnlyBranezaInfoMSG(ByVal strMsg As String) As MsgBoxResult
        '連絡先情報を表示する
        strMsg = strMsg + vbCrLf
        strMsg = strMsg + "株式会社サンプルソフトまでご連絡下さい。" + vbCrLf
        strMsg = strMsg + "電話番号：03-0000-0000" + vbCrLf
        strMsg = strMsg + "FAX番号 ：03-0000-0001"
        GS_OkOnlyBranezaInfoMSG = MsgBox(strMsg, vbInformation + vbOKOnly, "祝日変更プログラム")
    End Function

End Module
