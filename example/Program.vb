''' <summary>
''' What a caller of the library does: unlock, set the UPS credentials, track a package on the test
''' server, draw its proof-of-delivery letter and, given a printer name, print it.
''' Arguments: UNLOCK_KEY USER_ID PASSWORD ACCESS_LICENSE_NUMBER TRACKING_NUMBER [PRINTER]
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length < 5 Then
            Console.WriteLine("usage: Example.exe UNLOCK_KEY USER_ID PASSWORD ACCESS_LICENSE_NUMBER TRACKING_NUMBER [PRINTER]")
            Return 2
        End If
        Dim service As New UPSSignatureTrackingService
        Console.WriteLine("Version: " & service.Version)
        service.UnlockComponent(args(0))
        Console.WriteLine("IsUnlocked: " & service.IsUnlocked)
        service.UPSUserID = args(1)
        service.UPSPassword = args(2)
        service.UPSAccessLicenseNumber = args(3)

        Dim result As SignatureTrackingResponse = service.SignatureTrackPackageTestRequest(args(4))
        If result.TransactionSuccessful Then
            Console.WriteLine("Tracked " & result.PackageData.TrackingNumber & ": " & result.PackageData.ActivityInformation.StatusDescription)
        Else
            Console.WriteLine("Tracking failed: " & result.TransactionErrorMessage)
        End If

        Dim letter As System.Drawing.Bitmap = Nothing
        Dim message As String = ""
        If service.GeneratePODLetter(result, letter, message) Then
            letter.Save("letter.png", System.Drawing.Imaging.ImageFormat.Png)
            Console.WriteLine("Letter saved as letter.png")
        Else
            Console.WriteLine("Letter: " & message)
        End If

        Console.WriteLine("Printers: " & String.Join(", ", service.GetListOfAvailablePrinters()))
        If args.Length > 5 Then
            service.AssignPrinter(args(5))
            Console.WriteLine("Printed: " & service.GeneratePODLetter(result, message) & " " & message)
        End If
        Return 0
    End Function

End Module
