Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Security.Cryptography
Imports System.Web.Hosting
Imports System.Net.Mail
Imports System.Web.Mail
Imports System.Net
Imports System.Configuration
Imports System.ComponentModel.DataObject
Imports System.Web.HttpContext
Imports System.Web.Security.AntiXss
Imports System.Runtime.Serialization.Formatters.Binary
Imports system.web.util
Imports System.Drawing.Imaging
Imports System.Web.UI.WebControls

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " FABRIC SETTING "

#Region " Company --> Branch "
    ''' <summary>
    ''' Inserts or updates one company branch from the first row of TBS_Company_Branch_MST through
    ''' USP_COMPANY_BRANCH_SAVE, in a transaction. Returns the branch id as text, the SqlException
    ''' message after rollback, or "0" when the XML produced no tables.
    ''' </summary>
    <WebMethod(Description:=" CompanyBranch Save")> _
    Public Function CompanyBranchSave(ByVal xmlDoc As XmlDocument) As String
        Dim BranchId As Long
        Dim cmdCompanyBranchSave As SqlCommand
        Dim sp As New SqlParameter()
        Dim ds As New DataSet()
        ds = cnvtToDs(xmlDoc)
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            If ds.Tables.Count <> 0 Then
                cmdCompanyBranchSave = New SqlCommand()
                sp = New SqlParameter()
                With cmdCompanyBranchSave
                    .Connection = SqlCon
                    .CommandText = "USP_COMPANY_BRANCH_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only row 0 is read, and any further rows are ignored. A missing table or an
                ' empty one raises an exception that is not a SqlException, so this method does
                ' not catch it, though Finally still runs.
                Dim myrowHead As DataRow = ds.Tables("TBS_Company_Branch_MST").Rows(0)
                sp = cmdCompanyBranchSave.Parameters.Add("@Branch_Name", Trim(myrowHead.Item("Branch_Name")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Head_Office", Trim(myrowHead.Item("Head_Office")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Company_Id", Val(myrowHead.Item("Company_Id")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Contact_Person", Trim(myrowHead.Item("Contact_Person")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Address1", Trim(myrowHead.Item("Address1")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Address2", Trim(myrowHead.Item("Address2")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Area_Code", Trim(myrowHead.Item("Area_Code")))
                sp = cmdCompanyBranchSave.Parameters.Add("@City", Trim(myrowHead.Item("City")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Zip_Code", Trim(myrowHead.Item("Zip_Code")))
                sp = cmdCompanyBranchSave.Parameters.Add("@State", Trim(myrowHead.Item("State")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Country", Trim(myrowHead.Item("Country")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Phone", Trim(myrowHead.Item("Phone")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Fax", Trim(myrowHead.Item("Fax")))
                sp = cmdCompanyBranchSave.Parameters.Add("@EmailId", Trim(myrowHead.Item("EmailId")))
                sp = cmdCompanyBranchSave.Parameters.Add("@VAT_No", Trim(myrowHead.Item("VAT_No")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Active", Trim(myrowHead.Item("Active")))
                sp = cmdCompanyBranchSave.Parameters.Add("@WebSite", Trim(myrowHead.Item("WebSite")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Remark", Trim(myrowHead.Item("Remark")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Banner", Trim(myrowHead.Item("Banner")))
                sp = cmdCompanyBranchSave.Parameters.Add("@Prefix", Trim(myrowHead.Item("Prefix")))
                sp = cmdCompanyBranchSave.Parameters.Add("@mobileno", Trim(myrowHead.Item("mobileno")))
                sp = cmdCompanyBranchSave.Parameters.Add("@rfax", Trim(myrowHead.Item("rfax")))

                ' Only one audit pair is sent. New branches pass the creator fields and every
                ' other OpType passes the modifier fields, so the procedure receives no parameter
                ' at all for the other pair.
                If Trim(myrowHead.Item("OpType")) = "New" Then
                    sp = cmdCompanyBranchSave.Parameters.Add("@Created_By", Val(myrowHead.Item("Created_By")))
                    sp = cmdCompanyBranchSave.Parameters.Add("@Created_Date", Trim(myrowHead.Item("Created_Date")))
                Else
                    sp = cmdCompanyBranchSave.Parameters.Add("@Modify_By", Val(myrowHead.Item("Modify_By")))
                    sp = cmdCompanyBranchSave.Parameters.Add("@Modify_Date", Trim(myrowHead.Item("Modify_Date")))
                End If
                sp = cmdCompanyBranchSave.Parameters.Add("@StateCode", Trim(myrowHead.Item("StateCode")))
                sp = cmdCompanyBranchSave.Parameters.Add("@StateId", Val(myrowHead.Item("StateId")))

                sp = cmdCompanyBranchSave.Parameters.Add("@Optype", Trim(myrowHead.Item("OpType")))
                ' Added last so that sp refers to it. It becomes InputOutput Int32 so the
                ' procedure can return the id it assigns to a new branch.
                sp = cmdCompanyBranchSave.Parameters.Add("@Branch_Id", Val(myrowHead.Item("Branch_Id")))
                sp.Direction = ParameterDirection.InputOutput
                sp.DbType = DbType.Int32
                cmdCompanyBranchSave.ExecuteNonQuery()
                ' Example: OpType "New" with Branch_Id 0 returns the id written back, while an
                ' edit posted with Branch_Id 4 returns 4.
                If Trim(myrowHead.Item("OpType")) = "New" Then
                    BranchId = sp.Value
                Else
                    BranchId = Val(myrowHead.Item("Branch_Id"))
                End If
            End If
            sqlTran.Commit()
            ' Assigning the Long to the function name converts it to text, so the caller gets, for
            ' example, "4".
            CompanyBranchSave = BranchId
        Catch sex As SqlException
            sqlTran.Rollback()
            CompanyBranchSave = sex.Message
        Finally
            sp = Nothing : sqlTran = Nothing : cmdCompanyBranchSave = Nothing
            ' On every path the locals and the shared sqlTran field are cleared and DisposeConnect
            ' is called.
            Call DisposeConnect()
        End Try
    End Function

#End Region

#Region " Company --> Warehouse "
    ''' <summary>
    ''' Inserts or updates one warehouse through USP_COMPANY_WAREHOUSE_SAVE, using the same
    ''' single-row, InputOutput-id pattern as CompanyBranchSave. Returns the warehouse id as text,
    ''' or the SqlException message after rollback.
    ''' </summary>
    <WebMethod(Description:=" Warehouse Save")> _
    Public Function WarehouseSave(ByVal xmlDoc As XmlDocument) As String
        Dim WarehouseId As Long
        Dim cmdWarehouseSave As SqlCommand
        Dim sp As New SqlParameter()
        Dim ds As New DataSet()
        ds = cnvtToDs(xmlDoc)
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            If ds.Tables.Count <> 0 Then
                cmdWarehouseSave = New SqlCommand()
                sp = New SqlParameter()
                With cmdWarehouseSave
                    .Connection = SqlCon
                    .CommandText = "USP_COMPANY_WAREHOUSE_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' The warehouse row is read from a table named TBS_Company_Branch_MST. The client
                ' must post warehouse data under that table name, with Warehouse_Name and
                ' Warehouse_Id columns among others.
                Dim myrowHead As DataRow = ds.Tables("TBS_Company_Branch_MST").Rows(0)
                sp = cmdWarehouseSave.Parameters.Add("@Warehouse_Name", Trim(myrowHead.Item("Warehouse_Name")))
                sp = cmdWarehouseSave.Parameters.Add("@Head_Office", Trim(myrowHead.Item("Head_Office")))
                sp = cmdWarehouseSave.Parameters.Add("@Company_Id", Val(myrowHead.Item("Company_Id")))
                sp = cmdWarehouseSave.Parameters.Add("@Contact_Person", Trim(myrowHead.Item("Contact_Person")))
                sp = cmdWarehouseSave.Parameters.Add("@Address1", Trim(myrowHead.Item("Address1")))
                sp = cmdWarehouseSave.Parameters.Add("@Address2", Trim(myrowHead.Item("Address2")))
                sp = cmdWarehouseSave.Parameters.Add("@Area_Code", Trim(myrowHead.Item("Area_Code")))
                sp = cmdWarehouseSave.Parameters.Add("@City", Trim(myrowHead.Item("City")))
                sp = cmdWarehouseSave.Parameters.Add("@Zip_Code", Trim(myrowHead.Item("Zip_Code")))
                sp = cmdWarehouseSave.Parameters.Add("@State", Trim(myrowHead.Item("State")))
                sp = cmdWarehouseSave.Parameters.Add("@Country", Trim(myrowHead.Item("Country")))
                sp = cmdWarehouseSave.Parameters.Add("@Phone", Trim(myrowHead.Item("Phone")))
                sp = cmdWarehouseSave.Parameters.Add("@Fax", Trim(myrowHead.Item("Fax")))
                sp = cmdWarehouseSave.Parameters.Add("@EmailId", Trim(myrowHead.Item("EmailId")))
                sp = cmdWarehouseSave.Parameters.Add("@VAT_No", Trim(myrowHead.Item("VAT_No")))
                sp = cmdWarehouseSave.Parameters.Add("@Active", Trim(myrowHead.Item("Active")))
                sp = cmdWarehouseSave.Parameters.Add("@WebSite", Trim(myrowHead.Item("WebSite")))
                sp = cmdWarehouseSave.Parameters.Add("@Remark", Trim(myrowHead.Item("Remark")))
                sp = cmdWarehouseSave.Parameters.Add("@Banner", Trim(myrowHead.Item("Banner")))
                sp = cmdWarehouseSave.Parameters.Add("@Prefix", Trim(myrowHead.Item("Prefix")))
                sp = cmdWarehouseSave.Parameters.Add("@mobileno", Trim(myrowHead.Item("mobileno")))
                sp = cmdWarehouseSave.Parameters.Add("@rfax", Trim(myrowHead.Item("rfax")))
                ' Defult, IssueDate and ExpiryDate are trimmed text passed through as they arrive;
                ' no date parsing happens here.
                sp = cmdWarehouseSave.Parameters.Add("@Defult", Trim(myrowHead.Item("Defult")))
                sp = cmdWarehouseSave.Parameters.Add("@IssueDate", Trim(myrowHead.Item("IssueDate")))
                sp = cmdWarehouseSave.Parameters.Add("@ExpiryDate", Trim(myrowHead.Item("ExpiryDate")))
                ' As in the branch save, "New" sends the creator fields and every other OpType
                ' sends the modifier fields, never both.
                If Trim(myrowHead.Item("OpType")) = "New" Then
                    sp = cmdWarehouseSave.Parameters.Add("@Created_By", Val(myrowHead.Item("Created_By")))
                    sp = cmdWarehouseSave.Parameters.Add("@Created_Date", Trim(myrowHead.Item("Created_Date")))
                Else
                    sp = cmdWarehouseSave.Parameters.Add("@Modify_By", Val(myrowHead.Item("Modify_By")))
                    sp = cmdWarehouseSave.Parameters.Add("@Modify_Date", Trim(myrowHead.Item("Modify_Date")))
                End If
                sp = cmdWarehouseSave.Parameters.Add("@StateCode", Trim(myrowHead.Item("StateCode")))
                sp = cmdWarehouseSave.Parameters.Add("@StateId", Val(myrowHead.Item("StateId")))

                sp = cmdWarehouseSave.Parameters.Add("@Optype", Trim(myrowHead.Item("OpType")))
                sp = cmdWarehouseSave.Parameters.Add("@Warehouse_Id", Val(myrowHead.Item("Warehouse_Id")))
                sp.Direction = ParameterDirection.InputOutput
                sp.DbType = DbType.Int32

                cmdWarehouseSave.ExecuteNonQuery()
                ' A new warehouse takes the id returned in @Warehouse_Id; otherwise the posted id
                ' is echoed back.
                If Trim(myrowHead.Item("OpType")) = "New" Then
                    WarehouseId = sp.Value
                Else
                    WarehouseId = Val(myrowHead.Item("Warehouse_Id"))
                End If
            End If
            sqlTran.Commit()
            WarehouseSave = WarehouseId
        Catch sex As SqlException
            sqlTran.Rollback()
            WarehouseSave = sex.Message
        Finally
            sp = Nothing : sqlTran = Nothing : cmdWarehouseSave = Nothing
            Call DisposeConnect()
        End Try
    End Function
#End Region

#End Region

#Region " PRODUCT DETAILS SETTING "
    ''' <summary>
    ''' Saves a product from the first row of TBS_Product_Details_MST through
    ''' USP_PRODUCT_DETAILS_SAVE, storing the photo bytes in the same call. After committing, it
    ''' posts the photo as multipart form data to an HTTP endpoint keyed by the product id. Returns
    ''' the product id as text, or the SqlException message after rollback. Upload problems are only
    ''' written to the console and never change the result.
    ''' </summary>
    <WebMethod(Description:=" Product Details Save")> _
    Public Function ProductDetailsSave(ByVal xmlDoc As XmlDocument, ByVal Photo() As Byte) As String

        Dim Server_FilesPath, ServerURL As String
        Dim Photopath As String = ""
        Dim uniqueName As String = ""
        Dim ProductDetailsId As Long


        Server_FilesPath = HostingEnvironment.MapPath(Server_FilesUpload1)
        ' The Url app setting is the prefix of the upload endpoint. The product id is appended to
        ' it as text with no separator; for example, id 42 adds "42" to the end.
        ServerURL = System.Configuration.ConfigurationSettings.AppSettings("Url")
        ' A fresh GUID names the uploaded file: its 36-character string followed by ".jpeg".
        uniqueName = Guid.NewGuid().ToString()
        ' Photopath stays empty, so @Imagepath is always sent as an empty string.
        Photopath = ""

        Dim cmdProductDetailsSave As SqlCommand
        Dim sp As New SqlParameter()
        Dim ds As New DataSet()

        ds = cnvtToDs(xmlDoc)
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            If ds.Tables.Count <> 0 Then
                cmdProductDetailsSave = New SqlCommand()
                sp = New SqlParameter()
                With cmdProductDetailsSave
                    .Connection = SqlCon
                    .CommandText = "USP_PRODUCT_DETAILS_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                Dim myrowHead As DataRow = ds.Tables("TBS_Product_Details_MST").Rows(0)
                sp = cmdProductDetailsSave.Parameters.Add("@Product_Details_Description", Trim(myrowHead.Item("Product_Details_Description")))
                ' Product_Details_Code passes through Val, so a code such as "12A" is sent as 12,
                ' and text with no leading digits is sent as 0.
                sp = cmdProductDetailsSave.Parameters.Add("@Product_Details_Code", Val(myrowHead.Item("Product_Details_Code")))
                sp = cmdProductDetailsSave.Parameters.Add("@Category_Id", Val(myrowHead.Item("Category_Id")))
                sp = cmdProductDetailsSave.Parameters.Add("@PHSNCode", Trim(myrowHead.Item("PHSNCode")))
                sp = cmdProductDetailsSave.Parameters.Add("@UOM_Id", Val(myrowHead.Item("UOM_Id")))
                sp = cmdProductDetailsSave.Parameters.Add("@Tax_Id", Val(myrowHead.Item("Tax_Id")))
                sp = cmdProductDetailsSave.Parameters.Add("@Brand_Id", Trim(myrowHead.Item("Brand_Id")))
                sp = cmdProductDetailsSave.Parameters.Add("@Purchase_Rate", Val(myrowHead.Item("Purchase_Rate")))
                sp = cmdProductDetailsSave.Parameters.Add("@Sales_Rate", Val(myrowHead.Item("Sales_Rate")))
                sp = cmdProductDetailsSave.Parameters.Add("@VAT_Percentage", Val(myrowHead.Item("VAT_Percentage")))
                sp = cmdProductDetailsSave.Parameters.Add("@Openning_Balance", Val(myrowHead.Item("Openning_Balance")))
                sp = cmdProductDetailsSave.Parameters.Add("@Purchase_Qty", Val(myrowHead.Item("Purchase_Qty")))
                sp = cmdProductDetailsSave.Parameters.Add("@Sales_Qty", Val(myrowHead.Item("Sales_Qty")))
                sp = cmdProductDetailsSave.Parameters.Add("@Qty_On_Hand", Val(myrowHead.Item("Qty_On_Hand")))
                sp = cmdProductDetailsSave.Parameters.Add("@Active", Trim(myrowHead.Item("Active")))
                sp = cmdProductDetailsSave.Parameters.Add("@CheckBoxSerialNo", Trim(myrowHead.Item("CheckBoxSerialNo")))
                sp = cmdProductDetailsSave.Parameters.Add("@WarrantyYears", Val(myrowHead.Item("WarrantyYears")))
                sp = cmdProductDetailsSave.Parameters.Add("@WarrantyMonths", Val(myrowHead.Item("WarrantyMonths")))
                ' The @CheckGNL parameter takes its value from the CheckG column.
                sp = cmdProductDetailsSave.Parameters.Add("@CheckGNL", Trim(myrowHead.Item("CheckG")))
                sp = cmdProductDetailsSave.Parameters.Add("@Snd_UOM", Val(myrowHead.Item("Snd_UOM")))
                sp = cmdProductDetailsSave.Parameters.Add("@ConQty", Val(myrowHead.Item("ConQty")))
                sp = cmdProductDetailsSave.Parameters.Add("@ProcessRate", Val(myrowHead.Item("ProcessRate")))
                sp = cmdProductDetailsSave.Parameters.Add("@ItemCode", Trim(myrowHead.Item("ItemCode")))

                If Trim(myrowHead.Item("OpType")) = "New" Then
                    sp = cmdProductDetailsSave.Parameters.Add("@Created_By", Val(myrowHead.Item("Created_By")))
                    sp = cmdProductDetailsSave.Parameters.Add("@Created_Date", Trim(myrowHead.Item("Created_Date")))
                Else
                    sp = cmdProductDetailsSave.Parameters.Add("@Modify_By", Val(myrowHead.Item("Modify_By")))
                    sp = cmdProductDetailsSave.Parameters.Add("@Modify_Date", Trim(myrowHead.Item("Modify_Date")))
                End If
                sp = cmdProductDetailsSave.Parameters.Add("@Optype", Trim(myrowHead.Item("OpType")))
                sp = cmdProductDetailsSave.Parameters.Add("@CGSTPer", Val(myrowHead.Item("CGSTPer")))
                sp = cmdProductDetailsSave.Parameters.Add("@SGSTPer", Val(myrowHead.Item("SGSTPer")))
                sp = cmdProductDetailsSave.Parameters.Add("@MRP_Rate", Val(myrowHead.Item("MRP_Rate")))
                ' The photo bytes are stored in the database inside this transaction, separately
                ' from the HTTP upload below.
                sp = cmdProductDetailsSave.Parameters.Add("@ProductLogo", Photo)
                sp = cmdProductDetailsSave.Parameters.Add("@Imagepath", Trim(Photopath))
                sp = cmdProductDetailsSave.Parameters.Add("@Servicetype", Trim(myrowHead.Item("Servicetype")))
                sp = cmdProductDetailsSave.Parameters.Add("@IsValidHSN", Trim(myrowHead.Item("IsValidHSN")))

                ' Added last so that sp points at it. It becomes an InputOutput Int32 carrying
                ' back a new product's id; for other OpTypes the posted id is used.
                sp = cmdProductDetailsSave.Parameters.Add("@Product_Details_Id", Val(myrowHead.Item("Product_Details_Id")))
                sp.Direction = ParameterDirection.InputOutput
                sp.DbType = DbType.Int32
                cmdProductDetailsSave.ExecuteNonQuery()
                If Trim(myrowHead.Item("OpType")) = "New" Then
                    ProductDetailsId = sp.Value
                Else
                    ProductDetailsId = Val(myrowHead.Item("Product_Details_Id"))
                End If
            End If
            ' The commit comes before the upload, so a failed upload leaves the saved product in
            ' place.
            sqlTran.Commit()

            ' The upload runs only for a non-empty array whose first byte is not zero, because
            ' Nothing compared with a Byte means 0. An array starting with a zero byte is skipped.
            If Photo IsNot Nothing AndAlso Photo.Length > 0 AndAlso Photo(0) <> Nothing Then
                Dim imageBytes As Byte() = Photo
                Dim apiUrl As String = String.Concat(ServerURL, ProductDetailsId.ToString())
                Dim request As HttpWebRequest = CType(WebRequest.Create(apiUrl), HttpWebRequest)
                request.Method = "POST"
                ' This ContentType is replaced two lines below. The body uses only the boundary
                ' built on the next line, so the final assignment must stay after it.
                request.ContentType = "multipart/form-data; boundary=------------------------" + Guid.NewGuid().ToString().Substring(0, 8)
                ' The boundary is 24 dashes plus the first 8 characters of a new GUID, 32
                ' characters in all.
                Dim boundary As String = "------------------------" + Guid.NewGuid().ToString().Substring(0, 8)
                request.ContentType = "multipart/form-data; boundary=" + boundary
                Dim header As New StringBuilder()
                header.AppendLine("--" & boundary)
                header.AppendLine("Content-Disposition: form-data; name=""Imagepath""; filename=""" & uniqueName & ".jpeg""")
                header.AppendLine("Content-Type: image/jpeg")
                header.AppendLine()
                Dim headerBytes As Byte() = Encoding.UTF8.GetBytes(header.ToString())
                ' The closing delimiter is CRLF, two dashes, the boundary, two dashes and CRLF: 2
                ' + 2 + 32 + 2 + 2 = 40 bytes.
                Dim footerBytes As Byte() = Encoding.UTF8.GetBytes(vbCrLf & "--" + boundary + "--" & vbCrLf)
                ' ContentLength must equal the bytes written below and be set before
                ' GetRequestStream. With CRLF line ends, the header is 36 bytes for the boundary
                ' line, 104 for Content-Disposition with the GUID name, 26 for Content-Type and 2
                ' for the blank line, giving 168. A 1,000-byte photo therefore yields 168 + 1000 +
                ' 40 = 1208.
                request.ContentLength = headerBytes.Length + imageBytes.Length + footerBytes.Length
                Try
                    ' Header, image and footer must be written in this order to form one multipart
                    ' part. A WebException while writing is logged, and execution still moves on
                    ' to request the response.
                    Using requestStream As Stream = request.GetRequestStream()
                        requestStream.Write(headerBytes, 0, headerBytes.Length)
                        requestStream.Write(imageBytes, 0, imageBytes.Length)
                        requestStream.Write(footerBytes, 0, footerBytes.Length)
                    End Using
                Catch wex As WebException
                    Console.WriteLine("WebException occurred: " & wex.Message)
                End Try
                Try
                    ' Any failure getting or reading the response is caught and written to the
                    ' console, so the method still returns the product id.
                    Using response As WebResponse = request.GetResponse()
                        Using responseStream As Stream = response.GetResponseStream()
                            Using reader As New StreamReader(responseStream)
                                Dim responseText As String = reader.ReadToEnd()

                                Console.WriteLine("Image uploaded successfully: " & responseText)
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    Console.WriteLine("Error uploading image: " & ex.Message)
                End Try
            End If

            ' ProductDetailsId is a Long converted to text; for example, 42 becomes "42". It is 0
            ' when the XML produced no tables.
            ProductDetailsSave = ProductDetailsId
        Catch sex As SqlException
            ' Only database work up to and including Commit can raise a SqlException here; the
            ' upload code runs no SQL.
            sqlTran.Rollback()
            ProductDetailsSave = sex.Message
        Finally
            sp = Nothing : sqlTran = Nothing : cmdProductDetailsSave = Nothing
            Call DisposeConnect()
        End Try
    End Function
#End Region

End Class
