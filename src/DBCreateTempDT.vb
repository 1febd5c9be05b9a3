' Creates uniquely named scratch tables from a caller's query and drops them again, over either
' SqlClient or OLE DB connections. GetTempTableNameByDateTime builds the name. The two
' Get…TempDTName functions wrap the query in a SELECT … INTO that name, run it through DBSQLTool
' or DBOLETool on the caller's connection and transaction, and return the name. The caller then
' queries that table and passes the same name to the matching Drop… routine.
Imports System.Reflection.Assembly

Imports System.Security.Cryptography
Imports System.Text

Public Class DBCreateTempDT
    Public Shared Function GetTempTableNameByDateTime(Optional parInitDTName As String = Nothing) As String
        ' Concatenating with "" turns Nothing into an empty string, so both Nothing and "" fall
        ' back to the "##" prefix, which in SQL Server marks a global temporary table.
        If "" & parInitDTName = "" Then parInitDTName = "##MyTmpDT"
        ' The suffix is an underscore plus 21 digits, down to ten-millionths of a second, so the
        ' default prefix gives a 31-character name; two calls reading the same clock value get the
        ' same name.
        Return parInitDTName & Format(Date.Now, "_yyyyMMddHHmmssfffffff")
    End Function
    '-- 以臨時SqlDB Table 方式建立中間數據表 
    Public Shared Function GetSqlTempDTName(parSqlTxt As String, Optional parInitDTName As String = Nothing, Optional parAddIdentityColFlag As Boolean = False, Optional parOrderTxt As String = Nothing,
                                            Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        '-- 建立臨時DataBase 
        Dim mySqlTxt = New StringBuilder
        Dim myTableName As String = GetTempTableNameByDateTime(parInitDTName)
        ' SQL Server caps temporary table names at 116 characters; the suffix is cut first, so a
        ' prefix longer than 94 characters loses timestamp digits.
        If myTableName.StartsWith("#") AndAlso myTableName.Length > 116 Then
            myTableName = Left(myTableName, 116)
        End If

        mySqlTxt.Append("Select " & vbNewLine)
        If parAddIdentityColFlag Then
            ' IDENTITY(int,1,1) is allowed only in SELECT … INTO; it numbers the inserted rows
            ' from 1 in a column named DataNo.
            mySqlTxt.Append("IDENTITY(int,1,1) As DataNo, ")
        End If
        ' The caller's query becomes the derived table DS, so each of its columns needs a unique
        ' name, which becomes a column of the new table.
        mySqlTxt.Append("  * Into " & myTableName & " From  (" & vbNewLine & parSqlTxt & vbNewLine & ") DS " & vbNewLine)
        mySqlTxt.Append(" Order By ")
        ' Comparing a string with Nothing also matches "", so both fall back to ordinal 1, the
        ' first select-list column, keeping the Order By clause complete.
        If parOrderTxt <> Nothing Then
            mySqlTxt.Append(parOrderTxt)
        Else
            mySqlTxt.Append(" 1 ")
        End If

        Try
            Call DBSQLTool.GetDBExec(mySqlTxt.ToString, parParams, parSqlCn, parSqlTrans)
            Return myTableName
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '-- 以臨時OleDB Table 方式建立中間數據表 
    Public Shared Function GetOleTempDTName(parSqlTxt As String, Optional parInitDTName As String = Nothing, Optional parAddIdentityColFlag As Boolean = False, Optional parOrderTxt As String = Nothing,
                                            Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing, Optional ByRef parOleCn As OleDb.OleDbConnection = Nothing, Optional ByRef parOleTrans As OleDb.OleDbTransaction = Nothing) As String
        '-- 建立臨時DataBase 
        Dim mySqlTxt = New StringBuilder
        Dim myTableName As String = GetTempTableNameByDateTime(parInitDTName)
        If myTableName.StartsWith("#") AndAlso myTableName.Length > 116 Then
            myTableName = Left(myTableName, 116)
        End If

        mySqlTxt.Append("Select " & vbNewLine)
        If parAddIdentityColFlag Then
            mySqlTxt.Append("IDENTITY(int,1,1) As DataNo, ")
        End If
        mySqlTxt.Append(" * Into " & myTableName & " From  (" & vbNewLine & parSqlTxt & vbNewLine & ") DS " & vbNewLine)
        mySqlTxt.Append(" Order By ")
        If parOrderTxt <> Nothing Then
            mySqlTxt.Append(parOrderTxt)
        Else
            mySqlTxt.Append(" 1 ")
        End If

        Try
            Call DBOLETool.GetDBExec(mySqlTxt.ToString, parParams, parOleCn, parOleTrans)
            Return myTableName
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '-- 刪除在 SqlDB 的臨時中間數據表
    Public Shared Sub DropSqlTempTable(parSqlTableName As String, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' The name is concatenated unquoted, so it must be the exact string a Get…TempDTName call
        ' returned.
        Dim mySqlTxt As String = " Drop Table " & parSqlTableName
        Try
            Call DBSQLTool.GetDBExec(mySqlTxt, Nothing, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    '-- 刪除在 OleDB 的臨時中間數據表
    Public Shared Sub DropOleTempTable(parSqlTableName As String, Optional ByRef parOleCn As OleDb.OleDbConnection = Nothing, Optional ByRef parOleTrans As OleDb.OleDbTransaction = Nothing)
        Dim mySqlTxt As String = " Drop Table " & parSqlTableName
        Try
            Call DBOLETool.GetDBExec(mySqlTxt, parOleCn, parOleTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    '--------------------------------------------------------------------------
End Class
