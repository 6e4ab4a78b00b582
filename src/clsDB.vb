''' <summary>
''' The customer's database, reached over ODBC through one data source name.
''' </summary>
Public Class clsDB
    Private Const DSN As String = "ReUpdateHoliday"

    Public LoginID As String
    Public LoginPass As String
    Private OdbcCon As New OdbcConnection

    ''' <summary>
    ''' Opens the connection. Returns False on failure; the connection then stays closed.
    ''' </summary>
    Public Function GF_DBOpen() As Boolean
        Try
            OdbcCon.ConnectionString = "DSN=" & DSN & ";UID=" & LoginID & ";PWD=" & LoginPass
            OdbcCon.Open()
            GF_DBOpen = True
        Catch ex As Exception
            GF_DBOpen = False
        End Try
    End Function

    ''' <summary>
    ''' Runs strSQL. Errors reach the caller. Every caller passes False for blnOption.
    ''' </summary>
    Public Sub GF_DBExecute(ByVal strSQL As String, ByVal blnOption As Boolean)
        Using OdbcCmd As New OdbcCommand(strSQL, OdbcCon)
            OdbcCmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Opens a reader on strSQL into OdbcDR. -1 as cmdBehavior means none given. Any error returns False.
    ''' </summary>
    Public Function GF_DBReader(ByVal strSQL As String, ByRef OdbcDR As OdbcDataReader, ByVal cmdBehavior As CommandBehavior) As Boolean
        Try
            Dim OdbcCmd As New OdbcCommand(strSQL, OdbcCon)
            OdbcDR = If(cmdBehavior = -1, OdbcCmd.ExecuteReader(), OdbcCmd.ExecuteReader(cmdBehavior))
            GF_DBReader = True
        Catch ex As Exception
            GF_DBReader = False
        End Try
    End Function

    Public Sub GS_DRClose(ByRef OdbcDR As OdbcDataReader)
        OdbcDR.Close()
    End Sub

    Public Sub GS_DBClose()
        OdbcCon.Close()
    End Sub
End Class
