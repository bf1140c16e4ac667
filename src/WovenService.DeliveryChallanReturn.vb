Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.Script.Services
Imports System.Web.Services.WebService

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Delivery Chellan Return  "

    ''' <summary>
    ''' Saves one delivery challan return from an XML payload. The header row goes first because its
    ''' id is needed by every detail and serial row. Then come detail rows, serial deletions and,
    ''' unless the header OpType is Delete, serial saves, all on one connection inside one
    ''' transaction. On success it returns the header id as text; on a SqlException it rolls back
    ''' and returns the error message instead, so callers must tell an id from a message.
    ''' </summary>
    <WebMethod(Description:="DC Return Save")> _
    Public Function DCReturnSave(ByVal xmlDoc As XmlDocument) As String
        Dim ds As New DataSet
        ' Tables are looked up by name below. The header table must exist with at least one row,
        ' while the detail and serial tables may be absent.
        ds = cnvtToDs(xmlDoc)
        Dim sqlcmd As SqlCommand
        Dim sqlpara As New SqlParameter
        Dim i As Integer
        Dim DCReturnId As Long
        Try
            MakeConnect()
            ' sqlTran is a shared field of the class, so every command below must be given it
            ' explicitly to run inside this transaction.
            sqlTran = SqlCon.BeginTransaction
            ' With no tables at all nothing is sent, the empty transaction commits and the method
            ' returns 0, the default value of DCReturnId.
            If ds.Tables.Count <> 0 Then
                sqlcmd = New SqlCommand
                sqlpara = New SqlParameter

                With sqlcmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_Delivery_Chellan_Ret_Header_Save"
                    .Transaction = sqlTran
                End With
                ' Only the first header row is read; any further rows are ignored.
                With ds.Tables("TBS_Delivery_Chellan_Ret_Header").Rows(0)
                    sqlpara = sqlcmd.Parameters.Add("@Branch_Id", Val(.Item("Branch_Id")))
                    sqlpara = sqlcmd.Parameters.Add("@Customer_Id", Val(.Item("Customer_Id")))
                    sqlpara = sqlcmd.Parameters.Add("@DRR_No", Val(.Item("DRR_No")))
                    sqlpara = sqlcmd.Parameters.Add("@DRR_Date", Trim(.Item("DRR_Date")))
                    sqlpara = sqlcmd.Parameters.Add("@DC_ID", Val(.Item("DC_ID")))
                    sqlpara = sqlcmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    sqlpara = sqlcmd.Parameters.Add("@Created_by", Val(.Item("Created_by")))
                    sqlpara = sqlcmd.Parameters.Add("@Created_on", Trim(.Item("Created_on")))
                    sqlpara = sqlcmd.Parameters.Add("@Modified_by", Val(.Item("Modified_by")))
                    sqlpara = sqlcmd.Parameters.Add("@Modified_on", Trim(.Item("Modified_on")))
                    sqlpara = sqlcmd.Parameters.Add("@Fiscal_Year", Trim(.Item("Fiscal_Year")))
                    sqlpara = sqlcmd.Parameters.Add("@Company_Id", Val(.Item("Company_Id")))
                    sqlpara = sqlcmd.Parameters.Add("@WareHouse_Id", Val(.Item("WareHouse_Id")))
                    sqlpara = sqlcmd.Parameters.Add("@OpType", Trim(.Item("OpType")))

                    ' Added last so that sqlpara still points at it when its direction and type
                    ' are set below, letting the procedure write an id back into it.
                    sqlpara = sqlcmd.Parameters.Add("@DCReturn_Id", Val(.Item("DCReturn_Id")))
                    sqlpara.Direction = ParameterDirection.InputOutput
                    sqlpara.DbType = DbType.Int32

                    sqlcmd.ExecuteNonQuery()

                    ' For OpType New the id is read from the InputOutput parameter after
                    ' execution, e.g. a row sent with 0 yields whatever key the procedure wrote
                    ' back, such as 57. For any other OpType the id sent in the row is reused.
                    If Trim(.Item("OpType")) = "New" Then
                        DCReturnId = sqlpara.Value
                    Else
                        DCReturnId = Val(.Item("DCReturn_Id"))
                    End If
                End With

                ' If the XML has no detail table, the lookup yields Nothing and .Rows throws
                ' NullReferenceException. The empty handler swallows it, so the save carries on
                ' without details.
                Try
                    If ds.Tables("TBS_Delivery_Chellan_Ret_Detail").Rows.Count <> 0 Then
                        With ds.Tables("TBS_Delivery_Chellan_Ret_Detail")
                            For i = 0 To .Rows.Count - 1

                                sqlcmd = New SqlCommand
                                sqlpara = New SqlParameter
                                sqlcmd.Connection = SqlCon
                                sqlcmd.CommandText = "USP_Delivery_Chellan_Ret_Detail_Save"
                                sqlcmd.CommandType = CommandType.StoredProcedure
                                sqlcmd.Transaction = sqlTran

                                ' Each detail row carries its own OpType, passed unchanged, and is
                                ' linked to the header through DCReturnId rather than through any
                                ' id in the row.
                                sqlpara = sqlcmd.Parameters.Add("@DCReturn_Detail_Id", Val(.Rows(i).Item("DCReturn_Detail_Id")))
                                sqlpara = sqlcmd.Parameters.Add("@DCReturn_Id", Val(DCReturnId))
                                sqlpara = sqlcmd.Parameters.Add("@Product_ID", Val(.Rows(i).Item("Product_ID")))
                                sqlpara = sqlcmd.Parameters.Add("@Receive_Qty", Val(.Rows(i).Item("Receive_Qty")))
                                sqlpara = sqlcmd.Parameters.Add("@Remarks", Trim(.Rows(i).Item("Remarks")))
                                sqlpara = sqlcmd.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                                sqlcmd.ExecuteNonQuery()

                            Next
                        End With

                    End If
                Catch ex As NullReferenceException
                End Try
                ' Serial deletions are sent before any serial saves, inside the same transaction.
                ' A missing Tbl_serial_delete table is skipped the same way as a missing detail
                ' table.
                Try
                    If ds.Tables("Tbl_serial_delete").Rows.Count <> 0 Then
                        With ds.Tables("Tbl_serial_delete")
                            For i = 0 To .Rows.Count - 1
                                sqlcmd = New SqlCommand
                                sqlpara = New SqlParameter
                                sqlcmd.Connection = SqlCon
                                sqlcmd.CommandText = "USP_DCReturn_SERIAL_DELETE"
                                sqlcmd.CommandType = CommandType.StoredProcedure
                                sqlcmd.Transaction = sqlTran
                                sqlpara = sqlcmd.Parameters.Add("@DCReturnId", Val(DCReturnId))
                                sqlpara = sqlcmd.Parameters.Add("@SerialId", Val(.Rows(i).Item("SerialId")))
                                sqlpara = sqlcmd.Parameters.Add("@ProductId", Val(.Rows(i).Item("ProductId")))
                                sqlpara = sqlcmd.Parameters.Add("@BranchId", Val(.Rows(i).Item("BranchId")))
                                sqlcmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try
                ' Serial saves are skipped when the header OpType is Delete; the deletions above
                ' still run in that case.
                If ds.Tables("TBS_Delivery_Chellan_Ret_Header").Rows(0)("OpType") <> "Delete" Then
                    Try
                        If ds.Tables("TblSerialNoHdr").Rows.Count <> 0 Then

                            With ds.Tables("TblSerialNoHdr")

                                For i = 0 To .Rows.Count - 1
                                    sqlcmd = New SqlCommand
                                    sqlpara = New SqlParameter

                                    sqlcmd.Connection = SqlCon
                                    sqlcmd.CommandText = "Usp_Serial_DCReturn_save"
                                    sqlcmd.CommandType = CommandType.StoredProcedure
                                    sqlcmd.Transaction = sqlTran


                                    sqlpara = sqlcmd.Parameters.Add("@DCReturnId", Val(DCReturnId))
                                    sqlpara = sqlcmd.Parameters.Add("@SerialId", Val(.Rows(i).Item("SerialId")))
                                    sqlpara = sqlcmd.Parameters.Add("@ProductId", Val(.Rows(i).Item("ProductId")))
                                    sqlpara = sqlcmd.Parameters.Add("@BranchId", Val(.Rows(i).Item("BranchId")))
                                    sqlcmd.ExecuteNonQuery()
                                Next
                            End With
                        End If
                    Catch ex As NullReferenceException
                    End Try
                End If
            End If
            ' Committing here makes the header, detail and serial changes visible together; the
            ' Long id is returned in its string form.
            sqlTran.Commit()
            Return DCReturnId
        Catch ex As SqlException
            ' Rollback discards every command already run in this call. Only SqlException is
            ' handled here; other exceptions leave the method after the Finally block runs.
            sqlTran.Rollback()
            Return ex.Message
        Finally
            sqlcmd = Nothing
            sqlpara = Nothing
            ' Clearing the shared transaction field keeps a later call from reusing a transaction
            ' that has already ended.
            sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region


End Class
