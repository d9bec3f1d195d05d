' Stand-in for the FedEx shipping library and FedEx's shipping service, which can't be had: it
' checks the request and issues tracking numbers and label files on this machine.
Namespace Fedx.AWBGenerationCommonFedx

    ''' <summary>The shipment request, and the service's answer in AWBNo, AllAWBNo and ErrorMsg.</summary>
    Public Class AWBGenerationCommon
        Public AccountNumber, MeterNumber, TestKey, TestPassword As String
        Public DeliveryNoteId As Long
        Public SenderPersonName, SenderCompanyName, SenderPhoneNumber, SenderStreetLines, SenderCity As String
        Public SenderStateOrProvinceCode, SenderPostalCode, SenderCountryCode, SenderCountryName, PayorCountryCode As String
        Public ShipTimestamp As Date
        Public RecipientPersonName, RecipientCompanyName, RecipientStreetLines, RecipientCity As String
        Public RecipientStateOrProvinceCode, RecipientPhoneNumber, RecipientPostalCode As String
        Public RecipientCountryCode, RecipientCountryName As String
        Public CODAmountCurrency, CODRemittName, ResponsiblePartyCountryCode, CustomValueCurrency As String
        Public CODAmount, CustomValueAmount, ItemWeight As Double
        Public CustomsClearanceCustomerReferenceNo, CustomerReferenceNo As String
        Public NumberOfPieces As Long
        Public isCodShipment As Boolean
        Public FilePath As String
        Public AWBNo As String = ""
        Public AllAWBNo As String = ""
        Public ErrorMsg As String = ""
    End Class

End Namespace

Namespace Fedx

    Public Class FedxAWBGeneration
        Public PrintLabel As Boolean

        ''' <summary>
        ''' Refuses a request that lacks what a shipment needs; otherwise issues one tracking number
        ''' per piece and, with PrintLabel, writes one label file per number into FilePath.
        ''' </summary>
        Public Sub FedxShip(ByVal Request As AWBGenerationCommonFedx.AWBGenerationCommon)
            Dim Refused As New List(Of String)
            Dim Numbers As List(Of String)
            Dim Label As String

            With Request
                .AWBNo = ""
                .AllAWBNo = ""
                If String.IsNullOrEmpty(.AccountNumber) Then Refused.Add("Account number is missing")
                If String.IsNullOrEmpty(.MeterNumber) Then Refused.Add("Meter number is missing")
                If String.IsNullOrEmpty(.TestKey) Then Refused.Add("Key is missing")
                If String.IsNullOrEmpty(.TestPassword) Then Refused.Add("Password is missing")
                If Not .RecipientPostalCode Like "######" Then Refused.Add("Recipient postal code '" & .RecipientPostalCode & "' is not six digits")
                If .NumberOfPieces < 1 Then Refused.Add("Number of pieces must be at least 1")
                If .ItemWeight <= 0 Then Refused.Add("Weight must be above 0")
                If Refused.Count > 0 Then
                    .ErrorMsg = String.Join("; ", Refused)
                    Return
                End If

                Numbers = NextNumbers(Path.Combine(.FilePath, "fedx-tracking.counter"), 700000000001, .NumberOfPieces)
                .AWBNo = Numbers(0)
                For Each Number As String In Numbers
                    .AllAWBNo = .AllAWBNo & Number & ","
                Next
                If PrintLabel Then
                    For I As Integer = 0 To Numbers.Count - 1
                        Label = "FedEx tracking number " & Numbers(I) & vbNewLine &
                            "Piece " & (I + 1) & " of " & .NumberOfPieces & ", weight " & .ItemWeight & vbNewLine &
                            "To: " & .RecipientPersonName & vbNewLine & .RecipientStreetLines & vbNewLine &
                            .RecipientCity & ", " & .RecipientStateOrProvinceCode & " " & .RecipientPostalCode & ", " & .RecipientCountryName & vbNewLine &
                            "Phone: " & .RecipientPhoneNumber & vbNewLine &
                            "From: " & .SenderCompanyName & ", " & .SenderCity & " " & .SenderPostalCode & vbNewLine &
                            "Reference: " & .CustomerReferenceNo & vbNewLine
                        If .isCodShipment Then
                            Label = Label & "COD amount: " & .CODAmount & " " & .CODAmountCurrency & vbNewLine
                        End If
                        File.WriteAllText(Path.Combine(.FilePath, Numbers(I) & ".txt"), Label)
                    Next
                End If
                .ErrorMsg = "Success"
            End With
        End Sub
    End Class

End Namespace
