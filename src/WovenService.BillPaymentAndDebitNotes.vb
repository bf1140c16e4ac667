Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web
Imports System.Web.Script.Services
Imports System.IO.Stream
Imports System.Drawing.Imaging
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Net.Mail
Imports System.Web.Mail
Imports System.Math

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Bill Payment Save"

    ''' <summary>
    ''' Deletes one bill payment through USP_BILL_PAYMENT_DELETE in its own transaction. On success
    ''' no result is assigned, so the caller receives Nothing. When the procedure raises a
    ''' SqlException, the transaction is rolled back and the error message is returned, so an empty
    ''' result means success.
    ''' </summary>
    <WebMethod()>
    Public Function BillPaymentDelete(ByVal Bill_Payment_Id As Int64) As String

        Dim sqlComm As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter

        Try

            MakeConnect()

            ' SqlCon and sqlTran are class members, not locals. MakeConnect must therefore run
            ' first so that SqlCon is ready when the transaction is started on it.
            sqlTran = SqlCon.BeginTransaction

            sqlComm = New SqlCommand
            sqlParam = New SqlParameter

            With sqlComm
                .Connection = SqlCon
                .CommandText = "USP_BILL_PAYMENT_DELETE"
                .CommandType = Data.CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' Val turns the Int64 id into a Double, and that Double becomes the parameter value.
            sqlParam = sqlComm.Parameters.Add("@Bill_Payment_Id", Val(Bill_Payment_Id))
            SqlDataAdap = New SqlDataAdapter(sqlComm)
            sqlComm.ExecuteNonQuery()
            sqlTran.Commit()

        Catch ex As SqlException
            sqlTran.Rollback()
            BillPaymentDelete = ex.Message
            Exit Function

        Finally
            sqlParam = Nothing
            sqlComm = Nothing
            ' On every path, after commit or rollback alike, the shared sqlTran field is cleared
            ' and DisposeConnect is called.
            sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region
#Region "DebitNoteSave"

    ''' <summary>
    ''' Saves a debit note header and its detail lines in one transaction. cnvtToDs turns the XML
    ''' into a DataSet with tables TBS_Debit_Note_Header and TBS_Debit_Note_Detail. Returns the note
    ''' id as text, or the SqlException message after a rollback. If the DataSet has no tables, the
    ''' empty transaction is committed and "0" is returned.
    ''' </summary>
    <WebMethod(Description:="Debit Note Save")>
    Public Function DebitNoteSave(ByVal xmlDoc As XmlDocument) As String
        Dim i, Debit_Note_Id As Int64
        Dim j As Integer
        Dim sqlComm As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter
        Dim dsSave As New DataSet
        dsSave = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            If dsSave.Tables.Count <> 0 Then

                sqlComm = New SqlCommand
                sqlParam = New SqlParameter

                With sqlComm
                    .Connection = SqlCon
                    .CommandType = Data.CommandType.StoredProcedure
                    .CommandText = "USP_Debit_Note_Header_Save"
                    .Transaction = sqlTran
                End With

                ' i is declared but never assigned, so it stays 0 and only the first header row is
                ' saved.
                With dsSave.Tables("TBS_Debit_Note_Header").Rows(i)
                    sqlParam = sqlComm.Parameters.Add("@Debit_Note_No", Val(.Item("Debit_Note_No")))
                    sqlParam = sqlComm.Parameters.Add("@Debit_Note_Date", Trim(.Item("Debit_Note_Date")))
                    sqlParam = sqlComm.Parameters.Add("@Company_Id", Val(.Item("Company_Id")))
                    sqlParam = sqlComm.Parameters.Add("@Supplier_Id", Val(.Item("Supplier_Id")))
                    sqlParam = sqlComm.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    sqlParam = sqlComm.Parameters.Add("@Branch_Id", Val(.Item("Branch_Id")))
                    sqlParam = sqlComm.Parameters.Add("@Created_by", Val(.Item("Created_by")))
                    sqlParam = sqlComm.Parameters.Add("@Created_on", Trim(.Item("Created_on")))
                    sqlParam = sqlComm.Parameters.Add("@Modified_by", Val(.Item("Modified_by")))
                    sqlParam = sqlComm.Parameters.Add("@Approve", Trim(.Item("Approve")))
                    sqlParam = sqlComm.Parameters.Add("@ApproveDate", Trim(.Item("ApproveDate")))
                    sqlParam = sqlComm.Parameters.Add("@Approve_By", Val(.Item("Approve_By")))
                    sqlParam = sqlComm.Parameters.Add("@Modified_on", Trim(.Item("Modified_on")))
                    sqlParam = sqlComm.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' This must be the last parameter added, because sqlParam then refers to it.
                    ' The next two lines make it InputOutput Int64 so the procedure can hand back
                    ' the id it assigns.
                    sqlParam = sqlComm.Parameters.Add("@Debit_Note_Id", Val(.Item("Debit_Note_Id")))
                    sqlParam.Direction = Data.ParameterDirection.InputOutput
                    sqlParam.DbType = DbType.Int64

                    sqlComm.ExecuteNonQuery()

                    ' For OpType "New" the id comes from the output parameter. Any other OpType,
                    ' compared case-sensitively after Trim, keeps the id posted by the client.
                    ' Example: a new note posted with Debit_Note_Id 0 returns the id the procedure
                    ' wrote, while an edit posted with 15 returns 15.
                    If Trim(.Item("OpType")) = "New" Then
                        Debit_Note_Id = sqlParam.Value
                    Else
                        Debit_Note_Id = Val(.Item("Debit_Note_Id"))
                    End If
                End With

                Try
                    ' When the XML carries no detail table, Tables returns Nothing and .Rows
                    ' throws a NullReferenceException. The empty handler below swallows it, so a
                    ' header-only save still commits.
                    If dsSave.Tables("TBS_Debit_Note_Detail").Rows.Count <> 0 Then
                        With dsSave.Tables("TBS_Debit_Note_Detail")
                            For j = 0 To .Rows.Count - 1
                                sqlComm = New SqlCommand
                                sqlParam = New SqlParameter

                                With sqlComm
                                    .Connection = SqlCon
                                    .CommandText = "USP_Debit_Note_Detail_Save"
                                    .CommandType = Data.CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                ' Every detail row is linked to the header id resolved above, so
                                ' each line of a new note gets the freshly assigned id.
                                sqlParam = sqlComm.Parameters.Add("@Debit_Note_Id", Val(Debit_Note_Id))
                                sqlParam = sqlComm.Parameters.Add("@PO_Receipt_Id", Val(.Rows(j).Item("PO_Receipt_Id")))
                                sqlParam = sqlComm.Parameters.Add("@Narration", Trim(.Rows(j).Item("Narration")))
                                ' The amount is parsed with Val and then formatted as text with
                                ' Gen_Roundoff_Format, so the procedure receives a string shaped
                                ' by that format rather than the raw number.
                                sqlParam = sqlComm.Parameters.Add("@Debit_Note_Amount", Format(Val(.Rows(j).Item("Debit_Note_Amount")), Gen_Roundoff_Format))
                                sqlParam = sqlComm.Parameters.Add("@OpType", Trim(.Rows(j).Item("OpType")))

                                sqlComm.ExecuteNonQuery()
                            Next
                        End With
                    End If

                Catch exp As System.NullReferenceException

                End Try

            End If
            sqlTran.Commit()
            ' Debit_Note_Id is an Int64 returned from a String function, so it is converted to
            ' decimal text; for example, 57 becomes "57".
            Return Debit_Note_Id

        Catch exp As SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            sqlComm = Nothing
            sqlParam = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Deletes one debit note through USP_DEBIT_NOTE_DELETE in a transaction. Success leaves the
    ''' result as Nothing, and a SqlException yields its message after rollback.
    ''' </summary>
    <WebMethod()>
    Public Function DebitNoteDelete(ByVal Debit_Note_Id As Int64) As String

        Dim sqlComm As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter

        Try

            MakeConnect()

            sqlTran = SqlCon.BeginTransaction

            sqlComm = New SqlCommand
            sqlParam = New SqlParameter

            With sqlComm
                .Connection = SqlCon
                .CommandText = "USP_DEBIT_NOTE_DELETE"
                .CommandType = Data.CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            sqlParam = sqlComm.Parameters.Add("@Debit_Note_Id", Val(Debit_Note_Id))
            SqlDataAdap = New SqlDataAdapter(sqlComm)
            sqlComm.ExecuteNonQuery()
            sqlTran.Commit()

        Catch ex As SqlException
            sqlTran.Rollback()
            DebitNoteDelete = ex.Message
            Exit Function

        Finally
            sqlParam = Nothing
            sqlComm = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function

End Class
