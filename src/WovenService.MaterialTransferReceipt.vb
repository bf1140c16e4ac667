Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Web
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " MaterialTransferReceipt "

    <WebMethod(Description:="MaterialTransferReceipt Save")> _
       Public Function MaterialTransferReceiptSave(ByVal xmlDoc As XmlDocument) As String
        Dim dsDataSet As New DataSet
        Dim DtDataTable As DataTable
        Dim sqlCmd As SqlClient.SqlCommand
        Dim i As Integer
        Dim Id As Long
        Dim HeaderRowIndex As Long
        Dim param As New SqlClient.SqlParameter
        ' The XML is converted before the Try, so a conversion error is not turned into a returned
        ' message.
        dsDataSet = cnvtToDs(xmlDoc)
        Try
            Call MakeConnect()
            ' All four steps share this one transaction, and it is committed only once at the end.
            sqlTran = SqlCon.BeginTransaction()
            If dsDataSet.Tables.Count <> 0 Then

                sqlCmd = New SqlCommand
                param = New SqlParameter
                With sqlCmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_Material_TransRec_Save"
                    .Transaction = sqlTran
                End With
                Dim mRow As DataRow
                ' HeaderRowIndex keeps its default of 0, so the first header row is used.
                mRow = dsDataSet.Tables("TBS_Material_TransRec_Header").Rows(HeaderRowIndex)

                param = sqlCmd.Parameters.Add("@Branch_Id", Val(mRow("Branch_Id")))
                param = sqlCmd.Parameters.Add("@FromBranch_Id", Val(mRow("FromBranch_Id")))
                Dim Warehouse As Long
                ' The source branch id is kept as Warehouse and sent as @WareHouseId in both
                ' serial-number steps. The header's own WareHouse_Id is passed only to the header
                ' procedure.
                Warehouse = Val(mRow("FromBranch_Id"))
                param = sqlCmd.Parameters.Add("@Tr_Date", Trim(mRow("Tr_Date")))
                param = sqlCmd.Parameters.Add("@MTR_No", Val(mRow("MTR_No")))
                param = sqlCmd.Parameters.Add("@Mtr_Date", Trim(mRow("Mtr_Date")))
                param = sqlCmd.Parameters.Add("@Remarks", Trim(mRow("Remarks")))
                param = sqlCmd.Parameters.Add("@Fiscal_Year", Trim(mRow("Fiscal_Year")))
                param = sqlCmd.Parameters.Add("@Company_Id", Val(mRow("Company_Id")))
                param = sqlCmd.Parameters.Add("@Created_by", Val(mRow("Created_by")))
                param = sqlCmd.Parameters.Add("@Created_on", Trim(mRow("Created_on")))
                param = sqlCmd.Parameters.Add("@Modified_by", Val(mRow("Modified_by")))
                param = sqlCmd.Parameters.Add("@Modified_on", Trim(mRow("Modified_on")))
                param = sqlCmd.Parameters.Add("@WareHouse_Id", Val(mRow("WareHouse_Id")))
                param = sqlCmd.Parameters.Add("@OpType", Trim(mRow("OpType")))
                param = sqlCmd.Parameters.Add("@Return_Id", Val(mRow("Return_Id")))

                ' @Mt_Return_Id must stay the last header parameter. Each Add reassigns param, and
                ' the InputOutput and Int32 settings below apply to whichever parameter was added
                ' last.
                param = sqlCmd.Parameters.Add("@Mt_Return_Id", Val(mRow("Mt_Return_Id")))

                param.Direction = ParameterDirection.InputOutput
                param.DbType = DbType.Int32
                sqlCmd.ExecuteNonQuery()

                If Trim(mRow("OpType")) = "New" Then
                    Id = param.Value
                Else
                    Id = Val(mRow("Mt_Return_Id"))
                End If
                mRow = Nothing

                Try

                    ' If the request has no TBS_Material_TransRec_Detail table, Tables returns
                    ' Nothing and the Rows access throws NullReferenceException. The empty Catch
                    ' then skips the details, and the transaction goes on.
                    If dsDataSet.Tables("TBS_Material_TransRec_Detail").Rows.Count <> 0 Then

                        DtDataTable = dsDataSet.Tables("TBS_Material_TransRec_Detail")
                        For i = 0 To DtDataTable.Rows.Count - 1

                            sqlCmd = New SqlCommand
                            param = New SqlParameter
                            With sqlCmd
                                .Connection = SqlCon
                                .CommandText = "USP_Matarial_TransRec_Details"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            ' Every detail row is tied to the header id obtained above, not to any
                            ' id carried in the row itself.
                            param = sqlCmd.Parameters.Add("@Mt_Return_Id", Val(Id))
                            param = sqlCmd.Parameters.Add("@Product_Id", Val(DtDataTable.Rows(i)("Product_Id")))
                            param = sqlCmd.Parameters.Add("@UOM_Id", Val(DtDataTable.Rows(i)("UOM_Id")))
                            param = sqlCmd.Parameters.Add("@Snd_UOM", Val(DtDataTable.Rows(i)("Snd_UOM")))
                            param = sqlCmd.Parameters.Add("@ReceiveQty", Val(DtDataTable.Rows(i)("ReceiveQty")))

                            param = sqlCmd.Parameters.Add("@PriReceiveQty", Val(DtDataTable.Rows(i)("PriReceiveQty")))
                            param = sqlCmd.Parameters.Add("@ConQty", Val(DtDataTable.Rows(i)("ConQty")))
                            param = sqlCmd.Parameters.Add("@QtyMisMatch", Trim(DtDataTable.Rows(i)("QtyMisMatch")))
                            param = sqlCmd.Parameters.Add("@Remarks", Trim(DtDataTable.Rows(i)("Remarks")))
                            param = sqlCmd.Parameters.Add("@Act_UOM", Val(DtDataTable.Rows(i)("Act_UOM")))
                            param = sqlCmd.Parameters.Add("@Act_StockQty", Val(DtDataTable.Rows(i)("Act_StockQty")))
                            param = sqlCmd.Parameters.Add("@ActTransQty", Val(DtDataTable.Rows(i)("ActTransQty")))
                            param = sqlCmd.Parameters.Add("@ActRecQty", Val(DtDataTable.Rows(i)("ActRecQty")))

                            param = sqlCmd.Parameters.Add("@OpType", Trim(DtDataTable.Rows(i)("OpType")))

                            sqlCmd.ExecuteNonQuery()

                        Next
                        DtDataTable = Nothing
                    End If
                Catch ex As NullReferenceException
                End Try
                Try
                    ' Serial removals run before serial saves in the same transaction. Each
                    ' removal uses the source branch as its warehouse and takes the branch id from
                    ' its own row.
                    If dsDataSet.Tables("Tbl_serial_delete").Rows.Count <> 0 Then
                        DtDataTable = dsDataSet.Tables("Tbl_serial_delete")
                        For i = 0 To DtDataTable.Rows.Count - 1
                            sqlCmd = New SqlCommand
                            param = New SqlParameter
                            With sqlCmd
                                .Connection = SqlCon
                                .CommandText = "USP_MatTransferRec_DELETE"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With

                            param = sqlCmd.Parameters.Add("@SerialId", Val(DtDataTable.Rows(i)("SerialId")))
                            param = sqlCmd.Parameters.Add("@ProductId", Val(DtDataTable.Rows(i)("ProductId")))
                            param = sqlCmd.Parameters.Add("@WareHouseId", Val(Warehouse))
                            param = sqlCmd.Parameters.Add("@BranchId", Val(DtDataTable.Rows(i)("BranchId")))

                            sqlCmd.ExecuteNonQuery()

                        Next
                        DtDataTable = Nothing
                    End If
                Catch ex As NullReferenceException
                End Try

                ' When the header's OpType is "Delete", serials are only removed and the
                ' serial-save step is skipped.
                If dsDataSet.Tables("TBS_Material_TransRec_Header").Rows(0)("OpType") <> "Delete" Then
                    Try
                        If dsDataSet.Tables("TblSerialNoHdr").Rows.Count <> 0 Then
                            DtDataTable = dsDataSet.Tables("TblSerialNoHdr")
                            For i = 0 To DtDataTable.Rows.Count - 1
                                sqlCmd = New SqlCommand
                                param = New SqlParameter
                                With sqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "Usp_MatTransferRec_save"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                ' Each saved serial is linked to the receipt id, together with the
                                ' source-branch warehouse.
                                param = sqlCmd.Parameters.Add("@Mt_Return_Id", Val(Id))

                                param = sqlCmd.Parameters.Add("@SerialId", Val(DtDataTable.Rows(i)("SerialId")))
                                param = sqlCmd.Parameters.Add("@ProductId", Val(DtDataTable.Rows(i)("ProductId")))
                                param = sqlCmd.Parameters.Add("@WareHouseId", Val(Warehouse))
                                param = sqlCmd.Parameters.Add("@BranchId", Val(DtDataTable.Rows(i)("BranchId")))

                                sqlCmd.ExecuteNonQuery()

                            Next
                            DtDataTable = Nothing
                        End If
                    Catch ex As NullReferenceException
                    End Try
                End If
            End If

            ' Because the commit comes after every step, a SqlException in any step rolls back the
            ' header, the details and all serial changes together.
            sqlTran.Commit()
            Return Id
        Catch sqlex As SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return sqlex.Message
        Finally
            sqlCmd = Nothing
            param = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function

#End Region

End Class
