' Assigns an air waybill number to a sales invoice. It picks a courier that serves the invoice's
' PIN code, gets a number from that courier's integration library or from a stored number series,
' and writes the number and the courier name back into the invoice's custom fields.
' UpdateAWBNoInInvoice is the entry point: it selects the courier row, dispatches on its
' Couriername to FedxAWBNo, SafeExpressAWBNo or BlueDartAWBNo, and then saves whatever number
' comes back. The per-courier methods read branch, party, invoice and delivery-note data through
' ObjConn, fill a request object from the courier library, call it, and return the number through
' ByRef parameters. BlueDartAPIAWBNo works per invoice detail line instead: it takes dimensions
' and weight from its caller and records the result through SaveAWBDetails. ObjConn must be set
' before any call, and objTrans before UpdateAWBNoInInvoice, whose writes run in that transaction.
Imports Microsoft.VisualBasic
Imports InterfacePortal
Imports System.Data
Imports Devart.Data.PostgreSql
Imports Fedx

''' <summary>
''' Keeps no state beyond its two public fields, so a caller creates it, assigns ObjConn and
''' objTrans, and then calls the methods.
''' </summary>
Public Class clsCourierService
    ''' <summary>
    ''' Database access that every method uses for reads and writes; its Conn is passed to each
    ''' ExecuteQuery call.
    ''' </summary>
    Public ObjConn As DBConnection
    ''' <summary>
    ''' Transaction passed only to the writes in UpdateAWBNoInInvoice; writes in the other methods
    ''' pass Nothing instead.
    ''' </summary>
    Public objTrans As PgSqlTransaction

    ''' <summary>
    ''' Returns True only when a non-empty AWB number was obtained and the writes below ran.
    ''' ErrorMsg is set when no courier qualifies and carries FedxAWBNo's trace on the FEDEX path.
    ''' returnAWBNo receives the number, and _PrintAWBNo is passed on only to the FEDEX label
    ''' request.
    ''' </summary>
    Public Function UpdateAWBNoInInvoice(ByVal Invoiceid As Long, ByVal BranchID As Integer, ByRef ErrorMsg As String, Optional ByRef returnAWBNo As String = "", Optional ByVal _PrintAWBNo As Boolean = False) As Boolean
        Dim AllAWBNo, AWBNO, CourierName As String

        Dim dtInvoiceDetails As DataTable = New DataTable
        Dim dtCourierDetails As DataTable = New DataTable
        Dim dtOtherDetails As DataTable = New DataTable

        AWBNO = ""
        CourierName = ""

        Dim dt2 As DataTable
        Dim Fieldid As Long
        Dim ef As String
        Dim query As String = ""

        Fieldid = 0
        AllAWBNo = ""
        ef = ""

        dt2 = New DataTable

        'chk online_created is checked in sale_salesinvoice table 
        dt2 = ObjConn.ReturnDataTable("select invoiceid from sale_salesinvoice Where online_created=true And invoiceid=" & Invoiceid)
        ' Invoices flagged online_created must use the courier named in their 'Logistic' field,
        ' and that courier must also be listed for the invoice's PIN; the isactive filter on the
        ' PIN master applies only in the other branch.
        If dt2.Rows.Count > 0 Then

            ' ef takes the Logistic field value, whose quotes are doubled before it goes into the
            ' courier name filter.
            ef = ObjConn.ReturnData("select fieldvalue from sale_sifielddetail Where siid=" & Invoiceid & " and fieldid in (select fieldid from comn_fieldmaster Where fieldname='Logistic' and fieldfor='SI')", GetType(String))
            ' Builds the subquery of courier ids mapped to the invoice's 'PIN' field value; blank
            ' PIN values are excluded, so an invoice without a PIN finds no courier and fails
            ' below.
            query = " select courierid from comn_pincodemaster Where pincode in ("
            query = query & " select COALESCE(fieldvalue,'') as pincode from sale_sifielddetail Where siid=" & Invoiceid & " and "
            query = query & " fieldid in (select fieldid from comn_fieldmaster Where fieldname='PIN' and fieldfor='SI')  and fieldvalue <>'')"

            dtInvoiceDetails = ObjConn.ReturnDataTable("select * from comn_couriermaster Where Couriername='" & Replace(ef, "'", "''") & "' And courierid in (" & query & ") and isactive=true order by priority asc")
        Else
            ' Without the online flag, any active courier mapped to an active PIN entry qualifies.
            query = " select courierid from comn_pincodemaster Where  isactive=true and pincode in ("
            query = query & " select COALESCE(fieldvalue,'') as pincode from sale_sifielddetail Where siid=" & Invoiceid & " and "
            query = query & " fieldid in (select fieldid from comn_fieldmaster Where fieldname='PIN' and fieldfor='SI')  and fieldvalue <>'')"

            ' Sorting by priority ascending puts the preferred courier in row 0, the only row used
            ' below; e.g. couriers with priorities 2 and 1 make the priority-1 courier win.
            dtInvoiceDetails = ObjConn.ReturnDataTable("select * from comn_couriermaster Where courierid in (" & query & ") and isactive=true order by priority asc")
        End If

        ' No qualifying courier ends the call here with nothing written.
        If dtInvoiceDetails.Rows.Count = 0 Then
            ErrorMsg = "Invalid Pin Code Found"
            Return False
        End If

        AllAWBNo = ""
        ' CourierName is kept for the 'Courier Company Name' field written after a number is
        ' obtained.
        CourierName = dtInvoiceDetails.Rows(0)("Couriername")
        ' The courier is chosen by exact string match on Couriername. GATI, or a name matching
        ' none of the branches, leaves AWBNO empty, so the method returns False below.
        If dtInvoiceDetails.Rows(0)("Couriername") = "FEDEX" Then
            Dim ErrMsg As String = ""
            ' FedxAWBNo's Boolean result is not read; failure shows as AWBNO staying empty. The
            ' call also fills AllAWBNo with the list of numbers returned.
            FedxAWBNo(Invoiceid, AWBNO, BranchID, dtInvoiceDetails.Rows(0)("courierid"), AllAWBNo, ErrMsg, _PrintAWBNo)
            ' Copies FedxAWBNo's trace text, which holds the recipient details and any courier
            ' error, to the caller.
            ErrorMsg = ErrMsg
        ElseIf dtInvoiceDetails.Rows(0)("Couriername") = "SAFEXPRESS" Then
            Dim dtt As DataTable = New DataTable
            ' Reads the first invoice field of type 15, the same type the AWB number is saved
            ' under below, so a number saved by an earlier run is reused and a second number is
            ' not drawn from the series.
            dtt = ObjConn.ReturnDataTable("Select COALESCE(fieldvalue,'') from  sale_sifielddetail Where siid=" & Invoiceid & " and fieldid in (select fieldid from comn_fieldmaster Where fieldfor='SI' And fieldtypeid=15)")
            If dtt.Rows.Count > 0 Then
                AWBNO = dtt.Rows(0)(0)
            Else
                AWBNO = ""
            End If
            ' Only a blank stored value triggers a draw from the fixed series.
            If AWBNO.Trim = "" Then
                SafeExpressAWBNo(Invoiceid, AWBNO, BranchID, dtInvoiceDetails.Rows(0)("courierid"), AllAWBNo)
            End If
            ' Clearing AllAWBNo means awbnodetail on the invoice is written empty for this
            ' courier.
            AllAWBNo = ""
        ElseIf dtInvoiceDetails.Rows(0)("Couriername") = "BLUEDART" Then
            ' BlueDartAWBNo leaves AllAWBNo untouched, so it stays empty and awbnodetail is
            ' written empty.
            BlueDartAWBNo(Invoiceid, AWBNO, BranchID, dtInvoiceDetails.Rows(0)("courierid"))
        ElseIf dtInvoiceDetails.Rows(0)("Couriername") = "GATI" Then
        End If

        ' Everything below runs only when some courier produced a number.
        If AWBNO <> "" Then
            query = ""
            ' Field type 15 is the invoice field that holds the AWB number. The first matching
            ' field id is taken; if none exists, Fieldid stays 0 and the lookup and insert use
            ' field 0.
            query = "select fieldid from comn_fieldmaster Where fieldfor='SI' And fieldtypeid=15"
            dtOtherDetails = ObjConn.ReturnDataTable(query)
            If dtOtherDetails.Rows.Count > 0 Then
                Fieldid = dtOtherDetails.Rows(0)(0)
            End If
            ' COALESCE returns a null stored value as an empty string, so the blank test below
            ' treats null and empty alike.
            dtCourierDetails = ObjConn.ReturnDataTable("Select COALESCE(fieldvalue,'') as fieldvalue,* from  sale_sifielddetail Where siid=" & Invoiceid & " and fieldid in (" & Fieldid & ")")
            ' With no row the number is inserted. With a row, only a blank value is replaced, so
            ' an AWB number already stored stays in the field while the new one is still returned
            ' through returnAWBNo.
            If dtCourierDetails.Rows.Count = 0 Then
                ObjConn.ExecuteQuery("insert into sale_sifielddetail (siid,fieldid,fieldvalue) values (" & Invoiceid & "," & Fieldid & ",'" & Replace(AWBNO, "'", "''") & "')", ObjConn.Conn, objTrans)
            Else
                If dtCourierDetails.Rows(0)("fieldvalue").ToString.Trim = "" Then
                    ObjConn.ExecuteQuery("Update sale_sifielddetail set fieldvalue='" & Replace(AWBNO, "'", "''") & "' Where siid=" & Invoiceid & " And fieldid=" & Fieldid & "", ObjConn.Conn, objTrans)
                End If
            End If

            'courier company name
            query = ""
            ' Looks up the field whose type is named 'Courier Company Name'.
            query = "select fieldid from comn_fieldmaster Where fieldfor='SI' And fieldtypeid in (select typeid from comn_fieldmaster_types Where typename='Courier Company Name')"
            dtOtherDetails = ObjConn.ReturnDataTable(query)
            ' If no field has the 'Courier Company Name' type, the courier name is not written.
            If dtOtherDetails.Rows.Count > 0 Then
                Fieldid = dtOtherDetails.Rows(0)(0)
                dtCourierDetails = ObjConn.ReturnDataTable("Select * from  sale_sifielddetail Where siid=" & Invoiceid & " and fieldid in (" & Fieldid & ")")
                ' Unlike the AWB field, the courier name overwrites any existing value.
                If dtCourierDetails.Rows.Count = 0 Then
                    ObjConn.ExecuteQuery("insert into sale_sifielddetail (siid,fieldid,fieldvalue) values (" & Invoiceid & "," & Fieldid & ",'" & Replace(CourierName, "'", "''") & "')", ObjConn.Conn, objTrans)
                Else
                    ObjConn.ExecuteQuery("Update sale_sifielddetail set fieldvalue='" & Replace(CourierName, "'", "''") & "' Where siid=" & Invoiceid & " And fieldid=" & Fieldid & "", ObjConn.Conn, objTrans)
                End If
            End If

            ' awbnodetail holds the comma-separated list from the FEDEX path and is written empty
            ' for the other couriers; this update runs even when the list is empty.
            ObjConn.ExecuteQuery("Update sale_salesinvoice set awbnodetail='" & Replace(AllAWBNo, "'", "''") & "' Where invoiceid=" & Invoiceid & "", ObjConn.Conn, objTrans)
        Else
            ' No number obtained: returns False and leaves the invoice fields untouched; on this
            ' path only the FEDEX branch has set ErrorMsg.
            Return False
        End If
        ' returnAWBNo gets the number just obtained, even when an older stored value was kept in
        ' the field.
        returnAWBNo = AWBNO
        Return True
    End Function

    ''' <summary>
    ''' Fills a Fedx AWBGenerationCommon request from the integration settings, the branch as
    ''' sender, and the invoice, party and delivery notes as recipient, then calls FedxShip. Returns
    ''' True with AWBNo and AllAWBNo filled on success; each failure returns False with AWBNo empty.
    ''' ErrorMsg is only ever appended to, so it builds up a trace of the values sent and any error
    ''' text.
    ''' </summary>
    Public Function FedxAWBNo(ByVal Invoiceid As Long, ByRef AWBNo As String, ByVal variBranchId As Integer, ByVal courierid As Long, ByRef AllAWBNo As String, ByRef ErrorMsg As String, Optional ByVal _PrintAWBNo As Boolean = False) As Boolean
        Dim dtCourierDetails As DataTable = New DataTable
        Dim dtOtherDetails As DataTable

        'Fedx Properties
        Dim FedxAWBGen As Fedx.AWBGenerationCommonFedx.AWBGenerationCommon = New Fedx.AWBGenerationCommonFedx.AWBGenerationCommon
        Dim dt As DataTable
        Dim ef As String
        Dim PayCODLogTYPE As String
        Dim Fedx As FedxAWBGeneration

        PayCODLogTYPE = ""
        ef = ""

        dt = New DataTable
        dtOtherDetails = New DataTable


        Dim CollectableAmount As Double
        CollectableAmount = 0.0


        ''Integration Information''
        dtCourierDetails = ObjConn.ReturnDataTable("Select * from comn_courierintegrationconfiguration Where courierid=" & courierid)
        If dtCourierDetails.Rows.Count = 0 Then
            AWBNo = ""
            Return False
        End If

        With FedxAWBGen
            ' Credentials come straight from the configuration columns with matching names.
            .AccountNumber = dtCourierDetails.Rows(0)("AccountNumber")
            .MeterNumber = dtCourierDetails.Rows(0)("MeterNumber")
            .TestKey = dtCourierDetails.Rows(0)("TestKey")         'TestKey -->FedxKey
            .TestPassword = dtCourierDetails.Rows(0)("TestPassword") 'TestPassword -->FedxSecurityCode

            ' The invoice id is passed as DeliveryNoteId.
            .DeliveryNoteId = Invoiceid
            ' Sender details come from the branch; city and state are left-joined, so a branch
            ' without them still returns a row.
            ef = " select branchmaster.branchname,branchmaster.address,branchmaster.pincode,branchmaster.contactno,comn_statemaster.statename,comn_citymaster.cityname "
            ef = ef & " from branchmaster left join comn_statemaster on comn_statemaster.stateid=branchmaster.stateid"
            ef = ef & " left join comn_citymaster on comn_citymaster.cityid=branchmaster.cityid Where branchmaster.branchid=" & variBranchId
            dt = ObjConn.ReturnDataTable(ef)
            If dt.Rows.Count = 0 Then
                AWBNo = ""
                Return False
            Else
                .SenderPersonName = ObjConn.CheckNull(dt.Rows(0)("branchname"), GetType(String))   ' BookerName/Company Person Name
                ' The company name is the branch name with ' Company' appended.
                .SenderCompanyName = ObjConn.CheckNull(dt.Rows(0)("branchname"), GetType(String)) & " Company"     'CompanyName
                .SenderPhoneNumber = ObjConn.CheckNull(dt.Rows(0)("contactno"), GetType(String))   'MobileNo
                .SenderStreetLines = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String))
                .SenderCity = ObjConn.CheckNull(dt.Rows(0)("cityname"), GetType(String))
                .SenderStateOrProvinceCode = ObjConn.CheckNull(dt.Rows(0)("statename"), GetType(String))
                .SenderPostalCode = ObjConn.CheckNull(dt.Rows(0)("pincode"), GetType(String))
                ' Country codes and the currencies below are fixed to IN, INDIA and INR.
                .SenderCountryCode = "IN"
                .SenderCountryName = "INDIA"
                .PayorCountryCode = "IN"

            End If

            ' Recipient base data is the invoice joined to its party; because of the inner join,
            ' an invoice whose party is missing from comn_partymaster returns no row and the call
            ' fails.
            ef = " select sale_salesinvoice.shippingaddress,sale_salesinvoice.shippingname,sale_salesinvoice.billingaddress,invoiceno,grosstotal,sale_salesinvoice.nettotal,invoicedate,party_wise_unique_no,comn_partymaster.partyname,comn_partymaster.address,comn_partymaster.phoneno,comn_partymaster.pincode,"
            ef = ef & " comn_citymaster.cityname,comn_statemaster.statename,comn_countrymaster.countryname from sale_salesinvoice"
            ef = ef & " inner join comn_partymaster on comn_partymaster.partyid=sale_salesinvoice.partyid"
            ef = ef & " left join comn_citymaster on comn_citymaster.cityid=comn_partymaster.cityid"
            ef = ef & " left join comn_statemaster on comn_statemaster.stateid=comn_partymaster.stateid"
            ef = ef & " left join comn_countrymaster on comn_countrymaster.countryid=comn_partymaster.countryid"
            ef = ef & " Where sale_salesinvoice.invoiceid=" & Invoiceid
            dtOtherDetails = ObjConn.ReturnDataTable(ef)
            If dtOtherDetails.Rows.Count = 0 Then
                AWBNo = ""
                Return False
            Else
                ' ShipTimestamp is the local time of the call.
                .ShipTimestamp = Now()
                .RecipientPersonName = ObjConn.CheckNull(dtOtherDetails.Rows(0)("shippingname"), GetType(String))
                .RecipientCompanyName = ObjConn.CheckNull(dtOtherDetails.Rows(0)("shippingname"), GetType(String))
                ' The invoice's shipping address wins; an empty one falls back to the party's
                ' address.
                If ObjConn.CheckNull(dtOtherDetails.Rows(0)("shippingaddress"), GetType(String)) <> "" Then
                    .RecipientStreetLines = ObjConn.CheckNull(dtOtherDetails.Rows(0)("shippingaddress"), GetType(String))
                Else
                    .RecipientStreetLines = ObjConn.CheckNull(dtOtherDetails.Rows(0)("address"), GetType(String))
                End If
                ' Each recipient value is appended to ErrorMsg with a label and a line break, so
                ' the caller can see what was sent.
                ErrorMsg = ErrorMsg & " Address : - " & .RecipientStreetLines & vbNewLine

                Dim dtshipcity As DataTable = New DataTable
                Dim shipcity As String = ""

                ' City, state, contact number and PIN are taken first from the DLN fields of the
                ' delivery notes linked through the invoice's detail rows. Each lookup takes row
                ' 0, so with several delivery notes the first returned value is used.
                shipcity = " Select sale_dlnfielddetail.fieldvalue as ""City"" from sale_dlnfielddetail "
                shipcity = shipcity & " Inner JOIN (select fieldid from comn_fieldmaster where fieldname in ('CITY') and fieldfor='DLN' )z1 on z1.fieldid=sale_dlnfielddetail.fieldid"
                shipcity = shipcity & "             Where deliverynoteid in ("
                shipcity = shipcity & " select distinct sale_salesinvoicedetail.deliverynoteid from sale_salesinvoice"
                shipcity = shipcity & " inner join sale_salesinvoicedetail on sale_salesinvoice.invoiceid=sale_salesinvoicedetail.invoiceid"
                shipcity = shipcity & " where sale_salesinvoicedetail.invoiceid=" & Invoiceid & ")"

                dtshipcity = ObjConn.ReturnDataTable(shipcity)
                ErrorMsg = ErrorMsg & ef
                ' The party master is the fallback only when no DLN row exists; a row holding an
                ' empty value is used as it is.
                If dtshipcity.Rows.Count > 0 Then
                    .RecipientCity = ObjConn.CheckNull(dtshipcity.Rows(0)("City"), GetType(String))
                Else
                    .RecipientCity = ObjConn.CheckNull(dtOtherDetails.Rows(0)("cityname"), GetType(String))
                End If
                ErrorMsg = ErrorMsg & " City :- " & .RecipientCity & vbNewLine

                shipcity = ""
                shipcity = " Select sale_dlnfielddetail.fieldvalue as ""State"" from sale_dlnfielddetail "
                shipcity = shipcity & " Inner JOIN (select fieldid from comn_fieldmaster where fieldname in ('STATE') and fieldfor='DLN' )z1 on z1.fieldid=sale_dlnfielddetail.fieldid"
                shipcity = shipcity & "             Where deliverynoteid in ("
                shipcity = shipcity & " select distinct sale_salesinvoicedetail.deliverynoteid from sale_salesinvoice"
                shipcity = shipcity & " inner join sale_salesinvoicedetail on sale_salesinvoice.invoiceid=sale_salesinvoicedetail.invoiceid"
                shipcity = shipcity & " where sale_salesinvoicedetail.invoiceid=" & Invoiceid & ")"

                dtshipcity = ObjConn.ReturnDataTable(shipcity)
                ErrorMsg = ErrorMsg & ef
                If dtshipcity.Rows.Count > 0 Then
                    .RecipientStateOrProvinceCode = ObjConn.CheckNull(dtshipcity.Rows(0)("State"), GetType(String))
                Else
                    .RecipientStateOrProvinceCode = ObjConn.CheckNull(dtOtherDetails.Rows(0)("statename"), GetType(String))
                End If
                ErrorMsg = ErrorMsg & " State :- " & .RecipientStateOrProvinceCode & vbNewLine

                shipcity = ""
                shipcity = " Select sale_dlnfielddetail.fieldvalue as ""MOBILE"" from sale_dlnfielddetail "
                shipcity = shipcity & " Inner JOIN (select fieldid from comn_fieldmaster where fieldname in ('ContactNo') and fieldfor='DLN' )z1 on z1.fieldid=sale_dlnfielddetail.fieldid"
                shipcity = shipcity & "             Where deliverynoteid in ("
                shipcity = shipcity & " select distinct sale_salesinvoicedetail.deliverynoteid from sale_salesinvoice"
                shipcity = shipcity & " inner join sale_salesinvoicedetail on sale_salesinvoice.invoiceid=sale_salesinvoicedetail.invoiceid"
                shipcity = shipcity & " where sale_salesinvoicedetail.invoiceid=" & Invoiceid & ")"

                dtshipcity = ObjConn.ReturnDataTable(shipcity)
                ErrorMsg = ErrorMsg & ef
                If dtshipcity.Rows.Count > 0 Then
                    .RecipientPhoneNumber = ObjConn.CheckNull(dtshipcity.Rows(0)("MOBILE"), GetType(String))   'MobileNo
                Else
                    .RecipientPhoneNumber = ObjConn.CheckNull(dtOtherDetails.Rows(0)("phoneno"), GetType(String))   'MobileNo
                End If
                ErrorMsg = ErrorMsg & " Contact No :- " & .RecipientPhoneNumber & vbNewLine


                shipcity = ""
                shipcity = " Select sale_dlnfielddetail.fieldvalue as ""PIN CODE"" from sale_dlnfielddetail "
                shipcity = shipcity & " Inner JOIN (select fieldid from comn_fieldmaster where fieldname in ('PIN') and fieldfor='DLN' )z1 on z1.fieldid=sale_dlnfielddetail.fieldid"
                shipcity = shipcity & "             Where deliverynoteid in ("
                shipcity = shipcity & " select distinct sale_salesinvoicedetail.deliverynoteid from sale_salesinvoice"
                shipcity = shipcity & " inner join sale_salesinvoicedetail on sale_salesinvoice.invoiceid=sale_salesinvoicedetail.invoiceid"
                shipcity = shipcity & " where sale_salesinvoicedetail.invoiceid=" & Invoiceid & ")"

                dtshipcity = ObjConn.ReturnDataTable(shipcity)
                If dtshipcity.Rows.Count > 0 Then
                    .RecipientPostalCode = ObjConn.CheckNull(dtshipcity.Rows(0)("PIN CODE"), GetType(String))
                Else
                    .RecipientPostalCode = ObjConn.CheckNull(dtOtherDetails.Rows(0)("pincode"), GetType(String))
                End If
                ErrorMsg = ErrorMsg & " Pin No :- " & .RecipientPostalCode & vbNewLine

                .RecipientCountryCode = "IN"
                .RecipientCountryName = "INDIA"

                shipcity = ""
                ' The SQL strips 'Rs.-' and all spaces from the stored text, e.g. 'Rs.- 1 250'
                ' becomes '1250', before ObjConn.CheckNull reads it as a Double.
                shipcity = " Select replace(Replace(sale_dlnfielddetail.fieldvalue,'Rs.-',''),' ','') as ""Collectable Amount"" from sale_dlnfielddetail "
                shipcity = shipcity & " Inner JOIN (select fieldid from comn_fieldmaster where fieldname in ('Collectable Amount') and fieldfor='DLN' )z1 on z1.fieldid=sale_dlnfielddetail.fieldid"
                shipcity = shipcity & "             Where deliverynoteid in ("
                shipcity = shipcity & " select distinct sale_salesinvoicedetail.deliverynoteid from sale_salesinvoice"
                shipcity = shipcity & " inner join sale_salesinvoicedetail on sale_salesinvoice.invoiceid=sale_salesinvoicedetail.invoiceid"
                shipcity = shipcity & " where sale_salesinvoicedetail.invoiceid=" & Invoiceid & ")"

                dtshipcity = ObjConn.ReturnDataTable(shipcity)
                If dtshipcity.Rows.Count > 0 Then
                    CollectableAmount = ObjConn.CheckNull(dtshipcity.Rows(0)("Collectable Amount"), GetType(Double))
                Else
                    CollectableAmount = ObjConn.CheckNull(dtOtherDetails.Rows(0)("nettotal"), GetType(Double))
                End If
                ' A zero amount falls back to the invoice nettotal, e.g. a stored '0' with
                ' nettotal 980.50 gives 980.50.
                If CollectableAmount = 0.0 Then
                    CollectableAmount = ObjConn.CheckNull(dtOtherDetails.Rows(0)("nettotal"), GetType(Double))
                End If

                .CODAmountCurrency = "INR"
                ' CODAmount starts at 1 and is replaced by the collectable amount only for
                ' cash-on-delivery orders below.
                .CODAmount = 1
                ' The party name is the remittance name.
                .CODRemittName = ObjConn.CheckNull(dtOtherDetails.Rows(0)("partyname"), GetType(String))

                .ResponsiblePartyCountryCode = "IN"
                ' The customs value is the collectable amount, whether or not the shipment is COD.
                .CustomValueAmount = CollectableAmount
                .CustomValueCurrency = "INR"

                'invoice no as customs reference no and reference no
                .CustomsClearanceCustomerReferenceNo = ObjConn.CheckNull(dtOtherDetails.Rows(0)("invoiceno"), GetType(String))
                .CustomerReferenceNo = ObjConn.CheckNull(dtOtherDetails.Rows(0)("invoiceno"), GetType(String))

                ' The subquery can match several items, one density each; the weight is whatever
                ' ReturnData returns for that result.
                .ItemWeight = ObjConn.ReturnData("select COALESCE(density,0) density from stor_itemmaster Where Itemid in (select ItemID from sale_salesinvoicedetail Where invoiceid=" & Invoiceid & ")", GetType(Double))

                ' The piece count is the total base quantity of the invoice lines, or 0 when there
                ' are none.
                .NumberOfPieces = ObjConn.ReturnData("select COALESCE(sum(baseqty),0) from sale_salesinvoicedetail Where invoiceid=" & Invoiceid, GetType(Long))

                ' FilePath is the application's base directory.
                .FilePath = System.AppDomain.CurrentDomain.BaseDirectory
                ' AWBNo on the request starts empty and is read back after FedxShip.
                .AWBNo = ""


                ' The payment mode comes from the invoice field named 'Order Payment Mode'.
                PayCODLogTYPE = ObjConn.ReturnData("select fieldvalue from sale_sifielddetail Where siid=" & Invoiceid & " and fieldid in (select fieldid from comn_fieldmaster Where fieldname='Order Payment Mode' and fieldfor='SI')", GetType(String))
                ' The mode counts as cash on delivery when it equals COD or contains CASH,
                ' ignoring case; e.g. 'Cash on Delivery' and 'cod' match, 'Prepaid' does not.
                If PayCODLogTYPE.ToUpper = "COD" Or PayCODLogTYPE.ToUpper.Contains("CASH") Then
                    .isCodShipment = True
                    .CODAmount = CollectableAmount
                Else
                    .isCodShipment = False
                End If

            End If

        End With

        Try
            Fedx = New FedxAWBGeneration
            ' PrintLabel passes the caller's print flag to label generation.
            Fedx.PrintLabel = _PrintAWBNo
            ' The outcome is read back from FedxAWBGen afterwards, from its ErrorMsg, AWBNo and
            ' AllAWBNo.
            Fedx.FedxShip(FedxAWBGen)
            ' An ErrorMsg of zero or one character, or exactly 'Success', counts as success. Any
            ' other text is a failure that is added to ErrorMsg and shown in a message box.
            If FedxAWBGen.ErrorMsg.Length > 1 And FedxAWBGen.ErrorMsg <> "Success" Then
                AWBNo = ""
                AllAWBNo = ""
                ErrorMsg = ErrorMsg & " Fedex Error :- " & FedxAWBGen.ErrorMsg & vbNewLine
                MsgBox(FedxAWBGen.ErrorMsg)
                Return False
            Else
                AWBNo = FedxAWBGen.AWBNo
                AllAWBNo = FedxAWBGen.AllAWBNo
                ' Mid drops the last character of the list, e.g. '7001,7002,' becomes '7001,7002';
                ' an empty list is left alone, so Len minus 1 never goes negative.
                If AllAWBNo.Length > 0 Then
                    AllAWBNo = Mid(AllAWBNo, 1, Len(AllAWBNo) - 1)
                End If
            End If
        Catch ex As Exception
            ' Any exception, including one raised while the library object is created, becomes a
            ' False result with its message added to ErrorMsg.
            ErrorMsg = ErrorMsg & " Error In catch :- " & ex.Message & vbNewLine
            AWBNo = ""
            AllAWBNo = ""
            Return False
        End Try
        Return True

    End Function


    ''' <summary>
    ''' Issues the next number from a fixed range stored per courier and branch, advancing the
    ''' stored counter and closing the range once it reaches its end. Returns False with AWBNo empty
    ''' when the branch has no open range.
    ''' </summary>
    Public Function SafeExpressAWBNo(ByVal Invoiceid As Long, ByRef AWBNo As String, ByVal variBranchId As Integer, ByVal courierid As Long, ByRef AllAwbNo As String) As Boolean
        Dim dtAWBNo As DataTable = New DataTable

        ' Only ranges not yet marked fully used qualify; with several open ranges, row 0 is taken.
        dtAWBNo = ObjConn.ReturnDataTable("Select * from comn_fixedseriescourierconfiguration Where courierid=" & courierid & "  And isfullyused=false and branchid=" & variBranchId & "")
        If dtAWBNo.Rows.Count = 0 Then
            AWBNo = ""
            Return False
        Else
            ' A last-used value of 0 marks a fresh range, so numbering starts one above fromrange;
            ' e.g. fromrange 5000 gives 5001, and a stored 5001 then gives 5002. The value
            ' fromrange itself is never issued.
            If Convert.ToDouble(dtAWBNo.Rows(0)("lasttransactionused")) = 0.0 Then
                AWBNo = Convert.ToDouble(dtAWBNo.Rows(0)("fromrange")) + 1.0
            Else
                AWBNo = Convert.ToDouble(dtAWBNo.Rows(0)("lasttransactionused")) + 1.0
            End If
            ' The new number is put in front of AllAwbNo with a comma, e.g. '5002,' when AllAwbNo
            ' was empty.
            AllAwbNo = AWBNo & "," & AllAwbNo

            ' Both updates pass Nothing rather than objTrans as the transaction.
            ObjConn.ExecuteQuery("Update comn_fixedseriescourierconfiguration set lasttransactionused='" & AWBNo & "' Where detailid=" & Convert.ToDouble(dtAWBNo.Rows(0)("detailid")), ObjConn.Conn, Nothing)
            ' The range is closed when the number just issued equals torange, e.g. issuing 5100
            ' from a range ending at 5100, so later calls skip it.
            ObjConn.ExecuteQuery("Update comn_fixedseriescourierconfiguration set isfullyused=True Where lasttransactionused=torange And detailid=" & Convert.ToDouble(dtAWBNo.Rows(0)("detailid")), ObjConn.Conn, Nothing)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Requests a number from the BlueDart library for the whole invoice. The branch is the shipper
    ''' and the party master supplies the consignee, while item names, weight and piece count are
    ''' gathered over all invoice lines. Returns True with AWBNo taken from the request on success,
    ''' and False with AWBNo empty otherwise.
    ''' </summary>
    Public Function BlueDartAWBNo(ByVal Invoiceid As Long, ByRef AWBNo As String, ByVal variBranchId As Integer, ByVal courierid As Long) As Boolean
        Dim dtInvoiceDetails As DataTable = New DataTable

        'BlueDart Properties
        Dim BlueDart As BlueDart.Commonbd = New BlueDart.Commonbd
        Dim dt As DataTable
        Dim dtcity As DataTable
        Dim ef As String
        Dim BDmainobj As BlueDart.class1

        Dim PayCODLogTYPE As String = ""

        dt = New DataTable
        dtcity = New DataTable

        ''Integration Information''
        dtInvoiceDetails = ObjConn.ReturnDataTable("Select * from comn_courierintegrationconfiguration Where courierid=" & courierid)
        If dtInvoiceDetails.Rows.Count = 0 Then
            AWBNo = ""
            Return False
        End If

        With BlueDart
            ' The generic configuration columns are reused for this courier's credentials under
            ' different property names.
            .CustomerCode = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("testkey"), GetType(String))
            .LoginID = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("accountnumber"), GetType(String))
            .LicenceKey = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("testpassword"), GetType(String))
            .Version = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("meternumber"), GetType(String))
            .Api_type = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("apitype"), GetType(String))
            .Area = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("area"), GetType(String))
            .areacode = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("areacode"), GetType(String))


            ' Every branch column is wrapped in coalesce, so null values reach the request as
            ' empty strings.
            ef = " select coalesce(branchmaster.branchname,'') as branchname,coalesce(branchmaster.address,'') as address,coalesce(branchmaster.pincode,'') as pincode,coalesce(branchmaster.contactno,'') as contactno,coalesce(comn_statemaster.statename,'') as statename,coalesce(comn_citymaster.cityname,'') as cityname "
            ef = ef & " from branchmaster left join comn_statemaster on comn_statemaster.stateid=branchmaster.stateid"
            ef = ef & " left join comn_citymaster on comn_citymaster.cityid=branchmaster.cityid Where branchmaster.branchid=" & variBranchId

            dt = ObjConn.ReturnDataTable(ef)
            If dt.Rows.Count = 0 Then
                AWBNo = ""
                Return False
            Else
                ' .pincode is the branch PIN, the value later passed to PinCodeFinder.
                .pincode = ObjConn.CheckNull(dt.Rows(0)("pincode"), GetType(String))
                .CustomerName = ObjConn.CheckNull(dt.Rows(0)("branchname"), GetType(String))   ' BookerName/Company Person Name
                .CustomerMobile = ObjConn.CheckNull(dt.Rows(0)("contactno"), GetType(String))   'MobileNo
                ' The address is cut into 30-character parts: above 60 characters gives three
                ' parts, 31 to 60 gives two, up to 30 gives one. Example: 75 characters become 30,
                ' 30 and 15.
                If ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Length > 60 Then
                    .CustomerAddress1 = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Substring(0, 30)
                    .CustomerAddress2 = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Substring(30, 30)
                    .CustomerAddress3 = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Substring(60)
                End If
                If ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Length > 30 And ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Length <= 60 Then
                    .CustomerAddress1 = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Substring(0, 30)
                    .CustomerAddress2 = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Substring(30)
                End If
                If ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Length <= 30 Then
                    .CustomerAddress1 = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString

                End If
                .CustomerPincode = ObjConn.CheckNull(dt.Rows(0)("pincode"), GetType(String))
            End If
            ef = " select invoiceno,nettotal,invoicedate,party_wise_unique_no,comn_partymaster.partyname,comn_partymaster.address,comn_partymaster.phoneno,comn_partymaster.pincode,"
            ef = ef & " comn_citymaster.cityname,comn_statemaster.statename,comn_countrymaster.countryname from sale_salesinvoice"
            ef = ef & " inner join comn_partymaster on comn_partymaster.partyid=sale_salesinvoice.partyid"
            ef = ef & " left join comn_citymaster on comn_citymaster.cityid=comn_partymaster.cityid"
            ef = ef & " left join comn_statemaster on comn_statemaster.stateid=comn_partymaster.stateid"
            ef = ef & " left join comn_countrymaster on comn_countrymaster.countryid=comn_partymaster.countryid"
            ef = ef & " Where sale_salesinvoice.invoiceid=" & Invoiceid
            dtcity = ObjConn.ReturnDataTable(ef)
            If dtcity.Rows.Count = 0 Then
                AWBNo = ""
                Return False
            Else
                ' Pickup is set to the current date with a fixed time of 1200.
                .PickupDate = Now()
                .PickupTimeHHMM = "1200"

                ' The consignee comes from the party master, not from the invoice's shipping
                ' fields.
                .ConsigneeName = ObjConn.CheckNull(dtcity.Rows(0)("partyname"), GetType(String))   ' BookerName/Company Person Name
                .ConsigneeMobile = ObjConn.CheckNull(dtcity.Rows(0)("phoneno"), GetType(String))   'MobileNo
                ' Same 30-character split as the sender address, e.g. a 45-character address gives
                ' parts of 30 and 15.
                If ObjConn.CheckNull(dtcity.Rows(0)("address"), GetType(String)).ToString.Length > 60 Then
                    .ConsigneeAddress1 = ObjConn.CheckNull(dtcity.Rows(0)("address"), GetType(String)).ToString.Substring(0, 30)
                    .ConsigneeAddress2 = ObjConn.CheckNull(dtcity.Rows(0)("address"), GetType(String)).ToString.Substring(30, 30)
                    .ConsigneeAddress3 = ObjConn.CheckNull(dtcity.Rows(0)("address"), GetType(String)).ToString.Substring(60)
                End If
                If ObjConn.CheckNull(dtcity.Rows(0)("address"), GetType(String)).ToString.Length > 30 And ObjConn.CheckNull(dtcity.Rows(0)("address"), GetType(String)).ToString.Length <= 60 Then
                    .ConsigneeAddress1 = ObjConn.CheckNull(dtcity.Rows(0)("address"), GetType(String)).ToString.Substring(0, 30)
                    .ConsigneeAddress2 = ObjConn.CheckNull(dtcity.Rows(0)("address"), GetType(String)).ToString.Substring(30)
                End If
                If ObjConn.CheckNull(dtcity.Rows(0)("address"), GetType(String)).ToString.Length <= 30 Then
                    .ConsigneeAddress1 = ObjConn.CheckNull(dtcity.Rows(0)("address"), GetType(String)).ToString
                End If
                .ConsigneePincode = ObjConn.CheckNull(dtcity.Rows(0)("pincode"), GetType(String))
                ' Keeps the last five characters of the invoice number, e.g. "INV-000457" gives
                ' "00457"; a shorter number is kept whole.
                .InvoiceNo = Right(ObjConn.CheckNull(dtcity.Rows(0)("invoiceno"), GetType(String)).ToString, 5)
                ' The credit reference is the same last five characters as InvoiceNo.
                .CreditReferenceNo = Right(ObjConn.CheckNull(dtcity.Rows(0)("invoiceno"), GetType(String)).ToString, 5)
                .FullInvoiceno = ObjConn.CheckNull(dtcity.Rows(0)("invoiceno"), GetType(String)).ToString

                ' ActualWeight is the sum of the lines' altqty, or 0 when there are none.
                .ActualWeight = ObjConn.ReturnData("select COALESCE(sum(altqty),0) from sale_salesinvoicedetail Where invoiceid=" & Invoiceid, GetType(Double))

                ' The declared value is the invoice nettotal.
                .DeclaredValue = ObjConn.CheckNull(dtcity.Rows(0)("nettotal"), GetType(Double))

                ' The payment mode is read from field id 23 rather than looked up by name. COD, or
                ' anything containing CASH, selects sub-product C with the nettotal to collect;
                ' anything else selects P.
                PayCODLogTYPE = ObjConn.ReturnData("select fieldvalue from sale_sifielddetail Where siid=" & Invoiceid & " and fieldid=23", GetType(String))
                If PayCODLogTYPE.ToUpper = "COD" Or PayCODLogTYPE.ToUpper.Contains("CASH") Then
                    .SubProductCode = "C"
                    .CollectableAmount = ObjConn.CheckNull(dtcity.Rows(0)("nettotal"), GetType(Double))
                Else
                    .SubProductCode = "P"
                End If

                .PieceCount = ObjConn.ReturnData("select COALESCE(sum(baseqty),0) from sale_salesinvoicedetail Where invoiceid=" & Invoiceid, GetType(Long))

                Dim ItemNameForShipping As String = ""
                Dim dtItem As DataTable = New DataTable
                ' The branch short name is left-padded with zeros to six characters, e.g. 'AB'
                ' becomes '0000AB'; a longer name is kept whole.
                .VendorCode = ObjConn.ReturnData("select branchshortname from branchmaster Where branchid=" & variBranchId, GetType(String)).ToString.PadLeft(6, "0"c)


                ' Inner join, so a line whose item is missing from the item master adds no name.
                dtItem = ObjConn.ReturnDataTable("select itemname from sale_salesinvoicedetail inner join stor_itemmaster on sale_salesinvoicedetail.itemid=stor_itemmaster.itemid Where invoiceid=" & Invoiceid)

                ' Each item name is added after a space, so the text starts with a space, e.g.
                ' lines 'Pen' and 'Ink' give ' Pen Ink' of length 8.
                For I = 0 To dtItem.Rows.Count - 1
                    ItemNameForShipping = ItemNameForShipping & " " & dtItem.Rows(I)("itemname")
                Next

                If ItemNameForShipping.Length > 0 Then
                    ' The joined names are cut into 30-character commodity lines as addresses are,
                    ' and the first 50 characters become the special instruction; e.g. 75
                    ' characters give 30, 30 and 15, plus a 50-character instruction.
                    If ItemNameForShipping.Length > 60 Then
                        .CommodityDetail1 = ItemNameForShipping.Substring(0, 30)
                        .CommodityDetail2 = ItemNameForShipping.Substring(30, 30)
                        .CommodityDetail3 = ItemNameForShipping.Substring(60)
                    End If
                    If ItemNameForShipping.Length > 30 And ItemNameForShipping.Length <= 60 Then
                        .CommodityDetail1 = ItemNameForShipping.Substring(0, 30)
                        .CommodityDetail2 = ItemNameForShipping.Substring(30)
                    End If
                    If ItemNameForShipping.Length <= 30 Then
                        .CommodityDetail1 = ItemNameForShipping
                    End If
                    If ItemNameForShipping.Length > 50 Then
                        .SpecialInstruction = ItemNameForShipping.Substring(0, 50)
                    Else
                        .SpecialInstruction = ItemNameForShipping
                    End If
                End If

                ' Dimensions are fixed at 1, 2 and 3, with one dimension entry per piece.
                .Length = 1
                .Breadth = 2
                .Height = 3
                .DimentionCount = .PieceCount
                .filepath = System.AppDomain.CurrentDomain.BaseDirectory

            End If
        End With

        Try
            BDmainobj = New BlueDart.class1

            ' GenerateAWB is called on the same object after PinCodeFinder and takes no arguments;
            ' its outcome is read back from BlueDart, the request handed to PinCodeFinder.
            BDmainobj.PinCodeFinder(BlueDart.pincode, BlueDart)

            BDmainobj.GenerateAWB()
            ' A message containing VALID in any case, or of at most one character, counts as
            ' success; other messages are shown in a message box and the call fails.
            If Not BlueDart.errorMsg.ToUpper.Contains("VALID") And BlueDart.errorMsg.Length > 1 Then
                AWBNo = ""
                MsgBox(BlueDart.errorMsg)
                Return False
            Else
                AWBNo = BlueDart.AWBNo
            End If
        Catch ex As Exception
            ' An exception returns False with AWBNo empty and no message shown.
            AWBNo = ""
            Return False
        End Try
        Return True

    End Function
    
    ''' <summary>
    ''' Always returns False and leaves AWBNo unchanged; the GATI branch of UpdateAWBNoInInvoice
    ''' does not call it.
    ''' </summary>
    Public Function GatiAWBNo(ByVal Invoiceid As Long, ByRef AWBNo As String, ByVal variBranchId As Integer, ByVal courierid As Long) As Boolean
        Return False
    End Function


    Public Sub BlueDartAPIAWBNovalid(ByVal Invoiceid As Long, ByRef AWBNo As String, ByVal variBranchId As Integer, ByVal courierid As Long)

    End Sub

    ''' <summary>
    ''' Requests one number per invoice detail line from the BlueDartAPI library, using the caller's
    ''' length, breadth, height and weight, the invoice's 'Shipping Party' fields as consignee, and
    ''' a timestamp as credit reference. On success, the number and the shipment details read back
    ''' from the request are stored through SaveAWBDetails. Returns False with AWBNo empty when
    ''' configuration, branch or invoice data is missing, when the library reports an error or an
    ''' empty number, or when it throws.
    ''' </summary>
    Public Function BlueDartAPIAWBNo(ByVal Invoiceid As Long, ByVal InvoiceDetailid As Long, ByRef AWBNo As String, ByVal variBranchId As Integer, ByVal courierid As Long, ByVal MLength As Decimal, ByVal Mbreadth As Decimal, ByVal Mheight As Decimal, ByVal Mweight As Decimal) As Boolean
        Dim dtInvoiceDetails As DataTable = New DataTable
        'BlueDart Properties
        Dim BlueDart As BlueDartAPI.Commonbd = New BlueDartAPI.Commonbd
        Dim dt As DataTable
        Dim dtcity As DataTable
        Dim PayCODLogTYPE As String
        Dim ef As String
        Dim BDmainobj As BlueDartAPI.AWBGenerator

        Dim CreditRefNo As String

        dt = New DataTable
        dtcity = New DataTable
        PayCODLogTYPE = ""

        Dim fulladdress As String = ""

        ' The credit reference is taken before any other lookup; GenRndno gives its format.
        CreditRefNo = GenRndno()


        ''Integration Information''
        dtInvoiceDetails = ObjConn.ReturnDataTable("Select * from comn_courierintegrationconfiguration Where courierid=" & courierid)
        If dtInvoiceDetails.Rows.Count = 0 Then
            AWBNo = ""
            Return False
        End If


        With BlueDart
            .CustomerCode = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("testkey"), GetType(String))
            .LoginID = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("accountnumber"), GetType(String))
            .LicenceKey = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("testpassword"), GetType(String))
            .Version = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("meternumber"), GetType(String))
            .Api_type = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("apitype"), GetType(String))
            .Area = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("area"), GetType(String))
            .areacode = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("areacode"), GetType(String))

            ' BindingName comes from the bindingconfiguration column; the other settings map as in
            ' BlueDartAWBNo.
            .BindingName = ObjConn.CheckNull(dtInvoiceDetails.Rows(0)("bindingconfiguration"), GetType(String))


            ef = " select coalesce(branchmaster.branchname,'') as branchname,coalesce(branchmaster.address,'') as address,coalesce(branchmaster.pincode,'') as pincode,coalesce(branchmaster.contactno,'') as contactno,coalesce(comn_statemaster.statename,'') as statename,coalesce(comn_citymaster.cityname,'') as cityname "
            ef = ef & " from branchmaster left join comn_statemaster on comn_statemaster.stateid=branchmaster.stateid"
            ef = ef & " left join comn_citymaster on comn_citymaster.cityid=branchmaster.cityid Where branchmaster.branchid=" & variBranchId

            dt = ObjConn.ReturnDataTable(ef)
            If dt.Rows.Count = 0 Then
                AWBNo = ""
                Return False
            Else
                .pincode = ObjConn.CheckNull(dt.Rows(0)("pincode"), GetType(String))
                .CustomerName = ObjConn.CheckNull(dt.Rows(0)("branchname"), GetType(String))   ' BookerName/Company Person Name
                .CustomerMobile = ObjConn.CheckNull(dt.Rows(0)("contactno"), GetType(String))   'MobileNo
                If ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Length > 60 Then
                    .CustomerAddress1 = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Substring(0, 30)
                    .CustomerAddress2 = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Substring(30, 30)
                    .CustomerAddress3 = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Substring(60)
                End If
                If ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Length > 30 And ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Length <= 60 Then
                    .CustomerAddress1 = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Substring(0, 30)
                    .CustomerAddress2 = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Substring(30)
                End If
                If ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString.Length <= 30 Then
                    .CustomerAddress1 = ObjConn.CheckNull(dt.Rows(0)("address"), GetType(String)).ToString
                End If
                .CustomerPincode = ObjConn.CheckNull(dt.Rows(0)("pincode"), GetType(String))
            End If
            ' Each consignee column is a scalar subquery over the invoice field whose type has the
            ' given 'Shipping Party' name. A missing field gives null, and each type must match at
            ' most one field for the invoice, since in PostgreSQL a scalar subquery that returns
            ' several rows raises an error.
            ef = "Select invoiceno,nettotal,invoicedate,party_wise_unique_no"
            ef = ef & ",(select sifd.fieldvalue from comn_fieldmaster fm INNER JOIN sale_sifielddetail sifd on sifd.fieldid= fm.fieldid Where fm.fieldtypeid in (select typeid from comn_fieldmaster_types Where typename='Shipping Party Name') and fieldfor='SI' and sifd.siid=si.invoiceid) as ""partyname"""
            ef = ef & ",(Select sifd.fieldvalue from comn_fieldmaster fm INNER JOIN sale_sifielddetail sifd On sifd.fieldid= fm.fieldid Where fm.fieldtypeid In (Select typeid from comn_fieldmaster_types Where typename='Shipping Party Address') and fieldfor='SI' and sifd.siid=si.invoiceid) As ""address"""
            ef = ef & ",(select sifd.fieldvalue from comn_fieldmaster fm INNER JOIN sale_sifielddetail sifd on sifd.fieldid= fm.fieldid Where fm.fieldtypeid in (select typeid from comn_fieldmaster_types Where typename='Shipping Party City') and fieldfor='SI' and sifd.siid=si.invoiceid) as ""cityname"""
            ef = ef & ",(select sifd.fieldvalue from comn_fieldmaster fm INNER JOIN sale_sifielddetail sifd on sifd.fieldid= fm.fieldid Where fm.fieldtypeid in (select typeid from comn_fieldmaster_types Where typename='Shipping Party State') and fieldfor='SI' and sifd.siid=si.invoiceid) as ""statename"""
            ef = ef & ",(Select sifd.fieldvalue from comn_fieldmaster fm INNER JOIN sale_sifielddetail sifd On sifd.fieldid= fm.fieldid Where fm.fieldtypeid In (Select typeid from comn_fieldmaster_types Where typename='Shipping Party Country') and fieldfor='SI' and sifd.siid=si.invoiceid) as ""countryname"""
            ef = ef & ",(select sifd.fieldvalue from comn_fieldmaster fm INNER JOIN sale_sifielddetail sifd on sifd.fieldid= fm.fieldid Where fm.fieldtypeid in (select typeid from comn_fieldmaster_types Where typename='Shipping Party Pin Code') and fieldfor='SI' and sifd.siid=si.invoiceid) as ""pincode"""
            ef = ef & ",(select sifd.fieldvalue from comn_fieldmaster fm INNER JOIN sale_sifielddetail sifd on sifd.fieldid= fm.fieldid Where fm.fieldtypeid in (select typeid from comn_fieldmaster_types Where typename='Shipping Party Mobile No') and fieldfor='SI' and sifd.siid=si.invoiceid) as ""phoneno"""
            ef = ef & " from sale_salesinvoice si Where si.invoiceid=" & Invoiceid

            dtcity = ObjConn.ReturnDataTable(ef)
            If dtcity.Rows.Count = 0 Then
                AWBNo = ""
                Return False
            Else
                .PickupDate = Now()
                .PickupTimeHHMM = "1200"

                .ConsigneeName = ObjConn.CheckNull(dtcity.Rows(0)("partyname"), GetType(String))   ' BookerName/Company Person Name
                .ConsigneeMobile = ObjConn.CheckNull(dtcity.Rows(0)("phoneno"), GetType(String))   'MobileNo


                ' Address, city, state and country are joined with ' ,' before the 30-character
                ' split; e.g. 'A', 'B', 'C' and 'D' give 'A ,B ,C ,D'.
                fulladdress = ObjConn.CheckNull(dtcity.Rows(0)("address")) & " ," & ObjConn.CheckNull(dtcity.Rows(0)("cityname")) & " ," & ObjConn.CheckNull(dtcity.Rows(0)("statename")) & " ," & ObjConn.CheckNull(dtcity.Rows(0)("countryname"))


                If fulladdress.Length > 60 Then
                    .ConsigneeAddress1 = fulladdress.Substring(0, 30)
                    .ConsigneeAddress2 = fulladdress.Substring(30, 30)
                    .ConsigneeAddress3 = fulladdress.Substring(60)
                End If
                If fulladdress.Length > 30 And fulladdress.Length <= 60 Then
                    .ConsigneeAddress1 = fulladdress.Substring(0, 30)
                    .ConsigneeAddress2 = fulladdress.Substring(30)
                End If
                If fulladdress.Length <= 30 Then
                    .ConsigneeAddress1 = fulladdress
                End If
                .ConsigneePincode = ObjConn.CheckNull(dtcity.Rows(0)("pincode"), GetType(String))

                ' Hyphens and slashes are removed from the invoice number, e.g. 'INV-24/007'
                ' becomes 'INV24007'; FullInvoiceno keeps the original.
                .InvoiceNo = Replace(Replace(ObjConn.CheckNull(dtcity.Rows(0)("invoiceno"), GetType(String)).ToString, "-", ""), "/", "")
                .CreditReferenceNo = CreditRefNo
                .FullInvoiceno = ObjConn.CheckNull(dtcity.Rows(0)("invoiceno"), GetType(String)).ToString

                ' Weight here, and the dimensions below, come from the caller rather than the
                ' database.
                .ActualWeight = Convert.ToDouble(Mweight)

                .DeclaredValue = ObjConn.CheckNull(dtcity.Rows(0)("nettotal"), GetType(Double))

                ' The payment mode is found by the field type name 'Payment Type'; the COD test
                ' matches the other methods.
                PayCODLogTYPE = ObjConn.ReturnData("Select fieldvalue from sale_sifielddetail Where siid=" & Invoiceid & " And fieldid In (Select fieldid from comn_fieldmaster where fieldtypeid In (Select typeid from comn_fieldmaster_types where typename='Payment Type'))", GetType(String))
                If PayCODLogTYPE.ToUpper = "COD" Or PayCODLogTYPE.ToUpper.Contains("CASH") Then
                    .SubProductCode = "C"
                    .CollectableAmount = ObjConn.CheckNull(dtcity.Rows(0)("nettotal"), GetType(Double))
                Else
                    .SubProductCode = "P"
                End If

                ' Each call ships one piece, the single detail line.
                .PieceCount = 1

                Dim ItemNameForShipping As String = ""
                Dim dtItem As DataTable = New DataTable
                .VendorCode = ObjConn.ReturnData("select branchshortname from branchmaster Where branchid=" & variBranchId, GetType(String)).ToString.PadLeft(6, "0"c)

                ' Selects the one detail line, checked against both the invoice and the branch.
                ' The excise classification is left-joined, so an item without one still returns a
                ' row with an empty HSN code.
                dtItem = ObjConn.ReturnDataTable("select im.itemname,ex.code,im.itemcode,sid.amount,sid.grossamount from sale_salesinvoicedetail sid INNER JOIN sale_salesinvoice si on si.invoiceid=sid.invoiceid   inner join stor_itemmaster im on sid.itemid=im.itemid left JOIN acc_exciseclassification ex on im.exciseclassificationid=ex.exciseclassificationid  Where sid.invoiceid=" & Invoiceid & " and sid.invoicedetailid=" & InvoiceDetailid & " and si.branchid=" & variBranchId & "")

                ' Rows(0) needs that row to exist; without it the exception is raised here,
                ' outside the Try below, and reaches the caller.
                .ITName = ObjConn.CheckNull(dtItem.Rows(0)("itemname"), GetType(String))
                .ITHSNCode = ObjConn.CheckNull(dtItem.Rows(0)("code"), GetType(String))
                .ITpartCode = ObjConn.CheckNull(dtItem.Rows(0)("itemcode"), GetType(String))
                .ITValue = ObjConn.CheckNull(dtItem.Rows(0)("amount"), GetType(Decimal))
                .ITtotalAmount = ObjConn.CheckNull(dtItem.Rows(0)("grossamount"), GetType(Decimal))

                ' For Commodity Name

                ItemNameForShipping = .ITName

                ' Commodity and instruction text use only this item's name, split as in
                ' BlueDartAWBNo.
                If ItemNameForShipping.Length > 0 Then
                    If ItemNameForShipping.Length > 60 Then
                        .CommodityDetail1 = ItemNameForShipping.Substring(0, 30)
                        .CommodityDetail2 = ItemNameForShipping.Substring(30, 30)
                        .CommodityDetail3 = ItemNameForShipping.Substring(60)
                    End If
                    If ItemNameForShipping.Length > 30 And ItemNameForShipping.Length <= 60 Then
                        .CommodityDetail1 = ItemNameForShipping.Substring(0, 30)
                        .CommodityDetail2 = ItemNameForShipping.Substring(30)
                    End If
                    If ItemNameForShipping.Length <= 30 Then
                        .CommodityDetail1 = ItemNameForShipping
                    End If
                    If ItemNameForShipping.Length > 50 Then
                        .SpecialInstruction = ItemNameForShipping.Substring(0, 50)
                    Else
                        .SpecialInstruction = ItemNameForShipping
                    End If
                End If

                .Length = Convert.ToDouble(MLength)
                .Breadth = Convert.ToDouble(Mbreadth)
                .Height = Convert.ToDouble(Mheight)
                ' One dimension entry, matching the single piece.
                .DimentionCount = 1

                .filepath = System.AppDomain.CurrentDomain.BaseDirectory


            End If
        End With

        Try
            BDmainobj = New BlueDartAPI.AWBGenerator

            ' Same call order and error test as BlueDartAWBNo.
            BDmainobj.PinCodeFinder(BlueDart.pincode, BlueDart)
            BDmainobj.GenerateAWB()
            If Not BlueDart.errorMsg.ToUpper.Contains("VALID") And BlueDart.errorMsg.Length > 1 Then
                AWBNo = ""
                MsgBox(BlueDart.errorMsg)
                Return False
            ElseIf BlueDart.AWBNo = "" Then
                AWBNo = ""
                MsgBox(BlueDart.errorMsg)
                Return False
            Else

                AWBNo = BlueDart.AWBNo

                'save the awb details along with the invoice detail id
                SaveAWBDetails(Invoiceid, InvoiceDetailid, AWBNo, BlueDart.DestinationArea, BlueDart.DestinationLocation, BlueDart.Length, BlueDart.Breadth, BlueDart.Height, BlueDart.ActualWeight, BlueDart.PDFFilePath)

            End If
        Catch ex As Exception
            AWBNo = ""
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Builds the credit reference for BlueDartAPIAWBNo from the database clock rather than the
    ''' local one.
    ''' </summary>
    Private Function GenRndno() As String
        Dim randomno As DataTable = New DataTable

        ' Formats the server timestamp as 14 digits in day, month, year, hour, minute and second
        ' order. PostgreSQL's HH is the 12-hour clock, so calls within the same second, or exactly
        ' twelve hours apart on the same day, give the same value.
        randomno = ObjConn.ReturnDataTable("select cast(to_char(CURRENT_TIMESTAMP,'DDMMYYYYHHmiss') as TEXT) as rndno")

        Return randomno.Rows(0)("rndno")

    End Function

    'save awb details, used only for the blue dart api generation
    Private Sub SaveAWBDetails(invoiceid As Object, invoicedetailid As Object, awbno As Object, destinationarea As Object, destinationlocation As Object, lenght As Object, width As Object, height As Object, weight As Object, pdffilepath As Object)

        Dim dt As New DataTable
        ' The select only supplies the table's columns so that NewRow builds a row of the right
        ' shape; the rows it returns are not used.
        dt = ObjConn.ReturnDataTable("select * from sale_salesinvoiceawbdetail where tableid = 0")
        Dim dr As DataRow
        ' The row is built but never added to dt; GenerateInsertQuery turns it into an INSERT,
        ' with 'tableid' passed as a separate argument.
        dr = dt.NewRow

        dr("invoiceid") = invoiceid
        dr("invoicedetailid") = invoicedetailid
        dr("awbno") = awbno
        dr("destinationarea") = destinationarea
        dr("destinationlocation") = destinationlocation
        ' Column names, including 'lenght', must match the table exactly.
        dr("lenght") = lenght
        dr("width") = width
        dr("height") = height
        dr("weight") = weight
        dr("pdffilepath") = pdffilepath

        ' The insert passes Nothing as the transaction, like the series updates.
        ObjConn.ExecuteQuery(ObjConn.GenerateInsertQuery(dr, "sale_salesinvoiceawbdetail", "tableid"), ObjConn.Conn, Nothing)
    End Sub

End Class
