Option Compare Text
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.IO
Imports System.Web
Imports System.Net.Mail
Imports System
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Partial Public Class WovenService
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Class-level state shared by the methods of both partial files. SqlCon is the connection used
    ''' by the methods that call MakeConnect, and BeginTransaction is called on it straight after
    ''' MakeConnect, so that call must leave it open. Whichever method runs reassigns these fields,
    ''' so a method must not rely on values an earlier call left in them.
    ''' </summary>
    Public SqlCon As SqlConnection
    ''' <summary>
    ''' Receives the result sets of the retrieval methods before GetXMLDoc turns them into XML. Each
    ''' of those methods assigns a fresh DataSet first, so rows from an earlier call are not carried
    ''' into the next reply.
    ''' </summary>
    Public DS As DataSet
    ''' <summary>
    ''' Replaced with a new adapter around the current command before each Fill into DS.
    ''' </summary>
    Public SqlDataAdap As SqlDataAdapter
    ''' <summary>
    ''' Transaction begun on SqlCon by the methods that call BeginTransaction. SqlClient refuses to
    ''' run a command on a connection with a pending local transaction unless the command's
    ''' Transaction is set to it, so each command in those methods is given this object before it
    ''' runs.
    ''' </summary>
    Public sqlTran As SqlTransaction
    ''' <summary>
    ''' Converts the posted XML with cnvtToDs and calls HPayHolidaysave once per row of the first
    ''' table, all in one transaction. Either every row is written, or a SqlException rolls back the
    ''' rows already sent and its message is returned. On success no value is assigned, so the
    ''' caller receives Nothing. Any other exception skips the Catch and reaches the caller after
    ''' Finally has run.
    ''' </summary>
    <WebMethod(Description:="PayHoliday Save")> _
    Public Function PayHolidaySave(ByVal XmlDoc As XmlDocument) As String
        Dim sqlcmd As New SqlCommand
        Dim sqlParameter As SqlParameter
        Dim dsSave As New DataSet
        Dim intCtr As Integer
        ' Conversion runs before the Try, so an XML failure reaches the caller before any
        ' connection or transaction exists.
        dsSave = cnvtToDs(XmlDoc)
        Try
            MakeConnect()
            ' Started right after MakeConnect and attached to the command below, so each row's
            ' call belongs to it.
            sqlTran = SqlCon.BeginTransaction
            With sqlcmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayHolidaysave"
                .Transaction = sqlTran
            End With

            With dsSave.Tables(0)
                ' A first table with no rows skips the loop; the commit then writes nothing and
                ' the method still returns Nothing.
                For intCtr = 0 To .Rows.Count - 1
                    sqlParameter = New SqlParameter
                    ' Trim turns each cell into a trimmed string, so the String overload of Add
                    ' infers an NVarChar parameter and any conversion, such as of Date, happens in
                    ' the procedure; a Name of " New Year " goes as "New Year".
                    sqlParameter = sqlcmd.Parameters.Add("@Date", Trim(.Rows(intCtr).Item("Date")))
                    sqlParameter = sqlcmd.Parameters.Add("@Name", Trim(.Rows(intCtr).Item("Name")))
                    sqlParameter = sqlcmd.Parameters.Add("@HolidayId", Trim(.Rows(intCtr).Item("HolidayId")))
                    sqlcmd.ExecuteNonQuery()
                    ' Clearing after each execute lets the same command serve the next row;
                    ' without it the second row would add a second @Date, @Name and @HolidayId to
                    ' the command.
                    sqlcmd.Parameters.Clear()
                Next intCtr
            End With
            ' Reached only after every row executed without error.
            sqlTran.Commit()
        Catch sqlExc As SqlException
            sqlTran.Rollback()
            ' Assigning to the function name sets the return value; Exit Function returns it after
            ' Finally has released the connection.
            PayHolidaySave = sqlExc.Message
            Exit Function
        Finally
            ' Runs on success, on a SQL failure and on any other exception, so the connection from
            ' MakeConnect is released on every exit path.
            DisposeConnect()
            sqlcmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs aRepCountryMst with no parameters and fills a fresh DS with whatever result sets it
    ''' returns; the adapter names them Table, Table1 and so on. It releases the connection as soon
    ''' as the data is in memory and returns GetXMLDoc's conversion of DS. A failure in the fill or
    ''' conversion releases the connection and is rethrown, so the caller sees an exception rather
    ''' than a message string.
    ''' </summary>
    <WebMethod(Description:="Country Details to Get")> _
    Public Function RepCountryMst() As XmlDocument
        DS = New DataSet
        Dim sqlcmd As SqlCommand
        ' MakeConnect sits outside the Try, so a failure to connect propagates without the Catch's
        ' DisposeConnect.
        MakeConnect()
        Try
            sqlcmd = New SqlCommand
            With sqlcmd
                .Connection = SqlCon
                .CommandText = "aRepCountryMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(sqlcmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            RepCountryMst = New XmlDocument
            RepCountryMst = GetXMLDoc(DS)
            Return RepCountryMst
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Keeps one entry per ScreenI value in UserDtl.xml, in the bin folder resolved by
    ''' Server.MapPath, and reads only the first row of the first table of the posted DataSet. When
    ''' the file exists, the matching entry's ScreenP and ScreenL are overwritten or a new entry is
    ''' appended, and the whole file is rewritten. When it does not exist, the posted DataSet is
    ''' written as is. No return type or value is set, so the result is Nothing, and the empty Catch
    ''' discards every exception.
    ''' </summary>
    <WebMethod()> _
    Public Function SaveUserdtlsinXml(ByVal ds As DataSet)
        Dim dsUserDtl As New DataSet
        Dim drUserDtl() As DataRow
        Try
            If File.Exists(Server.MapPath("bin") & "\UserDtl.xml") Then
                dsUserDtl.ReadXml(Server.MapPath("bin") & "\UserDtl.xml")
                ' Apostrophes are doubled so the value stays inside the quoted literal of the
                ' Select filter; a ScreenI of Buyer's List becomes ScreenI = 'Buyer''s List'.
                drUserDtl = dsUserDtl.Tables(0).Select(" ScreenI = '" & Replace(Convert.ToString(ds.Tables(0).Rows(0)("ScreenI")), "'", "''") & "'")
                ' Only the first matching row is updated; if the file holds duplicate ScreenI
                ' entries, the others keep their old values.
                If drUserDtl.Length > 0 Then
                    drUserDtl(0)("ScreenP") = ds.Tables(0).Rows(0)("ScreenP")
                    drUserDtl(0)("ScreenL") = ds.Tables(0).Rows(0)("ScreenL")
                Else
                    Dim newRow As DataRow
                    ' NewRow takes the schema of the table read from the file, so the three column
                    ' names must exist there; a missing one throws and the empty Catch drops the
                    ' whole save.
                    newRow = dsUserDtl.Tables(0).NewRow
                    newRow("ScreenI") = ds.Tables(0).Rows(0)("ScreenI")
                    newRow("ScreenP") = ds.Tables(0).Rows(0)("ScreenP")
                    newRow("ScreenL") = ds.Tables(0).Rows(0)("ScreenL")
                    dsUserDtl.Tables(0).Rows.Add(newRow)
                End If
                ' WriteXml with no mode writes data without a schema, so on the next ReadXml the
                ' columns are inferred from the elements again, as strings.
                dsUserDtl.WriteXml(Server.MapPath("bin") & "\UserDtl.xml")
            Else
                ' On the first save the posted DataSet is written whole, including any further
                ' rows or tables, and later calls read it back as the file's table 0.
                ds.WriteXml(Server.MapPath("bin") & "\UserDtl.xml")
            End If
        Catch ex As Exception

        End Try
    End Function
    <WebMethod(Description:="Buyer Save")> _
    Public Function rBuyerSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCmd As SqlCommand
        Dim sqlParameter As New SqlParameter
        Dim ds As New DataSet
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            ' If cnvtToDs produced no tables, the transaction is begun and committed with no
            ' command run, and the caller gets Nothing as on a successful save.
            If ds.Tables.Count <> 0 Then
                sqlCmd = New SqlCommand
                sqlParameter = New SqlParameter

                With sqlCmd
                    .Connection = SqlCon
                    .CommandText = "rBuyerSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only the first row is sent; any further rows in tblBuyerMst are ignored.
                With ds.Tables("tblBuyerMst").Rows(0)
                    sqlParameter = sqlCmd.Parameters.Add("@Buyer", Trim(.Item("Buyer")))
                    sqlParameter = sqlCmd.Parameters.Add("@ShCode", Trim(.Item("ShCode")))
                    sqlParameter = sqlCmd.Parameters.Add("@Addr1", Trim(.Item("Addr1")))
                    sqlParameter = sqlCmd.Parameters.Add("@Addr2", Trim(.Item("Addr2")))
                    sqlParameter = sqlCmd.Parameters.Add("@Addr3", Trim(.Item("Addr3")))
                    sqlParameter = sqlCmd.Parameters.Add("@Area", Trim(.Item("Area")))
                    sqlParameter = sqlCmd.Parameters.Add("@City", Trim(.Item("City")))
                    sqlParameter = sqlCmd.Parameters.Add("@State", Trim(.Item("State")))
                    sqlParameter = sqlCmd.Parameters.Add("@Country", Trim(.Item("Country")))
                    sqlParameter = sqlCmd.Parameters.Add("@Pincode", Trim(.Item("Pincode")))
                    sqlParameter = sqlCmd.Parameters.Add("@Tel", Trim(.Item("Tel")))
                    sqlParameter = sqlCmd.Parameters.Add("@Cell", Trim(.Item("Cell")))
                    sqlParameter = sqlCmd.Parameters.Add("@Fax", Trim(.Item("Fax")))
                    sqlParameter = sqlCmd.Parameters.Add("@Person", Trim(.Item("Person")))
                    sqlParameter = sqlCmd.Parameters.Add("@MailId", Trim(.Item("MailId")))
                    sqlParameter = sqlCmd.Parameters.Add("@WebSite", Trim(.Item("WebSite")))
                    sqlParameter = sqlCmd.Parameters.Add("@STaxNo", Trim(.Item("STaxNo")))
                    sqlParameter = sqlCmd.Parameters.Add("@CTaxNo", Trim(.Item("CTaxNo")))
                    sqlParameter = sqlCmd.Parameters.Add("@AreaCode", Trim(.Item("AreaCode")))
                    sqlParameter = sqlCmd.Parameters.Add("@IACNo", Trim(.Item("IACNo")))
                    sqlParameter = sqlCmd.Parameters.Add("@SBINo", Trim(.Item("SBINo")))
                    sqlParameter = sqlCmd.Parameters.Add("@RegNo", Trim(.Item("RegNo")))
                    ' Val reads the leading number in the string and returns a Double, so these
                    ' parameters are inferred as Float. "12" gives 12, "12abc" gives 12, and an
                    ' empty cell gives 0, so a blank id is sent as 0 rather than null.
                    sqlParameter = sqlCmd.Parameters.Add("@AgentId", Val(.Item("AgentId")))
                    sqlParameter = sqlCmd.Parameters.Add("@ImporterId", Val(.Item("ImporterId")))
                    sqlParameter = sqlCmd.Parameters.Add("@GBuyerId", Val(.Item("GBuyerId")))
                    sqlParameter = sqlCmd.Parameters.Add("@LeadDays", Val(.Item("LeadDays")))
                    sqlParameter = sqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    sqlParameter = sqlCmd.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))
                    ' Add returns the parameter it created, so sqlParameter now refers to
                    ' @BuyerId, the last one added. Only it becomes InputOutput, and setting
                    ' SqlDbType to Int replaces the Float type inferred from Val's Double.
                    sqlParameter.Direction = ParameterDirection.InputOutput
                    sqlParameter.SqlDbType = SqlDbType.Int
                    sqlCmd.ExecuteNonQuery()
                End With
            End If
            sqlTran.Commit()
        Catch sqlExc As SqlException
            sqlTran.Rollback()
            rBuyerSave = sqlExc.Message
            Exit Function
        Finally
            sqlParameter = Nothing
            ' Clears the shared field once this call is over, so it does not keep a finished
            ' transaction.
            sqlTran = Nothing
            sqlCmd = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Runs rBuyerDet for one buyer id, fills a fresh DS, releases the connection and returns
    ''' GetXMLDoc's XML through the function name. The untyped Catch takes any exception, releases
    ''' the connection and rethrows it unchanged.
    ''' </summary>
    <WebMethod(Description:="Buyer Details")> _
    Public Function rBuyerDet(ByVal lngBuyerId As Integer) As XmlDocument
        Dim sqlCmd As SqlCommand
        Dim sqlParameter As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParameter = New SqlParameter

            With sqlCmd
                .Connection = SqlCon
                .CommandText = "rBuyerDet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val on the Integer yields a Double, so 42 is sent as a Float 42 and the procedure
            ' converts it to its own type.
            sqlParameter = sqlCmd.Parameters.Add("@BuyerId", Val(lngBuyerId))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            rBuyerDet = New XmlDocument
            rBuyerDet = GetXMLDoc(DS)
        Catch
            DisposeConnect()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes through rBuyerMstDelete for one id inside its own transaction, running the command
    ''' directly with ExecuteNonQuery. A SqlException rolls back and its message is returned;
    ''' success returns Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function rBuyerMstDelete(ByVal intBuyerId As Integer) As String
        Dim sqlCmd As SqlCommand
        Dim sqlParameter As New SqlParameter
        DS = New DataSet
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            sqlCmd = New SqlCommand
            sqlParameter = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "rBuyerMstDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            sqlParameter = sqlCmd.Parameters.Add("@BuyerId", Val(intBuyerId))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            sqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch sqlExc As SqlException
            sqlTran.Rollback()
            rBuyerMstDelete = sqlExc.Message
            Exit Function
        Finally
            sqlTran = Nothing
            sqlCmd = Nothing
            sqlParameter = Nothing
            DisposeConnect()
        End Try
    End Function
    <WebMethod(Description:="Buyer PortFolio Save")> _
    Public Function bBuyerPortFolioSave(ByVal XmlDoc As XmlDocument, ByVal lngBuyid As Long) As String
        Dim intCtr As Integer
        Dim dsSave As New DataSet("tblBuyerPortFolio")
        Dim strTables As String
        dsSave = cnvtToDs(XmlDoc)
        ' Called before the Try, but the "No Records Found" exit is inside it, so Finally still
        ' releases the connection on that path.
        MakeConnect()
        Try
            If dsSave.Tables.Count = 0 Then
                bBuyerPortFolioSave = "No Records Found"
                Exit Function
            End If
            ' Builds a comma list of table names for the InStr checks below. strTables starts as
            ' Nothing, which & treats as empty, so tables tblBuyerContactDtl and tblBuyerLab give
            ' "tblBuyerContactDtl,tblBuyerLab,".
            For intCtr = 0 To dsSave.Tables.Count - 1
                strTables = strTables & dsSave.Tables(intCtr).ToString & ","
            Next
            ' Begun only after the empty-input check, so "No Records Found" leaves no transaction
            ' open.
            sqlTran = SqlCon.BeginTransaction
            Try
                Dim cmdComm As New SqlCommand
                Dim prmPara As New SqlParameter

                cmdComm.Connection = SqlCon
                cmdComm.Transaction = sqlTran
                cmdComm.CommandType = CommandType.StoredProcedure
                cmdComm.CommandText = "bBuyerPortFolioRet"
                ' lngBuyid is a Long, so this parameter is inferred as BigInt; @Type 'D' selects
                ' the mode the procedure runs in.
                prmPara = cmdComm.Parameters.Add("@BuyerId", lngBuyid)
                prmPara = cmdComm.Parameters.Add("@Type", "D")
                cmdComm.ExecuteNonQuery()
            Catch ex As Exception
                sqlTran.Rollback()
                bBuyerPortFolioSave = ex.Message
                Exit Function
            End Try
            ' Each section has its own Try. A NullReferenceException ends that section silently,
            ' as when a listed name passes the InStr test but Tables(...) finds no such table and
            ' returns Nothing; later sections still run in the same transaction. Any other
            ' exception rolls back, returns its message and skips the rest.
            Try
                ' InStr on the lowercased list is a substring test, so a table whose name merely
                ' contains tblbuyercontactdtl also passes; for the list above it returns 1.
                If InStr(LCase(strTables), "tblbuyercontactdtl") > 0 Then
                    For intCtr = 0 To dsSave.Tables("tblBuyerContactDtl").Rows.Count - 1
                        ' A new command is built per row, so parameters need no clearing between
                        ' rows.
                        Dim cmdComm As New SqlCommand
                        Dim prmPara As New SqlParameter

                        cmdComm.Connection = SqlCon
                        cmdComm.Transaction = sqlTran
                        cmdComm.CommandType = CommandType.StoredProcedure
                        cmdComm.CommandText = "bBuyerContactDtlSave"

                        With dsSave.Tables("tblBuyerContactDtl").Rows(intCtr)
                            prmPara = cmdComm.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))
                            prmPara = cmdComm.Parameters.Add("@ContactName", Trim(.Item("ContactName")))
                            prmPara = cmdComm.Parameters.Add("@Department", Trim(.Item("Department")))
                            prmPara = cmdComm.Parameters.Add("@Phone", Trim(.Item("Phone")))
                            prmPara = cmdComm.Parameters.Add("@Mobile", Trim(.Item("Mobile")))
                            prmPara = cmdComm.Parameters.Add("@Fax", Trim(.Item("Fax")))
                            prmPara = cmdComm.Parameters.Add("@MailId", Trim(.Item("MailId")))
                            prmPara = cmdComm.Parameters.Add("@Slno", Val(.Item("Slno")))
                            cmdComm.ExecuteNonQuery()
                        End With
                    Next intCtr
                End If
            Catch ex As NullReferenceException

            Catch ex As Exception
                ' Exit Function after Rollback still runs the outer Finally, which releases the
                ' connection.
                sqlTran.Rollback()
                bBuyerPortFolioSave = ex.Message
                Exit Function
            End Try

            Try
                If InStr(LCase(strTables), "tblbuyernomdtl") > 0 Then
                    For intCtr = 0 To dsSave.Tables("tblBuyerNomDtl").Rows.Count - 1
                        Dim cmdComm As New SqlCommand
                        Dim prmPara As New SqlParameter
                        cmdComm.Connection = SqlCon
                        cmdComm.Transaction = sqlTran
                        cmdComm.CommandType = CommandType.StoredProcedure
                        ' VendorId is trimmed text rather than going through Val like the other
                        ' ids, so it is sent as NVarChar.
                        cmdComm.CommandText = "bBuyerNomVendor"
                        prmPara = New SqlParameter
                        With dsSave.Tables("tblBuyerNomDtl").Rows(intCtr)
                            prmPara = cmdComm.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))
                            prmPara = cmdComm.Parameters.Add("@DescId", Val(.Item("DescId")))
                            prmPara = cmdComm.Parameters.Add("@VendorId", Trim(.Item("VendorId")))
                            prmPara = cmdComm.Parameters.Add("@Slno", Val(.Item("Slno")))
                            cmdComm.ExecuteNonQuery()
                        End With
                    Next intCtr
                End If
            Catch ex As NullReferenceException

            Catch ex As Exception
                sqlTran.Rollback()
                bBuyerPortFolioSave = ex.Message
                Exit Function
            End Try

            Try
                If InStr(LCase(strTables), "tblbuyercheckdtl") > 0 Then
                    For intCtr = 0 To dsSave.Tables("tblBuyerCheckDtl").Rows.Count - 1
                        Dim cmdComm As New SqlCommand
                        Dim prmPara As New SqlParameter
                        cmdComm.Connection = SqlCon
                        cmdComm.Transaction = sqlTran
                        cmdComm.CommandType = CommandType.StoredProcedure
                        cmdComm.CommandText = "bBuyerAppIns"
                        With dsSave.Tables("tblBuyerCheckDtl").Rows(intCtr)
                            prmPara = cmdComm.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))
                            prmPara = cmdComm.Parameters.Add("@TrackId", Val(.Item("TrackId")))
                            prmPara = cmdComm.Parameters.Add("@Stage", Trim(.Item("Stage")))
                            prmPara = cmdComm.Parameters.Add("@PersonName", Trim(.Item("PersonName")))
                            prmPara = cmdComm.Parameters.Add("@ThirdPerson", Trim(.Item("ThirdPerson")))
                            prmPara = cmdComm.Parameters.Add("@Days", Val(.Item("Days")))
                            prmPara = cmdComm.Parameters.Add("@Type", Trim(.Item("Type")))
                            prmPara = cmdComm.Parameters.Add("@Slno", Val(.Item("Slno")))
                            cmdComm.ExecuteNonQuery()
                        End With
                    Next intCtr
                End If
            Catch ex As NullReferenceException

            Catch ex As Exception
                sqlTran.Rollback()
                bBuyerPortFolioSave = ex.Message
                Exit Function
            End Try
            Try
                ' The lab section holds one row: only row 0 of tblBuyerLab is sent, in a single
                ' call.
                If InStr(LCase(strTables), "tblbuyerlab") > 0 Then
                    Dim cmdComm As New SqlCommand
                    Dim prmPara As New SqlParameter
                    cmdComm.Connection = SqlCon
                    cmdComm.Transaction = sqlTran
                    cmdComm.CommandType = CommandType.StoredProcedure
                    cmdComm.CommandText = "bBuyerLabTest"
                    With dsSave.Tables("tblBuyerLab").Rows(0)
                        prmPara = cmdComm.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))
                        prmPara = cmdComm.Parameters.Add("@GSM", Trim(.Item("GSM")))
                        prmPara = cmdComm.Parameters.Add("@Washing", Trim(.Item("Washing")))
                        prmPara = cmdComm.Parameters.Add("@Staning", Trim(.Item("Staning")))
                        prmPara = cmdComm.Parameters.Add("@ClrChang", Trim(.Item("ClrChang")))
                        prmPara = cmdComm.Parameters.Add("@WetRub", Trim(.Item("WetRub")))
                        prmPara = cmdComm.Parameters.Add("@DryRub", Trim(.Item("DryRub")))
                        prmPara = cmdComm.Parameters.Add("@Shrink", Trim(.Item("Shrink")))
                        prmPara = cmdComm.Parameters.Add("@Shdmch", Trim(.Item("Shdmch")))
                        prmPara = cmdComm.Parameters.Add("@Azo", Trim(.Item("Azo")))
                        prmPara = cmdComm.Parameters.Add("@Fht", Trim(.Item("Fht")))
                        prmPara = cmdComm.Parameters.Add("@LedT", Trim(.Item("LedT")))
                        prmPara = cmdComm.Parameters.Add("@LF", Trim(.Item("LF")))
                        cmdComm.ExecuteNonQuery()
                    End With
                End If
            Catch ex As NullReferenceException

            Catch ex As Exception
                sqlTran.Rollback()
                bBuyerPortFolioSave = ex.Message
                Exit Function
            End Try

            Try
                ' Runs last, after every present section, with @Type 'U'; a failure here rolls
                ' back everything, including the earlier 'D' call.
                Dim cmdComm As New SqlCommand
                Dim prmPara As New SqlParameter

                cmdComm.Connection = SqlCon
                cmdComm.Transaction = sqlTran
                cmdComm.CommandType = CommandType.StoredProcedure
                cmdComm.CommandText = "bBuyerPortFolioRet"
                prmPara = cmdComm.Parameters.Add("@BuyerId", lngBuyid)
                prmPara = cmdComm.Parameters.Add("@Type", "U")
                cmdComm.ExecuteNonQuery()
            Catch ex As Exception
                sqlTran.Rollback()
                bBuyerPortFolioSave = ex.Message
                Exit Function
            End Try
            ' Commit is reached only when every step either succeeded or ended in a silently
            ' caught NullReferenceException.
            sqlTran.Commit()
        Catch ex As Exception
            ' Reached for failures outside the step blocks, such as BeginTransaction or building
            ' the name list; the message is returned as the result.
            bBuyerPortFolioSave = ex.Message
        Finally
            DisposeConnect()
        End Try
    End Function
End Class
