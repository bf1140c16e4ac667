Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Xml

Partial Public Class WovenService
    Inherits System.Web.Services.WebService


#Region "Sales FollowUp"

    ''' <summary>
    ''' Saves each row of the TBS_FollowUp_Detail_MST table from the posted XML through
    ''' USP_FollowUp_Save inside one transaction, so either every row commits or a SqlException
    ''' rolls all of them back. A successful call returns Nothing, because the function value is
    ''' assigned only in the SqlException handler, which returns the error message text.
    ''' </summary>
    <WebMethod(Description:="FollowUp")>
    Public Function FollowUpSave(ByVal xmlDoc As XmlDocument, ByVal Photo As Byte()) As String
        Dim SqlCmd As SqlCommand
        Dim Sqlpara As New SqlParameter
        Dim dt1 As System.Data.DataTable

        Dim Cntrow As Integer
        Dim DsXml As New DataSet
        ' cnvtToDs turns the posted XML into a DataSet whose tables are looked up by name below.
        ' It runs before the Try, so a failure here is not turned into a returned message.
        DsXml = cnvtToDs(xmlDoc)
        Try
            ' Each method in these files uses the class-level SqlCon and sqlTran, opening, using
            ' and releasing them within one call. Every command below must carry sqlTran, because
            ' ADO.NET refuses to run a command without it on a connection that has an open local
            ' transaction.
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            ' With no tables at all, nothing is saved, but the empty transaction is still
            ' committed.
            If DsXml.Tables.Count <> 0 Then


                SqlCmd = New SqlCommand
                Sqlpara = New SqlParameter

                ' This inner Try covers a DataSet with no table of this name. Tables(name) then
                ' yields Nothing, reading Rows throws NullReferenceException, and the empty
                ' handler swallows it, so the method commits without saving any row.
                Try
                    If DsXml.Tables("TBS_FollowUp_Detail_MST").Rows.Count <> 0 Then
                        dt1 = DsXml.Tables("TBS_FollowUp_Detail_MST")
                        ' A fresh command is built for each row because AddWithValue appends to
                        ' the parameter collection. Reusing one command would keep the previous
                        ' row's parameters and add a second set under the same names.
                        For Cntrow = 0 To dt1.Rows.Count - 1
                            SqlCmd = New SqlCommand
                            Sqlpara = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                .CommandText = "USP_FollowUp_Save"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            ' Val reads the leading number of the cell's text and yields a Double,
                            ' so "12abc" becomes 12 and an empty string becomes 0. AddWithValue
                            ' therefore types these id parameters from a Double.
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@FOLLOW_UP_ID", Val(dt1.Rows(Cntrow)("FOLLOW_UP_ID")))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@CALL_ID", Val(dt1.Rows(Cntrow)("CALL_ID")))
                            ' CType to String throws InvalidCastException on a DBNull cell, and a
                            ' missing column makes the row indexer throw ArgumentException. Only
                            ' SqlException is caught, so either case ends the call with that
                            ' exception after Finally runs, without a commit.
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@FOLLOW_UP_DATE", Trim(CType(dt1.Rows(Cntrow)("FOLLOW_UP_DATE"), String)))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@FOLLOW_UP_TIME", Trim(CType(dt1.Rows(Cntrow)("FOLLOW_UP_TIME"), String)))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@EVENT_ID", Val(dt1.Rows(Cntrow)("EVENT_ID")))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@STATUS_DESC", Trim(CType(dt1.Rows(Cntrow)("STATUS_DESC"), String)))
                            ' The same Photo bytes are passed with every row in this call, so a
                            ' batch of three follow-ups sends the one image three times.
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@Img", Photo)
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@REMINDER_DATE", Trim(CType(dt1.Rows(Cntrow)("REMINDER_DATE"), String)))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@REMINDER_TIME", Trim(CType(dt1.Rows(Cntrow)("REMINDER_TIME"), String)))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@UPDATED_BY", Val(dt1.Rows(Cntrow)("UPDATED_BY")))

                            ' Optype is passed through after trimming only; what each value does
                            ' is decided inside the stored procedure.
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@Optype", Trim(CType(dt1.Rows(Cntrow)("Optype"), String)))
                            SqlCmd.ExecuteNonQuery()
                        Next Cntrow
                        dt1 = Nothing
                    End If

                Catch ex As System.NullReferenceException
                End Try

            End If

            ' Commit is reached only when no exception occurred, including the swallowed
            ' missing-table case.
            sqlTran.Commit()

        Catch sqlExc As SqlException

            ' Rollback undoes every row already executed in this call, so a failure on row three
            ' also discards rows one and two.
            sqlTran.Rollback()

            FollowUpSave = sqlExc.Message

        Finally

            ' Finally runs on success and on every exception. Clearing sqlTran keeps a finished
            ' transaction out of the shared field for the next call, and DisposeConnect pairs with
            ' the MakeConnect call at the start.
            SqlCmd = Nothing
            Sqlpara = Nothing
            sqlTran = Nothing
            DisposeConnect()

        End Try
    End Function
#End Region

#Region "Termsand Condition"
    ''' <summary>
    ''' Saves one terms-and-conditions header and then its detail lines in a single transaction. The
    ''' header goes first because a new header's id exists only after
    ''' USP_Termsandcondition_Header_Save runs, and every detail row is linked to that id. On
    ''' success the id is returned as text; on a SqlException, the error message is returned
    ''' instead.
    ''' </summary>
    <WebMethod(Description:="TermsandConditionSave")>
    Public Function TermsandConditionSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim Sqlpara As New SqlParameter
        Dim dt1 As System.Data.DataTable

        Dim Cntrow As Integer
        ' l is never assigned, so it stays 0 and only the first header row is read. Any later
        ' header rows are ignored.
        Dim l As Long
        Dim TermsId As Long
        Dim DsXml As New DataSet
        DsXml = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If DsXml.Tables.Count <> 0 Then


                SqlCmd = New SqlCommand
                Sqlpara = New SqlParameter


                With SqlCmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_Termsandcondition_Header_Save "
                    .Transaction = sqlTran
                End With
                ' If the XML has no header table, this line throws NullReferenceException outside
                ' the inner Try. That exception is not caught, so the call ends without a commit.
                With DsXml.Tables("TBS_TermsAndCondition_Header_MST").Rows(l)
                    Sqlpara = SqlCmd.Parameters.AddWithValue("@Company_Id", Val(.Item("Company_Id")))
                    Sqlpara = SqlCmd.Parameters.AddWithValue("@Created_By", Val(.Item("Created_By")))
                    Sqlpara = SqlCmd.Parameters.AddWithValue("@Created_Date", Trim(CType(.Item("Created_Date"), String)))
                    Sqlpara = SqlCmd.Parameters.AddWithValue("@Modify_by", Val(.Item("Modify_by")))
                    Sqlpara = SqlCmd.Parameters.AddWithValue("@Modify_Date", Trim(CType(.Item("Modify_Date"), String)))
                    Sqlpara = SqlCmd.Parameters.AddWithValue("@Inv_Type", Trim(CType(.Item("Inv_Type"), String)))
                    Sqlpara = SqlCmd.Parameters.AddWithValue("@OpType", Trim(CType(.Item("OpType"), String)))
                    ' This parameter is added last, so Sqlpara still refers to it. The next two
                    ' lines make it an InputOutput Int32, letting the procedure write back the id
                    ' it assigned; the Double from Val is sent as Int32 because DbType is
                    ' overridden.
                    Sqlpara = SqlCmd.Parameters.AddWithValue("@TermsAndCondition_Id", Val(.Item("TermsAndCondition_Id")))
                    Sqlpara.Direction = ParameterDirection.InputOutput
                    Sqlpara.DbType = DbType.Int32
                    SqlCmd.ExecuteNonQuery()
                    ' The comparison is an exact match after trimming. For OpType "New" with a
                    ' sent id of 0, if the procedure writes back 57, TermsId becomes 57. For any
                    ' other OpType, the id already in the row is kept and the written-back value
                    ' is ignored.
                    If Trim(CType(.Item("OpType"), String)) = "New" Then
                        TermsId = Sqlpara.Value
                    Else
                        TermsId = Val(.Item("TermsAndCondition_Id"))
                    End If

                End With
                Try
                    ' A missing detail table is swallowed here, as in the follow-up save, so a
                    ' header can be committed with no detail lines.
                    If DsXml.Tables("TBS_TermsAndCondition_Detail_MST").Rows.Count <> 0 Then
                        dt1 = DsXml.Tables("TBS_TermsAndCondition_Detail_MST")
                        For Cntrow = 0 To dt1.Rows.Count - 1
                            SqlCmd = New SqlCommand
                            Sqlpara = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                .CommandText = "USP_TermsAndCondition_Detail_Save1"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With

                            ' Every detail row uses the header id resolved above, not an id of its
                            ' own, so all lines of the batch are linked to the same header: 57 in
                            ' the example.
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@TermsAndCondition_Id", Val(TermsId))

                            Sqlpara = SqlCmd.Parameters.AddWithValue("@Slno", Val(dt1.Rows(Cntrow)("Slno")))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@TermsAndConditions", Trim(CType(dt1.Rows(Cntrow)("TermsAndConditions"), String)))

                            Sqlpara = SqlCmd.Parameters.AddWithValue("@Optype", Trim(CType(dt1.Rows(Cntrow)("Optype"), String)))

                            SqlCmd.ExecuteNonQuery()
                        Next Cntrow
                        dt1 = Nothing
                    End If

                Catch ex As System.NullReferenceException
                End Try

            End If

            ' TermsId is converted to its text form for the String return, for example "57".
            sqlTran.Commit()
            TermsandConditionSave = TermsId

        Catch sqlExc As SqlException

            sqlTran.Rollback()
            TermsandConditionSave = sqlExc.Message


        Finally

            SqlCmd = Nothing
            Sqlpara = Nothing
            sqlTran = Nothing
            DisposeConnect()

        End Try
    End Function
    ''' <summary>
    ''' Runs USP_Termsandcondition_Delete for one id inside its own transaction. Success returns
    ''' Nothing, and a SqlException returns its message.
    ''' </summary>
    <WebMethod(Description:="TermsandConditionDelete")>
    Public Function TermsAndConditionDelete(ByVal TermsAndCondition_Id As Long) As String
        Dim SqlCmd As SqlCommand
        Dim Sqlpara As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            Sqlpara = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "USP_Termsandcondition_Delete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' Val turns the Long into a Double, so the parameter is typed from a Double rather
            ' than a Long.
            Sqlpara = SqlCmd.Parameters.AddWithValue("@TermsAndCondition_Id", Val(TermsAndCondition_Id))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)

            SqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch sqlExc As SqlException

            sqlTran.Rollback()
            TermsAndConditionDelete = sqlExc.Message


        Finally

            Sqlpara = Nothing
            SqlCmd = Nothing
            sqlTran = Nothing
            DisposeConnect()

        End Try
    End Function
    ''' <summary>
    ''' Runs USPAgeSlabDelete for one slab type within one company inside a transaction. Return
    ''' values follow the same pattern as the terms delete: Nothing on success, the message on a
    ''' SqlException.
    ''' </summary>
    <WebMethod(Description:="Ageing slab Delete")>
    Public Function AgeingSlabDelete(ByVal slabType As String, ByVal gblcomp As Double) As String
        Dim SqlCmd As SqlCommand
        Dim Sqlpara As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            Sqlpara = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "USPAgeSlabDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            Sqlpara = SqlCmd.Parameters.AddWithValue("@SlabType", Trim(slabType))
            ' Trim converts the Double to text first, so the company id is sent as a string
            ' parameter, with 3 becoming "3".
            Sqlpara = SqlCmd.Parameters.AddWithValue("@CompanyId", Trim(gblcomp))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)

            SqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch sqlExc As SqlException

            sqlTran.Rollback()
            AgeingSlabDelete = sqlExc.Message


        Finally

            Sqlpara = Nothing
            SqlCmd = Nothing
            sqlTran = Nothing
            DisposeConnect()

        End Try
    End Function
    ''' <summary>
    ''' Replaces a company's uploaded ledger data in one transaction in three stages: a delete for
    ''' the company, one save per uploaded row, then LedgerUpload_Method for the company and year. A
    ''' SqlException in any stage rolls all three back together, so the delete is undone along with
    ''' the saves. Success returns "1", and failure returns the error message.
    ''' </summary>
    <WebMethod(Description:="Ledger Excel Save")>
    Public Function ExcelLedger(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim Sqlpara As New SqlParameter
        Dim dt1 As System.Data.DataTable

        Dim Cntrow As Integer
        ' l stays 0, so the company and year for the delete and for the final call come from the
        ' first uploaded row only. Rows carrying another CompanyId are still saved under their own
        ' id but are not cleared by the delete.
        Dim l As Long
        Dim DsXml As New DataSet
        DsXml = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            SqlCmd = New SqlCommand
            Sqlpara = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "USP_Ledger_ExcelDelete"
                .Transaction = sqlTran
            End With

            ' An empty LedgerUpload table makes Rows(0) throw IndexOutOfRangeException, and a
            ' missing table throws NullReferenceException. Neither is caught, so the Rows.Count
            ' check below only ever sees a non-empty table.
            With DsXml.Tables("LedgerUpload").Rows(l)
                ' Passing a value rather than a SqlDbType binds to the name-and-value overload of
                ' Add, so the parameter is typed from the value, as with AddWithValue.
                Sqlpara = SqlCmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
            End With
            SqlCmd.ExecuteNonQuery()

            If DsXml.Tables("LedgerUpload").Rows.Count <> 0 Then
                dt1 = DsXml.Tables("LedgerUpload")
                For Cntrow = 0 To dt1.Rows.Count - 1
                    SqlCmd = New SqlCommand
                    Sqlpara = New SqlParameter
                    With SqlCmd
                        .Connection = SqlCon
                        .CommandText = "USP_Ledger_ExcelSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With


                    Sqlpara = SqlCmd.Parameters.Add("@CompanyId", Val(dt1.Rows(Cntrow)("CompanyId")))
                    Sqlpara = SqlCmd.Parameters.Add("@FinYr", Trim(CType(dt1.Rows(Cntrow)("FinYr"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@GroupId", Val(dt1.Rows(Cntrow)("GroupId")))
                    Sqlpara = SqlCmd.Parameters.Add("@LedgerCode", Trim(CType(dt1.Rows(Cntrow)("LedgerCode"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@Ledger", Trim(CType(dt1.Rows(Cntrow)("Ledger"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@ContactPerson", Trim(CType(dt1.Rows(Cntrow)("ContactPerson"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@Address1", Trim(CType(dt1.Rows(Cntrow)("Address1"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@Address2", Trim(CType(dt1.Rows(Cntrow)("Address2"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@City", Trim(CType(dt1.Rows(Cntrow)("City"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@State", Trim(CType(dt1.Rows(Cntrow)("State"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@Country", Trim(CType(dt1.Rows(Cntrow)("Country"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@Zip_Code", Trim(CType(dt1.Rows(Cntrow)("Zip_Code"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@Phone", Trim(CType(dt1.Rows(Cntrow)("Phone"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@Area_Code", Trim(CType(dt1.Rows(Cntrow)("Area_Code"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@Fax", Trim(CType(dt1.Rows(Cntrow)("Fax"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@EmailId", Trim(CType(dt1.Rows(Cntrow)("EmailId"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@AccountsMailId", Trim(CType(dt1.Rows(Cntrow)("AccountsMailId"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@PurchaseMailId", Trim(CType(dt1.Rows(Cntrow)("PurchaseMailId"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@GSTNo", Trim(CType(dt1.Rows(Cntrow)("GSTNo"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@Cur_UserId", Val(dt1.Rows(Cntrow)("Cur_UserId")))

                    ' OpeningBal and CreditLimit go through Val, which stops at the first
                    ' character that is not part of a number, so "1,500" is saved as 1.
                    Sqlpara = SqlCmd.Parameters.Add("@OpeningBal", Val(dt1.Rows(Cntrow)("OpeningBal")))
                    Sqlpara = SqlCmd.Parameters.Add("@OpenBalType", Trim(CType(dt1.Rows(Cntrow)("OpenBalType"), String)))
                    Sqlpara = SqlCmd.Parameters.Add("@CreditLimit", Val(dt1.Rows(Cntrow)("CreditLimit")))


                    SqlCmd.ExecuteNonQuery()
                Next Cntrow
                dt1 = Nothing
            End If

            ' The final step runs only after every row is saved, so LedgerUpload_Method runs
            ' inside the same transaction after the whole new upload is in place.
            SqlCmd = New SqlCommand
            Sqlpara = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "LedgerUpload_Method"
                .Transaction = sqlTran
            End With


            With DsXml.Tables("LedgerUpload").Rows(l)
                Sqlpara = SqlCmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                ' Unlike in the per-row save, FinYr is passed through Val here, so only its
                ' leading number is sent; text such as "12-13" arrives as 12.
                Sqlpara = SqlCmd.Parameters.Add("@FinYr", Val(.Item("FinYr")))
            End With
            SqlCmd.ExecuteNonQuery()

            sqlTran.Commit()
            ' The integer 1 is converted to the string "1" for the return value.
            ExcelLedger = 1

        Catch sqlExc As SqlException

            sqlTran.Rollback()
            ExcelLedger = sqlExc.Message

        Finally

            SqlCmd = Nothing
            Sqlpara = Nothing
            sqlTran = Nothing
            DisposeConnect()

        End Try
    End Function
#End Region

#Region "Export Process"
    ''' <summary>
    ''' Follows the same flow as FollowUpSave, but reads TBS_Sales_FOLLOW_UP, calls
    ''' USP_Sales_FollowUp_Save and adds the two Econtact fields for each row. Success likewise
    ''' returns Nothing, and a SqlException returns its message.
    ''' </summary>
    <WebMethod(Description:="FollowUp")>
    Public Function SalesFollowUpSave(ByVal xmlDoc As XmlDocument, ByVal Photo As Byte()) As String
        Dim SqlCmd As SqlCommand
        Dim Sqlpara As New SqlParameter
        Dim dt1 As System.Data.DataTable

        Dim Cntrow As Integer
        Dim DsXml As New DataSet
        DsXml = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If DsXml.Tables.Count <> 0 Then


                SqlCmd = New SqlCommand
                Sqlpara = New SqlParameter

                Try
                    If DsXml.Tables("TBS_Sales_FOLLOW_UP").Rows.Count <> 0 Then
                        dt1 = DsXml.Tables("TBS_Sales_FOLLOW_UP")
                        For Cntrow = 0 To dt1.Rows.Count - 1
                            SqlCmd = New SqlCommand
                            Sqlpara = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                .CommandText = "USP_Sales_FollowUp_Save"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@FOLLOW_UP_ID", Val(dt1.Rows(Cntrow)("FOLLOW_UP_ID")))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@CALL_ID", Val(dt1.Rows(Cntrow)("CALL_ID")))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@FOLLOW_UP_DATE", Trim(CType(dt1.Rows(Cntrow)("FOLLOW_UP_DATE"), String)))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@FOLLOW_UP_TIME", Trim(CType(dt1.Rows(Cntrow)("FOLLOW_UP_TIME"), String)))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@EVENT_ID", Val(dt1.Rows(Cntrow)("EVENT_ID")))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@STATUS_DESC", Trim(CType(dt1.Rows(Cntrow)("STATUS_DESC"), String)))
                            ' As in FollowUpSave, the single Photo argument is passed with every
                            ' row of the batch.
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@Img", Photo)
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@REMINDER_DATE", Trim(CType(dt1.Rows(Cntrow)("REMINDER_DATE"), String)))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@REMINDER_TIME", Trim(CType(dt1.Rows(Cntrow)("REMINDER_TIME"), String)))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@UPDATED_BY", Val(dt1.Rows(Cntrow)("UPDATED_BY")))

                            ' These two columns must exist in every row, since a missing column
                            ' makes the row indexer throw ArgumentException, which is neither
                            ' swallowed nor caught.
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@EcontactPerson", Trim(CType(dt1.Rows(Cntrow)("EcontactPerson"), String)))
                            Sqlpara = SqlCmd.Parameters.AddWithValue("@EcontactNumber", Trim(CType(dt1.Rows(Cntrow)("EcontactNumber"), String)))

                            Sqlpara = SqlCmd.Parameters.AddWithValue("@Optype", Trim(CType(dt1.Rows(Cntrow)("Optype"), String)))
                            SqlCmd.ExecuteNonQuery()
                        Next Cntrow
                        dt1 = Nothing
                    End If

                Catch ex As System.NullReferenceException
                End Try

            End If

            ' An absent TBS_Sales_FOLLOW_UP table still reaches this commit, with nothing saved.
            sqlTran.Commit()

        Catch sqlExc As SqlException

            sqlTran.Rollback()

            SalesFollowUpSave = sqlExc.Message

        Finally

            SqlCmd = Nothing
            Sqlpara = Nothing
            sqlTran = Nothing
            DisposeConnect()

        End Try
    End Function
#End Region

End Class
