<Collection("stand-in")>
Public Class LetterTests

    <Fact>
    Public Sub BitmapHoldsTheLetter()
        Dim service = StandInFixture.UnlockedService()
        Dim letter As Bitmap = Nothing, message As String = Nothing
        Assert.True(service.GeneratePODLetter(service.PreDefinedSignatureTrackTestRequest1(), letter, message), message)
        Assert.Equal("", message)
        Assert.Equal(New Size(500, 900), letter.Size)
        ' Ink on both sides of the label edge at x = 200: labels to the left, values to the right.
        Dim labels, values As Integer
        For y As Integer = 0 To letter.Height - 1
            For x As Integer = 0 To letter.Width - 1
                If letter.GetPixel(x, y).GetBrightness() < 0.5 Then
                    If x < 200 Then labels += 1 Else values += 1
                End If
            Next
        Next
        Assert.InRange(labels, 1000, Integer.MaxValue)
        Assert.InRange(values, 1000, Integer.MaxValue)
    End Sub

    <Fact>
    Public Sub LetterIsRefusedWithItsReason()
        Dim service = StandInFixture.UnlockedService()
        Dim refusal = Function(drawing As UPSSignatureTrackingService, result As SignatureTrackingResponse)
                          Dim letter As Bitmap = Nothing, message As String = Nothing
                          Assert.False(drawing.GeneratePODLetter(result, letter, message))
                          Return message
                      End Function
        Assert.Equal("PROOF OF DELIVERY LETTER CAN ONLY BE GENERATED FOR PACKAGES MARKED AS 'DELIVERED'",
                     refusal(service, service.PreDefinedSignatureTrackTestRequest3()))
        Assert.Equal("UPS SIGNATURE TRACKING RESULT WAS NOT SUCCESSFUL", refusal(service, service.SignatureTrackPackageTestRequest("1Z12345E9999999999")))
        Assert.Equal("INVALID UPS SIGNATURE TRACKING RESULT", refusal(service, Nothing))
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", refusal(New UPSSignatureTrackingService, service.PreDefinedSignatureTrackTestRequest1()))
    End Sub

    <Fact>
    Public Sub LetterPrintsOnTheAssignedPrinter()
        Dim service = StandInFixture.UnlockedService()
        Dim delivered = service.PreDefinedSignatureTrackTestRequest1()
        Dim message As String = Nothing
        Assert.Contains("PDF", service.GetListOfAvailablePrinters())
        service.AssignPrinter("PDF")
        Assert.True(service.IsPrinterAssigned AndAlso service.IsAssignedPrinterValid)
        Assert.Equal("PDF", service.GetAssignedPrinterName)
        Assert.True(service.GeneratePODLetter(delivered, message), message)
        Assert.Equal("", message)

        service.UnAssignPrinter()
        Assert.False(service.GeneratePODLetter(delivered, message))
        Assert.Equal("PRINTER IS NOT ASSIGNED", message)
        service.AssignPrinter("NoSuchPrinter")
        Assert.False(service.GeneratePODLetter(delivered, message))
        Assert.Equal("ASSIGNED PRINTER 'NoSuchPrinter' IS NOT VALID", message)
    End Sub

End Class
