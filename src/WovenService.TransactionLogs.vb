' Two web methods receive an XmlDocument, turn it into a DataSet with cnvtToDs, and pass rows of
' one named table to a stored procedure inside a single transaction on the shared SqlCon
' connection. Each opens the connection with MakeConnect and keeps the transaction in the
' class-level sqlTran field. It commits when the table has been processed or is absent, and rolls
' back only on a SqlException, whose message becomes the return value. The Finally block clears
' sqlTran and calls DisposeConnect whichever path is taken.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data
Imports System.Xml
Imports System.Xml.XPath
Imports Newtonsoft.Json
Imports System.Math

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Writes one transaction-history record from the first row of TblTransHistory and returns
    ''' Nothing on success or the SQL error text on failure.
    ''' </summary>
    <WebMethod(Description:="Sales Einvoice_Bill Save")> _
       Public Function TransHistroySave(ByVal xmlDoc As XmlDocument) As String
        Dim dsSave As New DataSet
        Dim SqlCmd As SqlCommand
        Dim SqlParameter As New SqlParameter
        dsSave = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If dsSave.Tables.Count <> 0 Then
                Try
                    ' If the XML held no TblTransHistory table, Tables(...) returns Nothing and
                    ' reading .Rows throws the NullReferenceException caught below, so the call
                    ' ends up committing without writing anything.
                    If dsSave.Tables("TblTransHistory").Rows.Count <> 0 Then
                        With dsSave.Tables("TblTransHistory")
                            SqlCmd = New SqlCommand
                            SqlParameter = New SqlParameter
                            SqlCmd.Connection = SqlCon
                            SqlCmd.CommandText = "USPTblTransHistory"
                            SqlCmd.CommandType = CommandType.StoredProcedure
                            SqlCmd.Transaction = sqlTran
                            ' Only Rows(0) is sent and any further rows are ignored. Val turns
                            ' leading numeric text into a Double, so "42" gives 42 and empty or
                            ' non-numeric text gives 0. Trim sends the value as a string with
                            ' outer spaces removed.
                            SqlParameter = SqlCmd.Parameters.Add("@TransId", Val(.Rows(0)("TransId")))
                            SqlParameter = SqlCmd.Parameters.Add("@TransNo", Val(.Rows(0)("TransNo")))
                            SqlParameter = SqlCmd.Parameters.Add("@TranScreen", Trim(.Rows(0)("TranScreen")))
                            SqlParameter = SqlCmd.Parameters.Add("@AgainstTranScr", Trim(.Rows(0)("AgainstTranScr")))
                            SqlParameter = SqlCmd.Parameters.Add("@Optype", Trim(.Rows(0)("Optype")))
                            SqlParameter = SqlCmd.Parameters.Add("@createdate", Trim(.Rows(0)("createdate")))
                            SqlParameter = SqlCmd.Parameters.Add("@createdBy", Trim(.Rows(0)("createdBy")))
                            SqlParameter = SqlCmd.Parameters.Add("@companyid", Trim(.Rows(0)("companyid")))
                            SqlDataAdap = New SqlDataAdapter(SqlCmd)
                            SqlCmd.ExecuteNonQuery()
                        End With
                    End If
                Catch ex As NullReferenceException
                    ' Exit Try leaves only this inner block, so control still falls through to
                    ' Commit.
                    Exit Try
                End Try
            End If
            ' Also reached when the DataSet holds no tables, in which case nothing was executed
            ' and the commit is empty. No Return follows on this path, so the caller receives
            ' Nothing.
            sqlTran.Commit()
        Catch ex As SqlException
            ' Undoes every procedure call made under sqlTran, and the error is returned as text
            ' instead of being raised to the caller.
            sqlTran.Rollback()
            Return ex.Message
        Finally
            SqlCmd = Nothing
            SqlParameter = Nothing
            ' sqlTran is a class-level field, so clearing it keeps a finished transaction from
            ' being reused by a later call.
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function


    ''' <summary>
    ''' Writes every row of tbl_Log_EInv_Eway as an e-invoice or e-way log entry through
    ''' USP_LOG_EINV_EWAY, all within one transaction.
    ''' </summary>
    <WebMethod(Description:="Sales Einvoice_Bill Save")>
Public Function EInvoiceLogSave(xmlDoc As XmlDocument) As String
        Dim dsSave As New DataSet
        Dim SqlCmd As SqlCommand
        Dim SqlParameter As New SqlParameter
        Dim i As Integer
        dsSave = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If dsSave.Tables.Count <> 0 Then
                Try
                    If dsSave.Tables("tbl_Log_EInv_Eway").Rows.Count <> 0 Then
                        With dsSave.Tables("tbl_Log_EInv_Eway")
                            ' A new command is built for each row, but all of them share sqlTran.
                            ' A SqlException on row 3 of 5 therefore rolls back rows 1 and 2 as
                            ' well.
                            For i = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                SqlParameter = New SqlParameter
                                SqlCmd.Connection = SqlCon
                                SqlCmd.CommandText = "USP_LOG_EINV_EWAY"
                                SqlCmd.CommandType = CommandType.StoredProcedure
                                SqlCmd.Transaction = sqlTran
                                ' ReqId, Company_Id, RequestBy and Trans_Id go through Val and
                                ' become Double, with 0 for blank text. The remaining fields are
                                ' sent as trimmed strings.
                                SqlParameter = SqlCmd.Parameters.Add("@ReqId", Val(.Rows(i)("ReqId")))
                                SqlParameter = SqlCmd.Parameters.Add("@RequestUrl", Trim(.Rows(i)("RequestUrl")))
                                SqlParameter = SqlCmd.Parameters.Add("@JsonReq", Trim(.Rows(i)("JsonReq")))
                                SqlParameter = SqlCmd.Parameters.Add("@JsonRes", Trim(.Rows(i)("JsonRes")))
                                SqlParameter = SqlCmd.Parameters.Add("@EType", Trim(.Rows(i)("EType")))
                                SqlParameter = SqlCmd.Parameters.Add("@status_code", Trim(.Rows(i)("status_code")))
                                SqlParameter = SqlCmd.Parameters.Add("@ErrorMessage", Trim(.Rows(i)("ErrorMessage")))
                                SqlParameter = SqlCmd.Parameters.Add("@SuccessMessage", Trim(.Rows(i)("SuccessMessage")))
                                SqlParameter = SqlCmd.Parameters.Add("@Company_Id", Val(.Rows(i)("Company_Id")))
                                SqlParameter = SqlCmd.Parameters.Add("@RequestBy", Val(.Rows(i)("RequestBy")))
                                SqlParameter = SqlCmd.Parameters.Add("@RequestDate", Trim(.Rows(i)("RequestDate")))
                                SqlParameter = SqlCmd.Parameters.Add("@TR_Type", Trim(.Rows(i)("TR_Type")))
                                SqlParameter = SqlCmd.Parameters.Add("@Trans_Id", Val(.Rows(i)("Trans_Id")))
                                SqlParameter = SqlCmd.Parameters.Add("@Optype", Trim(.Rows(i)("Optype")))
                                SqlDataAdap = New SqlDataAdapter(SqlCmd)
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As NullReferenceException
                    ' A NullReferenceException raised partway through the loop also lands here.
                    ' Rows already executed stay in the transaction and are committed, while later
                    ' rows are skipped.
                    Exit Try
                End Try
            End If
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            SqlCmd = Nothing
            SqlParameter = Nothing
            sqlTran = Nothing
            ' Runs after the commit, the rollback or the early return, so the connection is
            ' released on every path.
            DisposeConnect()
        End Try
    End Function

End Class
