''' <summary>
''' Runs clsCourierService on the database named by COURIER_DB, as the sales program does: each test
''' makes the tables from src/schema.sql and enters the masters inside one transaction, which it
''' rolls back at the end.
''' </summary>
Public Class CourierServiceTests
    Implements IDisposable

    Private Const Masters As String = "
insert into comn_fieldmaster_types values (1,'Text'),(15,'AWB No'),(16,'Courier Company Name'),(17,'Shipping Party Name'),(18,'Shipping Party Address'),(19,'Shipping Party City'),(20,'Shipping Party State'),(21,'Shipping Party Country'),(22,'Shipping Party Pin Code');
insert into comn_fieldmaster values (1,'PIN','SI',1),(2,'AWB No','SI',15),(3,'Courier','SI',16),(4,'Logistic','SI',1),(5,'Order Payment Mode','SI',1),(6,'CITY','DLN',1),(8,'ContactNo','DLN',1),(9,'PIN','DLN',1),(10,'Collectable Amount','DLN',1),
  (11,'Ship Name','SI',17),(12,'Ship Address','SI',18),(13,'Ship City','SI',19),(14,'Ship State','SI',20),(15,'Ship Country','SI',21),(16,'Ship Pin','SI',22);
insert into comn_citymaster values (1,'Pune'),(2,'Mumbai');
insert into comn_statemaster values (1,'Maharashtra');
insert into comn_countrymaster values (1,'India');
insert into branchmaster values (1,'Pune Branch','PB','1 Station Road','411001','9800000000',1,1);
insert into comn_partymaster values (1,'Asha Traders','5 Market Lane','9811111111','400001',2,1,1);
insert into acc_exciseclassification values (1,'8481');
insert into stor_itemmaster values (1,'Brass Valve','BV1',2.5,1);
insert into comn_couriermaster values (1,'SAFEXPRESS',2,true),(2,'FEDEX',3,true),(3,'BLUEDART',4,true);
insert into comn_pincodemaster values (1,'400001',true),(2,'400002',true),(3,'400003',true);
insert into comn_courierintegrationconfiguration values (2,'510087','118','KEY','PASS','','','',''),(3,'LOGIN','1.3','CUST01','LICENCE','T','PNQ','PNQ1','basic');
insert into comn_fixedseriescourierconfiguration (detailid,courierid,branchid,fromrange,torange) values (1,1,1,5000,5002);
insert into sale_salesinvoice values (100,'INV-000100','2026-12-01',1,1,false,1000,1180,'Asha Traders','','','1','old');
insert into sale_salesinvoicedetail values (1001,100,500,1,2,3,500,590),(1002,100,500,1,1,1,400,472);"

    ''' <summary>
    ''' This is one connection shared by all tests in the class. xUnit builds a new instance per
    ''' test, so each test opens its own transaction on that connection.
    ''' </summary>
    Private Shared ReadOnly Db As New DBConnection(Environment.GetEnvironmentVariable("COURIER_DB"))
    Private ReadOnly Service As New clsCourierService
    Private Result As Boolean
    Private ErrorMsg As String

    ''' <summary>
    ''' The transaction must exist before Run, because Run passes Service.objTrans. The schema must
    ''' run before Masters, whose inserts go into the tables the schema makes.
    ''' </summary>
    Public Sub New()
        Service.ObjConn = Db
        Service.objTrans = Db.Conn.BeginTransaction()
        Run(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        Run(Masters)
    End Sub

    ''' <summary>
    ''' Rolling back removes the schema, the masters and whatever the service wrote. Files it wrote,
    ''' such as labels, waybills and counters, stay on disk, so FedEx and Blue Dart numbers are only
    ''' checked for shape, never for exact values.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Service.objTrans.Rollback()
    End Sub

    Private Sub Run(ByVal Sql As String)
        Db.ExecuteQuery(Sql, Db.Conn, Service.objTrans)
    End Sub

    ''' <summary>
    ''' ReturnData with String gives "" both for no row and for a null. So a string_agg over no rows
    ''' reads as "", and count(*) reads as "0".
    ''' </summary>
    Private Function Value(ByVal Sql As String) As String
        Return Db.ReturnData(Sql, GetType(String))
    End Function

    ''' <summary>
    ''' Each field row of the invoice appears as fieldid=value in fieldid order, for example
    ''' "1=400001;2=5001;3=SAFEXPRESS" for pin, AWB number and courier name. With no rows it gives
    ''' "".
    ''' </summary>
    Private Function Fields(ByVal Invoiceid As Long) As String
        Return Value("select string_agg(fieldid || '=' || fieldvalue, ';' order by fieldid) from sale_sifielddetail where siid=" & Invoiceid)
    End Function

    ''' <summary>
    ''' This always uses branch 1. ErrorMsg is cleared first so that assertions see only this call's
    ''' message. Result is kept for the test to check.
    ''' </summary>
    Private Function Ship(ByVal Invoiceid As Long, Optional ByVal Print As Boolean = False) As String
        Dim AWBNo As String = ""
        ErrorMsg = ""
        Result = Service.UpdateAWBNoInInvoice(Invoiceid, 1, ErrorMsg, AWBNo, Print)
        Return AWBNo
    End Function

    ''' <summary>
    ''' The call is for invoice 100, branch 1 and courier 3 (BLUEDART), with length 10, breadth 20
    ''' and height 30.
    ''' </summary>
    Private Function ShipLine(ByVal InvoiceDetailid As Long, ByVal Weight As Decimal) As String
        Dim AWBNo As String = ""
        Result = Service.BlueDartAPIAWBNo(100, InvoiceDetailid, AWBNo, 1, 3, 10, 20, 30, Weight)
        Return AWBNo
    End Function

    ''' <summary>
    ''' Label and waybill files are read from the test's output directory under the number's name.
    ''' </summary>
    Private Function Label(ByVal Number As String) As String
        Return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Number & ".txt"))
    End Function

    <Fact>
    Public Sub SafexpressSeriesIssuesNextNumbersUntilUsedUp()
        ' Invoices 101 and 102 share pin 400001, so they draw on the same three-number series.
        Run("insert into sale_salesinvoice (invoiceid, online_created) values (101,false),(102,false);
             insert into sale_sifielddetail values (100,1,'400001'),(101,1,'400001'),(102,1,'400001')")
        ' The series starts at 5000, so the first number issued is expected to be 5001.
        Assert.Equal("5001", Ship(100))
        Assert.Equal("1=400001;2=5001;3=SAFEXPRESS", Fields(100))
        ' The old value 'old' is expected to be gone, reading as empty.
        Assert.Equal("", Value("select awbnodetail from sale_salesinvoice where invoiceid=100"))
        ' Without a 'Courier Company Name' field only the number is written.
        Run("delete from comn_fieldmaster where fieldid=3")
        Assert.Equal("5002", Ship(101))
        Assert.Equal("1=400001;2=5002", Fields(101))
        ' After 5002, which is the top of the range, the series is expected to be flagged as used
        ' up.
        Assert.Equal("True", Value("select isfullyused from comn_fixedseriescourierconfiguration"))
        ' The stored number is kept, so nothing is asked of the used-up series.
        Assert.Equal("5001", Ship(100))
        ' This call succeeds because the invoice already holds 5001.
        Assert.True(Result)
        ' With the series used up, no number is issued and the call fails.
        Assert.Equal("", Ship(102))
        Assert.False(Result)
        ' Nothing beyond the pin is written for invoice 102.
        Assert.Equal("1=400001", Fields(102))
    End Sub

    <Fact>
    Public Sub LowestPriorityActiveCourierServingThePinIsChosen()
        ' Couriers 4, 5 and 6 also claim pin 400001. Courier 5 is inactive in the courier master,
        ' and courier 6's pin row is inactive. That leaves courier 1 (value 2) and courier 4
        ' (value 1), so courier 4's series 8000 to 8009 is expected to give 8001.
        Run("insert into comn_couriermaster values (4,'SAFEXPRESS',1,true),(5,'SAFEXPRESS',0,false),(6,'SAFEXPRESS',0,true);
             insert into comn_pincodemaster values (4,'400001',true),(5,'400001',true),(6,'400001',false);
             insert into comn_fixedseriescourierconfiguration (detailid,courierid,branchid,fromrange,torange) values (4,4,1,8000,8009),(5,5,1,9000,9009),(6,6,1,7000,7009);
             insert into sale_sifielddetail values (100,1,'400001')")
        Assert.Equal("8001", Ship(100))
    End Sub

    <Fact>
    Public Sub OnlineInvoiceTakesOnlyItsLogisticCourier()
        ' Pin 400001 is now also served by FEDEX, and the logistic field (4) names FEDEX. The
        ' online invoice is expected to go to FEDEX even though SAFEXPRESS has the lower value.
        Run("update sale_salesinvoice set online_created=true;
             insert into comn_pincodemaster values (2,'400001',true);
             insert into sale_sifielddetail values (100,1,'400001'),(100,4,'FEDEX')")
        Ship(100)
        Assert.True(Result, ErrorMsg)
        Assert.Contains(";3=FEDEX;", Fields(100))
    End Sub

    <Fact>
    Public Sub UnknownOrBlankPinFindsNoCourierAndWritesNothing()
        ' Invoice 100 has a pin with no pincode row. Invoice 101 has a blank pin, which does have
        ' an active row. Both are expected to be refused.
        Run("insert into sale_salesinvoice (invoiceid, online_created) values (101,false);
             insert into comn_pincodemaster values (1,'',true);
             insert into sale_sifielddetail values (100,1,'400999'),(101,1,'')")
        For Each Invoiceid As Long In {100, 101}
            Ship(Invoiceid)
            Assert.False(Result)
            Assert.Equal("Invalid Pin Code Found", ErrorMsg)
        Next
        ' No AWB field (2) and no courier field (3) is written for either invoice.
        Assert.Equal("0", Value("select count(*) from sale_sifielddetail where fieldid in (2,3)"))
    End Sub

    <Fact>
    Public Sub FedexRecordsOneTrackingNumberPerPieceAndPrintsLabels()
        Run("insert into sale_sifielddetail values (100,1,'400002')")
        Dim AWBNo As String = Ship(100, True)
        Assert.True(Result, ErrorMsg)
        ' awbnodetail is expected to hold exactly three comma-separated tracking numbers, the
        ' first being the one returned.
        Dim Numbers() As String = Value("select awbnodetail from sale_salesinvoice where invoiceid=100").Split(","c)
        Assert.Equal(3, Numbers.Length)
        Assert.Equal(AWBNo, Numbers(0))
        Assert.Equal("1=400002;2=" & AWBNo & ";3=FEDEX", Fields(100))
        ' With no delivery-note fields, the recipient is taken from the party master: Mumbai,
        ' Maharashtra, 400001.
        Assert.Contains("Mumbai, Maharashtra 400001", Label(Numbers(2)))
        ' Without a payment-mode field, no COD line appears on the label.
        Assert.DoesNotContain("COD", Label(AWBNo))
    End Sub

    <Fact>
    Public Sub FedexTakesDeliveryNoteAddressAndCashOnDelivery()
        ' Delivery note 500 supplies city, contact number, pin and the collectable amount 'Rs.- 1
        ' 250'. Payment mode field 5 marks cash on delivery.
        Run("insert into sale_sifielddetail values (100,1,'400002'),(100,5,'Cash on Delivery');
             insert into sale_dlnfielddetail values (500,6,'Thane'),(500,8,'9822222222'),(500,9,'400601'),(500,10,'Rs.- 1 250')")
        Dim Text As String = Label(Ship(100, True))
        Assert.Contains("Thane, Maharashtra 400601", Text)
        Assert.Contains("Phone: 9822222222", Text)
        ' The amount text 'Rs.- 1 250' is expected to come out as 1250 with currency INR.
        Assert.Contains("COD amount: 1250 INR", Text)
    End Sub

    <Fact>
    Public Sub FedexRefusalReturnsFalseAndWritesNothing()
        Run("insert into sale_sifielddetail values (100,1,'400002'); update stor_itemmaster set density=0")
        Assert.Equal("", Ship(100))
        Assert.False(Result)
        Assert.Contains("Fedex Error :- Weight must be above 0", ErrorMsg)
        Assert.Equal("1=400002", Fields(100))
        ' After a refusal, no field is added and awbnodetail keeps its old value.
        Assert.Equal("old", Value("select awbnodetail from sale_salesinvoice where invoiceid=100"))
    End Sub

    <Fact>
    Public Sub BlueDartRecordsItsWaybillNumber()
        Run("insert into sale_sifielddetail values (100,1,'400003'); update sale_salesinvoice set invoiceno='V7'")
        Dim AWBNo As String = Ship(100)
        Assert.True(Result)
        Assert.Matches("^[0-9]{11}$", AWBNo)
        Assert.Equal("1=400003;2=" & AWBNo & ";3=BLUEDART", Fields(100))
    End Sub

    <Fact>
    Public Sub BlueDartApiRecordsEachLineWithItsWaybill()
        ' These are ship name, address, city, state, country and ship pin (fields 11 to 16); pin
        ' 400003 is what ShipLine ships to.
        Run("insert into sale_sifielddetail values (100,11,'Ravi Kumar'),(100,12,'12 Hill Road'),(100,13,'Mumbai'),(100,14,'Maharashtra'),(100,15,'India'),(100,16,'400003')")
        Dim First As String = ShipLine(1001, 1.5D)
        Dim Second As String = ShipLine(1002, 2D)
        Assert.True(Result)
        Assert.NotEqual(First, Second)
        ' Each line gets its own waybill row. The pin 400003 is split into area 400 and location
        ' 003, and the row carries the dimensions and the given weight. The column name lenght is
        ' as the schema has it.
        Assert.Equal("1001:" & First & ":400/003:10x20x30:1.5;1002:" & Second & ":400/003:10x20x30:2",
            Value("select string_agg(invoicedetailid||':'||awbno||':'||destinationarea||'/'||destinationlocation||':'||lenght||'x'||width||'x'||height||':'||weight, ';' order by tableid) from sale_salesinvoiceawbdetail where invoiceid=100"))
        Dim Waybill As String = File.ReadAllText(Value("select pdffilepath from sale_salesinvoiceawbdetail where awbno='" & First & "'"))
        ' The joined consignee address is cut into 30-character parts.
        Assert.Contains("12 Hill Road ,Mumbai ,Maharash" & vbNewLine & "tra ,India" & vbNewLine, Waybill)
    End Sub

    <Fact>
    Public Sub BlueDartApiWithoutShippingPinWritesNoRow()
        ' Without a ship-pin field (16), no waybill is issued and no row is written.
        Assert.Equal("", ShipLine(1001, 1.5D))
        Assert.False(Result)
        Assert.Equal("0", Value("select count(*) from sale_salesinvoiceawbdetail"))
    End Sub
End Class
