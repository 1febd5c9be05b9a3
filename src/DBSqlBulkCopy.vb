' Bulk-loads a DataTable into a SQL Server table through SqlBulkCopy, sending all rows as one
' batch with a 180-second timeout. Both overloads follow the same path: use the caller's
' connection or open one from DBSQLTool, add column mappings, write, then close only a connection
' they opened themselves. They differ only in how source columns are matched to destination
' columns.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports MySql.Data.MySqlClient
Imports System.Xml.XPath
Imports System.Data.SQLite

Public Class DBSqlBulkCopy

    Public Shared Sub InsertData(ByVal parDT As DataTable, ByVal parTableName As String, Optional ByRef parSqlCn As SqlConnection = Nothing)

        ' IsNew records whether this call owns the connection, so the Finally block never closes a
        ' connection the caller passed in.
        Dim IsNew As Boolean = False
        If parSqlCn Is Nothing Then
            ' Because the parameter is ByRef, the caller's variable also receives this new
            ' connection.
            parSqlCn = DBSQLTool.NewCn(Nothing)
            parSqlCn.Open()
            IsNew = True
        End If

        Try
            Using bulkCopy As SqlBulkCopy = New SqlBulkCopy(parSqlCn)
                With bulkCopy
                    .DestinationTableName = parTableName
                    ' With BatchSize set to the row count, every row goes in a single batch.
                    .BatchSize = parDT.Rows.Count
                    .BulkCopyTimeout = 180

                    '------------- 寫入欄位對應 ----------------
                    For Each c As DataColumn In parDT.Columns
                        ' Each source column maps to a destination column of the same name.
                        bulkCopy.ColumnMappings.Add(c.ColumnName, c.ColumnName)
                    Next

                    .WriteToServer(parDT)
                    .Close()

                End With
            End Using

        Catch ex As Exception
            Throw ex
        Finally
            If IsNew Then
                DBSQLTool.CloseCn(parSqlCn)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps columns by name, with each key of parNVCColMapping naming a source column and its value
    ''' naming the destination column; source columns not listed are not copied.
    ''' </summary>
    Public Shared Sub InsertData(ByVal parDT As DataTable, ByVal parTableName As String, ByVal parNVCColMapping As Specialized.NameValueCollection, Optional ByRef parSqlCn As SqlConnection = Nothing)

        Dim IsNew As Boolean = False
        If parSqlCn Is Nothing Then
            parSqlCn = DBSQLTool.NewCn(Nothing)
            parSqlCn.Open()
            IsNew = True
        End If

        Try
            Using bulkCopy As SqlBulkCopy = New SqlBulkCopy(parSqlCn)
                With bulkCopy
                    .DestinationTableName = parTableName
                    .BatchSize = parDT.Rows.Count
                    .BulkCopyTimeout = 180

                    '-------------- 寫入欄位對應 -----------------
                    For Each ColName As String In parNVCColMapping.Keys
                        bulkCopy.ColumnMappings.Add(ColName, parNVCColMapping(ColName))
                    Next

                    .WriteToServer(parDT)
                    .Close()


                End With
            End Using

        Catch ex As Exception
            Throw ex
        Finally
            If IsNew Then
                DBSQLTool.CloseCn(parSqlCn)
            End If
        End Try
    End Sub
End Class
