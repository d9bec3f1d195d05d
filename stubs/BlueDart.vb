' Stand-in for the BlueDart and BlueDartAPI libraries and Blue Dart's waybill service, which can't
' be had: it checks the request and issues waybill numbers (and, for BlueDartAPI, waybill files) on
' this machine.
Namespace BlueDart

    ''' <summary>The waybill request, and the service's answer in AWBNo and errorMsg.</summary>
    Public Class Commonbd
        Public CustomerCode, LoginID, LicenceKey, Version, Api_type, Area, areacode, pincode As String
        Public CustomerName, CustomerMobile, CustomerAddress1, CustomerAddress2, CustomerAddress3, CustomerPincode As String
        Public PickupDate As Date
        Public PickupTimeHHMM As String
        Public ConsigneeName, ConsigneeMobile, ConsigneeAddress1, ConsigneeAddress2, ConsigneeAddress3, ConsigneePincode As String
        Public InvoiceNo, CreditReferenceNo, FullInvoiceno, SubProductCode, VendorCode As String
        Public ActualWeight, DeclaredValue, CollectableAmount, Length, Breadth, Height As Double
        Public PieceCount, DimentionCount As Long
        Public CommodityDetail1, CommodityDetail2, CommodityDetail3, SpecialInstruction As String
        Public filepath As String
        Public errorMsg As String = ""
        Public AWBNo As String = ""
    End Class

    Public Class class1
        Protected Request As Commonbd
        Private PickupPincode As String

        ''' <summary>Keeps the request for GenerateAWB and the pickup pincode to check.</summary>
        Public Sub PinCodeFinder(ByVal pincode As String, ByVal Request As Commonbd)
            Me.Request = Request
            PickupPincode = pincode
        End Sub

        ''' <summary>
        ''' Refuses a request that lacks what a waybill needs; otherwise issues the next 11-digit
        ''' waybill number with errorMsg "Valid".
        ''' </summary>
        Public Overridable Sub GenerateAWB()
            Dim Refused As New List(Of String)

            With Request
                .AWBNo = ""
                If Not PickupPincode Like "######" Then Refused.Add("Pickup pincode '" & PickupPincode & "' is not six digits")
                If String.IsNullOrEmpty(.CustomerCode) Then Refused.Add("Customer code is missing")
                If String.IsNullOrEmpty(.LoginID) Then Refused.Add("Login id is missing")
                If String.IsNullOrEmpty(.LicenceKey) Then Refused.Add("Licence key is missing")
                If Not .ConsigneePincode Like "######" Then Refused.Add("Consignee pincode '" & .ConsigneePincode & "' is not six digits")
                If .ActualWeight <= 0 Then Refused.Add("Weight must be above 0")
                If .PieceCount < 1 Then Refused.Add("Piece count must be at least 1")
                If Refused.Count > 0 Then
                    .errorMsg = String.Join("; ", Refused)
                    Return
                End If

                .AWBNo = NextNumbers(Path.Combine(.filepath, "bluedart-waybill.counter"), 50000000001, 1)(0)
                .errorMsg = "Valid"
            End With
        End Sub
    End Class

End Namespace

Namespace BlueDartAPI

    Public Class Commonbd
        Inherits BlueDart.Commonbd
        Public BindingName, ITName, ITHSNCode, ITpartCode As String
        Public ITValue, ITtotalAmount As Decimal
        Public DestinationArea, DestinationLocation, PDFFilePath As String
    End Class

    Public Class AWBGenerator
        Inherits BlueDart.class1

        ''' <summary>
        ''' As the BlueDart generator; a new waybill also gets its destination from the consignee
        ''' pincode (sorting district, then delivery office) and a waybill file named by its number.
        ''' </summary>
        Public Overrides Sub GenerateAWB()
            MyBase.GenerateAWB()
            Dim Waybill As Commonbd = Request
            With Waybill
                If .AWBNo = "" Then Return
                .DestinationArea = .ConsigneePincode.Substring(0, 3)
                .DestinationLocation = .ConsigneePincode.Substring(3)
                .PDFFilePath = Path.Combine(.filepath, .AWBNo & ".txt")
                File.WriteAllText(.PDFFilePath,
                    "Blue Dart waybill " & .AWBNo & vbNewLine &
                    "Shipper: " & .CustomerName & ", " & .CustomerAddress1 & .CustomerAddress2 & .CustomerAddress3 & " " & .CustomerPincode & vbNewLine &
                    "Consignee: " & .ConsigneeName & ", " & .ConsigneeMobile & vbNewLine &
                    .ConsigneeAddress1 & vbNewLine & .ConsigneeAddress2 & vbNewLine & .ConsigneeAddress3 & vbNewLine &
                    "Pincode " & .ConsigneePincode & ", area " & .DestinationArea & ", location " & .DestinationLocation & vbNewLine &
                    "Item: " & .ITName & " (HSN " & .ITHSNCode & "), value " & .ITValue & vbNewLine &
                    "Pieces " & .PieceCount & ", weight " & .ActualWeight & ", " & .Length & " x " & .Breadth & " x " & .Height & vbNewLine &
                    "Invoice " & .FullInvoiceno & ", reference " & .CreditReferenceNo & ", product " & .SubProductCode & ", collect " & .CollectableAmount & vbNewLine)
            End With
        End Sub
    End Class

End Namespace
