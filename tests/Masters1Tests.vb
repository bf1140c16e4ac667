Imports Xunit

' Jobs B1, B3 to B13: country, buyer and its portfolio, general (account) master, bank assignment,
' users and customer users, company with logo and banner, branches and warehouses, designations and
' departments, banks, transporters and drivers.
Public Class Masters1Tests
    ' The elements of that name (whatever its case) in an XmlDocument or DataSet answer: rows of a table, or cells.
    Private Shared Function Rows(answer As XElement, table As String) As List(Of XElement)
        ' Matches local names ignoring case, at any depth. So "Table" finds DataSet rows and a
        ' column name finds its cells, whatever namespace the element has.
        Return answer.Descendants().Where(Function(e) String.Equals(e.Name.LocalName, table, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    ''' <summary>
    ''' Created_By 1 and Modify_By 2 differ, so later checks can tell which of the two a stored row
    ''' kept.
    ''' </summary>
    Private Const Stamp = "Created_By=1|Created_Date=12/01/2026|Modify_By=2|Modify_Date=12/02/2026"
    ''' <summary>
    ''' Address pairs shared by the buyer and general master rows; the buyer check reads Area back
    ''' from here.
    ''' </summary>
    Private Const Address = "Addr1=1 Main Road|Addr2=Block B|Addr3=Floor 2|Area=Guindy|City=Chennai|State=TN|Country=India|" &
        "Pincode=600032|Tel=044-1234|Cell=98400|Fax=044-5678|Person=Ravi|MailId=ravi@x.in|WebSite=x.in|STaxNo=ST1|CTaxNo=CT1|" &
        "AreaCode=044|IACNo=IAC1|SBINo=SBI1|RegNo=REG1"
    ''' <summary>
    ''' BuyerId=0 with OpType=New makes an insert, and the caller adds the Buyer name.
    ''' </summary>
    Private Const BuyerRow = Address & "|ShCode=BY|AgentId=3|ImporterId=4|GBuyerId=5|LeadDays=30|BuyerId=0|OpType=New"
    ''' <summary>
    ''' Company_Id=0 with OpType=New makes an insert. Each test adds Company_Name, and edits resend
    ''' the row with Company_Id, OpType and single fields changed. The month-first dates are read
    ''' back in ISO form.
    ''' </summary>
    Private Const CompanyRow = "Company_Code=9|Contact_Person=Ravi|Address1=1 Main Road|Address2=Guindy|Area_Code=044|City=Chennai|" &
        "Zip_Code=600032|State=TN|Country=India|Phone=044-1234|Fax=044-5678|EmailId=co@x.in|TNGST=TN1|CST=C1|TIN_No=T1|" &
        "WebSit=x.in|Remarks=none|Banner=Best goods|Active=Y|mailpassword=pw|SMTPServer=smtp.x.in|SMTPPort=587|SSLRequired=1|" &
        "CCRequired=0|CCEmailId=cc@x.in|Bank=City Bank|IFSC=CITY0001|AccNo=1234|PanNo=ABCDE1234F|Bank_Id=2|" &
        "IssueDate=01/01/2026|ExpiryDate=12/31/2026|StateCode=33|StateId=1|Prefix=CO|DrugLicense=DL1|" &
        "E_invoice_username=einv|E_invoice_password=epw|UdhayamRegNo=UDY1|Suffix=26|Company_Id=0|OpType=New|" & Stamp
    ''' <summary>
    ''' The branch and warehouse rows both start from these fields, with OpType=New.
    ''' </summary>
    Private Const BranchRow = "Head_Office=N|Company_Id=1|Contact_Person=Ravi|Address1=1 Main Road|Address2=Guindy|Area_Code=044|" &
        "City=Chennai|Zip_Code=600032|State=TN|Country=India|Phone=044-1234|Fax=044-5678|EmailId=br@x.in|VAT_No=V1|Active=Y|" &
        "WebSite=x.in|Remark=none|Banner=Branch|Prefix=BR|mobileno=98400|rfax=044-9|StateCode=33|StateId=1|OpType=New|" & Stamp
    ''' <summary>
    ''' User_Id=0 marks a new user, and Customer_Log=1 is read back by the customer-user test.
    ''' </summary>
    Private Const UserRow = "User_Code=U1|Password=pw|Department=Sales|Designation=Clerk|EmailId=u@x.in|User_Active=Y|" &
        "Special_User=N|Customer_Log=1|Branch_Log=0|AdminUser=N|Auth_User=N|Trans_Alert_Reqd=N|SalesInvAlert=N|PhoneNo=044|" &
        "MobileNo=98400|User_Id=0|OpType=New|" & Stamp

    <Fact>
    Public Sub CountrySaveIsListedByRepCountryMstThenEditedAndDeleted()
        ' The tagged name lets the listing be searched for just this row.
        Dim name = "Land" & Tag()
        Dim country = "Country=" & name & "|CountryId=0|Curr=Rupee|Symbol=Rs|Exchange=82.5|IntegerPart=Rupees|RealPart=Paise|OpType=New"
        ' A successful save answers nothing, so the answer is Null.
        Assert.Null(Soap.Text("rCountrySave", "xmlDoc", Soap.Doc("tblCountryMst", Cells(country))))
        ' RepCountryMst lists every country. Single with the name picks this one, and fails if the
        ' name appears twice.
        Dim listed = Rows(Soap.Call("RepCountryMst"), "Table").Single(Function(r) Soap.Col(r, "Country") = name)
        Dim id = Soap.Col(listed, "CountryId")
        ' Exchange 82.5 comes back as the same decimal.
        Assert.Equal(82.5D, CDec(Soap.Col(listed, "Exchange")))

        ' The edit resends the row with the real CountryId, Curr and OpType=Edit. Its answer is
        ' unchecked; the database row shows the change.
        Soap.Text("rCountrySave", "xmlDoc", Soap.Doc("tblCountryMst", Cells(country, "CountryId=" & id & "|Curr=Dollar|OpType=Edit")))
        Assert.Equal("Dollar", Soap.Col(Row("select Curr from tblCountryMst where CountryId = " & id), "Curr"))
        Assert.Null(Soap.Text("rCountryDelete", "intCountryId", id))
        ' After deletion, the test expects Row to give Nothing for that id.
        Assert.Null(Row("select * from tblCountryMst where CountryId = " & id))
    End Sub

    ' rBuyerSave answers nothing, so a new buyer is found by its unique name in RepBuyerMst.
    Private Shared Function NewBuyer(name As String) As String
        Soap.Text("rBuyerSave", "xmlDoc", Soap.Doc("tblBuyerMst", Cells(BuyerRow, "Buyer=" & name)))
        ' The BuyerId of the single listed buyer with this name.
        Return Soap.Col(Rows(Soap.Call("RepBuyerMst"), "Table").Single(Function(r) Soap.Col(r, "Buyer") = name), "BuyerId")
    End Function

    <Fact>
    Public Sub BuyerSaveReadsBackThroughRBuyerDetThenEditsAndDeletes()
        Dim name = "Buyer" & Tag()
        Dim id = NewBuyer(name)
        ' Area comes from the shared Address pairs, and LeadDays 30 from BuyerRow.
        Dim stored = Rows(Soap.Call("rBuyerDet", "lngBuyerId", id), "Table").Single()
        Assert.Equal("Guindy", Soap.Col(stored, "Area"))
        Assert.Equal("30", Soap.Col(stored, "LeadDays"))

        ' The edit carries the same name with the real BuyerId and LeadDays 45.
        Assert.Null(Soap.Text("rBuyerSave", "xmlDoc", Soap.Doc("tblBuyerMst", Cells(BuyerRow, "Buyer=" & name & "|BuyerId=" & id & "|LeadDays=45|OpType=Edit"))))
        Assert.Equal("45", Soap.Col(Rows(Soap.Call("rBuyerDet", "lngBuyerId", id), "Table").Single(), "LeadDays"))
        Assert.Null(Soap.Text("rBuyerMstDelete", "intBuyerId", id))
        ' A deleted buyer gives an answer with no Table rows rather than an error.
        Assert.Empty(Rows(Soap.Call("rBuyerDet", "lngBuyerId", id), "Table"))
    End Sub

    <Fact>
    Public Sub BuyerPortfolioPartsAreStoredUnderTheBuyerReadBackReplacedAndDeleted()
        Dim id = NewBuyer("Port" & Tag())
        Dim contact = "BuyerId=" & id & "|ContactName=Ann|Department=QA|Phone=044|Mobile=984|Fax=045|MailId=ann@x.in|Slno=1"
        Dim check = "BuyerId=" & id & "|TrackId=2|Stage=Proto|PersonName=Bala|ThirdPerson=SGS|Days=5|Type=A|Slno=1"
        ' Two contact rows, one nomination row, two check rows differing in Stage and Type, and
        ' one lab row, all under this buyer.
        Dim doc = Soap.Doc("tblBuyerContactDtl", Cells(contact), "tblBuyerContactDtl", Cells(contact, "ContactName=Bob|Slno=2"),
            "tblBuyerNomDtl", Cells("BuyerId=" & id & "|DescId=7|VendorId=V9|Slno=1"),
            "tblBuyerCheckDtl", Cells(check), "tblBuyerCheckDtl", Cells(check, "Stage=Final|Type=I"),
            "tblBuyerLab", Cells("BuyerId=" & id & "|GSM=180|Washing=4|Staning=4|ClrChang=3|WetRub=3|DryRub=4|Shrink=5%|" &
                "Shdmch=OK|Azo=Free|Fht=No|LedT=Pass|LF=4"))
        ' This method takes XmlDoc and lngBuyid, spelled unlike the other saves.
        Assert.Null(Soap.Text("bBuyerPortFolioSave", "XmlDoc", doc, "lngBuyid", id))

        Dim folio = Soap.Call("bBuyerPortFolioReterive", "lngBuyerId", id)
        Assert.Equal({"Ann", "Bob"}, Rows(folio, "tblBuyerContactDtl").Select(Function(r) Soap.Col(r, "ContactName")))
        Assert.Equal("V9", Soap.Col(Rows(folio, "tblBuyerNomDtl").Single(), "VendorId"))
        Assert.Equal("Proto", Soap.Col(Rows(folio, "tblBuyerApp").Single(), "Stage"))
        Assert.Equal("Final", Soap.Col(Rows(folio, "tblBuyerIns").Single(), "Stage"))
        Assert.Equal("180", Soap.Col(Rows(folio, "tblBuyerLab").Single(), "GSM"))
        ' Every BuyerId cell in the answer, in any table, is this buyer's id.
        Assert.All(folio.Descendants("BuyerId"), Sub(e) Assert.Equal(id, e.Value))

        ' A save replaces the whole portfolio.
        Soap.Text("bBuyerPortFolioSave", "XmlDoc", Soap.Doc("tblBuyerContactDtl", Cells(contact, "ContactName=Cid")), "lngBuyid", id)
        folio = Soap.Call("bBuyerPortFolioReterive", "lngBuyerId", id)
        Assert.Equal("Cid", Soap.Col(Rows(folio, "tblBuyerContactDtl").Single(), "ContactName"))
        ' The lab row was not resent, and it is gone.
        Assert.Empty(Rows(folio, "tblBuyerLab"))

        ' A save whose row fails answers the error and leaves the portfolio as it was; one with no rows closes its connection.
        Assert.Contains("too long", Soap.Text("bBuyerPortFolioSave", "XmlDoc", Soap.Doc("tblBuyerContactDtl", Cells(contact, "ContactName=" & New String("x"c, 120))), "lngBuyid", id))
        Assert.Equal("Cid", Soap.Col(Rows(Soap.Call("bBuyerPortFolioReterive", "lngBuyerId", id), "tblBuyerContactDtl").Single(), "ContactName"))
        Soap.ClosesItsConnections(Sub() Assert.Equal("No Records Found", Soap.Text("bBuyerPortFolioSave", "XmlDoc", Soap.Doc(), "lngBuyid", id)))

        Assert.Null(Soap.Text("bBuyerPortFolioDelete", "lngBuyerId", id))
        ' After deletion, no table of the answer holds a BuyerId cell.
        Assert.Empty(Soap.Call("bBuyerPortFolioReterive", "lngBuyerId", id).Descendants("BuyerId"))
    End Sub

    <Fact>
    Public Sub GeneralMasterSaveReadsBackThroughRGeneralDetThenEditsAndDeletes()
        Dim name = "Acc" & Tag()
        Dim acc = Address & "|AccId=0|AccName=" & name & "|ShCode=AC|AccType=Bank|UnitPerProd=Pcs|STINNo=ST9|Type=G|SwiftCode=CITYINBB|OpType=New"
        Assert.Null(Soap.Text("rGenMstSave", "xmlDoc", Soap.Doc("tblGenMst", Cells(acc))))
        ' rGenMstSave answers nothing, so the new AccId is read from the table by the tagged name.
        Dim id = Soap.Col(Row("select AccId from tblGenMst where AccName = '" & name & "'"), "AccId")
        Assert.Equal("CITYINBB", Soap.Col(Rows(Soap.Call("rGeneralDet", "lngAccId", id), "Table").Single(), "SwiftCode"))

        Soap.Text("rGenMstSave", "xmlDoc", Soap.Doc("tblGenMst", Cells(acc, "AccId=" & id & "|SwiftCode=NEWSWIFT|OpType=Edit")))
        Assert.Equal("NEWSWIFT", Soap.Col(Rows(Soap.Call("rGeneralDet", "lngAccId", id), "Table").Single(), "SwiftCode"))
        Assert.Null(Soap.Text("rGeneralMstDelete", "intAccId", id))
        ' A deleted account gives an answer with no Table rows.
        Assert.Empty(Rows(Soap.Call("rGeneralDet", "lngAccId", id), "Table"))
    End Sub

    <Fact>
    Public Sub BankAssignmentStoresEachRowAndASecondSaveReplacesARow()
        ' A random company keeps this test's rows apart in tblBankAssignDtl.
        Dim company = New Random().Next(100000, 2000000000)
        Dim assign = "CompanyId=" & company & "|BuyerId=3|GenId=4|BankId=5|Slno=1"
        ' Two rows: Slno 1 with bank 5, and Slno 2 with bank 6.
        Assert.Null(Soap.Text("RSaveBankAssign", "xmlDoc", Soap.Doc("tblBankAssignDtl", Cells(assign), "tblBankAssignDtl", Cells(assign, "BankId=6|Slno=2"))))
        ' A second save with only Slno 1 and bank 8 replaces that row and leaves Slno 2, so
        ' ordering by Slno gives 8 then 6.
        Soap.Text("RSaveBankAssign", "xmlDoc", Soap.Doc("tblBankAssignDtl", Cells(assign, "BankId=8")))
        Assert.Equal({"8", "6"}, Soap.Query("select BankId from tblBankAssignDtl where CompanyId = " & company & " order by Slno").Select(Function(r) Soap.Col(r, "BankId")))
    End Sub

    <Fact>
    Public Sub UserSaveReadsBackThroughUserRetAndTakesPasswordAndDeviceUpdates()
        Dim name = "User" & Tag()
        Dim user = UserRow & "|User_Name=" & name & "|SalesMan=Y|New_Password=npw|PaymentFollowUpAlert=N|Credit_Access=N|Credit_Password=cpw"
        ' UserSave answers the new user's id as text.
        Dim id = Soap.Text("UserSave", "xmlDoc", Soap.Doc("TBS_USER_MST", Cells(user)))
        ' The answer is passed as the message, so a failure shows the error text the service
        ' answered.
        Assert.True(CInt(id) > 0, id)
        Assert.Equal(name, Soap.Col(Rows(Soap.Call("UserRet", "lngUserid", id), "Table").Single(), "User_Name"))

        ' An edit answers the same id.
        Assert.Equal(id, Soap.Text("UserSave", "xmlDoc", Soap.Doc("TBS_USER_MST", Cells(user, "User_Id=" & id & "|Department=Stores|OpType=Edit"))))
        ' The answers of these two updates are not checked here; their stored values are, below.
        Soap.ClosesItsConnections(Sub() Soap.Text("UserPasswordUpdate", "lngUserId", id, "StrPassword", "secret", "StrPassword1", "secret1"))
        Soap.ClosesItsConnections(Sub() Soap.Text("UserDeviceIdUpdate", "lngUserId", id, "StrDeviceid", "DEV1", "StrIMEINO1", "IMEI1", "StrIMEINO2", "IMEI2"))
        ' A 120-character password is too long. The later read still shows the earlier password,
        ' so this failed update stored nothing.
        Assert.Contains("too long", Soap.Text("UserPasswordUpdate", "lngUserId", id, "StrPassword", New String("p"c, 120), "StrPassword1", "x"))
        Dim stored = Rows(Soap.Call("UserRet", "lngUserid", id), "Table").Single()
        ' The Department comes from the edit, both passwords from the first update, and the device
        ' id and second IMEI number from the device update.
        Assert.Equal({"Stores", "secret", "secret1", "DEV1", "IMEI2"}, {Soap.Col(stored, "Department"), Soap.Col(stored, "Password"),
            Soap.Col(stored, "New_Password"), Soap.Col(stored, "Deviceid"), Soap.Col(stored, "IMEINO2")})
        ' The month-first Created_Date of Stamp is kept, and read back as an ISO timestamp at
        ' midnight.
        Assert.StartsWith("2026-12-01T00:00:00", Soap.Col(stored, "Created_Date"))
    End Sub

    <Fact>
    Public Sub CustomerUserSaveComesBackFromCustUserRet()
        Dim name = "Cust" & Tag()
        Dim user = UserRow & "|User_Name=" & name & "|ApprovalReq=Y|mailpassword=mpw|SMTPServer=smtp.x.in|SMTPPort=587|SSLRequired=1|" &
            "CustomerHo_Name=Head Office|CustomerHo_Id=12|Approval2=N|Approval3=N|Indend=Y|ccmailid=cc@x.in"
        Dim id = Soap.Text("CustomerUserSave", "xmlDoc", Soap.Doc("TBS_CUSTOMER_USER_MST", Cells(user)))
        Assert.True(CInt(id) > 0, id)
        Dim stored = Rows(Soap.Call("CustUserRet", "lngUserid", id), "Table").Single()
        ' Customer_Log 1 comes from UserRow.
        Assert.Equal({name, "12", "1"}, {Soap.Col(stored, "User_Name"), Soap.Col(stored, "CustomerHo_Id"), Soap.Col(stored, "Customer_Log")})

        ' The edit changes the head-office id from 12 to 13 and answers the same id.
        Assert.Equal(id, Soap.Text("CustomerUserSave", "xmlDoc", Soap.Doc("TBS_CUSTOMER_USER_MST", Cells(user, "User_Id=" & id & "|CustomerHo_Id=13|OpType=Edit"))))
        Assert.Equal("13", Soap.Col(Rows(Soap.Call("CustUserRet", "lngUserid", id), "Table").Single(), "CustomerHo_Id"))
    End Sub

    <Fact>
    Public Sub CompanySaveKeepsLogoAndBannerByteForByteAndIsListed()
        Dim name = "Co" & Tag()
        ' A short logo of eight bytes, including 0 and 255.
        Dim logo As Byte() = {0, 1, 2, 255, 137, 80, 78, 71}
        ' A banner of 3000 bytes, each i Mod 251: i = 250 gives 250, and i = 251 gives 0 again.
        Dim banner = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 251)).ToArray()
        ' Photo carries the logo and Photo1 the banner; the answer is the new company id.
        Dim id = Soap.Text("CompanySave", "xmlDoc", Soap.Doc("TBS_COMPANY_MST", Cells(CompanyRow, "Company_Name=" & name)), "Photo", logo, "Photo1", banner)
        Assert.True(CInt(id) > 0, id)
        ' Each image comes back as base64 text in a CompanyLogo or BannerLogo element, and must
        ' equal the bytes sent.
        Assert.Equal(Convert.ToBase64String(logo), Rows(Soap.Call("CompanyLogoRetrieve", "Company_Id", id), "CompanyLogo").Single().Value)
        Assert.Equal(Convert.ToBase64String(banner), Rows(Soap.Call("BannerLogoRetrieve", "Company_Id", id), "BannerLogo").Single().Value)
        Dim listed = Rows(Soap.Call("RepCompanyMst"), "Table").Single(Function(r) Soap.Col(r, "Company_Id") = id)
        Assert.Equal({name, "einv"}, {Soap.Col(listed, "Company_Name"), Soap.Col(listed, "E_invoice_username")})
        ' The month-first ExpiryDate is read back as an ISO timestamp.
        Assert.StartsWith("2026-12-31T00:00:00", Soap.Col(listed, "ExpiryDate"))

        ' The edit swaps the images, so Photo now carries the banner.
        Assert.Equal(id, Soap.Text("CompanySave", "xmlDoc", Soap.Doc("TBS_COMPANY_MST", Cells(CompanyRow, "Company_Name=" & name & "|City=Madurai|Company_Id=" & id & "|OpType=Edit")),
            "Photo", banner, "Photo1", logo))
        Assert.Equal("Madurai", Soap.Col(Row("select City from TBS_COMPANY_MST where Company_Id = " & id), "City"))
        ' The company logo now equals the banner bytes.
        Assert.Equal(Convert.ToBase64String(banner), Rows(Soap.Call("CompanyLogoRetrieve", "Company_Id", id), "CompanyLogo").Single().Value)
    End Sub

    <Fact>
    Public Sub BranchAndWarehouseSavesAnswerTheirIdsAndEdit()
        ' Branch_Id=0 makes a new branch, and the answer is its id.
        Dim id = Soap.Text("CompanyBranchSave", "xmlDoc", Soap.Doc("TBS_Company_Branch_MST", Cells(BranchRow, "Branch_Name=North|Branch_Id=0")))
        Assert.Equal("North", Soap.Col(Row("select Branch_Name from TBS_Company_Branch_MST where Branch_Id = " & id), "Branch_Name"))
        ' An edit answers the same id and renames the branch.
        Assert.Equal(id, Soap.Text("CompanyBranchSave", "xmlDoc", Soap.Doc("TBS_Company_Branch_MST", Cells(BranchRow, "Branch_Name=South|Branch_Id=" & id & "|OpType=Edit"))))
        Assert.Equal("South", Soap.Col(Row("select Branch_Name from TBS_Company_Branch_MST where Branch_Id = " & id), "Branch_Name"))

        ' The warehouse row reuses the branch fields and adds warehouse ones. Its element is still
        ' named TBS_Company_Branch_MST, though the rows land in TBS_Company_Warehouse_MST.
        Dim store = BranchRow & "|Warehouse_Name=Depot|Defult=Y|IssueDate=01/01/2026|ExpiryDate=12/31/2026|Warehouse_Id=0"
        Dim wid = Soap.Text("WarehouseSave", "xmlDoc", Soap.Doc("TBS_Company_Branch_MST", Cells(store)))
        Assert.Equal("Depot", Soap.Col(Row("select Warehouse_Name from TBS_Company_Warehouse_MST where Warehouse_Id = " & wid), "Warehouse_Name"))
        Assert.Equal(wid, Soap.Text("WarehouseSave", "xmlDoc", Soap.Doc("TBS_Company_Branch_MST", Cells(store, "Warehouse_Name=Yard|Warehouse_Id=" & wid & "|OpType=Edit"))))
        Dim stored = Row("select * from TBS_Company_Warehouse_MST where Warehouse_Id = " & wid)
        ' Modify_By is 2, the value Stamp gives.
        Assert.Equal({"Yard", "Y", "2"}, {Soap.Col(stored, "Warehouse_Name"), Soap.Col(stored, "Defult"), Soap.Col(stored, "Modify_By")})
    End Sub

    <Fact>
    Public Sub DesignationAndDepartmentSavesAnswerTheirIdsAndEdit()
        Dim id = Soap.Text("DesignationSave", "xmlDoc", Soap.Doc("TBS_Designation_MST", Cells(Stamp, "Designation_Code=4|Designation_Description=Clerk|Designation_Id=0|OpType=New")))
        ' The edit answers the same id and changes the code and description.
        Assert.Equal(id, Soap.Text("DesignationSave", "xmlDoc", Soap.Doc("TBS_Designation_MST", Cells(Stamp, "Designation_Code=5|Designation_Description=Manager|Designation_Id=" & id & "|OpType=Edit"))))
        Dim stored = Row("select * from TBS_Designation_MST where Designation_Id = " & id)
        ' Created_By stays 1, as in Stamp.
        Assert.Equal({"5", "Manager", "1"}, {Soap.Col(stored, "Designation_Code"), Soap.Col(stored, "Designation_Description"), Soap.Col(stored, "Created_By")})

        id = Soap.Text("DepartmentSave", "xmlDoc", Soap.Doc("TBS_Department_MST", Cells(Stamp, "DEPARTMENT_Code=6|DEPARTMENT_Description=Sales|DEPARTMENT_Id=0|OpType=New")))
        Assert.Equal(id, Soap.Text("DepartmentSave", "xmlDoc", Soap.Doc("TBS_Department_MST", Cells(Stamp, "DEPARTMENT_Code=7|DEPARTMENT_Description=Stores|DEPARTMENT_Id=" & id & "|OpType=Edit"))))
        Assert.Equal("Stores", Soap.Col(Row("select * from TBS_Department_MST where DEPARTMENT_Id = " & id), "DEPARTMENT_Description"))
    End Sub

    <Fact>
    Public Sub BankSaveAnswersTheIdAndEdits()
        ' Opening_Balance is sent with three decimals.
        Dim bank = Stamp & "|Bank_Name=City Bank|Bank_Code=3|Opening_Balance=1500.456|Address1=1 Main Road|Address2=Guindy|City=Chennai|" &
            "Zip_Code=600032|State=TN|Country=India|Phone=044|Fax=045|EmailId=b@x.in|Bank_Id=0|OpType=New"
        Dim id = Soap.Text("BankSave", "xmlDoc", Soap.Doc("TBS_BANK_MST", Cells(bank)))
        ' It is stored with two decimals: 1500.456 rounds to 1500.46.
        Assert.Equal("1500.46", Soap.Col(Row("select Opening_Balance from TBS_BANK_MST where Bank_Id = " & id), "Opening_Balance"))
        Assert.Equal(id, Soap.Text("BankSave", "xmlDoc", Soap.Doc("TBS_BANK_MST", Cells(bank, "Bank_Name=Town Bank|Bank_Id=" & id & "|OpType=Edit"))))
        Assert.Equal("Town Bank", Soap.Col(Row("select Bank_Name from TBS_BANK_MST where Bank_Id = " & id), "Bank_Name"))
    End Sub

    <Fact>
    Public Sub TransporterAndDriverSavesAnswerTheirIdsEditAndDelete()
        Dim trans = "Trans_code=2|Transport_Name=Fast Lorry|GSTIN=33ABCDE1234F1Z5|Vehicle_Number=TN01AB1234|Trans_Id=0|OpType=New"
        Dim id = Soap.Text("TransporterSave", "xmlDoc", Soap.Doc("TBS_Transporter_Mst", Cells(trans)))
        Assert.Equal(id, Soap.Text("TransporterSave", "xmlDoc", Soap.Doc("TBS_Transporter_Mst", Cells(trans, "Vehicle_Number=TN02CD5678|Trans_Id=" & id & "|OpType=Edit"))))
        Assert.Equal("TN02CD5678", Soap.Col(Row("select * from TBS_Transporter_Mst where Trans_Id = " & id), "Vehicle_Number"))

        Dim driver = "Driver_code=3|Driver_Name=Kumar|Driver_Contact_Number=98400|Active=Y|Driver_ID=0|OpType=New"
        id = Soap.Text("DriverSave", "xmlDoc", Soap.Doc("TBS_Driver_Mst", Cells(driver)))
        Assert.Equal("Kumar", Soap.Col(Row("select * from TBS_Driver_Mst where Driver_ID = " & id), "Driver_Name"))
        ' OpType=Delete goes through the same save method; it answers the id and removes the row.
        Assert.Equal(id, Soap.Text("DriverSave", "xmlDoc", Soap.Doc("TBS_Driver_Mst", Cells(driver, "Driver_ID=" & id & "|OpType=Delete"))))
        Assert.Null(Row("select * from TBS_Driver_Mst where Driver_ID = " & id))
    End Sub

    ' Rules: a failing row rolls back the rows saved before it in the same call, and the error is the answer.
    <Fact>
    Public Sub AFailingRowRollsBackTheWholeSaveAndAnswersTheMessage()
        ' A random company keeps this test's rows apart.
        Dim company = New Random().Next(100000, 2000000000)
        Dim assign = "CompanyId=" & company & "|BuyerId=3|GenId=4|BankId=5|Slno=1"
        ' BankId 99999999999 is larger than Int32's maximum of 2147483647, so the second row
        ' overflows.
        Dim answer = Soap.Text("RSaveBankAssign", "xmlDoc", Soap.Doc("tblBankAssignDtl", Cells(assign), "tblBankAssignDtl", Cells(assign, "BankId=99999999999|Slno=2")))
        Assert.Contains("overflow", answer, StringComparison.OrdinalIgnoreCase)
        ' Neither row stays, not even the valid first one.
        Assert.Empty(Soap.Query("select * from tblBankAssignDtl where CompanyId = " & company))

        Dim name = "Co" & Tag()
        ' A 30-character Prefix is too long for its column, while the photos are valid.
        answer = Soap.Text("CompanySave", "xmlDoc", Soap.Doc("TBS_COMPANY_MST", Cells(CompanyRow, "Company_Name=" & name & "|Prefix=" & New String("P"c, 30))),
            "Photo", New Byte() {1}, "Photo1", New Byte() {2})
        Assert.Contains("too long", answer)
        ' No company row of that name is left.
        Assert.Empty(Soap.Query("select * from TBS_COMPANY_MST where Company_Name = '" & name & "'"))
    End Sub
End Class
